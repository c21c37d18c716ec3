Namespace FontMetricsEx
    Public Interface clsIFontMetrics
        ''' <summary>
        ''' fontName may be left out, which passes Nothing, and the result is a Xamarin.Forms Size.
        ''' </summary>
        Function MeasureTextSize(text As String, width As Double, fontSize As Double, Optional fontName As String = Nothing) As Xamarin.Forms.Size
    End Interface
End Namespace
