' Shows the startup page, which fills the shared screen and scale globals that later pages use for
' layout and draws a background image with a version label. The constructor builds the layout. The
' Appearing handler reads the app version, fills the label and starts a 1500 ms timer. The first
' tick stops the timer, fills in any missing settings and reads the background key from them, then
' replaces the main page with the swipe screen.
Option Strict On
Option Explicit On

Imports Xamarin.Forms
Imports TheGrandGrimoire.AppVersion

Public Class frmSplashScreen
    Inherits ContentPage
    ''' <summary>
    ''' Drives the delayed hand-off. Its Tick event runs mtimSplash_Tick once it is started in
    ''' SplashScreen_Appearing.
    ''' </summary>
    Private WithEvents mtimSplash As New SOLRIFENTimer
    Private ablBackground As AbsoluteLayout
    Private imgBackground As Image
    Private lblVersion As Label

    Public Sub New()
        Try
            ClassId = "SplashScreen"

            Xamarin.Forms.PlatformConfiguration.iOSSpecific.Page.SetUseSafeArea([On](Of Xamarin.Forms.PlatformConfiguration.iOS)(), True)
            Xamarin.Forms.PlatformConfiguration.iOSSpecific.Page.SetPrefersHomeIndicatorAutoHidden([On](Of Xamarin.Forms.PlatformConfiguration.iOS)(), True)
            giScreenHeight = App.ScreenHeight
            giScreenWidth = App.ScreenWidth
            ' Scale factors map a 400 x 640 design grid onto the real screen. For example, an 800
            ' x 1280 screen gives 2.0 for both.
            gdblResizeHeight = giScreenHeight / 640
            gdblResizeWidth = giScreenWidth / 400
            gsBackgroundsIndex = {"2", "3", "1", "5", "4"}

            Padding = New Thickness(0, 0, 0, 0)
            BackgroundColor = Color.Black
            ClassId = "SplashScreen"

            ' In landscape the width factor takes the height factor so the design keeps its
            ' proportions. For example, a 1280 x 800 screen gives a height factor of 1.25 and a
            ' width factor of 3.2, which becomes 1.25. The app width is then 500 and giAppRight is
            ' 780.
            If giScreenWidth > giScreenHeight Then gdblResizeWidth = gdblResizeHeight

            giAppWidth = CInt(400 * gdblResizeWidth)
            giAppRight = giScreenWidth - giAppWidth

            ablBackground = New AbsoluteLayout With {
                .WidthRequest = giAppWidth,
                .HeightRequest = giScreenHeight
            }

            imgBackground = New Image With {
                .Aspect = Aspect.AspectFit,
                .HeightRequest = giScreenHeight,
                .WidthRequest = giAppWidth,
                .Source = ImageSource.FromFile("SplashScreenNext.jpg")
            }
            ablBackground.Children.Add(imgBackground)

            ' The margin puts the label at y = 352 on the design grid, scaled through
            ' ReturnResizedMargin. Its font and height scale with the screen height only.
            lblVersion = New Label With {
                .FontAttributes = FontAttributes.Bold,
                .TextColor = New Color(255, 255, 255),
                .HeightRequest = 24 * gdblResizeHeight,
                .WidthRequest = giAppWidth,
                .HorizontalTextAlignment = TextAlignment.Center,
                .Margin = ReturnResizedMargin(New Thickness(0, 352, 0, 0)),
                .FontSize = 16 * gdblResizeHeight
            }
            ablBackground.Children.Add(lblVersion)

            Content = ablBackground
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    Private Sub mtimSplash_Tick(sender As Object, e As Object) Handles mtimSplash.Tick
        Try
            ' The timer is stopped first so the hand-off runs only on the first tick.
            mtimSplash.StopTimer()

            ' Defaults must be in place before the next line, because calling ToString on a
            ' missing BackgroundKey would throw.
            LoadDefaultRegistryValues()

            giBackgroundKey = CInt(RegistryValue("BackgroundKey").ToString)
            Application.Current.MainPage = New frmSwipeScreen

        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a default only for keys that are Nothing, so values already stored are kept. Each key
    ''' that later pages read with ToString and CBool gets a value here.
    ''' </summary>
    Private Sub LoadDefaultRegistryValues()
        Try
            If RegistryValue("BackgroundKey") Is Nothing Then RegistryValue("BackgroundKey") = 0
            If RegistryValue("PurchasedDnD5e") Is Nothing Then RegistryValue("PurchasedDnD5e") = False
            If RegistryValue("PurchasedDnd35e") Is Nothing Then RegistryValue("PurchasedDnd35e") = False
            If RegistryValue("PurchasedPathfinder") Is Nothing Then RegistryValue("PurchasedPathfinder") = False
            If RegistryValue("PurchasedWoW") Is Nothing Then RegistryValue("PurchasedWoW") = False
            If RegistryValue("Purchased") Is Nothing Then RegistryValue("Purchased") = False
            If RegistryValue("BackgroundFormat") Is Nothing Then RegistryValue("BackgroundFormat") = String.Empty
            If RegistryValue("CustomColor") Is Nothing Then RegistryValue("CustomColor") = "#000000"
            If RegistryValue("ShowLogo") Is Nothing Then RegistryValue("ShowLogo") = True
            If RegistryValue("SpecialUser") Is Nothing Then RegistryValue("SpecialUser") = False
            If RegistryValue("FirstRun") Is Nothing Then RegistryValue("FirstRun") = True
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    Private Async Sub SplashScreen_Appearing(sender As Object, e As EventArgs) Handles Me.Appearing
        Try
            ' The power saver warning is shown only on Android and is awaited, so the timer starts
            ' only after the user dismisses it.
            If App.PowerSaver And Xamarin.Forms.Device.RuntimePlatform = "Android" Then
                Await DisplayAlert(String.Empty, "Please disable Power Saver as this can cause instability in this app.", "Ok")
                gsVersion = DependencyService.Get(Of IAppVersionProvider)().GetVersion
            End If
            gsVersion = DependencyService.Get(Of IAppVersionProvider)().GetVersion

            mtimSplash.Interval = 1500
            lblVersion.Text = "Version " & gsVersion

            ' ClassId is set to "SplashScreen" in the constructor, so this starts the timer when
            ' the page appears.
            If ClassId = "SplashScreen" Then mtimSplash.StartTimer()
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

End Class
