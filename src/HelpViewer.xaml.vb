' Window that opens a read-only XPS help package chosen by culture name, the German file for
' "de-DE" and the English file for anything else, and shows it in ShowHelp.
Imports System.Windows.Markup
Imports System.Windows.Xps.Packaging
Imports System.Windows.Controls

Public Class HelpViewer

    Dim help As XpsDocument

    Sub New(langname As String)
        InitializeComponent()
        If (langname = "de-DE") Then
            help = New XpsDocument("hd.dat", IO.FileAccess.Read)
        ElseIf (langname = "en-US") Then
            help = New XpsDocument("he.dat", IO.FileAccess.Read)
        Else
            help = New XpsDocument("he.dat", IO.FileAccess.Read)
        End If
        ShowHelp.Document = help.GetFixedDocumentSequence()
    End Sub

    ''' <summary>
    ''' The package stays open in the help field for the window's lifetime and is released only
    ''' here.
    ''' </summary>
    Sub OnExit() Handles Me.Closing
        help.Close()
    End Sub

End Class
