' Picker subclass whose ResizeFont only raises ResizeFontToFit, leaving any font resizing to the
' event's handlers.
Imports Xamarin.Forms

Public Class clsBorderlessPicker

    Inherits Picker

    Public Event ResizeFontToFit As EventHandler

    Public MaxWidthItem As Integer
    Public CurrentFontSize As Integer

    Public Sub ResizeFont()

        RaiseEvent ResizeFontToFit(Me, EventArgs.Empty)

    End Sub


End Class
