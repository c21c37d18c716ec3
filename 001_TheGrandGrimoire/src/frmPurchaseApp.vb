Imports Plugin.InAppBilling
Imports Xamarin.Forms

Public Class frmPurchaseApp
    Inherits ContentPage

#Region "Global Declarations"
    Private ablBackground As AbsoluteLayout

    Private imgPurchaseMessage As Image
    Private imgSubscribe As Image
    Private imgBackButton As Image

    ''' <summary>
    ''' The recognizers are created with the page, so the constructor can wire their handlers before
    ''' LoadControls attaches them to the images.
    ''' </summary>
    Private tgrBack As New TapGestureRecognizer
    Private tgrSubscribe As New TapGestureRecognizer
#End Region

    Public Sub New()

        Try
            Padding = New Thickness(0, 0, 0, 0)

            BackgroundColor = Color.Black
            ClassId = "SelectScreen"

            ' Every control is placed inside this single layout through its Margin rather than
            ' through layout bounds, so all offsets are measured from its top-left corner.
            ablBackground = New AbsoluteLayout With {.WidthRequest = giAppWidth, .HeightRequest = giScreenHeight}

            AddHandler tgrBack.Tapped, AddressOf imgBackButton_Tapped
            AddHandler tgrSubscribe.Tapped, AddressOf imgSubscribe_Tapped

            ' LoadControls must run after the handlers are added and before Content is set, so the
            ' page is shown with its images and working taps.
            LoadControls()

            Content = ablBackground

        Catch e As Exception
            CriticalError(e)
        End Try

    End Sub

    ''' <summary>
    ''' Returning True marks the hardware back press as handled, so only the swap to the selection
    ''' screen takes effect, even when that swap fails and CriticalError is called.
    ''' </summary>
    Protected Overrides Function OnBackButtonPressed() As Boolean
        Try
            Application.Current.MainPage = New frmSelectScreen
        Catch e As Exception
            CriticalError(e)
        End Try

        Return True
    End Function

    Private Sub LoadControls()
        Try
            imgPurchaseMessage = New Image With {.ClassId = "imgPurchaseMessage",
                                        .HeightRequest = giScreenHeight * 0.35,
                                          .WidthRequest = giScreenWidth * 0.9,
                                          .Aspect = Aspect.AspectFill,
                                          .Margin = New Thickness(giScreenWidth * 0.05, 0, 0, 0),
                                          .Source = ImageSource.FromFile("PurchaseMessage.png")}

            ablBackground.Children.Add(imgPurchaseMessage)

            imgBackButton = New Image With {.ClassId = "imgBackButton",
                                            .HeightRequest = 70 * gdblResizeHeight,
                                        .WidthRequest = 70 * gdblResizeWidth,
                                        .Aspect = Aspect.Fill,
                                        .Margin = ReturnResizedMargin(New Thickness(320, 535, 0, 0)),
                                        .Source = ImageSource.FromFile("BackButon.png")}

            ablBackground.Children.Add(imgBackButton)
            imgBackButton.GestureRecognizers.Add(tgrBack)

            imgSubscribe = New Image With {.ClassId = "imgSubscribe",
                                        .HeightRequest = 350 * gdblResizeHeight,
                                      .WidthRequest = 300 * gdblResizeWidth,
                                      .Aspect = Aspect.Fill,
                                      .Source = ImageSource.FromFile("Subscribe.png")}

            ' The left margin centres the image: with giAppWidth 400 and a width of 300, it is
            ' (400 - 300) / 2 = 50. The top lines up its bottom edge with the back button's
            ' bottom: a top of 535 and heights of 70 and 350 give 535 + 70 - 350 = 255.
            imgSubscribe.Margin = New Thickness((giAppWidth - imgSubscribe.WidthRequest) / 2,
                                    imgBackButton.Margin.Top + imgBackButton.HeightRequest - imgSubscribe.HeightRequest, 0, 0)
            imgSubscribe.GestureRecognizers.Add(tgrSubscribe)

            ablBackground.Children.Add(imgSubscribe)
        Catch e As Exception
            CriticalError(e)
        End Try
    End Sub

    Private Sub imgBackButton_Tapped(ByVal s As Object, ByVal e As Object)
        Try
            Application.Current.MainPage = New frmSelectScreen
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    Private Async Sub imgSubscribe_Tapped(ByVal s As Object, ByVal e As Object)
        Try
            Dim sSKU As String = String.Empty
            Dim sAppID As String = String.Empty

            ' On any platform other than these two, both strings stay empty and are still passed
            ' to PurchaseItem.
            Select Case Device.RuntimePlatform
                Case "iOS"
                    sSKU = "YOUR_APP_STORE_APP_ID"
                    sAppID = "tgg_999_yearly"
                Case "Android"
                    sSKU = "YOUR_GOOGLE_PLAY_LICENSE_KEY"
                    sAppID = "tgg_999_yearly"
            End Select

            Dim bContinue As Boolean = Await DisplayAlert(String.Empty, "Continue with annual $9.95 recurring subscription?" & vbCrLf &
                                                          "Your account will be automatically billed per year until canceled.",
                                                         "Yes", "No")
            ' Declining ends the handler before the store is contacted.
            If Not bContinue Then Exit Sub

            ' The purchase is recorded both persistently and in gstPurchasedFormats, so features
            ' unlock now without a reload. Navigation follows only after the user dismisses the
            ' thank-you alert.
            If Await PurchaseItem(sSKU, sAppID) Then
                RegistryValue("Purchased") = True
                gstPurchasedFormats.bAll = True
                Await DisplayAlert(String.Empty, "Thank you for your purchase." & vbCrLf &
                                   "The app's full features have been unlocked." & vbCrLf & vbCrLf &
                                  "You will be redirected back to the selection screen.",
                                  "Ok")

                Application.Current.MainPage = New frmSelectScreen
            End If

        Catch ex As Exception
            CriticalError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Only the second argument reaches the store as the product id. The result is True only when
    ''' the store returns a purchase object; a failed connection, a null purchase or any exception
    ''' gives False.
    ''' </summary>
    Public Async Function PurchaseItem(sAppID As String, sProductID As String) As Task(Of Boolean)

        Dim bResult As Boolean = False
        Dim billing As IInAppBilling = CrossInAppBilling.Current
        Dim sErrMsg As String = String.Empty

        Try
            Dim connected = Await billing.ConnectAsync(True)
            If Not connected Then
                Await DisplayAlert(String.Empty, "Can not communicate with the store.", "Ok")
                ' Exit Try skips the purchase but still reaches the disconnect and returns False.
                Exit Try
            End If

            Dim purchase = Await billing.PurchaseAsync(sProductID, Plugin.InAppBilling.ItemType.Subscription, Nothing)

            If purchase IsNot Nothing Then bResult = True

        Catch purchEx As InAppBillingPurchaseException

            ' A purchase exception shows a message only on iOS; elsewhere it ends silently with
            ' False.
            If Device.RuntimePlatform = "iOS" Then
                sErrMsg = "Error communicating with the iTunes Store!"
            End If

        Catch ex As Exception
            CriticalError(ex)
        End Try

        If sErrMsg.Length > 0 Then
            Await DisplayAlert(String.Empty, sErrMsg, "Ok")
        End If

        ' The disconnect runs on every path that leaves the Try, but it sits outside it, so an
        ' exception here goes to the caller's handler.
        Await billing.DisconnectAsync()

        Return bResult
    End Function

End Class
