' Shows the swipe-to-open page, which has a looping candle flame and a swipe banner, plays
' background sound and loads purchase and display settings into shared globals when it appears.
' The constructor may recompute the layout globals, builds the images and wires a pan gesture to
' the banner. When a horizontal pan ends past 20 units, the sound stops and frmSelectScreen
' replaces the main page. The Appearing handler reads settings written by the splash screen and
' finishes by deciding whether every format counts as purchased.
Option Strict On
Option Explicit On

Imports Xamarin.Forms

Public Class frmSwipeScreen
    Inherits ContentPage

    Private ablBackground As AbsoluteLayout
    Private imgBackground, imgSwipe, imgFlame As Image
    Private mdblXPos As Double = 0
    Private mdblYPos As Double = 0
    Private pgrSwipe As New PanGestureRecognizer()

    Public Sub New()
        ' Focus is requested before the content exists. Its result, together with the platform,
        ' decides whether the scale globals are recomputed here or kept from the splash screen.
        Dim bFocus As Boolean = Focus()
        Try
            Xamarin.Forms.PlatformConfiguration.iOSSpecific.Page.SetUseSafeArea([On](Of Xamarin.Forms.PlatformConfiguration.iOS)(), True)
            Xamarin.Forms.PlatformConfiguration.iOSSpecific.Page.SetPrefersHomeIndicatorAutoHidden([On](Of Xamarin.Forms.PlatformConfiguration.iOS)(), True)

            ' Unlike the splash screen, there is no landscape adjustment here. On a 1280 x 800
            ' screen the width factor stays 3.2, so giAppWidth is 1280 and giAppRight is 0.
            If Device.RuntimePlatform = "iOS" Or bFocus = True Then
                giScreenHeight = App.ScreenHeight
                giScreenWidth = App.ScreenWidth
                gdblResizeHeight = giScreenHeight / 640
                gdblResizeWidth = giScreenWidth / 400

                giAppWidth = CInt(400 * gdblResizeWidth)
                giAppRight = giScreenWidth - giAppWidth
            End If

            Padding = New Thickness(0, 0, 0, 0)
            BackgroundColor = Color.Black
            ClassId = "SwipeScreen"
            AddHandler pgrSwipe.PanUpdated, AddressOf imgSwipe_Swipe

            ablBackground = New AbsoluteLayout With {
                .WidthRequest = giAppWidth,
                .HeightRequest = giScreenHeight
            }

            imgBackground = New Image With {
                .Aspect = Aspect.Fill,
                .HeightRequest = giScreenHeight,
                .WidthRequest = giAppWidth,
                .Source = ImageSource.FromFile("MainScreen.png")
            }
            ablBackground.Children.Add(imgBackground)

            ' Only this banner carries the pan recognizer, so swipes elsewhere on the page are
            ' ignored.
            imgSwipe = New Image With {
                .IsAnimationPlaying = True,
                .IsVisible = True,
                .Aspect = Aspect.AspectFit,
                .HeightRequest = 68 * gdblResizeHeight,
                .WidthRequest = 378 * gdblResizeWidth,
                .Source = ImageSource.FromFile("SlideToOpen.gif"),
                .Margin = ReturnResizedMargin(New Thickness(15, 560, 0, 0))
            }
            imgSwipe.GestureRecognizers.Add(pgrSwipe)
            ablBackground.Children.Add(imgSwipe)

            imgFlame = New Image With {
                .IsAnimationPlaying = True,
                .Aspect = Aspect.Fill,
                .HeightRequest = 85 * gdblResizeHeight,
                .WidthRequest = 55 * gdblResizeWidth,
                .Source = ImageSource.FromFile("Candleflame.gif"),
                .Margin = ReturnResizedMargin(New Thickness(69, 284, 0, 0))
            }
            ablBackground.Children.Add(imgFlame)

            Content = ablBackground
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Running updates keep the latest cumulative offsets from where the pan started. Completed
    ''' acts on the last of them. A final TotalX of 35 or -35 opens the select screen, while 12
    ''' leaves the page unchanged.
    ''' </summary>
    Private Sub imgSwipe_Swipe(s As Object, e As Object)
        Try
            Select Case DirectCast(e, PanUpdatedEventArgs).StatusType
                Case GestureStatus.Running
                    mdblXPos = DirectCast(e, PanUpdatedEventArgs).TotalX
                    mdblYPos = DirectCast(e, PanUpdatedEventArgs).TotalY
                Case GestureStatus.Completed
                    If mdblXPos > 20 Or mdblXPos < -20 Then
                        ' The sound started in SwipeScreen_Appearing is stopped before this page
                        ' is replaced.
                        StopMP3()
                        Application.Current.MainPage = New frmSelectScreen
                    End If
            End Select

        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    Private Async Sub SwipeScreen_Appearing(sender As Object, e As EventArgs) Handles Me.Appearing
        Try
            PlayMP3("BackgroundSound.mp3")
            ' CBool on the stored text depends on the defaults written by the splash screen. A
            ' missing key would throw at ToString.
            gbFirstRun = CBool(RegistryValue("FirstRun").ToString)

            gstPurchasedFormats.bSpecialUser = CBool(RegistryValue("SpecialUser").ToString)
            gstPurchasedFormats.sCustomBackFormat = RegistryValue("BackgroundFormat").ToString
            gstPurchasedFormats.sCustomColor = RegistryValue("CustomColor").ToString
            gstPurchasedFormats.bShowLogo = CBool(RegistryValue("ShowLogo").ToString)

            ' An empty color falls back to the hex form of black. A single-character value is
            ' replaced with "#000000".
            If gstPurchasedFormats.sCustomColor.Length = 0 Then
                gstPurchasedFormats.sCustomColor = Xamarin.Forms.Color.Black.ToHex
            ElseIf gstPurchasedFormats.sCustomColor.Length = 1 Then
                gstPurchasedFormats.sCustomColor = "#000000"
            End If

            ' The in-app purchase load runs only on Android, with internet access, for users who
            ' are not special users. In every other case the stored purchase flags are used.
            If HasInternet() And Not gstPurchasedFormats.bSpecialUser And Xamarin.Forms.Device.RuntimePlatform = "Android" Then
                Await LoadInAppPurchase()
            Else
                gstPurchasedFormats.bDnd5 = CBool(RegistryValue("PurchasedDnD5e").ToString)
                gstPurchasedFormats.bDnd35 = CBool(RegistryValue("PurchasedDnd35e").ToString)
                gstPurchasedFormats.bPathfinder = CBool(RegistryValue("PurchasedPathfinder").ToString)
                gstPurchasedFormats.bWow = CBool(RegistryValue("PurchasedWoW").ToString)
                gstPurchasedFormats.bAll = CBool(RegistryValue("Purchased").ToString)
            End If

            ' bAll becomes true when all four individual formats are owned or the user is a
            ' special user. Otherwise it keeps the value read above.
            If (gstPurchasedFormats.bDnd35 And gstPurchasedFormats.bDnd5 And gstPurchasedFormats.bPathfinder And gstPurchasedFormats.bWow And _
                    Not gstPurchasedFormats.bAll) Or gstPurchasedFormats.bSpecialUser Then
                gstPurchasedFormats.bAll = True
            End If

        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

End Class
