' Partial page logic for the spell list screen: it switches between the search and favorites
' panels, drives sorting, manages named favorite lists stored in the custom-list database, and
' shows banner and interstitial ads. Favorite lists flow from LoadFavoritesList, which fills the
' two favorites pickers and the mstFavList key array, to pkrFavoritesList_SelectedIndexChanged,
' which calls LoadFavoriteSpells to query the spells database for the chosen list. Picker index 0
' is always the "Select Favorite" placeholder, so picker index N maps to mstFavList(N - 1). The
' shared flag mbExitPicker lets code that refills a picker suppress the selection handler's reload
' for one event. Every handler routes exceptions to modTheGrandGrimoire.CriticalError.
#Region " Imports "

Imports Xamarin.Forms
Imports Newtonsoft.Json
Imports Microsoft.Data.Sqlite

#End Region

Partial Public Class frmSpellListPage
    Inherits ContentPage

#Region " Move from Ability Screen "

    Private Sub imgTopBoxPrev_Tapped(sender As Object, e As Object)

        Try

            ' Only acts when the favorites panel is showing. It swaps back to the search panel and
            ' flips the next and previous arrows.
            If Not ablFavoritesList.IsVisible Then Exit Sub
            ablSearchBox.IsVisible = True
            ablFavoritesList.IsVisible = False
            imgTopBoxNext.IsVisible = True
            imgTopBoxPrev.IsVisible = False
            ' Each RaiseChild moves a view to the top of the background layout's z-order. Raising
            ' the search box first and the navigation icons after keeps the menu and help icons
            ' above the panel.
            ablBackground.RaiseChild(ablSearchBox)
            ablBackground.RaiseChild(imgTopBoxNext)
            ablBackground.RaiseChild(imgMainMenu)
            ablBackground.RaiseChild(imgHelp)

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

    Private Sub imgSort_Tapped(sender As Object, e As Object)

        Try

            ' The sort panel replaces the spell list. The search back button is shown together
            ' with it so the user has a visible way out.
            ablSort.IsVisible = True
            SetSpellListVisible(False)
            ablBackground.RaiseChild(ablSort)

            imgSearchBackButton.IsVisible = ablSort.IsVisible

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

    Private Sub SortBy_Tapped(sender As Object, e As Object)

        Try

            Dim sSortBy As String = String.Empty

            ' Both the label and the image of each sort option are wired to this handler, and
            ' their ClassId identifies the option. A sender that is neither a Label nor an Image
            ' makes the cast throw, which is reported through CriticalError. An unmatched ClassId
            ' does nothing.
            If TypeOf sender Is Label Then
                sSortBy = CType(sender, Label).ClassId
            Else
                sSortBy = CType(sender, Image).ClassId

            End If

            Select Case sSortBy

                Case "lblSortByClass", "imgSortClass"
                    SortSpellList("Class")

                Case "lblSortByLevel", "imgSortLevel"
                    SortSpellList("Level")

                Case "lblSortByName", "imgSortName"
                    SortSpellList("Name")

                Case "lblSortBySchool", "imgSortSchool"
                    SortSpellList("School")

            End Select

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

    Private Sub SortSpellList(sSortBy As String)

        Try

            ' The chosen key ("Class", "Level", "Name" or "School") is put into lblSortByDisplay
            ' before SearchSpell reruns the search. The results and detail views are hidden, and
            ' the animated search image is shown while the search runs.
            lblSortByDisplay.Text = sSortBy
            ablSort.IsVisible = False
            imgSearch.IsVisible = False
            imgSearchBackButton.IsVisible = False
            scvSearchSpellInfo.IsVisible = False
            SetSpellListVisible(False)
            imgSearchAnimate.IsVisible = True
            SearchSpell()

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

    Private Sub imgClearFields_Tapped(sender As Object, e As Object)

        Try

            ClearFields(True)

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

    Private Sub imgHelp_Tapped(sender As Object, e As Object)

        Try

            ' Copies the current picker selections and name text into globals before MainPage is
            ' replaced, so the state survives the page swap. gbHelpPageNavigate marks that the
            ' help page was opened from here. The class picker is not saved for the Rifts format.
            giLevelIndex = pkrSpellLevel.SelectedIndex
            If geSpellFormat <> SpellFormats.eRifts Then giClassIndex = pkrClass.SelectedIndex
            giSchoolIndex = pkrSchool.SelectedIndex
            gsCustomSearch = txtNameValue.Text
            gbHelpPageNavigate = True

            Application.Current.MainPage = New frmHelpPage

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

    Private Sub imgMainMenu_Tapped(sender As Object, e As Object)

        Try

            ReturnToSelectScreen()

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

#End Region

#Region " Favorites List "

    Private Sub imgFavoritesNew_Tapped(sender As Object, e As Object)

        Try

            ' Items.Count includes the placeholder, so a count above 1 means at least one real
            ' list already exists. Without the ad-removal purchase, creating a second list is
            ' refused.
            If pkrFavoritesList.Items.Count > 1 And mbAdRemoved = False Then
                DisplayAlert(String.Empty, "You're only allowed one " &
                               "Character Favorite on the free version." & vbNewLine &
                               "Please subscribe to unlock this unlimited feature.", "OK")
                Exit Sub
            End If

            ' Opens the in-page input overlay. Saving happens later in imgInputBoxOK_Tapped, which
            ' sees mbEditFavName as False and therefore inserts a new list.
            InputBox("What Is the name Or description of your favorite list?", String.Empty)

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

#End Region

    Private Sub mtimSearch_Tick()

        Try

            SearchSpell()

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

    Private Sub mtimClear_Tick()

        Try

            ' switch to faded background
            imgClearFieldsAnimate.IsVisible = False
            ' Puts the static clear-fields icon back in place of its animated version once the
            ' timer fires.
            imgClearFields.IsVisible = True

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

#Region "Banner Overlay"

    Private Sub ShowBanner()

        Try

            ' The banner is sized to the full app width and the configured ad height, and pushed
            ' down by miAdTop through its top margin. It is appended to the background layout, so
            ' it draws above the children that were already there.
            adcAdvertising = New AdControl.AdControlView With {
                    .HeightRequest = miAdHeight,
                    .WidthRequest = giAppWidth,
                    .Margin = New Thickness(0, miAdTop, 0, 0)}

            ablBackground.Children.Add(adcAdvertising)

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

#End Region

    Private Sub txtNameValue_Focused(sender As Object, e As FocusEventArgs) _
        Handles txtNameValue.Focused

        Try

            ' "Search by Name" serves as placeholder text held in the entry itself. It is cleared
            ' on focus. Any real text is fully selected instead, so typing replaces it.
            If txtNameValue.Text = "Search by Name" Then
                txtNameValue.Text = String.Empty
            Else
                txtNameValue.CursorPosition = 0
                txtNameValue.SelectionLength = txtNameValue.Text.Length
            End If

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

    Private Sub txtNameValue_Unfocused(sender As Object, e As FocusEventArgs) _
        Handles txtNameValue.Unfocused

        Try

            ' Restores the placeholder when the user leaves the field empty, which keeps the focus
            ' handler's comparison meaningful.
            If txtNameValue.Text = String.Empty Then txtNameValue.Text = "Search by Name"

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

    Protected Overrides Function OnBackButtonPressed() As Boolean

        Try

            ' The back key closes the innermost open view first: the sort panel, then the spell
            ' detail view, and only then returns to the select screen.
            If ablSort.IsVisible Then
                ablSort.IsVisible = False
                SetSpellListVisible(True)
            Else
                If scvSearchSpellInfo.IsVisible Then
                    imgSpellBackButton_Tapped(Nothing, Nothing)
                Else
                    ReturnToSelectScreen()
                End If
            End If

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

        ' Always returns True, even after an exception, so the platform never performs its own
        ' back navigation on this page.
        Return True

    End Function

    Private Sub txtNameValue_Completed(sender As Object, e As EventArgs) _
        Handles txtNameValue.Completed

        Try

            Search()
            txtNameValue.Unfocus()

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

    Private Sub lvwSpellList_ItemClick(TagValue As Object) _
        Handles lvwSearchSpellList.ItemClick

        Try

            ' Removes a fixed 12-character prefix from the row tag and converts the rest to the
            ' spell key. A tag whose remainder is not numeric throws and is reported.
            DisplaySearchSpellInfo(CLng(TagValue.ToString.Substring(12)))

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

    Private Sub imgShowFavorites_Swipe(s As Object, e As Object)

        Dim eArgs As PanUpdatedEventArgs

        Try

            eArgs = CType(e, PanUpdatedEventArgs)

            Select Case eArgs.StatusType

                Case GestureStatus.Running
                    ' While the pan runs, the running totals are stored. Only the last values are
                    ' judged when the gesture completes.
                    mdblXPos = eArgs.TotalX
                    mdblYPos = eArgs.TotalY

                Case GestureStatus.Completed
                    ' Check Swipe vertically
                    If mdblYPos > 20 Or mdblYPos < -20 Then
                        miCustomSpellStep *= -1
                        mtimOpenCloseCustomSpellList.StartTimer()
                    End If

            End Select

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)

        End Try

    End Sub

#Region "Input box routines"

    Private Sub InputBox(sCaption As String, sTextName As String)

        Try

            ' One shared overlay serves both creating and renaming lists. The caller decides which
            ' by setting mbEditFavName before calling this.
            txtInputBoxText.Text = sTextName
            lblInputBoxMessage.Text = sCaption
            ablInputBox.IsVisible = True
            txtInputBoxText.Focus()
            ablBackground.RaiseChild(ablInputBox)

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

    Private Sub imgInputBoxOK_Tapped(s As Object, e As Object)

        Try

            txtInputBoxText.HideKeyboard()
            ' The entry is trimmed, and apostrophes are turned into backticks so the text cannot
            ' close the quoted string in the SQL built below.
            msInputBoxReturn = txtInputBoxText.Text.Trim.Replace("'", "`")
            ablInputBox.IsVisible = False

            ' Blank input saves nothing, but the overlay still closes and the rename flag is still
            ' reset.
            If msInputBoxReturn.Length > 0 Then
                If mbEditFavName = True Then
                    ' REname
                    gadoCustomList.Execute("UPDATE FavoritesList SET Description='" &
                                       msInputBoxReturn & "' WHERE FavoritesListKey=" &
                                       mstFavList(pkrFavoritesList.SelectedIndex - 1).lKey.ToString)

                    ' After a rename, the list is reloaded with the same key so the renamed entry
                    ' stays selected. After an insert, it is reloaded with 0 so the picker falls
                    ' back to the placeholder.
                    LoadFavoritesList(mstFavList(pkrFavoritesList.SelectedIndex - 1).lKey)
                Else
                    ' New - Add a new Favorites List
                    gadoCustomList.Execute("INSERT INTO FavoritesList (Description, SpellDB) " &
                                        "VALUES ('" & msInputBoxReturn & "'," &
                                            CInt(geSpellFormat).ToString & ");")

                    LoadFavoritesList(0)
                End If
            End If

            mbEditFavName = False

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

    Private Sub imgInputBoxCancel_Tapped(s As Object, e As Object)

        Try

            ' Cancelling clears the rename flag, so the next OK is treated as a new list unless
            ' the flag is set again.
            mbEditFavName = False
            txtInputBoxText.Unfocus()
            msInputBoxReturn = String.Empty
            ablInputBox.IsVisible = False

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

#End Region

    Private Sub LoadFavoritesList(lFavListKey As Long)

        Dim adoList As New clsADOLite.Recordset

        Try

            ' Prepare the dropdown list with all Favorites Lists
            adoList.Open("SELECT * FROM FavoritesList WHERE SPELLDB = " &
                         CInt(geSpellFormat).ToString & " ORDER BY Description;", gadoCustomList)

            ' Slot 0 is created up front with key 0 as an "unused" marker. The loop fills it with
            ' the first row and grows the array only once slot 0 holds a real key.
            ReDim mstFavList(0)
            mstFavList(0).lKey = 0

            ' Now load up the Favorites List
            ' Block the Favorites changing event
            mbExitPicker = True
            pkrFavoritesList.Items.Clear()
            pkrFavoritesList.Items.Add("Select Favorite")
            pkrSelectFavChar.Items.Clear()
            lvwFavSpellList.ClearItems()
            lvwFavSpellList.IsVisible = False
            imgFavSpellLevelBracket.IsVisible = False
            pkrFavSpellLevels.IsVisible = False
            imgFavEditName.IsVisible = False

            With adoList
                Dim sFav As String
                ' Tracks the longest description, with a floor of 5, and passes it to the picker
                ' as MaxWidthItem for sizing.
                Dim iLenFav As Integer = 5
                Dim iFavSelectedIndex As Integer

                Do While .EOF = False
                    sFav = .Fields("Description").Value.ToString()
                    If iLenFav < sFav.Length Then iLenFav = sFav.Length
                    pkrFavoritesList.Items.Add(sFav)
                    pkrSelectFavChar.Items.Add(sFav)
                    If mstFavList(0).lKey > 0 Then ReDim Preserve mstFavList(mstFavList.Length)

                    mstFavList(mstFavList.Length - 1).lKey =
                        CLng(.Fields("FavoritesListKey").Value)
                    ' mstFavList.Count equals the 1-based position of this row, which is also its
                    ' picker index because of the placeholder. Example: rows A (key 7) and B (key
                    ' 9) with lFavListKey 9 give index 2, which is "B". When no key matches, the
                    ' index stays 0 and the placeholder is selected.
                    If mstFavList(mstFavList.Length - 1).lKey = lFavListKey Then _
                        iFavSelectedIndex = mstFavList.Count

                    mstFavList(mstFavList.Length - 1).sDescription = sFav
                    .MoveNext()
                Loop

                .Close()

                ' Now display...
                pkrFavoritesList.SelectedIndex = iFavSelectedIndex
                pkrFavoritesList.MaxWidthItem = iLenFav
                pkrFavoritesList.CurrentFontSize = CInt(25 * mdblFontResize)

                ' With no list selected, the level picker is reset to its single "All" entry. The
                ' flag is raised again first because the earlier raise may already have been
                ' consumed.
                If iFavSelectedIndex = 0 Then
                    pkrFavSpellLevels.Items.Clear()
                    pkrFavSpellLevels.Items.Add("Spell Levels: All")
                    mbExitPicker = True
                    pkrFavSpellLevels.SelectedIndex = 0
                End If

            End With

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)

        End Try

    End Sub

    Private Sub LoadFavoriteSpells(bLoadAllSpells As Boolean)

        Dim adoList As New clsADOLite.Recordset
        Dim adoSpells As New clsADOLite.Recordset
        Dim iSpellCnt As Integer
        Dim sSpellNames As String = String.Empty

        Dim sLevel As String
        Dim sSelectedLevel As String = String.Empty
        Dim sPrevSpellDisplay As String = String.Empty

        Dim sSpellInfo As String
        Dim sSpellName As String
        Dim sSpellID As String
        Dim lSpellID As Long

        Try

            ' Hide the Delete Favorite Spells button until it is all set up
            imgFavSpellDelete.IsVisible = False
            scvFavSpellInfo.IsVisible = False
            ' Any pending delete selections are discarded, because the shown spells are about to
            ' change.
            miFavoritesSpellDeleteCheckedCount = 0
            mlstsFavSpellChecked.Clear()

            ' make sure there is a favorite list selected
            If pkrFavoritesList.SelectedIndex < 1 Then Exit Sub
            imgFavSpellLevelBracket.IsVisible = True
            pkrFavSpellLevels.IsVisible = True

            ' First build the WHERE clause
            adoList.Open("SELECT * FROM FavoriteSpells WHERE FavoritesListKey=" &
                         mstFavList(pkrFavoritesList.SelectedIndex - 1).lKey.ToString, gadoCustomList)

            With adoList
                Do While .EOF = False
                    ' Builds an OR chain of key tests. Example: saved keys 3 and 8 give "
                    ' SpellsList.SpellsListKey = 3 OR  SpellsList.SpellsListKey = 8". An empty
                    ' list leaves the string empty and exits after the list view is cleared.
                    sSpellNames = sSpellNames & " SpellsList.SpellsListKey = " &
                                .Fields("SpellsListKey").Value.ToString
                    .MoveNext()
                    If .EOF = False Then sSpellNames = sSpellNames & " OR "
                Loop

                .Close()
                lvwFavSpellList.ClearItems()
                If sSpellNames.Length = 0 Then Exit Sub

                ' Check if we wanat to reload the spell level box
                If bLoadAllSpells = True Then
                    ' Pre Load the spell levels box with "All"
                    mbExitPicker = True
                    pkrFavSpellLevels.Items.Clear()
                    pkrFavSpellLevels.Items.Add("Spell Levels: All")
                    mbExitPicker = True
                    pkrFavSpellLevels.SelectedIndex = 0
                End If

                lvwFavSpellList.CheckBoxVisible = True

                ' Now load up the Spell List Listbox

                If geSpellFormat = SpellFormats.eDnd5 Then
                    sSpellInfo = "SELECT DISTINCT SpellsList.SpellsListKey AS SpellsListKey, SpellsList.SpellName AS SpellName, " &
                                   "SpellsList.Level AS Level FROM SpellsList LEFT JOIN SpellsListClass ON SpellsList.SpellsListKey = SpellsListClass.SpellsListKey " &
                                   "LEFT JOIN Classes ON SpellsListClass.ClassesKey = Classes.ClassesKey  "

                    ' We need to ascertain if we are going to restrict this by user selected spell level...
                    sSpellInfo = sSpellInfo & " WHERE " & sSpellNames

                    sSpellInfo = sSpellInfo & " ORDER BY SpellsList.Level, SpellsList.SpellName"
                ElseIf geSpellFormat = SpellFormats.eRifts Then
                    sSpellInfo = "SELECT SpellsListKey, SpellName, Level FROM SpellsList "

                    ' We need to ascertain if we are going to restrict this by user selected spell level...
                    sSpellInfo = sSpellInfo & " WHERE " & sSpellNames

                    sSpellInfo = sSpellInfo & " ORDER BY Level, SpellName"

                Else
                    sSpellInfo = "SELECT DISTINCT ClassLevel.Level, SpellsList.SpellName, SpellsList.SpellsListKey " &
                                   "FROM SpellsList INNER JOIN ClassLevel ON SpellsList.SpellsListKey = ClassLevel.SpellsListKey "

                    ' We need to ascertain if we are going to restrict this by user selected spell level...
                    sSpellInfo = sSpellInfo & " WHERE " & sSpellNames
                    sSpellInfo = sSpellInfo & " ORDER BY ClassLevel.Level, SpellsList.SpellName"

                End If


                adoSpells.Open(sSpellInfo, gadoSpellsList)

                ' Picker items look like "Level: 3". Substring(6) followed by Trim leaves "3", or
                ' "Cantrip"/"Special" for level 0. The "Spell Levels: All" entry only appears at
                ' index 0, where every level is shown anyway.
                If pkrFavSpellLevels.Items.Count > 0 Then _
                    sSelectedLevel = pkrFavSpellLevels.SelectedItem.ToString.Substring(6).Trim

                Do While adoSpells.EOF = False
                    sSpellID = adoSpells.Fields("SpellsListKey").Value.ToString
                    lSpellID = CLng(adoSpells.Fields("SpellsListKey").Value)
                    sSpellName = adoSpells.Fields("SpellName").Value.ToString.Replace("`", "'")
                    iSpellCnt += 1
                    sLevel = adoSpells.Fields("Level").Value.ToString
                    ' Level 0 is shown as "Special" for Rifts and as "Cantrip" otherwise. That
                    ' label is also what the level picker stores and what the filter compares
                    ' against.
                    If sLevel = "0" Then
                        If geSpellFormat = SpellFormats.eRifts Then
                            sLevel = "Special"
                        Else
                            sLevel = "Cantrip"
                        End If
                    End If

                    ' Because rows arrive sorted by level, a new level value marks the start of a
                    ' group. A header row is added only in the "All" view, and a picker entry is
                    ' added only while the picker is being rebuilt.
                    If sPrevSpellDisplay <> sLevel Then
                        If pkrFavSpellLevels.SelectedIndex = 0 Then _
                            lvwFavSpellList.AddItem("LEVEL: " & sLevel.ToUpper, String.Empty, True)
                        If bLoadAllSpells = True Then pkrFavSpellLevels.Items.Add("Level: " & sLevel)
                    End If

                    sPrevSpellDisplay = sLevel

                    ' Check if This item should be displayed based on Users spellector
                    If pkrFavSpellLevels.SelectedIndex = 0 Or sLevel = sSelectedLevel Then _
                        lvwFavSpellList.AddItem(sSpellName, "lblFavSpellList" & sSpellID, False)

                    adoSpells.MoveNext()
                Loop

                adoSpells.Close()

                lvwFavSpellList.GetItemCount()
                ' The list view stays hidden when the level filter leaves no rows.
                lvwFavSpellList.IsVisible = (lvwFavSpellList.ItemCount <> 0)

            End With

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)

        End Try

    End Sub

    Private Sub pkrFavoritesList_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles pkrFavoritesList.SelectedIndexChanged

        Try

            ' The edit, delete, spell list and level controls are shown only when a real list
            ' (index above 0) is selected.
            imgFavoritesDelete.IsVisible = pkrFavoritesList.SelectedIndex <> 0
            imgFavEditName.IsVisible = imgFavoritesDelete.IsVisible
            lvwFavSpellList.IsVisible = imgFavoritesDelete.IsVisible
            pkrFavSpellLevels.IsVisible = imgFavoritesDelete.IsVisible
            imgFavSpellLevelBracket.IsVisible = imgFavoritesDelete.IsVisible
            ' Consumes the one-shot suppression set by LoadFavoritesList, after visibility has
            ' been updated but before any reload.
            If mbExitPicker = True Then
                mbExitPicker = False
                Exit Sub
            End If

            ' the second parameter forces the spell level picker to reload.
            LoadFavoriteSpells(pkrFavoritesList.SelectedIndex <> 0)

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)

        End Try

    End Sub

    Private Sub SetSortVisible(bVisible As Boolean)

        Try

            lblSortBy.IsVisible = bVisible
            lblSortByDisplay.IsVisible = bVisible
            imgSort.IsVisible = bVisible

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

#Region "Custom Spell Lists"

    Private Sub lvwSpellList_ItemCheck(Checked As Boolean, TagValue As Object) _
        Handles lvwSearchSpellList.ItemCheck

        Dim sSpellID As String
        Dim iFavIndex As Integer

        Try
            ' We will just add the ID to the Favorites List.
            sSpellID = TagValue.ToString.Substring(12)
            ' The check state argument is ignored. The handler toggles membership by key instead:
            ' an absent key is added and a present one is removed, with miFavoritesCheckedCount
            ' moving in step.
            iFavIndex = mlstsFavChecked.FindIndex(Function(f) f = sSpellID)

            If iFavIndex = -1 Then
                mlstsFavChecked.Add(sSpellID)
                miFavoritesCheckedCount += 1
            Else
                mlstsFavChecked.Remove(mlstsFavChecked(iFavIndex))
                miFavoritesCheckedCount -= 1
            End If

            ' The add-to-favorites button is shown only while at least one spell is checked.
            imgAddSpellsToFav.IsVisible = miFavoritesCheckedCount <> 0

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)

        End Try

    End Sub

#End Region

#Region "Show Ad"

    Private Sub ShowFullAd()

        Try

            If mbAdRemoved = True Then Exit Sub

            ' Counts down on each call. Example: from 3, the second call reaches 1 and shows the
            ' ad. The timer is stopped while the ad shows, then the countdown is reset to 20 and
            ' the timer restarted.
            miAdCountDown -= 1
            If miAdCountDown <= 1 Then
                mtimShowAd.StopTimer()

                DependencyService.Get(Of AdControlInterstitial.IAdInterstitial)().ShowAd()

                miAdCountDown = 20
                mtimShowAd.StartTimer()
            End If

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)

        End Try

    End Sub

    Private Sub mtimShowAd_Tick(sender As Object, e As Object) Handles mtimShowAd.Tick

        Try

            ' Each timer tick shows an interstitial unless ads were removed, and resets the
            ' countdown so ShowFullAd starts again from 20.
            If mbAdRemoved = False Then
                DependencyService.Get(Of AdControlInterstitial.IAdInterstitial)().ShowAd()
                miAdCountDown = 20
            End If

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)

        End Try

    End Sub

#End Region


End Class
