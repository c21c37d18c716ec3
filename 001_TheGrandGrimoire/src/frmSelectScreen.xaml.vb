Imports Xamarin
Imports Xamarin.Essentials
Imports Xamarin.Forms

''' <summary>
''' Page where the user picks a game system by swiping or tapping arrows between two image slots.
''' After a tap it opens the chosen spell database with a one-second delay. It also hosts the
''' purchase, preferences, legal-text and hidden code-unlock overlays. Every control is built in
''' code on one AbsoluteLayout, where later-added children draw above earlier ones.
''' </summary>
Public Class frmSelectScreen
    Inherits ContentPage
    ''' <summary>
    ''' Number of taps on the "select game" header image before the hidden code panel appears. The
    ''' counter is never reset, so every tap from the twentieth on shows the panel.
    ''' </summary>
    Const MAX_TAPPED As Integer = 20


    ''' <summary>
    ''' Game systems in display order. miSelectedIndex indexes into this list and wraps at both
    ''' ends, and the entry at that index is copied into gstSelectedBook on each swipe.
    ''' </summary>
    Private mlst_psSpellBooks As New List(Of stSpellBooks)
    ''' <summary>
    ''' mbNextSlideClicked is True while a slide animation runs, and only the arrow-tap handler
    ''' reads it. mbSpellClicked blocks further book taps once one has started loading, and it is
    ''' cleared only when loading fails.
    ''' </summary>
    Private mbNextSlideClicked As Boolean = False,
            mbSpellClicked As Boolean = False
    ''' <summary>
    ''' miTotalTapped counts taps toward MAX_TAPPED. miSelectedIndex is the position in
    ''' mlst_psSpellBooks of the book on screen; it starts at 0 to match the gstSelectedBook set in
    ''' the constructor.
    ''' </summary>
    Private miTotalTapped As Integer = 0,
            miSelectedIndex As Integer = 0
    ''' <summary>
    ''' Holds the ClassId of the image slot now on screen, "imgLeftSlide" or "imgRightSlide". The
    ''' other slot receives the next book's image and slides in.
    ''' </summary>
    Private msCurrentSlide As String
    ''' <summary>
    ''' Direction of the running animation; the tick handler uses it to pick which screen edge ends
    ''' the slide.
    ''' </summary>
    Private meSwipeDirection As SwipeDirection
    ''' <summary>
    ''' Distance added to both slot margins on each animation tick: giAppWidth times plus or minus
    ''' 0.3, so a slide crosses the screen in a few ticks.
    ''' </summary>
    Private mdblDirectionSlide As Double
    ''' <summary>
    ''' Helper shown only on first run; the constructor adds it to the background layout.
    ''' </summary>
    Private mtutWizzy As New Tutorial

    'Background layout
    Dim ablBackground As AbsoluteLayout

    'Gesture Recognizers
    Dim tgrSwipeImageLeft As New SwipeGestureRecognizer With {.Direction = SwipeDirection.Left},
            tgrSwipeImageRight As New SwipeGestureRecognizer With {.Direction = SwipeDirection.Right},
            tgrSpellFormat As New TapGestureRecognizer,
            tgrPurchase As New TapGestureRecognizer,
            tgrPreferences As New TapGestureRecognizer,
            tgrSpecial As New TapGestureRecognizer,
            tgrLegal As New TapGestureRecognizer,
            tgrLegalClose As New TapGestureRecognizer,
            tgrAppleCloseSubscribe As New TapGestureRecognizer,
            tgrAppleSubscribe As New TapGestureRecognizer,
            tgrRestorePurchase As New TapGestureRecognizer,
            tgrNextSlide As New TapGestureRecognizer

    'Images
    Dim imgLeftSlide As Image,
            imgRightSlide As Image,
            imgLeftArrow As Image,
            imgRightArrow As Image,
            imgPurchaseNoAd As Image,
            imgPreferences As Image,
            imgSelectGame As Image,
            imgValuedCustomer As Image

    'Labels
    Dim lblSwipeMessage As Label,
            lblPrivacyPolicy As Label,
            lblTermsOfUse As Label,
            lblSubscriptionInfo As Label,
            lblSpellBookTitle As Label

    'ScrollView
    Dim scvLegalInfo As ScrollView

    'Close Legal Info Label
    Dim imgCloseLegal As Image

    'AbsoluteLayout Apple Never Sync Accounts
    Dim imgCloseSubscribe As Image
    ''' <summary>
    ''' Images inside the iOS-only ablResyncAccount panel. On other platforms they stay Nothing, as
    ''' do the panel itself and lblSubscriptionInfo.
    ''' </summary>
    Dim imgSubscribe As Image
    Dim imgRestorePurchase As Image
    ''' <summary>
    ''' iOS overlay toggled by the purchase banner. It starts hidden and holds the close, subscribe
    ''' and restore images.
    ''' </summary>
    Dim ablResyncAccount As AbsoluteLayout

    'Apple Code Validation
    Dim ablCode As AbsoluteLayout
    ''' <summary>
    ''' Controls of the hidden code panel ablCode; the email and code entries feed btnRequestCode
    ''' and btnValidate.
    ''' </summary>
    Dim lblEmail As Label
    Dim txtEmail As clsBorderlessEntry
    Dim lblCode As Label
    Dim txtCode As clsBorderlessEntry
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below wire the Clicked events once LoadControls
    ''' assigns the buttons.
    ''' </summary>
    Dim WithEvents btnRequestCode As Button
    Dim WithEvents btnValidate As Button
    Dim WithEvents btnClose As Button

    ''' <summary>
    ''' Fires once after a book tap. The handler stops it on its first tick and then opens the
    ''' database, so the highlighted cover stays visible for the 1000 ms interval.
    ''' </summary>
    Dim WithEvents timLoadSpellBook As New SOLRIFENTimer
    ''' <summary>
    ''' Drives the slide animation every 75 ms until the outgoing slot leaves the screen.
    ''' </summary>
    Dim WithEvents timAnimateSlide As New SOLRIFENTimer

#Region "Page Overrides"
    ''' <summary>
    ''' Returning True tells Xamarin.Forms the back press was handled, so the platform's default
    ''' back action does not run. The page is instead replaced with a fresh copy of itself, which
    ''' resets the slides, counters and overlays.
    ''' </summary>
    Protected Overrides Function OnBackButtonPressed() As Boolean
        Try
            'Replaces the current form and no need to save the current form to the app.
            Application.Current.MainPage = New frmSelectScreen

        Catch ex As Exception
            CriticalError(ex)

        End Try

        Return True

    End Function
#End Region

#Region "Tapped Timer"
    ''' <summary>
    ''' Runs one second after a book tap. On success the spell list page becomes the main page. On
    ''' failure mbSpellClicked is cleared so the user can tap again. Any False from LoadDatabase,
    ''' including one caused by an exception, shows the same free-space message.
    ''' </summary>
    Private Async Sub timLoadSpellBook_Tick(sender As Object, e As Object) Handles timLoadSpellBook.Tick
        Try
            'Stop the countdown timer and set the static booleans back to start
            timLoadSpellBook.StopTimer()
            'Load the database and if true then load selected database form.
            If LoadDatabase() Then
                Application.Current.MainPage = New frmSpellListPage
            Else
                ' The book was not opened, so another tap may try again.
                mbSpellClicked = False
                Await DisplayAlert(String.Empty, "There is not enough free space to open the database.", "OK")
            End If

        Catch ex As Exception
            CriticalError(ex)

        End Try

    End Sub
#End Region

#Region "Load Database"
    ''' <summary>
    ''' Opens the selected book's database into gadoSpellsList and CustomFavorites.db into
    ''' gadoCustomList, both global connections. Returns True only when both file lookups give a
    ''' connection and both Open calls finish without throwing. A Nothing from either lookup returns
    ''' False at once.
    ''' </summary>
    Private Function LoadDatabase() As Boolean
        Dim bReturn As Boolean = False
        Try
            'Setup the spell lists and custom spells lists and connection
            gadoSpellsList = New clsADOLite.Connection
            gadoCustomList = New clsADOLite.Connection
            'Load Spells Database and check for null
            Dim bdFile As Microsoft.Data.Sqlite.SqliteConnection = DependencyService.Get(Of DBFileLocation.clsIDBFile)().GetLocalFilePath(gstSelectedBook.sDatabasePath, True)
            ' The path came from gstSelectedBook, so the constructor or a swipe must have set it
            ' before the timer fires. If the platform lookup returns Nothing, the function exits
            ' with False before gadoSpellsList is opened.
            If bdFile Is Nothing Then Return bReturn
            gadoSpellsList.Open(bdFile)
            'Load Custom predfined Database and check for null.
            bdFile = DependencyService.Get(Of DBFileLocation.clsIDBFile)().GetLocalFilePath("CustomFavorites.db", False)
            ' The same check applies to the custom favorites file, which is looked up by a fixed
            ' name rather than from the selected book.
            If bdFile Is Nothing Then Return bReturn
            gadoCustomList.Open(bdFile)
            ' Reached only when both connections have opened.
            bReturn = True

        Catch ex As Exception
            CriticalError(ex)
            'Return back that there was an issues opening the database.
            bReturn = False

        End Try

        Return bReturn

    End Function
#End Region

#Region "Generate Validation Code"
    ''' <summary>
    ''' Builds the expected unlock code for a device ID and an email. Each input is hashed with
    ''' HashString and padded to at least nine digits, and the two digit strings are joined. The
    ''' result is read two digits at a time: a pair whose value falls in the ASCII digit, uppercase
    ''' or lowercase ranges becomes that character in uppercase, and any other pair becomes the sum
    ''' of its two digits. btnValidate_Clicked compares this result with the typed code.
    ''' </summary>
    Private Function GenerateCode(sID As String, sEmail As String) As String
        Dim sReturn As String = String.Empty, indx As Integer, iAscii As Integer
        Try
            ' Padding to nine digits gives each hash a fixed minimum width, so short hashes still
            ' yield 18 digits; longer hashes simply make the string longer.
            Dim sLoopString As String, sCode As String = HashString(sEmail).ToString.PadLeft(9, "0"),
                    iCode As Integer = HashString(sID)
            ' Email digits come first, then device ID digits, so swapping the two inputs would
            ' give a different code.
            sCode += iCode.ToString.PadLeft(9, "0")
            'Make sure that the code length is event for the loop steps.
            If sCode.Length Mod 2 <> 0 Then sCode += "0"
            'Step throug the created number.
            For indx = 0 To sCode.Length - 1 Step 2
                ' The length is now even. For example, a 10-digit and a 9-digit hash give 19
                ' digits, plus a "0" for 20 digits, which is 10 pairs.
                sLoopString = sCode.Substring(indx, 2)
                ' Worked pairs: "65" lies in 65-90 and gives "A"; "99" is above 96 and gives "c",
                ' uppercased to "C"; "60" falls in the 58-64 gap and gives 6+0 = "6"; "59" gives
                ' "14". So one pair yields one or two characters, and the code length varies. In
                ' VB And binds tighter than Or, so the test reads as three separate ranges.
                iAscii = CInt(sLoopString)

                'Check for the three ascii categories.
                If iAscii > 47 And iAscii < 58 Or
                        iAscii > 64 And iAscii < 91 Or
                        iAscii > 96 Then
                    'Alpha character
                    sReturn += ChrW(iAscii).ToString.ToUpper

                Else
                    'Value is not reconized then return the sum of the two characters.

                    sReturn += (CInt(sLoopString.Substring(0, 1)) + CInt(sLoopString.Substring(1, 1))).ToString

                End If

            Next

        Catch ex As Exception
            ' On an exception, the characters built up to that point are what the function
            ' returns.
            CriticalError(ex)

        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Folds text into an Integer: it starts at 23, adds 31 times each character code, then
    ''' multiplies by the length. Only which characters appear and how many matter, not their order.
    ''' Example "ab": 23 + 31*97 + 31*98 = 6068, times 2 = 12136. Empty text gives 0, and Nothing
    ''' throws in the For Each, so the Catch returns 23.
    ''' </summary>
    Private Function HashString(sText As String) As Integer
        Dim iReturn As Integer = 23
        Try
            For Each chKey As Char In sText
                iReturn += 31 * AscW(chKey)

            Next
            ' With VB's default overflow checking, very long text throws in the loop or here, and
            ' the Catch returns the value reached before that step.
            iReturn *= sText.Length

        Catch ex As Exception
            CriticalError(ex)

        End Try

        Return iReturn

    End Function
#End Region

#Region "Constructor for Page"
    ''' <summary>
    ''' Builds the whole page in code, and the order matters. The book list and gstSelectedBook are
    ''' set before LoadControls, which reads the selected book's image and name. ablBackground
    ''' exists before LoadControls adds children to it. Banner visibility is set after LoadControls,
    ''' which creates imgPurchaseNoAd and imgPreferences.
    ''' </summary>
    Public Sub New()
        Try
            'Reveal Status Bar on iOS
            Xamarin.Forms.PlatformConfiguration.iOSSpecific.Page.SetUseSafeArea(Me.On(Of Xamarin.Forms.PlatformConfiguration.iOS)(), True)
            Xamarin.Forms.PlatformConfiguration.iOSSpecific.Page.SetPrefersHomeIndicatorAutoHidden(Me.On(Of Xamarin.Forms.PlatformConfiguration.iOS)(), True)

            'Page layout
            Padding = New Thickness(0, 0, 0, 0)
            BackgroundColor = Color.Black

            'Page ClassId
            ClassId = "SelectScreen"

            'Set up the Timers
            timLoadSpellBook.Interval = 1000
            ' 75 ms per animation step; with steps of 0.3 of the app width, a slide clears the
            ' screen in three or four ticks.
            timAnimateSlide.Interval = 75

            'Build List array
            mlst_psSpellBooks.Add(New stSpellBooks("D&D 3.5th Edition", ImageSource.FromFile("Dnd35logo.png"), ImageSource.FromFile("Dnd35logoHighlight.png"), ImageSource.FromFile("Dnd35Tran.png"), "SpellListDnD3e.db", SpellFormats.eDnd35))
            mlst_psSpellBooks.Add(New stSpellBooks("D&D 5th  Edition", ImageSource.FromFile("Dnd5edLogo.png"), ImageSource.FromFile("Dnd5edLogoHighlight.png"), ImageSource.FromFile("Dnd5edTran.png"), "SpellListDnD5e.db", SpellFormats.eDnd5))
            mlst_psSpellBooks.Add(New stSpellBooks("Pathfinder 1st Edition", ImageSource.FromFile("PathfinderLogo.png"), ImageSource.FromFile("PathfinderLogoHighlight.png"), ImageSource.FromFile("PathfinderTran.png"), "SpellListPathFinder.db", SpellFormats.ePathfinder))
            mlst_psSpellBooks.Add(New stSpellBooks("Rifts - Palladium", ImageSource.FromFile("RiftsLogo.png"), ImageSource.FromFile("RiftsLogoHighlight.png"), ImageSource.FromFile("RiftsLogoTrans.png"), "SpellListRIFTS.db", SpellFormats.eRifts))
            mlst_psSpellBooks.Add(New stSpellBooks("World of Warcraft", ImageSource.FromFile("WowLogo.png"), ImageSource.FromFile("WowLogoHighlight.png"), ImageSource.FromFile("WowTran.png"), "SpellListWoW.db", SpellFormats.eWorldOfWarcraft))
            ' Entry 0 matches miSelectedIndex's starting value, so the first swipe moves to entry
            ' 1 or wraps to the last entry.
            gstSelectedBook = mlst_psSpellBooks(0)

            'Handlers for Tapped
            AddHandler tgrSpellFormat.Tapped, AddressOf imgSpellFormat_Tapped
            ' Several recognizers are shared by more than one view. For example, tgrLegal serves
            ' the privacy, terms and subscription labels, and tgrSpellFormat serves both slots;
            ' the handlers tell senders apart by ClassId.
            AddHandler tgrPurchase.Tapped, AddressOf imgPurchase_Tapped
            AddHandler tgrPreferences.Tapped, AddressOf imgPreferences_Tapped
            AddHandler tgrSpecial.Tapped, AddressOf imgSpecial_Tapped
            AddHandler tgrLegal.Tapped, AddressOf lblShowLegalInfo_Tapped
            AddHandler tgrNextSlide.Tapped, AddressOf imgNextSlide_Tapped
            ' Closing the legal text only hides the ScrollView and the close image. The text stays
            ' as Content until the next legal tap replaces it.
            AddHandler tgrLegalClose.Tapped, Sub()
                                                 scvLegalInfo.IsVisible = False
                                                 imgCloseLegal.IsVisible = False
                                             End Sub
            AddHandler tgrAppleCloseSubscribe.Tapped, Sub() ablResyncAccount.IsVisible = False
            AddHandler tgrAppleSubscribe.Tapped, AddressOf imgSubscribe_Tapped
            AddHandler tgrRestorePurchase.Tapped, AddressOf imgRestorePurchase_Tapped

            'Handlers for Swipe
            AddHandler tgrSwipeImageLeft.Swiped, AddressOf tgrSwipeImage_Swiped
            ' Both swipe recognizers route to one handler, which reads the direction from the
            ' event args.
            AddHandler tgrSwipeImageRight.Swiped, AddressOf tgrSwipeImage_Swiped

            ' Sized to the global app width and screen height; every control is positioned inside
            ' it by its Margin.
            ablBackground = New AbsoluteLayout With {.WidthRequest = giAppWidth, .HeightRequest = giScreenHeight}

            'Set current slide to the left and add new slide to the right.
            msCurrentSlide = "imgLeftSlide"
            ' The left slot starts as the visible one, so the right slot waits off screen for the
            ' first swipe.
            LoadControls()

            'Load tutorial if first run setup.
            If gbFirstRun Then
                ' Added after LoadControls so the helper sits above the page controls in the
                ' layout's z-order; it starts hidden.
                mtutWizzy.AddWizzy(ablBackground)
                mtutWizzy.Margin = ReturnResizedMargin(New Thickness(160, 25, 0, 0))
                mtutWizzy.Text = "Hi, my name is Wizzy. I'm here to help you out."
                mtutWizzy.FontBold = True
                mtutWizzy.IsVisible = False

            End If

            Content = ablBackground

            ' Full-subscription and special-code users see Preferences instead of the upgrade
            ' banner. btnValidate_Clicked and imgRestorePurchase_Tapped make the same swap later
            ' without rebuilding the page.
            If gstPurchasedFormats.bAll Or gstPurchasedFormats.bSpecialUser Then
                imgPurchaseNoAd.IsVisible = False
                imgPreferences.IsVisible = True
            Else
                imgPurchaseNoAd.IsVisible = True
                imgPreferences.IsVisible = False
            End If

        Catch ex As Exception
            CriticalError(ex)

        End Try

    End Sub
#End Region

#Region "Show Legal Info Tapped"
    ''' <summary>
    ''' Shows one of three App texts in the legal ScrollView, chosen by the tapped label's ClassId:
    ''' privacy policy, terms of use, or otherwise subscription info. The sender is cast to Label,
    ''' so only recognizers attached to labels fit this handler.
    ''' </summary>
    Private Sub lblShowLegalInfo_Tapped(s As Object, e As Object)
        Dim lblLegal As Label, sShowLegal As String
        Try
            'The tapped legal label
            lblLegal = s

            'Select the data to show.
            If lblLegal.ClassId = "lblPrivacyPolicy" Then sShowLegal = App.PrivacyPolicy Else sShowLegal = If(lblLegal.ClassId = "lblTermsOfUse", App.TermsOfUse, App.SubscriptionInfo)

            'Load the label for the iOS device one time.
            If Device.RuntimePlatform = Device.iOS Then
                ' On iOS a new ScrollView is built and added on every tap. As the last child, it
                ' draws above every earlier control, including ablCode.
                scvLegalInfo = New ScrollView With {.IsVisible = False,
                                                   .ClassId = "scvLegalInfo",
                                                   .HeightRequest = 355 * gdblResizeHeight,
                                                   .WidthRequest = 400 * gdblResizeWidth,
                                                   .Margin = ReturnResizedMargin(New Thickness(11, 170, 0, 0))}
                ablBackground.Children.Add(scvLegalInfo)

            End If

            ' The content is replaced on each tap, so only the latest chosen text is shown.
            scvLegalInfo.Content = New Label With {.Text = sShowLegal, .BackgroundColor = Color.WhiteSmoke, .TextColor = Color.Black}
            scvLegalInfo.IsVisible = True
            imgCloseLegal.IsVisible = True
            ' Moves the close image to the top so a newly added ScrollView cannot cover it.
            ablBackground.RaiseChild(imgCloseLegal)

        Catch ex As Exception
            CriticalError(ex)

        End Try

    End Sub
#End Region

#Region "Show Apple Special Code"
    ''' <summary>
    ''' Hidden entry to the code panel. Taps on the header image count up, and from MAX_TAPPED
    ''' onward each tap makes ablCode visible again.
    ''' </summary>
    Private Sub imgSpecial_Tapped(s As Object, e As Object)
        Try
            'See if need to change the colors.
            miTotalTapped += 1
            If miTotalTapped >= MAX_TAPPED Then
                'Show the code controls when the label has been tapped enough times.
                ablCode.IsVisible = True

            End If

        Catch ex As Exception
            CriticalError(ex)

        End Try

    End Sub
#End Region

#Region "Apple Subscribe Label Tapped"
    ''' <summary>
    ''' Reached only through the subscribe image in the iOS account panel.
    ''' </summary>
    Private Sub imgSubscribe_Tapped(s As Object, e As Object)
        Try
            'Show the Subscription page for apple devices.
            Application.Current.MainPage = New frmPurchaseApp

        Catch ex As Exception
            CriticalError(ex)

        End Try

    End Sub
#End Region

#Region "Spell Format Selected"
    ''' <summary>
    ''' Handles a book tap on either slot. The first tap sets mbSpellClicked, so repeated taps are
    ''' ignored until loading fails. The visible slot then shows the book's highlight image,
    ''' geSpellFormat records the format, and timLoadSpellBook opens the database one second later.
    ''' </summary>
    Private Sub imgSpellFormat_Tapped(s As Object, e As Object)
        Try
            If mbSpellClicked Then Exit Sub
            mbSpellClicked = True
            ' Only the slot named in msCurrentSlide is on screen, so that slot is the one
            ' highlighted.
            If msCurrentSlide = "imgLeftSlide" Then
                imgLeftSlide.Source = gstSelectedBook.srcHighlightSource
            Else
                imgRightSlide.Source = gstSelectedBook.srcHighlightSource
            End If

            'Save selected type
            geSpellFormat = gstSelectedBook.eSpellFormat

            'Hide the valued customer image.
            imgValuedCustomer.IsVisible = False

            'Start the timer that loads the next page
            timLoadSpellBook.StartTimer()

        Catch ex As Exception
            CriticalError(ex)

        End Try

    End Sub
#End Region

#Region "Preferences Tapped"
    Private Sub imgPreferences_Tapped(s As Object, e As Object)
        Try
            'Load preference page
            Application.Current.MainPage = New frmPreferences

        Catch ex As Exception
            CriticalError(ex)

        End Try

    End Sub
#End Region

#Region "Purchase Tapped"
    ''' <summary>
    ''' Handles a tap on the banner image, which acts differently per platform: on iOS each tap
    ''' shows or hides the account panel, and elsewhere it opens the purchase page.
    ''' </summary>
    Private Sub imgPurchase_Tapped(s As Object, e As Object)
        Try
            ' ablResyncAccount exists only on iOS, so this branch must stay behind the same
            ' platform test that LoadControls uses.
            If Device.RuntimePlatform = Device.iOS Then
                'Zoom into the purchase banner that cannot be activated on the iOS device.
                ablResyncAccount.IsVisible = Not ablResyncAccount.IsVisible

            Else
                'Load preference page
                Application.Current.MainPage = New frmPurchaseApp

            End If

        Catch ex As Exception
            CriticalError(ex)

        End Try

    End Sub
#End Region

#Region "Load Controls"
    ''' <summary>
    ''' Creates every control and adds it to ablBackground or to a sub-panel in a fixed order.
    ''' AbsoluteLayout draws later children on top, so the overlays (ablResyncAccount, scvLegalInfo,
    ''' imgCloseLegal, ablCode) are added after the slides and banners they cover. Positions are
    ''' design-unit margins passed through ReturnResizedMargin, and sizes are design units
    ''' multiplied by gdblResizeWidth or gdblResizeHeight.
    ''' </summary>
    Private Sub LoadControls()
        Try
            imgSelectGame = New Image With {.HeightRequest = 103 * gdblResizeHeight,
                                            .WidthRequest = 316 * gdblResizeWidth, .Aspect = Aspect.Fill,
                                            .Margin = ReturnResizedMargin(New Thickness(42, 0, 0, 0)),
                                            .Source = ImageSource.FromFile("SelectGameType.png")}
            ' The header image carries tgrSpecial, which drives the hidden tap counter for the
            ' code panel.
            imgSelectGame.GestureRecognizers.Add(tgrSpecial)
            ablBackground.Children.Add(imgSelectGame)

            'Add Label swipe note
            lblSwipeMessage = New Label With {.ClassId = "lblSwipeMessage",
                                              .WidthRequest = 400 * gdblResizeWidth,
                                              .Text = "Swipe L/R to view each System",
                                              .HorizontalTextAlignment = TextAlignment.Center,
                                              .TextColor = Color.Silver,
                                              .FontSize = 24 * ((gdblResizeHeight + gdblResizeWidth) / 2),
                                              .FontAttributes = FontAttributes.Bold,
                                              .Margin = ReturnResizedMargin(New Thickness(0, 120, 0, 0))}
            ablBackground.Children.Add(lblSwipeMessage)

            'Add left spell book slide
            imgLeftSlide = New Image With {.ClassId = "imgLeftSlide",
                                           .HeightRequest = 300 * gdblResizeHeight,
                                           .WidthRequest = 300 * gdblResizeWidth,
                                           .Aspect = Aspect.AspectFit,
                                           .Margin = ReturnResizedMargin(New Thickness(50, 150, 0, 0)),
                                           .Source = gstSelectedBook.srcImageSource}
            ' Both slots carry the same tap and swipe recognizers, so whichever slot is visible
            ' reacts the same way.
            imgLeftSlide.GestureRecognizers.Add(tgrSpellFormat)
            imgLeftSlide.GestureRecognizers.Add(tgrSwipeImageLeft)
            imgLeftSlide.GestureRecognizers.Add(tgrSwipeImageRight)
            ablBackground.Children.Add(imgLeftSlide)

            'Add Left Arrow
            imgLeftArrow = New Image With {.ClassId = "imgLeftArrow",
                                           .HeightRequest = 25 * gdblResizeHeight,
                                           .WidthRequest = 25 * gdblResizeHeight,
                                           .Aspect = Aspect.AspectFit,
                                           .Margin = ReturnResizedMargin(New Thickness(0, 287.5, 0, 0)),
                                           .Source = ImageSource.FromFile("ArrowLeftSilver.png")}
            ' Both arrows share tgrNextSlide. imgNextSlide_Tapped tells them apart by ClassId, so
            ' these ClassId strings must stay in step with that handler.
            imgLeftArrow.GestureRecognizers.Add(tgrNextSlide)
            ablBackground.Children.Add(imgLeftArrow)

            'Add Right Arrow
            imgRightArrow = New Image With {.ClassId = "imgRightArrow",
                                            .HeightRequest = 25 * gdblResizeHeight,
                                            .WidthRequest = 25 * gdblResizeHeight,
                                            .Aspect = Aspect.AspectFit,
                                           .Margin = ReturnResizedMargin(New Thickness(375, 287.5, 0, 0)),
                                           .Source = ImageSource.FromFile("ArrowRightSilver.png")}
            imgRightArrow.GestureRecognizers.Add(tgrNextSlide)
            ablBackground.Children.Add(imgRightArrow)

            'Add Spell Book Title
            lblSpellBookTitle = New Label With {.ClassId = "lblSpellBookTitle",
                                                .WidthRequest = 400 * gdblResizeWidth,
                                                .Text = gstSelectedBook.sSpellBookName,
                                                .HorizontalTextAlignment = TextAlignment.Center,
                                                .TextColor = Color.White,
                                                .FontSize = 24 * ((gdblResizeHeight + gdblResizeWidth) / 2),
                                                .FontAttributes = FontAttributes.Bold,
                                                .Margin = ReturnResizedMargin(New Thickness(0, 460, 0, 0))}
            ' The title is set here for the starting book and afterwards only when a slide
            ' animation ends.
            ablBackground.Children.Add(lblSpellBookTitle)

            'Add Right Slide
            imgRightSlide = New Image With {.ClassId = "imgRightSlide",
                                            .HeightRequest = imgLeftSlide.HeightRequest,
                                           .WidthRequest = imgLeftSlide.WidthRequest,
                                           .Aspect = Aspect.AspectFit,
                                           .Margin = ReturnResizedMargin(New Thickness(400, 150, 0, 0))}
            ' This slot starts at left margin 400, past the right edge of the 400-wide design, and
            ' has no Source. SpellBookSwiped sets its image and position before it slides in.
            imgRightSlide.GestureRecognizers.Add(tgrSpellFormat)
            imgRightSlide.GestureRecognizers.Add(tgrSwipeImageLeft)
            imgRightSlide.GestureRecognizers.Add(tgrSwipeImageRight)
            ablBackground.Children.Add(imgRightSlide)

            'Add Preferences
            imgPreferences = New Image With {.IsVisible = False, .HeightRequest = 77 * gdblResizeHeight,
                                             .WidthRequest = 204 * gdblResizeWidth,
                                             .Aspect = Aspect.AspectFit,
                                             .Margin = ReturnResizedMargin(New Thickness(98, 550, 0, 0)),
                                             .Source = ImageSource.FromFile("Preferences.png")}
            imgPreferences.GestureRecognizers.Add(tgrPreferences)
            ablBackground.Children.Add(imgPreferences)

            'Add purchase Apple account des not sync banner
            'Use a diffrent set of image for iOS device
            If Device.RuntimePlatform = Device.iOS Then
                imgPurchaseNoAd = New Image With {.HeightRequest = 89 * gdblResizeHeight,
                                                  .WidthRequest = 274 * gdblResizeWidth,
                                                  .Aspect = Aspect.AspectFit,
                                                  .Margin = ReturnResizedMargin(New Thickness(76, 535, 0, 0)),
                                                  .Source = ImageSource.FromFile("Account.png")}

                'Add AbsoluteLayout Purchase iOs Account Banner
                ablResyncAccount = New AbsoluteLayout With {.BackgroundColor = Color.AliceBlue,
                                                            .WidthRequest = 380 * gdblResizeWidth,
                                                            .HeightRequest = 350 * gdblResizeHeight,
                                                            .IsVisible = False,
                                                            .Margin = ReturnResizedMargin(New Thickness(15, 140, 0, 0))}
                'Add close subscribe tapped
                imgCloseSubscribe = New Image With {.HeightRequest = 25 * gdblResizeHeight,
                                                    .WidthRequest = 25 * gdblResizeWidth,
                                                    .Aspect = Aspect.AspectFit,
                                                    .Margin = ReturnResizedMargin(New Thickness(355, 0, 0, 0)),
                                                    .Source = ImageSource.FromFile("RedX.png")}
                ' The red X only hides the panel; nothing else changes.
                imgCloseSubscribe.GestureRecognizers.Add(tgrAppleCloseSubscribe)
                ablResyncAccount.Children.Add(imgCloseSubscribe)

                'Add subscribe tapped
                imgSubscribe = New Image With {.HeightRequest = 70 * gdblResizeHeight,
                                               .WidthRequest = 320 * gdblResizeWidth,
                                               .Aspect = Aspect.AspectFit,
                                               .Margin = ReturnResizedMargin(New Thickness(30, 90, 0, 0)),
                                               .Source = ImageSource.FromFile("AppleSubscribe.png")}
                imgSubscribe.GestureRecognizers.Add(tgrAppleSubscribe)
                ablResyncAccount.Children.Add(imgSubscribe)

                'Add Restore Purchase
                imgRestorePurchase = New Image With {.HeightRequest = 70 * gdblResizeHeight,
                                               .WidthRequest = 320 * gdblResizeWidth,
                                               .Aspect = Aspect.AspectFit,
                                               .Margin = ReturnResizedMargin(New Thickness(30, 190, 0, 0)),
                                                    .Source = ImageSource.FromFile("AppleRestorePurchase.png")}
                imgRestorePurchase.GestureRecognizers.Add(tgrRestorePurchase)
                ablResyncAccount.Children.Add(imgRestorePurchase)

                'Add subscribe link
                lblSubscriptionInfo = New Label With {.ClassId = "lblSubscriptionInfo",
                                                      .IsVisible = gstPurchasedFormats.bAll,
                                                      .WidthRequest = 220 * gdblResizeWidth,
                                                      .HeightRequest = 35 * gdblResizeHeight,
                                                      .FontAttributes = FontAttributes.Bold,
                                                      .TextDecorations = TextDecorations.Underline,
                                                      .Margin = ReturnResizedMargin(New Thickness(113, 520, 0, 0)),
                                                      .TextColor = Color.Silver,
                                                      .Text = "Subscription Policy"}
                ' lblSubscriptionInfo is visible only to full-subscription users. It shares
                ' tgrLegal, which shows the subscription text for its ClassId.
                ablBackground.Children.Add(lblSubscriptionInfo)
                lblSubscriptionInfo.GestureRecognizers.Add(tgrLegal)
                ' The panel is added after the banner-area controls so it covers them when shown.
                ablBackground.Children.Add(ablResyncAccount)

            Else
                'load main purchase banner
                imgPurchaseNoAd = New Image With {.HeightRequest = 89 * gdblResizeHeight,
                                                  .WidthRequest = 274 * gdblResizeWidth,
                                                  .Aspect = Aspect.AspectFit,
                                                  .Margin = ReturnResizedMargin(New Thickness(76, 535, 0, 0)),
                                                  .Source = ImageSource.FromFile("UpgradeButtonSmall.png")}

            End If

            ' Added after both branches, so the same tgrPurchase is attached on every platform.
            ablBackground.Children.Add(imgPurchaseNoAd)
            imgPurchaseNoAd.GestureRecognizers.Add(tgrPurchase)

            'Create Valued Customer
            imgValuedCustomer = New Image With {.IsVisible = False, .HeightRequest = 70 * gdblResizeHeight,
                                                .WidthRequest = 70 * gdblResizeWidth,
                                                .Aspect = Aspect.AspectFit,
                                                .Margin = ReturnResizedMargin(New Thickness(166, 490, 0, 0)),
                                                .Source = ImageSource.FromFile("ValuedCustomer.png")}
            ablBackground.Children.Add(imgValuedCustomer)

            'Show the valued customer image for founders and special users
            If gstPurchasedFormats.bFounderOwner Or gstPurchasedFormats.bSpecialUser Then imgValuedCustomer.IsVisible = True

            'Create Privacy Policy
            lblPrivacyPolicy = New Label With {.ClassId = "lblPrivacyPolicy",
                                               .WidthRequest = 120 * gdblResizeWidth,
                                               .HeightRequest = 35 * gdblResizeHeight,
                                               .Margin = ReturnResizedMargin(New Thickness(5, 625, 0, 0)),
                                               .FontAttributes = FontAttributes.Bold,
                                               .TextDecorations = TextDecorations.Underline,
                                               .TextColor = Color.Silver,
                                               .Text = "Privacy Policy"}
            ablBackground.Children.Add(lblPrivacyPolicy)
            lblPrivacyPolicy.GestureRecognizers.Add(tgrLegal)

            'Create Terms of Use
            lblTermsOfUse = New Label With {.ClassId = "lblTermsOfUse",
                                            .WidthRequest = 120 * gdblResizeWidth,
                                            .HeightRequest = 35 * gdblResizeHeight,
                                            .Margin = ReturnResizedMargin(New Thickness(300, 625, 0, 0)),
                                            .FontAttributes = FontAttributes.Bold,
                                            .TextDecorations = TextDecorations.Underline,
                                            .TextColor = Color.Silver,
                                            .Text = "Terms Of Use"}
            ablBackground.Children.Add(lblTermsOfUse)
            lblTermsOfUse.GestureRecognizers.Add(tgrLegal)

            'Create Legal ScrollView
            scvLegalInfo = New ScrollView With {.IsVisible = False,
                                               .ClassId = "scvLegalInfo",
                                               .HeightRequest = 355 * gdblResizeHeight,
                                               .WidthRequest = 400 * gdblResizeWidth,
                                               .Margin = ReturnResizedMargin(New Thickness(11, 170, 0, 0))}
            ' The legal ScrollView used on non-iOS platforms; on iOS, lblShowLegalInfo_Tapped
            ' swaps in a new one on each tap.
            ablBackground.Children.Add(scvLegalInfo)

            'Close Image of Legal Info
            imgCloseLegal = New Image With {.IsVisible = False, .HeightRequest = 40 * gdblResizeHeight,
                                             .WidthRequest = 40 * gdblResizeWidth,
                                             .Aspect = Aspect.AspectFit,
                                             .Margin = ReturnResizedMargin(New Thickness(360, 170, 0, 0)),
                                             .Source = ImageSource.FromFile("RedX.png")}
            ' Added after the ScrollView so the close image starts above it.
            ablBackground.Children.Add(imgCloseLegal)
            imgCloseLegal.GestureRecognizers.Add(tgrLegalClose)

            'Add AbsoluteLayout for Validating Code
            ablCode = New AbsoluteLayout With {
                    .BackgroundColor = Color.White,
                    .WidthRequest = 380 * gdblResizeWidth,
                    .HeightRequest = 156 * gdblResizeHeight,
                    .IsVisible = False,
                    .Margin = ReturnResizedMargin(New Thickness(10, 220, 0, 0))}

            'Build Email Notation
            lblEmail = New Label With {
                .WidthRequest = 55 * gdblResizeWidth,
                .HeightRequest = 35 * gdblResizeHeight,
                .Margin = ReturnResizedMargin(New Thickness(5, 10, 0, 0)),
                .FontAttributes = FontAttributes.Bold,
                .TextColor = Color.Black,
                .Text = "Email"}
            ablCode.Children.Add(lblEmail)

            'Build Email Input
            txtEmail = New clsBorderlessEntry With {
                    .WidthRequest = 270 * gdblResizeWidth,
                    .HeightRequest = 35 * gdblResizeHeight,
                    .Margin = ReturnResizedMargin(New Thickness(60, 5, 0, 0)),
                    .TextColor = Color.Black}
            ablCode.Children.Add(txtEmail)

            'Build Validation Notation
            lblCode = New Label With {
                .WidthRequest = 55 * gdblResizeWidth,
                .HeightRequest = 35 * gdblResizeHeight,
                .Margin = ReturnResizedMargin(New Thickness(5, 50, 0, 0)),
                .FontAttributes = FontAttributes.Bold,
                .TextColor = Color.Black,
                .Text = "Code"}
            ablCode.Children.Add(lblCode)

            'Build Validation Input
            txtCode = New clsBorderlessEntry With {
                    .WidthRequest = 270 * gdblResizeWidth,
                    .HeightRequest = 35 * gdblResizeHeight,
                    .Margin = ReturnResizedMargin(New Thickness(60, 45, 0, 0)),
                    .TextColor = Color.Black}
            ablCode.Children.Add(txtCode)

            'Add request code button
            btnRequestCode = New Button With {
                    .WidthRequest = 145 * gdblResizeWidth,
                    .HeightRequest = 40 * gdblResizeHeight,
                    .Margin = ReturnResizedMargin(New Thickness(10, 105, 0, 0)),
                    .FontAttributes = FontAttributes.Bold,
                    .FontSize = 10 * gdblResizeHeight,
                    .TextColor = Color.Black,
                    .BackgroundColor = Color.Gray,
                    .Text = "Request Code"}
            ablCode.Children.Add(btnRequestCode)

            'Add validate button
            btnValidate = New Button With {
                    .WidthRequest = 90 * gdblResizeWidth,
                    .HeightRequest = 40 * gdblResizeHeight,
                    .Margin = ReturnResizedMargin(New Thickness(165, 105, 0, 0)),
                    .FontAttributes = FontAttributes.Bold,
                    .FontSize = 10 * gdblResizeHeight,
                    .TextColor = Color.Black,
                    .BackgroundColor = Color.Gray,
                    .Text = "Validate"}
            ablCode.Children.Add(btnValidate)

            'Add close button
            btnClose = New Button With {
                    .WidthRequest = 90 * gdblResizeWidth,
                    .HeightRequest = 40 * gdblResizeHeight,
                    .Margin = ReturnResizedMargin(New Thickness(280, 105, 0, 0)),
                    .FontAttributes = FontAttributes.Bold,
                    .FontSize = 10 * gdblResizeHeight,
                    .TextColor = Color.Black,
                    .BackgroundColor = Color.Gray,
                    .Text = "Close"}
            ablCode.Children.Add(btnClose)

            ' Added last, so the code panel draws above all other controls when shown.
            ablBackground.Children.Add(ablCode)

        Catch ex As Exception
            CriticalError(ex)

        End Try

    End Sub
#End Region

#Region "Validate New User Code"
    ''' <summary>
    ''' Hides the code panel. The tap counter is not reset, so one more header tap shows the panel
    ''' again.
    ''' </summary>
    Private Sub btnClose_Clicked(sender As Object, e As EventArgs) Handles btnClose.Clicked
        Try
            ablCode.IsVisible = False

        Catch ex As Exception
            CriticalError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Sends a code request by mail containing this device's identifier. It first checks that the
    ''' email field is filled in and that IsValidEmail returns an empty string. The email is trimmed
    ''' and lower-cased before use, matching the lower-casing in btnValidate_Clicked.
    ''' </summary>
    Private Async Sub btnRequestCode_Clicked(sender As Object, e As EventArgs) Handles btnRequestCode.Clicked
        Try
            'Verify Email is not null.
            If txtEmail.Text Is Nothing Then
                Await DisplayAlert(String.Empty, "Email address is reqiured!", "Ok")
                Exit Sub

            End If

            'Trim the email and check for null
            txtEmail.Text = txtEmail.Text.Trim
            If txtEmail.Text.Length = 0 Then
                Await DisplayAlert(String.Empty, "Email address is reqiured!", "Ok")
                Exit Sub

            End If

            'Verify it is a valid email.
            Dim sError As String = IsValidEmail(txtEmail.Text)
            If sError.Length > 0 Then
                Await DisplayAlert(String.Empty, sError, "Ok")
                Exit Sub

            End If

            'Load the user mobile platform id and send it to me.
            Dim sPhoneID As String = DependencyService.Get(Of DeviceInfo.clsIDevice)().GetIdentifier()
            ' btnValidate_Clicked calls GetIdentifier again and derives the expected code from
            ' that value, so both calls must return the same identifier.
            SendMail("codes@mailhost.example", txtEmail.Text.ToLower, "Request TGG Code", "ID: " & sPhoneID)
            Await DisplayAlert(String.Empty, "A request has been sent, you will receive an email with 1-2 business days.", "Ok")
            ablCode.IsVisible = False

        Catch ex As Exception
            CriticalError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Recomputes the code from this device's identifier and the lower-cased email, then compares
    ''' it with the typed code in uppercase. On a match the unlock is stored under "SpecialUser"
    ''' through RegistryValue, the global flag is set, and the banners swap as the constructor does
    ''' for special users.
    ''' </summary>
    Private Async Sub btnValidate_Clicked(sender As Object, e As EventArgs) Handles btnValidate.Clicked
        Try
            Dim sPhoneID As String = DependencyService.Get(Of DeviceInfo.clsIDevice)().GetIdentifier()
            ' Example: if GenerateCode returns "A7C6", typing "a7c6" matches after ToUpper. The
            ' email must be the one the code was made from, though letter case does not matter.
            If GenerateCode(sPhoneID, txtEmail.Text.ToLower) = txtCode.Text.ToUpper Then
                'Save entry for future access and show unlocked banner
                RegistryValue("SpecialUser") = True
                ' The global flag is what the constructor and the other handlers on this page
                ' read, so it must be set alongside the stored value.
                gstPurchasedFormats.bSpecialUser = True
                imgPurchaseNoAd.IsVisible = False
                imgPreferences.IsVisible = True

                'Show the valued customer banner
                imgValuedCustomer.IsVisible = True

                'Show message code was validated and hide subscription banner
                Await DisplayAlert(String.Empty, "Code was validated.", "Ok")
                ablCode.IsVisible = False
            Else
                Await DisplayAlert("The Grand Grimoire", "Code is not valid!", "Ok")

            End If

        Catch ex As Exception
            CriticalError(ex)

        End Try

    End Sub
#End Region

#Region "Swipe"
    ''' <summary>
    ''' Handles an arrow tap: the left arrow maps to a right swipe (previous book) and the right
    ''' arrow to a left swipe (next book). While an animation runs, mbNextSlideClicked is True, so
    ''' one arrow tap is dropped and the flag cleared. A further tap is then passed on even before
    ''' the animation ends.
    ''' </summary>
    Private Sub imgNextSlide_Tapped(sender As Object, e As EventArgs)
        Dim eDirection As SwipeDirection
        Try
            'Slide shows new image is larger and clicking twice the 2nd slide shows 3rd image
            If mbNextSlideClicked Then
                mbNextSlideClicked = False
                Exit Sub
            End If

            'Create new swipe direction based on which button was tapped.
            Dim imgArrow As Image = sender
            ' The ClassId set in LoadControls picks the direction; any arrow other than
            ' "imgLeftArrow" counts as the right arrow.
            eDirection = If(imgArrow.ClassId = "imgLeftArrow", SwipeDirection.Right, SwipeDirection.Left)

            'Slide to next image by simulating swiping.
            SpellBookSwiped(eDirection)

        Catch ex As Exception
            CriticalError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Swipes go straight to SpellBookSwiped, without the mbNextSlideClicked check used for arrows.
    ''' </summary>
    Private Sub tgrSwipeImage_Swiped(sender As Object, e As SwipedEventArgs)
        Try
            SpellBookSwiped(e.Direction)

        Catch ex As Exception
            CriticalError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Starts a slide to the next or previous book. It moves the off-screen slot to the side the
    ''' new book enters from, and steps miSelectedIndex with wrap-around. It then updates
    ''' gstSelectedBook, puts the new cover on the off-screen slot and starts timAnimateSlide.
    ''' </summary>
    Private Sub SpellBookSwiped(eDirection As SwipeDirection)
        Dim dblSlideDirection As Double
        Try
            'Push the slide direction into penumbers space.
            meSwipeDirection = eDirection

            'Show the new slide image and start the timer from showing it.
            If eDirection = SwipeDirection.Left Then
                'Set direction info
                imgLeftArrow.Source = ImageSource.FromFile("ArrowLeftBlue.png")
                ' Left swipe: both slots will move left by 0.3 of the app width per tick, and the
                ' next book enters from margin 400 on the right.
                dblSlideDirection = -0.3
                miSelectedIndex += 1
                If msCurrentSlide = "imgLeftSlide" Then
                    'Set margin for dynamic resizing
                    imgRightSlide.Margin = ReturnResizedMargin(New Thickness(400, 150, 0, 0))
                Else
                    'Set margin for dynamic resizing
                    imgLeftSlide.Margin = ReturnResizedMargin(New Thickness(400, 150, 0, 0))
                End If
            ElseIf eDirection = SwipeDirection.Right Then
                'Set direction info
                imgRightArrow.Source = ImageSource.FromFile("ArrowRightBlue.png")
                ' Right swipe: the incoming slot is placed its own width to the left of the screen
                ' and moves right, and the book index steps back.
                dblSlideDirection = 0.3
                miSelectedIndex -= 1
                'Set margin for dynamic resizing
                If msCurrentSlide = "imgLeftSlide" Then
                    imgRightSlide.Margin = ReturnResizedMargin(New Thickness(imgRightSlide.WidthRequest * -1, 150, 0, 0))
                Else
                    imgLeftSlide.Margin = ReturnResizedMargin(New Thickness(imgLeftSlide.WidthRequest * -1, 150, 0, 0))
                End If
            End If

            'Start Sliding
            mdblDirectionSlide = giAppWidth * dblSlideDirection

            'If the spell book index is out of range then reset.
            If miSelectedIndex > mlst_psSpellBooks.Count - 1 Then
                ' With five books, index 5 after a left swipe from the last book becomes 0, and -1
                ' after a right swipe from the first book becomes 4.
                miSelectedIndex = 0
            ElseIf miSelectedIndex < 0 Then
                miSelectedIndex = mlst_psSpellBooks.Count - 1
            End If
            ' gstSelectedBook changes now, before the animation ends, so a book tap during the
            ' slide opens the incoming book.
            gstSelectedBook = mlst_psSpellBooks(miSelectedIndex)

            'Change out which slide is showing and slide it to the left or right.
            If msCurrentSlide = "imgLeftSlide" Then
                ' The slot not named in msCurrentSlide is the incoming one, so it receives the new
                ' cover.
                imgRightSlide.Source = gstSelectedBook.srcImageSource
            Else
                imgLeftSlide.Source = gstSelectedBook.srcImageSource
            End If
            'Start animation; the next tap on an arrow while it runs is ignored
            mbNextSlideClicked = True
            ' Example with giAppWidth 400, a 300-wide slot and a left swipe: each tick moves -120.
            ' The outgoing slot goes 50, -70, -190, -310 and stops once -310 + 300 < 0, while the
            ' incoming slot goes 400, 280, 160, 40.
            timAnimateSlide.StartTimer()

        Catch ex As Exception
            CriticalError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' One animation step: both slots shift by mdblDirectionSlide. The run ends when the outgoing
    ''' slot has fully left the screen: on the left once its right edge drops below 0, on the right
    ''' once its left edge passes giAppWidth. Then the title and arrow colours reset, msCurrentSlide
    ''' switches to the other slot, and that slot is centred at (giAppWidth - width) / 2, e.g. (400
    ''' - 300) / 2 = 50.
    ''' </summary>
    Private Sub timAnimateSlide_Tick(sender As Object, e As Object) Handles timAnimateSlide.Tick
        Dim imgCurrent As Image, bStopTimer As Boolean = False
        Try
            ' imgCurrent is the outgoing slot, the one that was on screen when the swipe began.
            If msCurrentSlide = "imgLeftSlide" Then imgCurrent = imgLeftSlide Else imgCurrent = imgRightSlide

            'Keep marging for both images sliding together.
            imgLeftSlide.Margin = New Thickness(imgLeftSlide.Margin.Left + mdblDirectionSlide, imgLeftSlide.Margin.Top, 0, 0)
            ' Moving both slots by the same step keeps the gap between them fixed as they travel.
            imgRightSlide.Margin = New Thickness(imgRightSlide.Margin.Left + mdblDirectionSlide, imgRightSlide.Margin.Top, 0, 0)

            'Determmine slide direction and left or right boundries.
            If meSwipeDirection = SwipeDirection.Left Then
                If imgCurrent.Margin.Left + imgCurrent.WidthRequest < 0 Then bStopTimer = True
            Else
                If imgCurrent.Margin.Left > giAppWidth Then bStopTimer = True
            End If

            'Change slide to new back grounds
            If bStopTimer Then
                ' Stopping the timer first keeps a later tick from running this block again.
                timAnimateSlide.StopTimer()
                ' Clearing the flag lets arrow taps through again.
                mbNextSlideClicked = False
                lblSpellBookTitle.Text = gstSelectedBook.sSpellBookName
                'Reset the actions arrows silver.
                imgLeftArrow.Source = ImageSource.FromFile("ArrowLeftSilver.png")
                imgRightArrow.Source = ImageSource.FromFile("ArrowRightSilver.png")

                'Position the current slideshow image.
                If msCurrentSlide = "imgLeftSlide" Then
                    msCurrentSlide = "imgRightSlide"
                    ' The incoming slot is snapped to the centre because the fixed steps rarely
                    ' land there exactly (40 instead of 50 in the example above).
                    imgRightSlide.Margin = New Thickness((giAppWidth - imgRightSlide.WidthRequest) / 2, imgRightSlide.Margin.Top, 0, 0)
                Else
                    imgLeftSlide.Margin = New Thickness((giAppWidth - imgLeftSlide.WidthRequest) / 2, imgRightSlide.Margin.Top, 0, 0)
                    msCurrentSlide = "imgLeftSlide"
                End If

            End If

        Catch ex As Exception
            CriticalError(ex)

        End Try

    End Sub
#End Region

#Region "Code no Apple Account Validation"
    ''' <summary>
    ''' Only the iOS restore image is wired to this handler. It awaits LoadInAppPurchase and then
    ''' reads gstPurchasedFormats.bAll. When that flag is set, the account panel closes and the
    ''' banners swap to Preferences; otherwise the user is told to subscribe.
    ''' </summary>
    Private Async Sub imgRestorePurchase_Tapped(s As Object, e As Object)
        Try
            'Reactivate the InApp Services
            Await LoadInAppPurchase()
            'Verify subscription
            If gstPurchasedFormats.bAll Then
                'Remove subscribe message and show purchase banner correctly.
                ablResyncAccount.IsVisible = False
                imgPurchaseNoAd.IsVisible = False
                imgPreferences.IsVisible = True
                Await DisplayAlert("The Grand Girmoire", "Your subscription has been verified and the application is now unlocked.", "Ok")

            Else
                Await DisplayAlert("The Grand Girmoire", "You do not have an active subscription. Please select subscribe.", "Ok")

            End If

        Catch ex As Exception
            CriticalError(ex)

        End Try

    End Sub
#End Region

End Class
