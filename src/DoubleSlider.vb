' Draws numeric labels along a tick bar and holds whole-number lower and upper values that raise
' PropertyChanged when a new value is accepted. Both start at zero, so UpperValue must be set
' above zero before any LowerValue can be set.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media


Public Class DoubleSlider
   Inherits TickBar
   Implements INotifyPropertyChanged

   Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

   Public Property LowerValue() As Double
      Get
         Return _lowerValue
      End Get
      Set(value As Double)
         ' A rejected value is dropped without an event, and Math.Round rounds halves to even, so
         ' 2.5 becomes 2.
         If UpperValue > value Then
            _lowerValue = Math.Round(value, 0)
            NotifyPropertyChanged("LowerValue")
         End If
      End Set
   End Property
   Private _lowerValue As Double

   Public Property UpperValue() As Double
      Get
         Return _upperValue
      End Get
      Set(value As Double)
         If value > LowerValue Then
            _upperValue = Math.Round(value, 0)
            NotifyPropertyChanged("UpperValue")
         End If
      End Set
   End Property
   Private _upperValue As Double

   Private Sub NotifyPropertyChanged(ByVal Info As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Info))
   End Sub

   Protected Overrides Sub OnRender(ByVal DC As DrawingContext)

      For i As Integer = Minimum To Maximum Step TickFrequency

         Dim theText As New FormattedText(i.ToString, Globalization.CultureInfo.CurrentCulture, _
                                          FlowDirection.LeftToRight, New Typeface("Calibri"), 9, Brushes.SteelBlue)
         Height = theText.Height
         Dim ws As Double = -theText.Width / 2 'multi purpose x offset
         ' Maps i across ActualWidth, centres the label, then shifts it 10 left: Minimum 0,
         ' Maximum 100, width 200, i 50, text width 12 gives 100 - 6 - 10 = 84.
         DC.DrawText(theText, New Point((i - Minimum) * (ActualWidth / (Maximum - Minimum)) + ws - 10, 0))

      Next
   End Sub

End Class
