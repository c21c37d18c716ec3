' Entry subclass whose HideKeyboard only raises HideKeyboardEvent; whatever handles that event
' does the hiding.
Imports Xamarin.Forms

Partial Public Class clsBorderlessEntry

    Inherits Entry

    Public Event HideKeyboardEvent As EventHandler

    Public Sub HideKeyboard()

        RaiseEvent HideKeyboardEvent(Me, EventArgs.Empty)

    End Sub

End Class
