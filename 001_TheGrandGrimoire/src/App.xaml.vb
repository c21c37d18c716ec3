Imports Xamarin.Forms

''' <summary>
''' App sets the splash page as the starting page when the application is constructed.
''' </summary>
Public Class App
    Inherits Application
    'Basically program flow
    'App.xaml.vb -> contains a determination of which form to display.

    Public Shared PowerSaver As Boolean
    Public Shared ScreenWidth, ScreenHeight As Integer

    Public Shared TermsOfUse As String
    Public Shared PrivacyPolicy As String
    Public Shared SubscriptionInfo As String

    Public Const BLINKER_REGULAR As String = "Blinker-Regular.ttf#Blinker"

    Public Sub New()

        MainPage = New frmSplashScreen

        ' This assigns the same splash page instance again through the shared Application.Current.
        Xamarin.Forms.Application.Current.MainPage = MainPage

    End Sub

End Class
