' Builds the spell list page, which holds spell search, favorites lists, custom spells and an
' input box. The constructor attaches tap gestures to their handlers and checks the purchase flags
' to decide whether ads are removed. When ads are shown, it first shrinks the global screen height
' and height scale to leave room for a banner. It then builds the controls, loads the levels,
' classes and schools, and loads the favorites. Finally it puts the global values back. The many
' fields hold state that the page's handlers share, such as search results, checked favorites and
' the input box reply.
#Region "References"

Imports Xamarin.Forms

#End Region 'References

Partial Public Class frmSpellListPage
    Inherits ContentPage

#Region "Variables, Constants"

    'frmSpellListPage variables
    Private mbEditFavName, mbCancelSpellSearch, mbAdRemoved, mbShowCheckboxes, mbSearchReturn, mbExitPicker As Boolean
    Private mbytSpellViews As Byte = 3
    ''' <summary>
    ''' Field initializers run before the constructor body, so mdblOriginalResize keeps the global
    ''' height scale as it was before any ad adjustment, and the constructor restores from it.
    ''' mdblFontResize starts as the width scale and is later lowered to the smaller scale.
    ''' </summary>
    Private mdblOriginalResize As Double = gdblResizeHeight, mdblFontResize As Double = gdblResizeWidth, mdblXPos As Double = 0, _
        mdblYPos As Double = 0
    ''' <summary>
    ''' miOriginalScreenHeight saves the global screen height before the constructor changes it.
    ''' miCurrentTab starts at 1, the same value as TAB_FAVORITES.
    ''' </summary>
    Private miAdCountDown As Integer = 10, miFavoritesCheckedCount, miFavoritesSpellDeleteCheckedCount, miFavListCount As Integer, _
        miOriginalScreenHeight As Integer = giScreenHeight, miAdTop, miAdHeight As Integer, miCustomSpellStep As Integer = 0, _
        miCurrentTab As Integer = 1, miTotalRecords As Integer, _
        miSpellCount As Integer = 0, miRecordCount As Integer 'Number of spells found by a search
    Private miChildAddedGridIOS, miPrevComplete As Integer
    Private mlCurrentSpellsKey As Long
    Private mlstsFavChecked As New List(Of String), mlstsFavSpellChecked As New List(Of String) 'A list of spells to delete
    Private msDisplayInfoHTML As String, msCategorySearch() As String, msCustBackFormat As String, msInputBoxReturn As String = String.Empty, _
        msSpellNamePrev As String = String.Empty
    ''' <summary>
    ''' WithEvents lets these timers' events be handled with Handles clauses instead of AddHandler.
    ''' </summary>
    Private WithEvents mtimOpenCloseCustomSpellList As New SOLRIFENTimer, mtimShowAd As New SOLRIFENTimer

    Private mgrdSpellList As New Grid
    Private mclsEncrypt As New clsSOLRIFENCrypto
    Private mstClasses() As Classes, mstSchools() As Schools, mstFavList() As FavoritesList
    Private mrsSearch As clsADOLite.Recordset
    Private mclCustomColor As Color = Color.Black

    Private mpsGridSpellMetrics As New stGridSpellMetrics

    'Tabs
    Private Const TAB_FAVORITES As Integer = 1, TAB_CUSTOMSPELLS As Integer = 2

    'Master grid control for positioning all the controls
    'Background image and advertising controls
    Private ablBackground As AbsoluteLayout
    Private imgPageBackground, imgSpellLogo, imgMainMenu, imgHelp, imgTopBoxNext, imgTopBoxPrev As Image
    Private adcAdvertising As AdControl.AdControlView
    Private tgrHelp As New TapGestureRecognizer, tgrMainMenu As New TapGestureRecognizer, _
        tgrTopBoxPrev As New TapGestureRecognizer, tgrTopBoxNext As New TapGestureRecognizer

    'Search for spell controls
    Private ablSearchBox As AbsoluteLayout
    Private imgSpellLevelBracket As Image, pkrSpellLevel As clsBorderlessPicker, lblISPPE As Label
    Private WithEvents txtISPPEFrom As Entry, txtISPPETo As Entry
    Private imgClassBracket As Image, pkrClass As clsBorderlessPicker
    Private imgSchoolBracket As Image, pkrSchool As clsBorderlessPicker
    Private imgSpellNameBracket As Image
    Private imgSearch As Image
    Private WithEvents txtNameValue As clsBorderlessEntry
    Private imgSearchAnimate As Image, _
        imgClearFields As Image, imgClearFieldsAnimate As Image, imgAddSpellsToFav As Image, _
        scvFavCharList As ScrollView
    Private WithEvents pkrSelectFavChar As clsBorderlessPicker
    Private scvSearchSpellInfo As ScrollView, imgSearchBackButton As Image
    Private WithEvents lvwSearchSpellList As ListViewEx.ListViewControl
    Private scvSearchSpellList As ScrollView

    'Sort criteria
    Private lblSortBy, lblSortByDisplay As Label, imgSort As Image
    Private tgrSearch As New TapGestureRecognizer, tgrClearFields As New TapGestureRecognizer, _
        tgrSearchSpellClick As New TapGestureRecognizer, tgrSearchSpellBack As New TapGestureRecognizer, _
        tgrFavSpellsAdd As New TapGestureRecognizer, tgrSort As New TapGestureRecognizer, tgrSortBy As New TapGestureRecognizer

    'Spell search activity indicator controls
    Private ablSpellSearchIOs As AbsoluteLayout, lblSpellSearchProgress As Label
    Private WithEvents btnCancelSpellSearch As Button

    'Search for spell Sort by group
    Private ablSort As AbsoluteLayout, imgSortClass, imgSortLevel, imgSortName, imgSortSchool As Image, _
        lblSortByClass, lblSortByLevel, lblSortByName, lblSortBySchool As Label

    'Favorites list
    Private ablFavoritesList As AbsoluteLayout
    Private imgFavBanner, imgFavListBracket, imgFavoritesNew, imgFavoritesDelete, imgFavSpellDelete, _
        imgFavSpellLevelBracket, imgFavEditName, imgFavBackButton As Image
    Private WithEvents pkrFavoritesList, pkrFavSpellLevels As clsBorderlessPicker
    Private scvFavSpellInfo As ScrollView
    Private WithEvents lvwFavSpellList As ListViewEx.ListViewControl
    Private scvFavSpellList As ScrollView
    Private tgrFavNew As New TapGestureRecognizer, tgrFavDelete As New TapGestureRecognizer, _
        tgrFavSpellClick As New TapGestureRecognizer, tgrFavSpellBack As New TapGestureRecognizer, _
        tgrFavDeleteSpell As New TapGestureRecognizer, tgrFavEditName As New TapGestureRecognizer

    'Custom spells
    Private ablCustomSpells As AbsoluteLayout
    Private lblAvailableSoon As Label

    'Input box controls
    Private ablInputBox As AbsoluteLayout
    Private imgInputBoxBackground As Image, lblInputBoxMessage As Label, imgInputTextBackground, imgInputBoxOK, imgInputBoxCancel As Image
    Private WithEvents txtInputBoxText As clsBorderlessEntry
    Private tgrInputBoxOK As New TapGestureRecognizer, tgrInputBoxCancel As New TapGestureRecognizer

#End Region 'Variables, Constants

#Region "Screen Setup"

    ''' <summary>
    ''' Builds and shows the page in one pass. The globals for screen height and height scale are
    ''' changed on entry and restored near the end, so the controls built in between see the reduced
    ''' values.
    ''' </summary>
    Sub New()

        ' Resolved only when ads are shown, so it stays Nothing for users who removed ads.
        Dim pasDependencyService As AdControlInterstitial.IAdInterstitial

        Try
            '==============================================================================================
            'ROUTINE: MainPage_New
            'DESCRIPTION: The page is started and this is where all the fun stuff happens and we want 
            '             to start as soon as possible to load things.
            '==============================================================================================

            PlatformConfiguration.iOSSpecific.Page.SetUseSafeArea(Me.On(Of PlatformConfiguration.iOS)(), True)
            ' These iOS platform-specific settings have no effect on other platforms.
            PlatformConfiguration.iOSSpecific.Page.SetPrefersHomeIndicatorAutoHidden(Me.On(Of PlatformConfiguration.iOS)(), True)

            Me.Padding = New Thickness(0, 0, 0, 0)
            Me.BackgroundColor = Color.Black
            ClassId = "MainPage"

            ' Each recognizer is wired once here; the recognizers are later attached to images or
            ' labels so a tap runs the named handler.
            AddHandler tgrSearch.Tapped, AddressOf imgSearch_Tapped
            AddHandler tgrSearchSpellClick.Tapped, AddressOf lblSpellList_Tapped
            AddHandler tgrSearchSpellBack.Tapped, AddressOf imgSpellBackButton_Tapped
            AddHandler tgrSort.Tapped, AddressOf imgSort_Tapped
            AddHandler tgrSortBy.Tapped, AddressOf SortBy_Tapped
            AddHandler tgrClearFields.Tapped, AddressOf imgClearFields_Tapped
            AddHandler tgrHelp.Tapped, AddressOf imgHelp_Tapped
            AddHandler tgrMainMenu.Tapped, AddressOf imgMainMenu_Tapped
            AddHandler tgrInputBoxOK.Tapped, AddressOf imgInputBoxOK_Tapped
            AddHandler tgrInputBoxCancel.Tapped, AddressOf imgInputBoxCancel_Tapped
            AddHandler tgrFavNew.Tapped, AddressOf imgFavoritesNew_Tapped
            AddHandler tgrFavDelete.Tapped, AddressOf imgFavoritesDelete_Tapped
            AddHandler tgrTopBoxPrev.Tapped, AddressOf imgTopBoxPrev_Tapped
            AddHandler tgrTopBoxNext.Tapped, AddressOf imgTopBoxNext_Tapped
            AddHandler tgrFavSpellsAdd.Tapped, AddressOf AddSpellsToFavorites
            AddHandler tgrFavSpellBack.Tapped, AddressOf FavSpellBack
            AddHandler tgrFavDeleteSpell.Tapped, AddressOf imgFavSpellDelete_Tapped
            AddHandler tgrFavEditName.Tapped, AddressOf EditFavoriteName

            ' Sets the interval in milliseconds, 75 ms per tick, before the timer is ever started.
            mtimOpenCloseCustomSpellList.Interval = 75
            ' The Or operator evaluates both flags, and either one removes ads for every format.
            ' These users also get their custom color, parsed from a hex string.
            If gstPurchasedFormats.bAll Or gstPurchasedFormats.bSpecialUser Then
                mbAdRemoved = True
                mclCustomColor = Color.FromHex(gstPurchasedFormats.sCustomColor)
            Else
                ' Otherwise only a purchase of the currently selected format removes ads. Any
                ' format not listed here leaves mbAdRemoved at its default of False.
                Select Case geSpellFormat
                    Case SpellFormats.eDnd35
                        mbAdRemoved = gstPurchasedFormats.bDnd35
                    Case SpellFormats.eDnd5
                        mbAdRemoved = gstPurchasedFormats.bDnd5
                    Case SpellFormats.ePathfinder
                        mbAdRemoved = gstPurchasedFormats.bPathfinder
                    Case SpellFormats.eWorldOfWarcraft
                        mbAdRemoved = gstPurchasedFormats.bWow
                End Select
            End If

            If Not mbAdRemoved Then
                ' Reserves 50 scaled units for the banner and recomputes the scale against a 640
                ' base. For example, with height 960 and scale 1.5: 960 - 75 = 885, and 885 / 640
                ' ≈ 1.383. The Integer target takes the converted result.
                giScreenHeight -= (50 * gdblResizeHeight)
                gdblResizeHeight = giScreenHeight / 640
                'Ad Mob
                pasDependencyService = DependencyService.Get(Of AdControlInterstitial.IAdInterstitial)
                ' Loads the platform's interstitial ad through the dependency service.
                pasDependencyService.LoadAd()
            End If

            ' The root layout uses the height that may have been reduced, so the ad area lies
            ' outside it.
            ablBackground = New AbsoluteLayout With {.WidthRequest = giAppWidth, .HeightRequest = giScreenHeight}

            'In case you make the window small so you can see the entire page without scrolling
            'The stuff that scales the workspace size down on all pages has to inherit the smallest of the two resizes
            If mdblFontResize > gdblResizeHeight Then mdblFontResize = gdblResizeHeight

            ' The order matters. adcAdvertising and imgSpellLogo are used below, so they must
            ' exist before the lines that hide them run.
            LoadControls()
            LoadLevelsClassesSchools()
            LoadFavoritesList(0)

            'Finally draw the screen
            Content = ablBackground
            'Timer to pop up an ad every so often
            mtimShowAd.Interval = 1200000
            ' 1,200,000 ms is 20 minutes. The timer starts even when ads are removed.
            mtimShowAd.StartTimer()
            If mbAdRemoved Then
                ' For ad-free users the banner is hidden, and the logo shows only if the purchase
                ' record asks for it.
                adcAdvertising.IsVisible = False
                imgSpellLogo.IsVisible = gstPurchasedFormats.bShowLogo
            End If

            ' Restores the values captured at field initialization, so code that reads the globals
            ' after this page is built sees the unshrunk height and scale.
            giScreenHeight = miOriginalScreenHeight
            gdblResizeHeight = mdblOriginalResize
            '===========================================================================================

            AddHandler Appearing, AddressOf PageAppeared

        Catch ex As Exception
            ' Any failure in setup goes to CriticalError. Steps after the failing line do not run,
            ' including the restore of the globals.
            CriticalError(ex)
        End Try
    End Sub

#End Region 'Screen Setup

End Class
