' Builds a help screen and a reusable tutorial overlay with Xamarin.Forms. Tutorial wraps one
' AbsoluteLayout holding a speech-bubble image, a message label and a wizard image, and its
' properties forward to those controls. frmHelpPage stacks a scrolling info image above a bottom
' strip with back and comment buttons, and their taps either replace the app's MainPage with
' frmSpellListPage or open a fixed web page. Sizes are design units multiplied by gdblResizeWidth
' or gdblResizeHeight, and every exception is passed to CriticalError.
Imports Xamarin.Forms
Imports Xamarin.Essentials
Imports Xamarin.Forms.PlatformConfiguration

Public Class Tutorial
    Dim ablTutorial As AbsoluteLayout
    Dim imgWizTutorial As Image
    Dim imgTutBubble As Image
    Dim lblTutMessage As Label

    ''' <summary>
    ''' These properties read and write the controls created in AddWizzy, so AddWizzy must run
    ''' first; until then the fields are Nothing.
    ''' </summary>
    Public Property Margin As Thickness
        Get
            Return ablTutorial.Margin
        End Get
        Set(value As Thickness)
            ablTutorial.Margin = value
        End Set
    End Property

    Public Property IsVisible As Boolean
        Get
            Return ablTutorial.IsVisible
        End Get
        Set(value As Boolean)
            ablTutorial.IsVisible = value
        End Set
    End Property


    Public Property Text As String
        Get
            Return lblTutMessage.Text
        End Get
        Set(value As String)
            lblTutMessage.Text = value
        End Set
    End Property

    ''' <summary>
    ''' The stored size is scaled and the getter divides the scale back out, so callers work in
    ''' design units: with gdblResizeHeight 1.5, setting 15 stores 22.5 and reading returns 15.
    ''' </summary>
    Public Property FontSize As Double
        Get
            Return lblTutMessage.FontSize / gdblResizeHeight
        End Get
        Set(value As Double)
            lblTutMessage.FontSize = value * gdblResizeHeight
        End Set
    End Property

    ''' <summary>
    ''' Only exactly Bold reads as True, so Bold combined with Italic returns False; setting False
    ''' clears all attributes to None, not just Bold.
    ''' </summary>
    Public Property FontBold As Boolean
        Get
            If lblTutMessage.FontAttributes = FontAttributes.Bold Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                lblTutMessage.FontAttributes = FontAttributes.Bold
            Else
                lblTutMessage.FontAttributes = FontAttributes.None
            End If
        End Set
    End Property

    Public Sub AddWizzy(ByRef ablParent As AbsoluteLayout)
        Try
            ' The container is created hidden at 240 by 225 design units, so callers must set
            ' IsVisible to show it and can place it through Margin.
            ablTutorial = New AbsoluteLayout() With {.IsVisible = False, .HeightRequest = 240 * gdblResizeHeight, .WidthRequest = 225 * gdblResizeWidth, .Margin = New Thickness(0, 0, 0, 0)}
            ' The bubble takes the top half of the height and three quarters of the width; at a
            ' scale of 1 that is 120 by 168.75.
            imgTutBubble = New Image With {.HeightRequest = ablTutorial.HeightRequest / 2, .WidthRequest = ablTutorial.WidthRequest * 0.75, .Aspect = Aspect.Fill, .Margin = ReturnResizedMargin(New Thickness(0, 0, 0, 0)), .Source = ImageSource.FromFile("ChatBubble.png")}
            ablTutorial.Children.Add(imgTutBubble)
            ' The label sits 5% in from the bubble's left and top edges and uses 90% of its size;
            ' for a 168.75 by 120 bubble that is a margin of 8.4375 and 6 and a size of 151.875 by
            ' 108.
            lblTutMessage = New Label With {.HeightRequest = imgTutBubble.HeightRequest * 0.9, .WidthRequest = imgTutBubble.WidthRequest * 0.9, .FontSize = 15 * gdblResizeHeight, .Margin = New Thickness(imgTutBubble.WidthRequest * 0.05, imgTutBubble.HeightRequest * 0.05, 0, 0)}
            ablTutorial.Children.Add(lblTutMessage)
            ' The wizard's top margin is 0.65 of the bubble height, so it overlaps the lower part of
            ' the bubble. Both sizes are already resized, as for the label above.
            imgWizTutorial = New Image With {.HeightRequest = imgTutBubble.HeightRequest, .WidthRequest = imgTutBubble.WidthRequest, .Aspect = Aspect.AspectFit, .Margin = New Thickness(ablTutorial.WidthRequest * 0.15, imgTutBubble.HeightRequest * 0.65, 0, 0), .Source = ImageSource.FromFile("WizTutorial.png")}
            ablTutorial.Children.Add(imgWizTutorial)

            ' The wizard was added last and would draw on top; raising the bubble and then the
            ' label keeps the text topmost where the images overlap.
            ablTutorial.RaiseChild(imgTutBubble)
            ablTutorial.RaiseChild(lblTutMessage)

            ablParent.Children.Add(ablTutorial)

        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub
End Class
Public Class frmHelpPage
    Inherits ContentPage

    Dim ablBackground As AbsoluteLayout
    Dim scvHelpInfo As ScrollView
    Dim ablBottomBackground As AbsoluteLayout
    Dim ablWait As AbsoluteLayout

    Dim imgInfo As Image
    Dim imgBackButton As Image
    Dim imgComment As Image
    Dim lblHelpInfo As Label
    Dim lblLoadingFormat As Label

    Dim tgrBack As TapGestureRecognizer = New TapGestureRecognizer
    Dim tgrComment As TapGestureRecognizer = New TapGestureRecognizer

    ''' <summary>
    ''' Bottom strip controls are positioned with ReturnResizedMargin against a top margin of 470,
    ''' directly below the 470-high scroll view, so the two areas together span 640 design units.
    ''' </summary>
    Public Sub New()
        Try
            iOSSpecific.Page.SetUseSafeArea([On](Of iOS)(), True)
            iOSSpecific.Page.SetPrefersHomeIndicatorAutoHidden([On](Of iOS)(), True)
            Padding = New Thickness(0, 0, 0, 0)
            BackgroundColor = Color.Black

            ablBackground = New AbsoluteLayout With {.WidthRequest = giAppWidth, .HeightRequest = giScreenHeight}
            ablWait = New AbsoluteLayout With {.IsVisible = False, .WidthRequest = giAppWidth, .HeightRequest = giScreenHeight}
            scvHelpInfo = New ScrollView() With {.WidthRequest = giAppWidth, .HeightRequest = 470 * gdblResizeHeight}
            ablBackground.Children.Add(scvHelpInfo)

            ablBottomBackground = New AbsoluteLayout() With {.WidthRequest = giAppWidth, .HeightRequest = 170 * gdblResizeHeight, .Margin = ReturnResizedMargin(New Thickness(0, 470, 0, 0))}

            ' Handlers are attached before LoadControls so the recognizers it adds to the images
            ' are already wired.
            AddHandler tgrBack.Tapped, AddressOf imgBackButton_Tapped
            AddHandler tgrComment.Tapped, AddressOf imgComment_Tapped
            Call LoadControls()

            ablBackground.Children.Add(ablBottomBackground)
            Content = ablBackground

        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returning True consumes the hardware back press; instead of popping a navigation stack, the
    ''' app's root page is replaced with the spell list.
    ''' </summary>
    Protected Overrides Function OnBackButtonPressed() As Boolean
        Try
            Application.Current.MainPage = New frmSpellListPage
        Catch ex As Exception
            CriticalError(ex)
        End Try
        Return True
    End Function

    Private Sub LoadControls()
        Try
            ' The 800-unit image is taller than the 470-unit scroll view, which is what makes the
            ' help content scroll.
            imgInfo = New Image With {.HeightRequest = 800 * gdblResizeHeight, .WidthRequest = 400 * gdblResizeWidth, .Aspect = Aspect.AspectFit, .Source = ImageSource.FromFile("HelpPageInfo.png")}
            scvHelpInfo.Content = imgInfo

            imgBackButton = New Image() With {.HeightRequest = 86 * gdblResizeHeight, .WidthRequest = 86 * gdblResizeWidth, .Aspect = Aspect.AspectFit, .Source = ImageSource.FromFile("BackButon.png"), .Margin = ReturnResizedMargin(New Thickness(9, 80, 0, 0))}
            imgBackButton.GestureRecognizers.Add(tgrBack)
            ablBottomBackground.Children.Add(imgBackButton)

            imgComment = New Image() With {.HeightRequest = 86 * gdblResizeHeight, .WidthRequest = 196 * gdblResizeWidth, .Aspect = Aspect.AspectFit, .Source = ImageSource.FromFile("Comment.png"), .Margin = ReturnResizedMargin(New Thickness(194, 80, 0, 0))}
            imgComment.GestureRecognizers.Add(tgrComment)
            ablBottomBackground.Children.Add(imgComment)

            ' The label has a top margin of 0 and a height of 80, so it fills the strip above the
            ' buttons, whose top margin is 80.
            lblHelpInfo = New Label() With {.Text = "If you enjoy our app, please show your support by purchasing. As always comments and suggestions are welcome, as we strive to make improvements to make your experience better.", .TextColor = Color.White, .WidthRequest = 377 * gdblResizeWidth, .HeightRequest = 80 * gdblResizeHeight, .Margin = ReturnResizedMargin(New Thickness(13, 0, 0, 0))}
            ablBottomBackground.Children.Add(lblHelpInfo)

            lblLoadingFormat = New Label With {.Text = "Loading...", .HeightRequest = 17 * gdblResizeHeight, .WidthRequest = 65 * gdblResizeWidth, .Margin = ReturnResizedMargin(New Thickness(170, 316, 0, 0))}
            ablWait.Children.Add(lblLoadingFormat)

        Catch ex As Exception
            CriticalError(ex)
        End Try

    End Sub

    Private Sub imgBackButton_Tapped(ByVal sender As Object, ByVal e As Object)
        Try
            ' The background is hidden before MainPage is replaced, so the old content disappears
            ' while the spell list page is being built.
            ablBackground.IsVisible = False
            ablWait.IsVisible = True
            Application.Current.MainPage = New frmSpellListPage

        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Async Sub fits the Tapped event signature; the Try wraps the Await, so a failure to open the
    ''' page is caught here rather than escaping the handler.
    ''' </summary>
    Private Async Sub imgComment_Tapped(ByVal sender As Object, ByVal e As Object)
        Try
            Await Launcher.OpenAsync(New Uri("https://www.facebook.com/pages/Example-Community/100000000000000"))
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

End Class
