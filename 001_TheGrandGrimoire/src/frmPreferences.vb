' Builds a preferences page where the user picks a background image, a font color and whether the
' logo is shown, with a live preview of the background. The constructor builds every control in
' LoadControls, fills the background picker and shows the preview for the stored background key.
' It holds mbLoadScreen true meanwhile, so the picker's change handler ignores those programmatic
' selections. Choices live only in the controls and in msCustBackFormat until Save copies them
' into gstPurchasedFormats, giBackgroundKey and the registry values and returns to
' frmSelectScreen. Exit returns without storing them.
Imports Newtonsoft.Json
Imports Xamarin.Forms
Imports TheGrandGrimoire.GalleryPicker

Public Class frmPreferences
    Inherits ContentPage

    ''' <summary>
    ''' While true, pkrBackgrounds_SelectedIndexChanged returns at once, so programmatic index
    ''' changes in the constructor or during a revert neither open the gallery nor touch
    ''' miPrevIndex.
    ''' </summary>
    Private mbLoadScreen As Boolean = False
    ''' <summary>
    ''' Last picker index the user confirmed; a gallery pick that returns nothing puts the picker
    ''' back to it.
    ''' </summary>
    Private miPrevIndex As Integer = 0
    ''' <summary>
    ''' Starts from the stored custom format and changes only after a gallery pick returns a
    ''' non-empty format; Save writes it back.
    ''' </summary>
    Private msCustBackFormat As String = gstPurchasedFormats.sCustomBackFormat
    Private msReturn As String = ""

    Dim ablBackground As AbsoluteLayout

    Dim imgBackground As Image,
        imgBackgroundBracket As Image,
        imgPreview As Image,
        imgSave As Image,
        imgExit As Image

    Dim WithEvents pkrBackgrounds As clsBorderlessPicker

    Dim lblBackgroundList As Label,
        lblFontColor As Label,
        lblShowSpellLogo As Label

    Dim bvSelectFontColor As BoxView

    Private swShowSpellLogo As Switch

    Dim ablFontColors As AbsoluteLayout

    Dim imgColorWheel As Image

    ''' <summary>
    ''' Comma-separated hex codes for the swatch grid; after splitting, a swatch's number in its
    ''' ClassId minus one indexes msColorList.
    ''' </summary>
    Dim msColors As String
    Dim msColorList() As String

    ''' <summary>
    ''' tgrFontSelect is shared by every swatch, so its handler can only tell swatches apart through
    ''' the sender's ClassId.
    ''' </summary>
    Dim tgrSave As New TapGestureRecognizer, tgrExit As New TapGestureRecognizer,
        tgrCustomFont As New TapGestureRecognizer, tgrFontSelect As New TapGestureRecognizer

    Public Sub New()
        Try

            mbLoadScreen = True

            ' Each fragment but the last ends in a comma so the concatenation forms one continuous
            ' list; the last has none, so Split yields no extra entry after it.
            msColors = "#000000,#333333,#666666,#999999,#CCCCCC,#FFFFFF,#996666,#663333,#CC9999,#993333,#CC6666,#CC3333,#990000,#CC0000,#FF0000,#FF3333,#FF6666,#FF9999,#FF6633,"
            msColors += "#CC6633,#993300,#FF9966,#FF6600,#996633,#CC9966,#663300,#CC6600,#FF9933,#FFCC99,#FF9900,#CC9933,#996600,#FFCC66,#CC9900,#FFCC33,#666633,#CCCC99,#999933,"
            msColors += "#CCCC66,#CCCC33,#666600,#999900,#CCCC00,#FFFF00,#FFFF33,#FFFF66,#FFFF99,#FFFFCC,#CCFF00,#99CC00,#CCFF33,#99CC33,#CCFF66,#99FF00,#669933,#99CC66,"
            msColors += "#336600,#66CC00,#99FF33,#CCFF99,#66FF00,#66CC33,#339900,#99FF66,#33CC00,#66FF33,#33FF00,#669966,#336633,#99CC99,#339933,#006600,#009900,#00CC00,"
            msColors += "#00FF00,#33FF33,#66FF66,#99FF99,#CCFFCC,#00FF33,#00CC33,#33FF66,#33CC66,#009933,#66FF99,#00FF66,#339966,#66CC99,#33FF99,#99FFCC,#00FF99,#33CC99,#009966,"
            msColors += "#66FFCC,#00CC99,#33FFCC,#00FFCC,#669999,#336666,#99CCCC,#339999,#66CCCC,#33CCCC,#003333,#006666,#009999,33FFFF,#66FFFF,#99FFFF,#CCFFFF,#00CCFF,#0099CC,"
            msColors += "#33CCFF,#3399CC,#006699,#66CCFF,#0099FF,#336699,#6699CC,#003366,#0066CC,#3399FF,#99CCFF,#0066FF,#0033CC,#3366FF,#0033FF,#666699,#333366,#9999CC,"
            msColors += "#333399,#6666CC,#3333CC,#000066,#000099,#0000CC,#0000FF,#3333FF,#6666FF,#9999FF,#CCCCFF,#3300FF,#3300CC,#6633FF,#6633CC,#330099,#9966FF,#6600FF,"
            msColors += "#663399,#9966CC,#330066,#6600CC,#9933FF,#CC99FF,#9900FF,#9933CC,#660099,#CC66FF,#9900CC,#CC33FF,#CC00FF,#996699,#663366,#CC99CC,#993399,#CC66CC,#CC33CC,"
            msColors += "#660066,#990099,#CC00CC,#FF00FF,#FF33FF,#FF66FF,#FF99FF,#FFCCFF,#FF00CC,#CC0099,#FF33CC,#CC3399,#990066,#FF66CC,#FF0099,#993366,#CC6699,#660033,"
            msColors += "#CC0066,#FF3399,#FF99CC,#FF0066,#CC3366,#990033,#FF6699"

            AddHandler tgrSave.Tapped, AddressOf imgSave_Tapped
            AddHandler tgrExit.Tapped, AddressOf imgExit_Tapped
            AddHandler tgrCustomFont.Tapped, AddressOf bxSelectCustomColor_Tapped
            AddHandler tgrFontSelect.Tapped, AddressOf bxSelectColor_Tapped

            Padding = New Thickness(0, 0, 0, 0)
            BackgroundColor = Color.Black
            ClassId = "Preferences"

            ' LoadControls must run before Content is set and the picker is filled, since it
            ' creates ablBackground and pkrBackgrounds; assigning the WithEvents field also
            ' attaches the SelectedIndexChanged handler.
            LoadControls()
            Content = ablBackground

            With pkrBackgrounds
                .Items.Add("Default")
                .Items.Add("50 Shades of Graphite")
                .Items.Add("Blue Skies")
                .Items.Add("Golden Butterfly")
                .Items.Add("House in the Woods")
                .Items.Add("Starry Sky")
                .Items.Add("Custom (Picture in Gallery)")
                ' This raises SelectedIndexChanged, which mbLoadScreen suppresses; the stored key
                ' also becomes the first confirmed index.
                .SelectedIndex = giBackgroundKey
                miPrevIndex = .SelectedIndex
            End With

            ' Same mapping as the change handler: key 0 uses the bundled Background.jpg, the
            ' custom key loads the gallery picture, and other keys read the gsBackgroundsIndex
            ' entry one below, e.g. key 2 reads element 1.
            If giBackgroundKey = 0 Then
                imgPreview.Source = ImageSource.FromFile("Background.jpg")
            ElseIf giBackgroundKey = CUST_BACKGROUND_KEY Then
                msCustBackFormat = gstPurchasedFormats.sCustomBackFormat
                Call LoadCustomGraphic()
            Else
                imgPreview.Source = ImageSource.FromFile("OptBackground" & gsBackgroundsIndex(giBackgroundKey - 1) & ".jpg")
            End If

            mbLoadScreen = False

        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Children are added in drawing order, so later ones sit on top; the hidden color grid is
    ''' added after the preview and buttons so it covers them when shown. Fixed sizes are scaled by
    ''' gdblResizeWidth and gdblResizeHeight, and margins pass through ReturnResizedMargin.
    ''' </summary>
    Private Sub LoadControls()
        Dim iCount As Integer = 0

        Dim iX As Integer = 0,
            iY As Integer = 0

        Try
            ablBackground = New AbsoluteLayout With {
                .WidthRequest = giAppWidth, .HeightRequest = giScreenHeight
            }

            imgBackground = New Image With {
                .HeightRequest = giScreenHeight, .WidthRequest = giAppWidth, .Aspect = Aspect.AspectFit,
                .Source = ImageSource.FromFile("PreferencesBackground.jpg")
            }

            ablBackground.Children.Add(imgBackground)

            imgBackgroundBracket = New Image With {
                .HeightRequest = 48 * gdblResizeHeight, .WidthRequest = 240 * gdblResizeWidth, .Aspect = Aspect.AspectFit,
                .Margin = ReturnResizedMargin(New Thickness(144, 20, 0, 0)), .Source = ImageSource.FromFile("BorderWhite.png")
            }

            ablBackground.Children.Add(imgBackgroundBracket)

            pkrBackgrounds = New clsBorderlessPicker With {
                .TextColor = Color.White,
                .HeightRequest = 57 * gdblResizeHeight, .WidthRequest = 228 * gdblResizeWidth,
                .Margin = ReturnResizedMargin(New Thickness(160, 17, 0, 0))
            }

            ablBackground.Children.Add(pkrBackgrounds)

            pkrBackgrounds.MaxWidthItem = 28
            pkrBackgrounds.CurrentFontSize = CInt(14 * gdblResizeHeight)

            lblBackgroundList = New Label With {
                .TextColor = Color.White,
                .HeightRequest = 30 * gdblResizeHeight, .WidthRequest = 133 * gdblResizeWidth,
                .FontSize = 21 * gdblResizeHeight, .Margin = ReturnResizedMargin(New Thickness(10, 27, 0, 0)),
                .Text = "Backgrounds"
            }
            ablBackground.Children.Add(lblBackgroundList)

            lblFontColor = New Label With {
                .TextColor = Color.White,
                .HeightRequest = 30 * gdblResizeHeight, .WidthRequest = 133 * gdblResizeWidth,
                .FontSize = 21 * gdblResizeHeight, .Margin = ReturnResizedMargin(New Thickness(10, 77, 0, 0)),
                .Text = "Font Color"
            }
            ablBackground.Children.Add(lblFontColor)

            ' Shows the stored font color and opens or closes the swatch grid when tapped; Save
            ' reads its Color back, so only a swatch tap changes what gets saved.
            bvSelectFontColor = New BoxView With {
                .HeightRequest = 25 * gdblResizeHeight, .WidthRequest = 25 * gdblResizeWidth,
                .BackgroundColor = Color.FromHex(gstPurchasedFormats.sCustomColor),
                .Color = Color.FromHex(gstPurchasedFormats.sCustomColor), .Margin = ReturnResizedMargin(New Thickness(125, 80, 0, 0))
            }

            bvSelectFontColor.GestureRecognizers.Add(tgrCustomFont)
            ablBackground.Children.Add(bvSelectFontColor)

            lblShowSpellLogo = New Label With {
                .TextColor = Color.White,
                .HeightRequest = 30 * gdblResizeHeight, .WidthRequest = 150 * gdblResizeWidth,
                .FontSize = 21 * gdblResizeHeight, .Margin = ReturnResizedMargin(New Thickness(175, 77, 0, 0)),
                .Text = "Show Logo"
            }

            ablBackground.Children.Add(lblShowSpellLogo)

            ' Starts from the stored logo setting; Save stores IsToggled as it stands then.
            swShowSpellLogo = New Switch With {
                .HeightRequest = 30 * gdblResizeHeight, .WidthRequest = 60 * gdblResizeWidth,
                .IsToggled = gstPurchasedFormats.bShowLogo,
                .Margin = ReturnResizedMargin(New Thickness(330, 75, 0, 0))
            }

            ablBackground.Children.Add(swShowSpellLogo)

            imgPreview = New Image With {
                .HeightRequest = 420 * gdblResizeHeight, .WidthRequest = 240 * gdblResizeWidth, .Aspect = Aspect.AspectFit,
                .Margin = ReturnResizedMargin(New Thickness(80, 125, 0, 0))
            }

            imgPreview.Source = ImageSource.FromFile("Background.jpg")

            ablBackground.Children.Add(imgPreview)

            imgSave = New Image With {
                .HeightRequest = 70 * gdblResizeHeight, .WidthRequest = 70 * gdblResizeWidth, .Aspect = Aspect.AspectFit,
                .Margin = ReturnResizedMargin(New Thickness(97, 560, 0, 0))
            }

            imgSave.Source = ImageSource.FromFile("SaveButton.png")
            imgSave.GestureRecognizers.Add(tgrSave)

            ablBackground.Children.Add(imgSave)

            imgExit = New Image With {
                .HeightRequest = 70 * gdblResizeHeight, .WidthRequest = 70 * gdblResizeWidth, .Aspect = Aspect.AspectFit,
                .Margin = ReturnResizedMargin(New Thickness(219, 560, 0, 0))
            }
            imgExit.Source = ImageSource.FromFile("ExitButton.png")
            imgExit.GestureRecognizers.Add(tgrExit)

            ablBackground.Children.Add(imgExit)

            ' Hidden overlay over the preview area that holds the swatch grid.
            ablFontColors = New AbsoluteLayout With {
                .IsVisible = False,
                .BackgroundColor = Color.FromHex("#121212"), .WidthRequest = 320 * gdblResizeWidth, .HeightRequest = 420 * gdblResizeHeight,
                .Margin = ReturnResizedMargin(New Thickness(50, 125, 0, 0))
            }

            ablBackground.Children.Add(ablFontColors)

            ' Start offset already scaled here, so swatch margins below use a plain Thickness
            ' rather than ReturnResizedMargin.
            iX = CInt(10 * gdblResizeWidth)
            iY = CInt(10 * gdblResizeHeight)

            msColorList = msColors.Split(","c)

            For iTemp As Integer = 0 To msColorList.Length - 1
                Dim bvSelectColor As New BoxView()

                With bvSelectColor
                    ' The 1-based number follows the 13-character prefix "bvSelectColor";
                    ' bxSelectColor_Tapped parses it back, so prefix and numbering must change
                    ' together.
                    .ClassId = "bvSelectColor" & (iTemp + 1).ToString()
                    .WidthRequest = 25 * gdblResizeWidth
                    .HeightRequest = 25 * gdblResizeHeight
                    .Color = Color.FromHex(msColorList(iTemp))
                    .Margin = New Thickness(iX, iY, 0, 0)

                    ' Swatches run left to right; after every 12th the row moves down one swatch
                    ' height and x resets. At scale 1: swatch 1 at (10,10), swatch 12 at (285,10),
                    ' swatch 13 at (10,35).
                    iX = CInt(iX + .WidthRequest)

                    iCount = iCount + 1

                    If iCount = 12 Then
                        iY = CInt(iY + .HeightRequest)
                        iX = CInt(10 * gdblResizeWidth)
                        iCount = 0
                    End If

                    .GestureRecognizers.Add(tgrFontSelect)
                End With

                ablFontColors.Children.Add(bvSelectColor)
            Next

        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the custom background for the current format, then points the preview at the stream
    ''' from GetFileMemStream; used by the constructor for a stored custom key and after a
    ''' successful gallery pick.
    ''' </summary>
    Private Sub LoadCustomGraphic()

        Try

            LoadCustomBackground(msCustBackFormat)

            imgPreview.Source = ImageSource.FromStream(AddressOf GetFileMemStream)

        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The picker index becomes the background key; format, font color and logo setting go both
    ''' into gstPurchasedFormats and into registry values. The custom format is stored whatever
    ''' background is selected.
    ''' </summary>
    Private Sub imgSave_Tapped(s As Object, e As Object)
        Dim xfConverter As New ColorTypeConverter

        Try

            giBackgroundKey = pkrBackgrounds.SelectedIndex
            RegistryValue("BackgroundKey") = giBackgroundKey
            RegistryValue("BackgroundFormat") = msCustBackFormat
            gstPurchasedFormats.sCustomBackFormat = msCustBackFormat
            ' Converts the box's color back to a hex string for storage.
            gstPurchasedFormats.sCustomColor = GetHexString(bvSelectFontColor.Color)
            gstPurchasedFormats.bShowLogo = swShowSpellLogo.IsToggled
            RegistryValue("CustomColor") = gstPurchasedFormats.sCustomColor
            RegistryValue("ShowLogo") = gstPurchasedFormats.bShowLogo

            ' Leaving the page means replacing MainPage; no navigation stack is used.
            Application.Current.MainPage = New frmSelectScreen

        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns without writing the picker, color or switch values anywhere.
    ''' </summary>
    Private Sub imgExit_Tapped(s As Object, e As Object)
        Try
            Application.Current.MainPage = New frmSelectScreen
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tapping the font color box toggles the swatch grid open or shut.
    ''' </summary>
    Private Sub bxSelectCustomColor_Tapped(s As Object, e As Object)
        Try

            With ablFontColors
                If .IsVisible Then
                    .IsVisible = False
                Else
                    .IsVisible = True
                End If
            End With

        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    Private Sub bxSelectColor_Tapped(s As Object, e As Object)
        Try

            ' Parses the number after the 13-character prefix, e.g. "bvSelectColor14" gives 14 and
            ' reads msColorList(13); the box takes that color and the grid closes.
            bvSelectFontColor.Color = Color.FromHex(msColorList(CInt(CType(s, BoxView).ClassId.Substring(13)) - 1))

            ablFontColors.IsVisible = False

        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs each time the page appears; only on Android does the picker resize its font.
    ''' </summary>
    Private Sub Preferences_Appearing(sender As Object, e As EventArgs) Handles Me.Appearing
        Try

            If Device.RuntimePlatform = Device.Android Then
                pkrBackgrounds.ResizeFont()
            End If

        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Async Sub so the gallery pick can be awaited; exceptions after the await still reach the
    ''' Catch below.
    ''' </summary>
    Private Async Sub pkrBackgrounds_SelectedIndexChanged(sender As Object, e As EventArgs) Handles pkrBackgrounds.SelectedIndexChanged
        Try

            If mbLoadScreen Then Exit Sub

            ' Index 0 shows the bundled default preview without changing the stored custom format.
            If pkrBackgrounds.SelectedIndex = 0 Then
                imgPreview.Source = ImageSource.FromFile("Background.jpg")
            ElseIf pkrBackgrounds.SelectedIndex = CUST_BACKGROUND_KEY Then
                ' An empty result means no picture was chosen. The picker then goes back to the
                ' last index that was confirmed, and the stored format is kept.
                Dim sPickedFormat As String = Await DependencyService.Get(Of IPicturePicker)().GetImageFromGallery()
                If sPickedFormat.Length > 0 Then
                    msCustBackFormat = sPickedFormat
                    Call LoadCustomGraphic()
                    miPrevIndex = pkrBackgrounds.SelectedIndex
                Else
                    ' Setting SelectedIndex re-enters this handler; raising mbLoadScreen makes
                    ' that re-entry return at once instead of opening the gallery again.
                    mbLoadScreen = True
                    pkrBackgrounds.SelectedIndex = miPrevIndex
                    mbLoadScreen = False
                End If
            Else
                ' The offset of one skips the Default entry, so index 1 reads element 0; only here
                ' and after a successful gallery pick is the index confirmed.
                imgPreview.Source = ImageSource.FromFile("OptBackground" & gsBackgroundsIndex(pkrBackgrounds.SelectedIndex - 1) & ".jpg")
                miPrevIndex = pkrBackgrounds.SelectedIndex
            End If

        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub
End Class
