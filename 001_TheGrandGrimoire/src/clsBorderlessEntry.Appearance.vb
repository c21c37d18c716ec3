Imports Xamarin.Forms

Partial Public Class clsBorderlessEntry
    Inherits Entry

    Public Sub New()
        MyBase.New

        ' The Transparent value set further down overwrites this one, so the entry ends up with no
        ' visible background.
        Me.BackgroundColor = Color.Default

        'Set Font
        Me.FontFamily = App.BLINKER_REGULAR

        'set Test Color
        BackgroundColor = Color.Transparent
        TextColor = Color.Black

    End Sub

End Class
