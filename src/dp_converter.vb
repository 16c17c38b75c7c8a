' Converts between a Double and its text in a WPF binding. Empty text becomes NaN, and a NaN
' source shows the last text that parsed successfully. That text is kept per converter instance,
' so every binding that shares the instance shares it.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Threading

Public Class dp_converter : Implements IValueConverter
    Private lastGoodString As String = String.Empty


    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Double.IsNaN(value) Then
            Return lastGoodString
        End If
        Return String.Format(CultureInfo.CurrentUICulture, "{0:G}", value)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The culture passed in by the binding is ignored. Parsing uses the thread's UI culture,
        ' the same culture Convert uses for formatting.
        culture = Thread.CurrentThread.CurrentUICulture
        Dim str As String = CStr(value)
        If Equals(str, System.String.Empty) Then
            Return Double.NaN
        End If
        Dim val As Double
        ' No thousands separators or exponents are allowed, so "1,000" or "1E3" fails and yields
        ' NaN.
        Const flags As NumberStyles = NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint

        If [Double].TryParse(str, flags, culture, val) Then
            lastGoodString = str
            Return val
        Else
            Return Double.NaN
        End If
    End Function
End Class
