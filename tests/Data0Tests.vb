Imports Xunit

''' <summary>Reads the shipped data/incidence.xlsx and data/population.xlsx from the working directory.</summary>
Public Class Data0Tests

    Public Sub New()
        data0.incidence_data = data0.build_incidence_data()
        data0.population_data = data0.build_population_data()
    End Sub

    <Fact>
    Public Sub Shipped_tables_load_and_give_rate_and_population_of_a_year()
        ' every label for both years, the sex-specific ones for one sex only
        Assert.Equal((14 * 2 + 4) * 2, data0.incidence_data.Count)
        Assert.Equal(4, data0.population_data.Count)
        Dim stomach = data0.incidence_data.Single(Function(r) r.CancerCode = 16 And r.Sex = 1 And r.Year = 2010)
        Dim res = data0.get_L0_N0(16, 2010, 40, 1)
        ' age 40 lies halfway between the midpoints 37.5 and 42.5
        Assert.Equal((stomach.Rates(7) + stomach.Rates(8)) / 2, res(0), 12)
        ' the group from 40 to 45
        Assert.Equal(3500000.0, res(1))
        Assert.False(data0.ExtrapolatedIncidence Or data0.ExtrapolatedPopulation)
    End Sub

    <Fact>
    Public Sub Later_years_take_the_latest_data_and_say_so()
        Dim res2010 = data0.get_L0_N0(18, 2010, 63, 2)
        Dim res = data0.get_L0_N0(18, 2015, 63, 2)
        Assert.Equal(res2010, res)
        Assert.True(data0.ExtrapolatedIncidence And data0.ExtrapolatedPopulation)
        Assert.Equal(2010, data0.ExtrapolatedIncidenceYear)
        Assert.Equal(2010, data0.ExtrapolatedPopulationYear)
        ' 2009 is found exactly and differs
        Assert.NotEqual(res(0), data0.get_L0_N0(18, 2009, 63, 2)(0))
        Assert.False(data0.ExtrapolatedIncidence)
    End Sub

    <Fact>
    Public Sub A_site_without_data_for_the_sex_gives_no_rate()
        Assert.Equal(-1.0, data0.get_L0_N0(50, 2010, 40, 1)(0))
        ' and a year before the first gives none either
        Assert.Equal(-1.0, data0.get_L0_N0(16, 2000, 40, 1)(0))
        ' nor a population for a sex without rows
        data0.population_data = data0.population_data.Where(Function(p) p.Sex = 1).ToList()
        Assert.Equal(-1.0, data0.get_L0_N0(16, 2010, 40, 2)(1))
    End Sub

End Class
