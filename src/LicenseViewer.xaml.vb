' Window that opens a read-only XPS license package by culture name, the German file for "de-DE"
' and the English file for any other value, and shows it scaled to the viewer width.
Imports System.Windows.Markup
Imports System.Windows.Xps.Packaging
Imports System.Windows.Controls
Imports System.ComponentModel


Public Class LicenseViewer

    Dim license As XpsDocument

    Sub New(langname As String)

        InitializeComponent()
        If (langname = "de-DE") Then
            license = New XpsDocument("ld.dat", IO.FileAccess.Read)
        ElseIf (langname = "en-US") Then
            license = New XpsDocument("le.dat", IO.FileAccess.Read)
        Else
            license = New XpsDocument("le.dat", IO.FileAccess.Read)
        End If
        ShowLicense.Document = license.GetFixedDocumentSequence()
        ' Called after the document is assigned so the fit applies to the loaded license pages.
        ShowLicense.FitToWidth()

    End Sub

    ''' <summary>
    ''' The package stays open in the license field while the window is shown and is released only
    ''' here.
    ''' </summary>
    Sub OnExit() Handles Me.Closing
        license.Close()
    End Sub

End Class
