''' <summary>
''' Maps a non-negative age to one of eighteen text labels: seventeen five-year bands from "0 - 4"
''' to "80 - 84", plus an open-ended "85+".
''' </summary>
Module AgeGroups

    ''' <summary>
    ''' Lower bounds are inclusive, upper exclusive: 4.9 gives "0 - 4", 5 gives "5 - 9". NaN fails
    ''' every comparison and returns "85+".
    ''' </summary>
    Function get_agegroup(ByVal age As Double) As String
        ' Negative ages throw instead of falling into the first band; negative zero compares equal
        ' to zero, so it passes and returns "0 - 4".
        If age < 0 Then
            Throw New ArgumentException("In dbf/get_agegroup: Negative age!")
        End If
        ' The bounds are tested in ascending order, so the first one the age is below picks the
        ' band: 37 fails < 35, passes < 40, giving "35 - 39".
        If age < 5 Then
            Return "0 - 4"
        ElseIf age < 10 Then
            Return "5 - 9"
        ElseIf age < 15 Then
            Return "10 - 14"
        ElseIf age < 20 Then
            Return "15 - 19"
        ElseIf age < 25 Then
            Return "20 - 24"
        ElseIf age < 30 Then
            Return "25 - 29"
        ElseIf age < 35 Then
            Return "30 - 34"
        ElseIf age < 40 Then
            Return "35 - 39"
        ElseIf age < 45 Then
            Return "40 - 44"
        ElseIf age < 50 Then
            Return "45 - 49"
        ElseIf age < 55 Then
            Return "50 - 54"
        ElseIf age < 60 Then
            Return "55 - 59"
        ElseIf age < 65 Then
            Return "60 - 64"
        ElseIf age < 70 Then
            Return "65 - 69"
        ElseIf age < 75 Then
            Return "70 - 74"
        ElseIf age < 80 Then
            Return "75 - 79"
        ElseIf age < 85 Then
            Return "80 - 84"
        Else
            ' Every age from 85 upward, including positive infinity, shares this single band.
            Return "85+"
        End If
    End Function
End Module
