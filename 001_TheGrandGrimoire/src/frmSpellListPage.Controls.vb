' Builds the spell-list page entirely in code, creating every image, picker, entry, label, list
' and scroll view and placing it inside the shared ablBackground layout. Sizes are design values
' multiplied by the global resize factors, and positions are design Thicknesses handed to
' ReturnResizedMargin, except where a margin is worked out directly from the screen size. The
' controls fall into groups: the page chrome, a hidden search-progress overlay, a hidden sort
' panel, the search box, the favorites panel, the custom-spells panel and an input dialog. Most
' groups start hidden. Tap recognizers declared elsewhere on the class are attached here, so taps
' reach handlers through those shared fields. The final RaiseChild calls depend on every panel
' having been added first.
Imports Xamarin.Essentials
Imports Xamarin.Forms
Imports Xamarin.Forms.Xaml

Imports TheGrandGrimoire.ListViewEx

Partial Public Class frmSpellListPage
    Inherits ContentPage

    ''' <summary>
    ''' Assigns each new control to a page field as it is created, so the rest of the class can
    ''' show, hide and fill them later. Children added later draw on top of those added earlier, so
    ''' the order of Add calls sets the stacking order.
    ''' </summary>
    Private Sub LoadControls()

        Try

            ' The first value is replaced on the next statement, so only the second form reaches
            ' the labels below.
            Dim sMyFont As String = "Lucida Calligraphy"

            ' The "file.ttf#Family" form is the Xamarin.Forms way to name a font bundled as a
            ' file; every label that sets FontFamily below uses this value.
            sMyFont = "LCALLIG.TTF#Lucida Calligraphy"

            Dim FileImageSource As ImageSource

            Dim srcBackground As String = "Background.jpg"

            ' A stored background is used only when a key is set, all formats are purchased and
            ' the key is not the custom one; otherwise the default Background.jpg stays.
            If giBackgroundKey > 0 And gstPurchasedFormats.bAll And giBackgroundKey <> CUST_BACKGROUND_KEY Then

                ' Keys are 1-based while gsBackgroundsIndex is 0-based, so key 3 reads
                ' gsBackgroundsIndex(2) and gives "OptBackground" + that entry + ".jpg".
                srcBackground = "OptBackground" + gsBackgroundsIndex(giBackgroundKey - 1) + ".jpg"

            End If

            FileImageSource = ImageSource.FromFile(srcBackground)

            ' Added first, so it sits at the bottom of the stack. Aspect.Fill stretches it over
            ' the full giScreenHeight by giAppWidth area, ignoring the picture's own ratio.
            imgPageBackground = New Image With {.ClassId = "imgPageBackground", .HeightRequest = giScreenHeight, .WidthRequest = giAppWidth, .Aspect = Aspect.Fill, .Source = FileImageSource}
            ablBackground.Children.Add(imgPageBackground)

            ' The logo picture comes from the currently selected book. At gdblResizeHeight 1.5 the
            ' 260 design height becomes 390.
            imgSpellLogo = New Image With {.ClassId = "imgSpellLogo", .HeightRequest = 260 * gdblResizeHeight, .WidthRequest = 260 * gdblResizeWidth, .Aspect = Aspect.AspectFit, .Margin = ReturnResizedMargin(New Thickness(70, 340, 0, 0)), .Source = gstSelectedBook.srcTransSource}
            ablBackground.Children.Add(imgSpellLogo)

            imgMainMenu = New Image With {.ClassId = "imgMainMenu", .HeightRequest = 54 * gdblResizeHeight, .WidthRequest = 55 * gdblResizeWidth, .Aspect = Aspect.AspectFit, .Margin = ReturnResizedMargin(New Thickness(4, 545, 0, 0)), .Source = ImageSource.FromFile("MainScreenButton.png")}
            ' The main-menu and help buttons share the bottom row (top 545) at opposite edges.
            ' They are raised again at the end so that later panels do not cover them.
            imgMainMenu.GestureRecognizers.Add(tgrMainMenu)
            ablBackground.Children.Add(imgMainMenu)

            imgHelp = New Image With {.ClassId = "imgHelp", .HeightRequest = 54 * gdblResizeHeight, .WidthRequest = 55 * gdblResizeWidth, .Aspect = Aspect.AspectFit, .Margin = ReturnResizedMargin(New Thickness(331, 545, 0, 0)), .Source = ImageSource.FromFile("HelpButton.png")}
            imgHelp.GestureRecognizers.Add(tgrHelp)
            ablBackground.Children.Add(imgHelp)

            ' Width is scaled by gdblResizeHeight as well as height, so both arrows stay square
            ' whatever the width factor. The previous arrow starts hidden while the next arrow
            ' starts shown.
            imgTopBoxPrev = New Image With {.ClassId = "imgTopBoxPrev", .IsVisible = False, .HeightRequest = 35 * gdblResizeHeight, .WidthRequest = 35 * gdblResizeHeight, .Aspect = Aspect.AspectFit, .Margin = ReturnResizedMargin(New Thickness(0, 62.5, 0, 0)), .Source = ImageSource.FromFile("ArrowLeftBlue.png")}
            imgTopBoxPrev.GestureRecognizers.Add(tgrTopBoxPrev)
            ablBackground.Children.Add(imgTopBoxPrev)

            imgTopBoxNext = New Image With {.ClassId = "imgTopBoxNext", .HeightRequest = 35 * gdblResizeHeight, .WidthRequest = 35 * gdblResizeHeight, .Aspect = Aspect.AspectFit, .Margin = ReturnResizedMargin(New Thickness(365, 62.5, 0, 0)), .Source = ImageSource.FromFile("ArrowRightBlue.png")}
            imgTopBoxNext.GestureRecognizers.Add(tgrTopBoxNext)
            ablBackground.Children.Add(imgTopBoxNext)

            ' The ad height and top use the original resize factor and screen height rather than
            ' the current ones. At height 800 and factor 1.0 this gives a 50-high strip whose top
            ' is at 750.
            miAdHeight = 50 * mdblOriginalResize
            miAdTop = miOriginalScreenHeight - miAdHeight

            ' Called after miAdHeight and miAdTop are set, so both values are in place when the
            ' banner is shown.
            ShowBanner()

            ' Inside a With initializer, .HeightRequest reads the value assigned earlier in the
            ' same list, so that assignment must come first. The overlay is a tenth of the screen
            ' height and is centred vertically: for height 800 it is 80 high with a top margin of
            ' (800 - 80) / 2 = 360.
            ablSpellSearchIOs = New AbsoluteLayout With {.IsVisible = False, .ClassId = "ablSpellSearchIOs", .HeightRequest = giScreenHeight * 0.1, .WidthRequest = giScreenWidth, .Margin = New Thickness(0, (giScreenHeight - .HeightRequest) / 2, 0, 0)}
            ablBackground.Children.Add(ablSpellSearchIOs)

            ' The progress label fills the whole overlay; the cancel button is stacked over it.
            lblSpellSearchProgress = New Label With {.BackgroundColor = Color.White, .TextColor = Color.Black, .ClassId = "lblSpellSearch", .HeightRequest = ablSpellSearchIOs.HeightRequest, .WidthRequest = ablSpellSearchIOs.WidthRequest, .FontSize = 20 * gdblResizeHeight, .FontAttributes = FontAttributes.Bold, .HorizontalTextAlignment = TextAlignment.Center, .Margin = New Thickness(0, 0, 0, 0)}
            ablSpellSearchIOs.Children.Add(lblSpellSearchProgress)

            ' The button is a quarter of the overlay's width and half its height. Its left margin
            ' is screen width minus its own width, and its top margin is half the overlay height,
            ' so it sits in the bottom-right corner. For a 400-wide screen it is 100 wide with a
            ' left margin of 300.
            btnCancelSpellSearch = New Button With {.Text = "Cancel", .BackgroundColor = Color.Gray, .TextColor = Color.Black, .ClassId = "lblSpellSearchProgress", .HeightRequest = ablSpellSearchIOs.HeightRequest / 2, .WidthRequest = ablSpellSearchIOs.WidthRequest * 0.25, .FontSize = 20 * gdblResizeHeight, .FontAttributes = FontAttributes.Bold, .Margin = New Thickness(giScreenWidth - (ablSpellSearchIOs.WidthRequest * 0.25), (ablSpellSearchIOs.HeightRequest / 2), 0, 0)}
            ablSpellSearchIOs.Children.Add(btnCancelSpellSearch)
            ' Keeps the button above the full-size label so the label cannot hide it.
            ablSpellSearchIOs.RaiseChild(btnCancelSpellSearch)

            ' A hidden panel with four sort choices. Each choice pairs a scroll graphic with a
            ' label, and both carry the same tgrSortBy recognizer, so a tap on either part goes to
            ' one handler. Only the ClassIds tell the eight views apart.
            ablSort = New AbsoluteLayout With {.ClassId = "ablSort", .HeightRequest = 271 * gdblResizeHeight, .WidthRequest = 339 * gdblResizeWidth, .IsVisible = False, .Margin = ReturnResizedMargin(New Thickness(27, 235, 0, 0))}

            imgSortClass = New Image With {.ClassId = "imgSortClass", .HeightRequest = 54 * gdblResizeHeight, .WidthRequest = 184 * gdblResizeWidth, .Aspect = Aspect.Fill, .Margin = ReturnResizedMargin(New Thickness(81, 0, 0, 0)), .Source = ImageSource.FromFile("ScrollButton.png")}
            imgSortClass.GestureRecognizers.Add(tgrSortBy)
            ablSort.Children.Add(imgSortClass)
            ' Each label spans the full panel width with centred text and sits about 14 design
            ' units below the top of its image, so the text falls on the scroll graphic. The
            ' images' tops are 0, 67, 137 and 208.
            lblSortByClass = New Label With {.ClassId = "lblSortByClass", .FontSize = 20 * gdblResizeHeight, .FontFamily = sMyFont, .Text = "Class", .HorizontalTextAlignment = TextAlignment.Center, .HeightRequest = 58 * gdblResizeHeight, .WidthRequest = ablSort.WidthRequest, .Margin = ReturnResizedMargin(New Thickness(0, 14, 0, 0))}
            lblSortByClass.GestureRecognizers.Add(tgrSortBy)
            ablSort.Children.Add(lblSortByClass)

            imgSortLevel = New Image With {.ClassId = "imgSortLevel", .HeightRequest = 54 * gdblResizeHeight, .WidthRequest = 184 * gdblResizeWidth, .Aspect = Aspect.Fill, .Margin = ReturnResizedMargin(New Thickness(81, 67, 0, 0)), .Source = ImageSource.FromFile("ScrollButton.png")}
            imgSortLevel.GestureRecognizers.Add(tgrSortBy)
            ablSort.Children.Add(imgSortLevel)
            lblSortByLevel = New Label With {.ClassId = "lblSortByLevel", .FontSize = 20 * gdblResizeHeight, .FontFamily = sMyFont, .Text = "Level", .HorizontalTextAlignment = TextAlignment.Center, .HeightRequest = 58 * gdblResizeHeight, .WidthRequest = ablSort.WidthRequest, .Margin = ReturnResizedMargin(New Thickness(0, 82, 0, 0))}
            lblSortByLevel.GestureRecognizers.Add(tgrSortBy)
            ablSort.Children.Add(lblSortByLevel)

            imgSortName = New Image With {.ClassId = "imgSortName", .HeightRequest = 54 * gdblResizeHeight, .WidthRequest = 184 * gdblResizeWidth, .Aspect = Aspect.Fill, .Margin = ReturnResizedMargin(New Thickness(81, 137, 0, 0)), .Source = ImageSource.FromFile("ScrollButton.png")}
            imgSortName.GestureRecognizers.Add(tgrSortBy)
            ablSort.Children.Add(imgSortName)
            lblSortByName = New Label With {.ClassId = "lblSortByName", .FontSize = 20 * gdblResizeHeight, .FontFamily = sMyFont, .Text = "Spell Name", .HorizontalTextAlignment = TextAlignment.Center, .HeightRequest = 58 * gdblResizeHeight, .WidthRequest = ablSort.WidthRequest, .Margin = ReturnResizedMargin(New Thickness(0, 151, 0, 0))}
            lblSortByName.GestureRecognizers.Add(tgrSortBy)
            ablSort.Children.Add(lblSortByName)

            imgSortSchool = New Image With {.ClassId = "imgSortSchool", .HeightRequest = 54 * gdblResizeHeight, .WidthRequest = 184 * gdblResizeWidth, .Aspect = Aspect.Fill, .Margin = ReturnResizedMargin(New Thickness(81, 208, 0, 0)), .Source = ImageSource.FromFile("ScrollButton.png")}
            imgSortSchool.GestureRecognizers.Add(tgrSortBy)
            ablSort.Children.Add(imgSortSchool)
            lblSortBySchool = New Label With {.ClassId = "lblSortBySchool", .FontSize = 20 * gdblResizeHeight, .FontFamily = sMyFont, .Text = "School", .HorizontalTextAlignment = TextAlignment.Center, .HeightRequest = 58 * gdblResizeHeight, .WidthRequest = ablSort.WidthRequest, .Margin = ReturnResizedMargin(New Thickness(0, 221, 0, 0))}
            lblSortBySchool.GestureRecognizers.Add(tgrSortBy)
            ablSort.Children.Add(lblSortBySchool)
            ' The panel is added to the page only after all four pairs are inside it.
            ablBackground.Children.Add(ablSort)

            ' A quarter of the scaled 660 design height; at gdblResizeHeight 1.0 this is 165.
            miCustomSpellStep = 660 * gdblResizeHeight * 0.25

            ' Unlike the favorites and custom-spells panels, the search box is not hidden, so it
            ' is the group shown when the page first loads.
            ablSearchBox = New AbsoluteLayout With {.ClassId = "ablSearchBox", .WidthRequest = giAppWidth, .HeightRequest = 600 * gdblResizeHeight, .Margin = New Thickness(0, 0, 0, 0)}

            ' Each picker sits on a Border.png frame drawn first, then placed slightly inset and
            ' narrower so the frame shows around it. Here the level frame starts at 3 and is 75
            ' wide, while the picker starts at 10 and is 65 wide.
            imgSpellLevelBracket = New Image With {.ClassId = "imgSpellLevelBracket", .HeightRequest = 50 * gdblResizeHeight, .WidthRequest = 75 * gdblResizeWidth, .Aspect = Aspect.Fill, .Margin = ReturnResizedMargin(New Thickness(3, 10, 0, 0)), .Source = ImageSource.FromFile("Border.png")}
            ablSearchBox.Children.Add(imgSpellLevelBracket)
            pkrSpellLevel = New clsBorderlessPicker With {.TextColor = mclCustomColor, .ClassId = "pkrSpellLevel", .HeightRequest = 50 * gdblResizeHeight, .WidthRequest = 65 * gdblResizeWidth, .Margin = ReturnResizedMargin(New Thickness(10, 10, 0, 0))}
            ablSearchBox.Children.Add(pkrSpellLevel)

            imgClassBracket = New Image With {.ClassId = "imgClassBracket", .HeightRequest = 50 * gdblResizeHeight, .WidthRequest = 139 * gdblResizeWidth, .Aspect = Aspect.Fill, .Margin = ReturnResizedMargin(New Thickness(83, 10, 0, 0)), .Source = ImageSource.FromFile("Border.png")}
            ablSearchBox.Children.Add(imgClassBracket)
            ' Only one of two control sets is built, depending on geSpellFormat. For Rifts the
            ' class picker is replaced by an ISP / PPE caption and two numeric range entries, and
            ' pkrClass is left unassigned. Code that uses either set has to follow the same format
            ' check.
            If geSpellFormat <> SpellFormats.eRifts Then
                pkrClass = New clsBorderlessPicker With {.TextColor = mclCustomColor, .ClassId = "pkrClass", .HeightRequest = 50 * gdblResizeHeight, .WidthRequest = 130 * gdblResizeWidth, .Margin = ReturnResizedMargin(New Thickness(93, 10, 0, 0))}
                ablSearchBox.Children.Add(pkrClass)
            Else
                ' The caption sits above the From/To entries (top 0 against their 10) and is as
                ' wide as the class frame it replaces.
                lblISPPE = New Label With {.BackgroundColor = Color.Transparent, .TextColor = Color.Black, .Text = "ISP / PPE", .ClassId = "lblISPPE", .FontAttributes = FontAttributes.Bold, .HorizontalTextAlignment = TextAlignment.Center, .HeightRequest = 20 * gdblResizeHeight, .WidthRequest = 139 * gdblResizeWidth, .FontSize = GetFontSizeFit(15, 16 * mdblFontResize, 139 * gdblResizeWidth), .Margin = ReturnResizedMargin(New Thickness(83, 0, 0, 0))}
                ablSearchBox.Children.Add(lblISPPE)
                ' The entries start with the words "From" and "To" as their actual text and open a
                ' numeric keyboard. Their font size comes from GetFontSizeFit with the entry's
                ' scaled width.
                txtISPPEFrom = New Entry With {.BackgroundColor = Color.Transparent, .TextColor = mclCustomColor, .ClassId = "txtISPPEFrom", .Text = "From", .HeightRequest = 50 * gdblResizeHeight, .WidthRequest = 60 * gdblResizeWidth, .Keyboard = Keyboard.Numeric, .FontSize = GetFontSizeFit(4, 16 * mdblFontResize, 60 * gdblResizeWidth), .Margin = ReturnResizedMargin(New Thickness(93, 10, 0, 0))}
                ablSearchBox.Children.Add(txtISPPEFrom)
                txtISPPETo = New Entry With {.BackgroundColor = Color.Transparent, .TextColor = mclCustomColor, .ClassId = "txtISPPETo", .Text = "To", .HeightRequest = 50 * gdblResizeHeight, .WidthRequest = 60 * gdblResizeWidth, .Keyboard = Keyboard.Numeric, .FontSize = GetFontSizeFit(4, 16 * mdblFontResize, 60 * gdblResizeWidth), .Margin = ReturnResizedMargin(New Thickness(161, 10, 0, 0))}
                ablSearchBox.Children.Add(txtISPPETo)
            End If

            ' The school frame and picker follow the same frame-then-inset pattern as the level
            ' picker.
            imgSchoolBracket = New Image With {.ClassId = "imgSchoolBracket", .HeightRequest = 50 * gdblResizeHeight, .WidthRequest = 164 * gdblResizeWidth, .Aspect = Aspect.Fill, .Margin = ReturnResizedMargin(New Thickness(227, 10, 0, 0)), .Source = ImageSource.FromFile("Border.png")}
            ablSearchBox.Children.Add(imgSchoolBracket)

            pkrSchool = New clsBorderlessPicker With {.TextColor = mclCustomColor, .ClassId = "pkrSchool", .HeightRequest = 50 * gdblResizeHeight, .WidthRequest = 145 * gdblResizeWidth, .Margin = ReturnResizedMargin(New Thickness(237, 10, 0, 0))}
            ablSearchBox.Children.Add(pkrSchool)

            imgSpellNameBracket = New Image With {.ClassId = "imgSpellNameBracket", .HeightRequest = 50 * gdblResizeHeight, .WidthRequest = 195 * gdblResizeWidth, .Aspect = Aspect.Fill, .Margin = ReturnResizedMargin(New Thickness(6, 90, 0, 0)), .Source = ImageSource.FromFile("Border.png")}
            ablSearchBox.Children.Add(imgSpellNameBracket)
            ' Sits to the right of the name frame on the second row, beside the search button.
            imgClearFields = New Image With {.ClassId = "imgClearFields", .HeightRequest = 47 * gdblResizeHeight, .WidthRequest = 82 * gdblResizeWidth, .Aspect = Aspect.AspectFit, .Margin = ReturnResizedMargin(New Thickness(210, 91, 0, 0)), .Source = ImageSource.FromFile("ClearFieldsButton.png")}
            imgClearFields.GestureRecognizers.Add(tgrClearFields)
            ablSearchBox.Children.Add(imgClearFields)

            ' A hidden animated copy placed over the clear button, slightly above and left of it
            ' (207,80 against 210,91). The minimum sizes equal the requests so layout cannot
            ' shrink the GIF.
            imgClearFieldsAnimate = New Image With {.ClassId = "imgClearFieldsAnimate", .IsVisible = False, .IsAnimationPlaying = True, .Source = ImageSource.FromFile("ClearFieldsAnimate.gif"), .HeightRequest = 61 * gdblResizeHeight, .MinimumHeightRequest = .HeightRequest, .WidthRequest = 75 * gdblResizeWidth, .MinimumWidthRequest = .WidthRequest, .Margin = ReturnResizedMargin(New Thickness(207, 80, 0, 0))}
            ablSearchBox.Children.Add(imgClearFieldsAnimate)

            imgSearch = New Image With {.ClassId = "imgSearch", .HeightRequest = 50 * gdblResizeHeight, .WidthRequest = 100 * gdblResizeWidth, .Aspect = Aspect.AspectFit, .Margin = ReturnResizedMargin(New Thickness(280, 100, 0, 0)), .Source = ImageSource.FromFile("SearchDefault.png")}
            imgSearch.GestureRecognizers.Add(tgrSearch)
            ablSearchBox.Children.Add(imgSearch)

            ' The same overlay idea for the search button: a hidden, already-playing GIF over
            ' imgSearch.
            imgSearchAnimate = New Image With {.ClassId = "imgSearchAnimate", .IsVisible = False, .IsAnimationPlaying = True, .Source = ImageSource.FromFile("SearchAnimate.gif"), .HeightRequest = 55 * gdblResizeHeight, .WidthRequest = 103 * gdblResizeWidth, .Margin = ReturnResizedMargin(New Thickness(275, 80, 0, 0))}
            ablSearchBox.Children.Add(imgSearchAnimate)

            ' Starts with "Search by Name" as real text, and the clear button appears only while
            ' the field is being edited. The name frame spans 6 to 201 and the entry is inset to
            ' 15 with a width of 167.
            txtNameValue = New clsBorderlessEntry With {.TextColor = mclCustomColor, .ClassId = "txtNameValue", .Text = "Search by Name", .ClearButtonVisibility = ClearButtonVisibility.WhileEditing, .HeightRequest = 38 * gdblResizeHeight, .WidthRequest = 167 * gdblResizeWidth, .FontSize = GetFontSizeFit(15, 16 * mdblFontResize, 167 * gdblResizeWidth), .Margin = ReturnResizedMargin(New Thickness(15, 95, 0, 0))}
            ablSearchBox.Children.Add(txtNameValue)

            ' Hidden until shown elsewhere. It sits on the row above the result area.
            imgAddSpellsToFav = New Image With {.ClassId = "imgAddSpellsToFav", .IsVisible = False, .Source = ImageSource.FromFile("AddSpellsToFav.png"), .Aspect = Aspect.Fill, .HeightRequest = 30 * gdblResizeHeight, .WidthRequest = 150 * gdblResizeWidth, .Margin = ReturnResizedMargin(New Thickness(220, 150, 0, 0))}
            imgAddSpellsToFav.GestureRecognizers.Add(tgrFavSpellsAdd)
            ablSearchBox.Children.Add(imgAddSpellsToFav)
            ' These two scroll views share a size but start at different tops (160 and 130), and
            ' both begin hidden.
            scvSearchSpellInfo = New ScrollView With {.ClassId = "scvSearchSpellInfo", .HeightRequest = 380 * gdblResizeHeight, .WidthRequest = 369 * gdblResizeWidth, .IsVisible = False, .Margin = ReturnResizedMargin(New Thickness(11, 160, 0, 0))}
            ablSearchBox.Children.Add(scvSearchSpellInfo)
            scvFavCharList = New ScrollView With {.ClassId = "scvFavCharList", .HeightRequest = 380 * gdblResizeHeight, .WidthRequest = 369 * gdblResizeWidth, .IsVisible = False, .Margin = ReturnResizedMargin(New Thickness(11, 130, 0, 0))}
            ablSearchBox.Children.Add(scvFavCharList)

            ' The sort caption, the current-sort label (initially "Name") and the sort button form
            ' one hidden row at top 154 to 155.
            lblSortBy = New Label With {.TextColor = mclCustomColor, .ClassId = "lblSortBy", .IsVisible = False, .FontSize = 20 * gdblResizeHeight, .FontFamily = sMyFont, .Text = "Sort by:  ", .HeightRequest = 27 * gdblResizeHeight, .WidthRequest = 85 * gdblResizeWidth, .Margin = ReturnResizedMargin(New Thickness(15, 154, 0, 0))}
            ablSearchBox.Children.Add(lblSortBy)

            lblSortByDisplay = New Label With {.TextColor = mclCustomColor, .ClassId = "lblSortByDisplay", .IsVisible = False, .FontSize = 18 * gdblResizeHeight, .FontFamily = sMyFont, .Text = "Name", .HeightRequest = 24 * gdblResizeHeight, .WidthRequest = 59 * gdblResizeWidth, .Margin = ReturnResizedMargin(New Thickness(107, 154, 0, 0))}
            ablSearchBox.Children.Add(lblSortByDisplay)

            imgSort = New Image With {.ClassId = "imgSort", .IsVisible = False, .HeightRequest = 25 * gdblResizeHeight, .WidthRequest = 30 * gdblResizeWidth, .Aspect = Aspect.AspectFit, .Margin = ReturnResizedMargin(New Thickness(175, 155, 0, 0)), .Source = ImageSource.FromFile("SortButton.png")}
            imgSort.GestureRecognizers.Add(tgrSort)
            ablSearchBox.Children.Add(imgSort)

            ' The list view and the scroll view below it have the same size and margin, so they
            ' occupy the same area. The list's text colour is mclCustomColor turned into a hex
            ' string by GetHexString.
            lvwSearchSpellList = New ListViewEx.ListViewControl With {.IsVisible = False, .ClassId = "lvwSearchSpellList", .HeightRequest = 355 * gdblResizeHeight, .WidthRequest = 375 * gdblResizeWidth, .ForeColor = GetHexString(mclCustomColor), .FontSize = 21 * gdblResizeWidth, .Margin = ReturnResizedMargin(New Thickness(11, 191, 0, 0))}
            ablSearchBox.Children.Add(lvwSearchSpellList)

            scvSearchSpellList = New ScrollView With {.IsVisible = False, .ClassId = "scvSearchSpellList", .HeightRequest = 355 * gdblResizeHeight, .WidthRequest = 375 * gdblResizeWidth, .Margin = ReturnResizedMargin(New Thickness(11, 191, 0, 0))}
            ablSearchBox.Children.Add(scvSearchSpellList)

            ' Sits on the same bottom row as the main-menu and help buttons, between them, and
            ' starts hidden.
            imgSearchBackButton = New Image With {.ClassId = "imgSearchBackButton", .IsVisible = False, .HeightRequest = 53 * gdblResizeHeight, .WidthRequest = 149 * gdblResizeWidth, .Aspect = Aspect.AspectFit, .Margin = ReturnResizedMargin(New Thickness(128, 545, 0, 0)), .Source = ImageSource.FromFile("Back.png")}
            imgSearchBackButton.GestureRecognizers.Add(tgrSearchSpellBack)
            ablSearchBox.Children.Add(imgSearchBackButton)

            ' Zero-sized and pushed to -100,-100 design units, so it takes no visible space while
            ' still belonging to the search box.
            pkrSelectFavChar = New clsBorderlessPicker With {.ClassId = "pkrSelectFavChar", .HeightRequest = 0, .WidthRequest = 0, .Margin = ReturnResizedMargin(New Thickness(-100, -100, 0, 0))}
            ablSearchBox.Children.Add(pkrSelectFavChar)

            ' Added after all its children, so the whole search group sits above the background,
            ' logo and sort panel.
            ablBackground.Children.Add(ablSearchBox)

            ' The same width and height as the search box and hidden at first, so the two panels
            ' cover the same region.
            ablFavoritesList = New AbsoluteLayout With {.ClassId = "ablFavoritesList", .IsVisible = False, .WidthRequest = giAppWidth, .HeightRequest = 600 * gdblResizeHeight, .Margin = New Thickness(0, 0, 0, 0)}

            imgFavBanner = New Image With {.ClassId = "imgFavBanner", .HeightRequest = 40 * gdblResizeHeight, .WidthRequest = 400 * gdblResizeWidth, .Aspect = Aspect.Fill, .Margin = ReturnResizedMargin(New Thickness(0, 0, 0, 0)), .Source = ImageSource.FromFile("TabFavorites.png")}
            ablFavoritesList.Children.Add(imgFavBanner)

            imgFavListBracket = New Image With {.ClassId = "imgFavListBracket", .HeightRequest = 40 * gdblResizeHeight, .WidthRequest = 240 * gdblResizeWidth, .Aspect = Aspect.Fill, .Margin = ReturnResizedMargin(New Thickness(35, 58, 0, 0)), .Source = ImageSource.FromFile("Border.png")}
            ablFavoritesList.Children.Add(imgFavListBracket)
            ' CurrentFontSize is a property of clsBorderlessPicker; it is set here instead of
            ' FontSize, which the level picker below uses.
            pkrFavoritesList = New clsBorderlessPicker With {.ClassId = "pkrFavoritesList", .HeightRequest = 45 * gdblResizeHeight, .WidthRequest = 200 * gdblResizeWidth, .CurrentFontSize = 40 * gdblResizeHeight, .Margin = ReturnResizedMargin(New Thickness(50, 54, 0, 0))}
            ablFavoritesList.Children.Add(pkrFavoritesList)

            imgFavoritesNew = New Image With {.ClassId = "imgFavoritesNew", .HeightRequest = 40 * gdblResizeHeight, .WidthRequest = 63 * gdblResizeWidth, .Aspect = Aspect.AspectFit, .Margin = ReturnResizedMargin(New Thickness(275, 58, 0, 0)), .Source = ImageSource.FromFile("FavoriteNew.png")}
            imgFavoritesNew.GestureRecognizers.Add(tgrFavNew)
            ablFavoritesList.Children.Add(imgFavoritesNew)

            ' The delete button starts hidden, while the new-list button beside it is shown.
            imgFavoritesDelete = New Image With {.ClassId = "imgFavoritesDelete", .IsVisible = False, .HeightRequest = 40 * gdblResizeHeight, .WidthRequest = 63 * gdblResizeWidth, .Aspect = Aspect.AspectFit, .Margin = ReturnResizedMargin(New Thickness(340, 58, 0, 0)), .Source = ImageSource.FromFile("FavoriteDelete.png")}
            imgFavoritesDelete.GestureRecognizers.Add(tgrFavDelete)
            ablFavoritesList.Children.Add(imgFavoritesDelete)

            ' The level picker and edit-name button share the row at top 100 and start hidden.
            imgFavSpellLevelBracket = New Image With {.ClassId = "imgFavSpellLevelBracket", .IsVisible = False, .HeightRequest = 35 * gdblResizeHeight, .WidthRequest = 230 * gdblResizeWidth, .Aspect = Aspect.Fill, .Margin = ReturnResizedMargin(New Thickness(40, 100, 0, 0)), .Source = ImageSource.FromFile("Button3.png")}
            ablFavoritesList.Children.Add(imgFavSpellLevelBracket)
            pkrFavSpellLevels = New clsBorderlessPicker With {.ClassId = "pkrFavSpellLevels", .IsVisible = False, .FontSize = 18 * gdblResizeHeight, .HeightRequest = 30 * gdblResizeHeight, .WidthRequest = 220 * gdblResizeWidth, .Margin = ReturnResizedMargin(New Thickness(50, 100, 0, 0))}
            ablFavoritesList.Children.Add(pkrFavSpellLevels)

            imgFavEditName = New Image With {.ClassId = "imgFavEditName", .IsVisible = False, .HeightRequest = 35 * gdblResizeHeight, .WidthRequest = 125 * gdblResizeWidth, .Aspect = Aspect.Fill, .Margin = ReturnResizedMargin(New Thickness(275, 100, 0, 0)), .Source = ImageSource.FromFile("EditNameButton.png")}
            imgFavEditName.GestureRecognizers.Add(tgrFavEditName)
            ablFavoritesList.Children.Add(imgFavEditName)

            scvFavSpellInfo = New ScrollView With {.ClassId = "scvFavSpellInfo", .HeightRequest = 380 * gdblResizeHeight, .WidthRequest = 369 * gdblResizeWidth, .IsVisible = False, .Margin = ReturnResizedMargin(New Thickness(11, 135, 0, 0))}
            ablFavoritesList.Children.Add(scvFavSpellInfo)

            ' A red X at the right edge of the favorites info area (left 360, top 135), hidden at
            ' first.
            imgFavSpellDelete = New Image With {.ClassId = "imgFavSpellDelete", .IsVisible = False, .HeightRequest = 40 * gdblResizeHeight, .WidthRequest = 40 * gdblResizeWidth, .Aspect = Aspect.AspectFit, .Margin = ReturnResizedMargin(New Thickness(360, 135, 0, 0)), .Source = ImageSource.FromFile("RedX.png")}
            imgFavSpellDelete.GestureRecognizers.Add(tgrFavDeleteSpell)
            ablFavoritesList.Children.Add(imgFavSpellDelete)

            ' The favorites list starts at top 135 and is 380 high. The scroll view after it uses
            ' the search list's 191 top and 355 height instead.
            lvwFavSpellList = New ListViewEx.ListViewControl With {.IsVisible = False, .ClassId = "lvwFavSpellList", .HeightRequest = 380 * gdblResizeHeight, .WidthRequest = 375 * gdblResizeWidth, .ForeColor = GetHexString(mclCustomColor), .FontSize = 21 * gdblResizeWidth, .Margin = ReturnResizedMargin(New Thickness(11, 135, 0, 0))}
            ablFavoritesList.Children.Add(lvwFavSpellList)

            scvFavSpellList = New ScrollView With {.IsVisible = False, .ClassId = "scvSearchSpellList", .HeightRequest = 355 * gdblResizeHeight, .WidthRequest = 375 * gdblResizeWidth, .Margin = ReturnResizedMargin(New Thickness(11, 191, 0, 0))}
            ablFavoritesList.Children.Add(scvFavSpellList)

            imgFavBackButton = New Image With {.ClassId = "imgFavBackButton", .IsVisible = False, .HeightRequest = 53 * gdblResizeHeight, .WidthRequest = 149 * gdblResizeWidth, .Aspect = Aspect.AspectFit, .Margin = ReturnResizedMargin(New Thickness(128, 545, 0, 0)), .Source = ImageSource.FromFile("Back.png")}
            imgFavBackButton.GestureRecognizers.Add(tgrFavSpellBack)
            ablFavoritesList.Children.Add(imgFavBackButton)

            ablBackground.Children.Add(ablFavoritesList)

            ' VB ignores case, so .backgroundColor sets BackgroundColor. The panel is black,
            ' starts hidden and is shifted down 90 design units.
            ablCustomSpells = New AbsoluteLayout With {.ClassId = "ablCustomSpells", .backgroundColor = Color.Black, .HeightRequest = 540 * gdblResizeHeight, .WidthRequest = 400 * gdblResizeWidth, .IsVisible = False, .Margin = ReturnResizedMargin(New Thickness(0, 90, 0, 0))}

            ' The text colour is Transparent, so "Coming Soon" does not show while that colour is
            ' in place.
            lblAvailableSoon = New Label With {.TextColor = Color.Transparent, .ClassId = "lblAvailableSoon", .FontSize = 18 * gdblResizeHeight, .FontFamily = sMyFont, .Text = "Coming Soon", .HeightRequest = 24 * gdblResizeHeight, .WidthRequest = 400 * gdblResizeWidth, .HorizontalTextAlignment = TextAlignment.Center, .Margin = ReturnResizedMargin(New Thickness(0, 300, 0, 0))}
            ablCustomSpells.Children.Add(lblAvailableSoon)

            ablBackground.Children.Add(ablCustomSpells)

            ' A hidden dialog made of a background picture, a word-wrapped message, a text entry
            ' over its own frame, and OK and Cancel buttons. Its message and entry start with
            ' fixed sample strings.
            ablInputBox = New AbsoluteLayout With {.ClassId = "ablInputBox ", .backgroundColor = Color.Black, .HeightRequest = 300 * gdblResizeHeight, .WidthRequest = 400 * gdblResizeWidth, .IsVisible = False, .Margin = ReturnResizedMargin(New Thickness(0, 150, 0, 0))}
            imgInputBoxBackground = New Image With {.ClassId = "imgInputBoxBackground ", .HeightRequest = 300 * gdblResizeHeight, .WidthRequest = 400 * gdblResizeWidth, .Aspect = Aspect.Fill, .Margin = ReturnResizedMargin(New Thickness(0, 0, 0, 0)), .Source = ImageSource.FromFile("Button4.png")}
            ablInputBox.Children.Add(imgInputBoxBackground)
            lblInputBoxMessage = New Label With {.LineBreakMode = LineBreakMode.WordWrap, .TextColor = Color.White, .ClassId = "lblInputBoxMessage", .FontSize = 20 * gdblResizeHeight, .FontFamily = sMyFont, .FontAttributes = FontAttributes.Bold, .Text = "This is a test message!!", .HeightRequest = 50 * gdblResizeHeight, .WidthRequest = 350 * gdblResizeWidth, .Margin = ReturnResizedMargin(New Thickness(30, 50, 0, 0))
            }
            ablInputBox.Children.Add(lblInputBoxMessage)
            imgInputTextBackground = New Image With {.ClassId = "imgInputTextBackground", .HeightRequest = 75 * gdblResizeHeight, .WidthRequest = 350 * gdblResizeWidth, .Aspect = Aspect.Fill, .Margin = ReturnResizedMargin(New Thickness(25, 100, 0, 0)), .Source = ImageSource.FromFile("Button3.png")}
            ablInputBox.Children.Add(imgInputTextBackground)
            ' This entry's font is 25 times mdblFontResize and is not fitted through
            ' GetFontSizeFit like the search fields.
            txtInputBoxText = New clsBorderlessEntry With {.TextColor = mclCustomColor, .ClassId = "txtInputBoxText", .Text = "This is a test", .HeightRequest = 50 * gdblResizeHeight, .WidthRequest = 325 * gdblResizeWidth, .FontSize = 25 * mdblFontResize, .Margin = ReturnResizedMargin(New Thickness(40, 110, 0, 0))}
            ablInputBox.Children.Add(txtInputBoxText)
            imgInputBoxOK = New Image With {.ClassId = "imgInputBoxOK", .HeightRequest = 75 * gdblResizeHeight, .WidthRequest = 100 * gdblResizeWidth, .Aspect = Aspect.Fill, .Margin = ReturnResizedMargin(New Thickness(150, 200, 0, 0)), .Source = ImageSource.FromFile("ButtonOK.png")}
            imgInputBoxOK.GestureRecognizers.Add(tgrInputBoxOK)
            ablInputBox.Children.Add(imgInputBoxOK)
            imgInputBoxCancel = New Image With {.ClassId = "imgInputBoxCancel", .HeightRequest = 75 * gdblResizeHeight, .WidthRequest = 100 * gdblResizeWidth, .Aspect = Aspect.Fill, .Margin = ReturnResizedMargin(New Thickness(275, 200, 0, 0)), .Source = ImageSource.FromFile("ButtonCancel.png")}
            imgInputBoxCancel.GestureRecognizers.Add(tgrInputBoxCancel)
            ablInputBox.Children.Add(imgInputBoxCancel)
            ' The dialog is the last panel added, so it draws above the search, favorites and
            ' custom-spells panels.
            ablBackground.Children.Add(ablInputBox)
            ' Later panels such as the 600-high search box overlap the arrows and the bottom-row
            ' buttons. Raising these four to the top of ablBackground keeps them visible and
            ' tappable; moving these calls earlier would let the later panels cover them.
            ablBackground.RaiseChild(imgTopBoxNext)
            ablBackground.RaiseChild(imgTopBoxPrev)
            ablBackground.RaiseChild(imgMainMenu)
            ablBackground.RaiseChild(imgHelp)

        Catch ex As Exception
            ' Any failure while building goes to CriticalError. Controls added before the failure
            ' stay in the layout, and the fields for later controls stay unassigned.
            Call CriticalError(ex)
        End Try

    End Sub

End Class
