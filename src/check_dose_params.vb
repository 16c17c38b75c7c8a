''' <summary>
''' Checks the parameter array for dose type "U", "T", "N" or "LN" and returns the first error code
''' that matches, or "OK". An unknown type also returns "OK". VB's Or evaluates both sides, so every
''' index a case reads must exist in xp.
''' </summary>
Module check_dose_params

    Function ValidateDose(ByVal type As String, ByVal xp() As Double) As String
        Select Case type
            Case "U"
                If xp(1) <= xp(0) Then
                    Return "Fehler 101"
                End If
                If (xp(0) < 0 Or xp(1) <= 0) Then
                    Return "Fehler 102"
                End If
            Case "T"
                If (xp(1) - xp(0) <= 0) Then
                    Return "Fehler 201"
                End If
                If (xp(0) < 0 Or xp(1) <= 0 Or xp(2) < 0) Then
                    Return "Fehler 202"
                End If
                ' For "T", xp must run xp(0) <= xp(1) <= xp(2). For example, 1, 3, 2 passes codes
                ' 201 and 202 but fails 203.
                If xp(1) < xp(0) Or xp(1) > xp(2) Then
                    Return "Fehler 203"
                End If
            Case "N"
                If xp(0) < 0 Or xp(1) < 0 Then
                    Return "Fehler 301"
                End If
            Case "LN"
                If xp(0) < 0 Then
                    Return "Fehler 401"
                End If
                If xp(1) < 1 Then
                    Return "Fehler 402"
                End If
        End Select
        Return "OK"
    End Function
End Module
