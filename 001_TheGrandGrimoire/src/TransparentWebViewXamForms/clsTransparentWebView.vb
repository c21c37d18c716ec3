' Declares a WebView subclass that adds no members of its own.
Imports Xamarin.Forms

Namespace TransparentWebViewXamForms
Public Class clsTransparentWebView
    Inherits WebView

End Class
End Namespace
