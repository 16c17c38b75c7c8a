Imports Xunit

Public Class AgeGroupsTests

    <Fact>
    Public Sub Lower_bounds_are_inclusive_and_negative_ages_throw()
        ' Each group includes its lower bound, so 4.9 stays in 0 - 4 while 5 opens 5 - 9. From 85
        ' up there is one open group.
        Assert.Equal("0 - 4", AgeGroups.get_agegroup(4.9))
        Assert.Equal("5 - 9", AgeGroups.get_agegroup(5))
        Assert.Equal("80 - 84", AgeGroups.get_agegroup(84.99))
        Assert.Equal("85+", AgeGroups.get_agegroup(85))
        Assert.Throws(Of ArgumentException)(Function() AgeGroups.get_agegroup(-0.1))
    End Sub

End Class
