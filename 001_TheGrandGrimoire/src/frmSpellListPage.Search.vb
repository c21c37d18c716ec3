' Runs the search and favorites controls of the spell list page. The range fields keep "From" and
' "To" as placeholder text, and favorite spell check marks are tracked in a list plus a counter
' that drives the delete icon. Search checks the criteria, asks for confirmation when nothing
' narrows the search, hides the result views, and starts SearchSpell on a one-shot 175 ms timer.
' On iOS, LoadGridSpellListIOS rebuilds the results scroll view and grid, then adds rows one at a
' time: each pair of grid children advances the record set and schedules the next row.
Imports Xamarin.Essentials
Imports Xamarin.Forms
Imports Plugin.InAppBilling
Imports Xamarin.Forms.Xaml
Imports System.Runtime.InteropServices
Imports TheGrandGrimoire.ListViewEx

Partial Public Class frmSpellListPage
    Inherits ContentPage

#Region "Shared Events"

    Private Sub btnCancelSpellSearch_Clicked(sender As Object, e As EventArgs) Handles btnCancelSpellSearch.Clicked

        Try

            ' Only sets the shared flag; LoadGridSpellListIOS sets it back to False when a new iOS
            ' load starts.
            mbCancelSpellSearch = True

        Catch ex As Exception
            CriticalError(ex)
        End Try

    End Sub

    Private Sub txtISPPEFrom_Focused(sender As Object, e As FocusEventArgs) Handles _
        txtISPPEFrom.Focused

        Try
            ' "From" is stored in Text as a placeholder, so it is cleared for typing; a real value
            ' is fully selected instead so new input replaces it.
            If txtISPPEFrom.Text = "From" Then
                txtISPPEFrom.Text = String.Empty
            Else
                txtISPPEFrom.CursorPosition = 0
                txtISPPEFrom.SelectionLength = txtISPPEFrom.Text.Length
            End If

        Catch ex As Exception
            CriticalError(ex)
        End Try

    End Sub

    Private Sub txtISPPETo_Focused(sender As Object, e As FocusEventArgs) Handles _
        txtISPPETo.Focused

        Try
            ' Same placeholder rule as the From field, using "To".
            If txtISPPETo.Text = "To" Then
                txtISPPETo.Text = String.Empty
            Else
                txtISPPETo.CursorPosition = 0
                txtISPPETo.SelectionLength = txtISPPETo.Text.Length
            End If
        Catch ex As Exception
            CriticalError(ex)
        End Try

    End Sub

    Private Sub txtISPPEFrom_Unfocused(sender As Object, e As FocusEventArgs) Handles txtISPPEFrom.Unfocused

        Try

            ' Putting the placeholder back keeps the field non-empty, and Search's IsNumeric test
            ' rejects "From".
            If txtISPPEFrom.Text = String.Empty Then txtISPPEFrom.Text = "From"

        Catch ex As Exception
            CriticalError(ex)
        End Try

    End Sub

    Private Sub txtISPPETo_Unfocused(sender As Object, e As FocusEventArgs) Handles txtISPPETo.Unfocused

        Try

            If txtISPPETo.Text = String.Empty Then txtISPPETo.Text = "To"

        Catch ex As Exception
            CriticalError(ex)
        End Try

    End Sub

    Private Sub lvwFavSpellList_ItemClick(TagValue As Object) Handles lvwFavSpellList.ItemClick

        Try

            If TagValue.ToString.Length = 0 Then Exit Sub

            ' The tag carries a 15-character prefix before the numeric spell ID; a non-empty tag
            ' shorter than that, or a non-numeric rest, throws and goes to CriticalError.
            DisplayFavSpellInfo(CLng(TagValue.ToString.Substring(15)))

        Catch ex As Exception
            CriticalError(ex)
        End Try

    End Sub

    Private Sub lvwFavSpellList_ItemCheck(Checked As Boolean, TagValue As Object) Handles lvwFavSpellList.ItemCheck

        Try

            If TagValue.ToString.Length = 0 Then Exit Sub

            ' The ID string after the prefix is the key kept in the checked list.
            Dim lsSpellID = TagValue.ToString.Substring(15)

            'Find favorite spell in checked list
            Dim liFavSpIndex = mlstsFavSpellChecked.FindIndex(Function(s) s = lsSpellID)
            'If the favorite spell is not in the list, add it
            If liFavSpIndex = -1 Then
                mlstsFavSpellChecked.Add(lsSpellID)
                ' The counter moves with each add and remove, so it matches the list's count.
                miFavoritesSpellDeleteCheckedCount += 1

                'However, if it is found in the list, remove it
            Else
                ' Removes the item at the found index, which is the only copy because an ID is
                ' added only when absent.
                mlstsFavSpellChecked.Remove(mlstsFavSpellChecked(liFavSpIndex))
                miFavoritesSpellDeleteCheckedCount -= 1
            End If

            'If no favorite spells are selected, hide the deletion image
            imgFavSpellDelete.IsVisible = (Not miFavoritesSpellDeleteCheckedCount = 0)

            ' Raised so the delete icon is drawn above the favorites list.
            ablFavoritesList.RaiseChild(imgFavSpellDelete)

        Catch ex As Exception
            CriticalError(ex)
        End Try

    End Sub

    Private Sub pkrFavSpellLevels_SelectedIndexChanged(sender As Object, e As EventArgs) Handles _
        pkrFavSpellLevels.SelectedIndexChanged

        Try

            ' Code that changes the picker can set this flag to skip one reload; clearing it lets
            ' the next change reload normally.
            If mbExitPicker Then
                mbExitPicker = False
                Exit Sub
            End If

            LoadFavoriteSpells(False)

        Catch ex As Exception
            CriticalError(ex)
        End Try

    End Sub

    Private Sub txtInputBoxText_Completed(sender As Object, e As EventArgs) Handles txtInputBoxText.Completed

        Try

            ' Pressing Return in the input box acts like tapping OK, with no sender or arguments.
            imgInputBoxOK_Tapped(Nothing, Nothing)

            txtInputBoxText.Unfocus()

        Catch ex As Exception
            CriticalError(ex)
        End Try

    End Sub

    Private Sub pkrSelectFavChar_SelectedIndexChanged(sender As Object, e As EventArgs) Handles _
        pkrSelectFavChar.SelectedIndexChanged

        Try

            ' An index of -1 means nothing is selected, so no spells are added.
            If pkrSelectFavChar.SelectedIndex > -1 Then AddSpellsToFavsList(pkrSelectFavChar.SelectedIndex)

        Catch ex As Exception
            CriticalError(ex)
        End Try

    End Sub

#End Region

#Region "Methods"

    Private Async Sub LoadCustomGraphic()

        Try

            ' The Await makes sure the custom background is loaded before GetFileMemStream is
            ' asked for its stream.
            Await LoadCustomBackground(gstPurchasedFormats.sCustomBackFormat)

            imgPageBackground.Source = ImageSource.FromStream(AddressOf GetFileMemStream)

        Catch ex As Exception
            CriticalError(ex)
        End Try

    End Sub

    Private Async Sub Search()

        Try

            'Check to see that any value in the range search is a number
            Dim lbValidISPPs As Boolean

            ' For Rifts, the range fields count as a criterion: From "5", To "To" gives True; From
            ' "From", To "10" gives True; From "5", To "x" gives False because To is checked last.
            If geSpellFormat = SpellFormats.eRifts Then

                If txtISPPEFrom.Text.Length > 0 AndAlso IsNumeric(txtISPPEFrom.Text) Then
                    lbValidISPPs = True
                End If

                If txtISPPETo.Text.Length > 0 Then
                    If IsNumeric(txtISPPETo.Text) Then
                        lbValidISPPs = True
                    Else
                        lbValidISPPs = False
                    End If
                End If
            Else
                ' For other formats the class picker is the criterion, with index 0 meaning no
                ' class chosen.
                lbValidISPPs = (pkrClass.SelectedIndex <> 0)
            End If


            ' Only when no criterion is set does the user get asked; LoadSearchCategoryArray runs
            ' before the question, even if they then decline.
            If lbValidISPPs = False And pkrSpellLevel.SelectedIndex = 0 And
                pkrSchool.SelectedIndex = 0 And txtNameValue.Text = "Search by Name" Then

                LoadSearchCategoryArray()

                ' Asking the user if they are sure, as this search may take a long time
                Dim lbConfirmSearchAll = Await DisplayAlert(String.Empty, "Are you sure you want to search all spells? This may take minutes and some animations may freeze.", "Yes",
                                                     "No")

                ' Declining puts back the search button and hides the animation, leaving the page
                ' as it was.
                If lbConfirmSearchAll = False Then
                    imgSearch.IsVisible = True
                    imgSearchAnimate.IsVisible = False
                    Exit Sub
                End If
            End If

            imgSearch.IsVisible = False

            ablSort.IsVisible = False
            imgSearchBackButton.IsVisible = False
            scvSearchSpellInfo.IsVisible = False
            SetSpellListVisible(False)

            imgSearchAnimate.IsVisible = True
            imgAddSpellsToFav.IsVisible = False
            miFavoritesCheckedCount = 0
            mlstsFavChecked.Clear()

            ' Returning False makes the timer fire once; the 175 ms delay lets the hidden views
            ' and the animation draw before SearchSpell runs.
            Device.StartTimer(TimeSpan.FromMilliseconds(175), Function()
                                                                  SearchSpell()
                                                                  Return False
                                                              End Function)

        Catch ex As Exception
            CriticalError(ex)
        End Try

    End Sub

    Private Async Sub LoadGridSpellListIOS()

        Try

            ' The old scroll view is dropped and replaced, so results from an earlier search do
            ' not remain.
            ablBackground.Children.Remove(scvSearchSpellList)

            scvSearchSpellList = New ScrollView With {
                .IsVisible = False,
                .ClassId = "scvSearchSpellList",
                .HeightRequest = 355 * gdblResizeHeight,
                .WidthRequest = 375 * gdblResizeWidth,
                .Margin = ReturnResizedMargin(New Thickness(11, 191, 0, 0))
            }

            ablBackground.Children.Add(scvSearchSpellList)

            ' The two-value Thickness sets the left/right margin to X and the top/bottom margin to
            ' the bottom of the sort image, overriding the initializer's margin.
            scvSearchSpellList.Margin = New Thickness(scvSearchSpellList.X, imgSort.Y + imgSort.HeightRequest)
            scvSearchSpellList.Content = Nothing

            ' Columns take 10% and 90% of the width; at a resize factor of 1 that is 37.5 and
            ' 337.5 of 375.
            mpsGridSpellMetrics.dblCol1Width = scvSearchSpellList.WidthRequest * 0.1
            mpsGridSpellMetrics.dblCol2Width = scvSearchSpellList.WidthRequest * 0.9
            ' Each row is 5% of the original screen height; the font is 21 scaled by width and cut
            ' to an integer.
            mpsGridSpellMetrics.dblRowHeight = miOriginalScreenHeight * 0.05
            mpsGridSpellMetrics.dblFontSize = CInt(21 * gdblResizeWidth)

            mgrdSpellList = New Grid With {
                .WidthRequest = scvSearchSpellList.WidthRequest,
                .Margin = New Thickness(0, 0, 0, 0)
            }

            mgrdSpellList.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(mpsGridSpellMetrics.dblCol1Width, GridUnitType.Absolute)})
            mgrdSpellList.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(mpsGridSpellMetrics.dblCol2Width, GridUnitType.Absolute)})
            mgrdSpellList.RowSpacing = 0

            ' A row adds two children to the grid; on the second, the counter resets, the record
            ' set moves on, and the next row is added 100 ms later, so rows appear one at a time
            ' between UI updates.
            AddHandler mgrdSpellList.ChildAdded, Sub()
                                                     miChildAddedGridIOS += 1

                                                     If miChildAddedGridIOS = 2 Then
                                                         miChildAddedGridIOS = 0
                                                         mrsSearch.MoveNext()
                                                         Device.StartTimer(New TimeSpan(0, 0, 0, 0, 100), Function()
                                                                                                              AddRowToGridSpellListIOS()
                                                                                                              Return False
                                                                                                          End Function)
                                                     End If
                                                 End Sub

            scvSearchSpellList.Content = mgrdSpellList

            ablSpellSearchIOs.IsVisible = True
            ablBackground.RaiseChild(lblSpellSearchProgress)

            ' Cancel flag, totals, progress and previous name are reset before the first row is
            ' added.
            mbCancelSpellSearch = False
            miTotalRecords = mrsSearch.RecordCount
            miPrevComplete = 0
            miChildAddedGridIOS = 0
            msSpellNamePrev = String.Empty

            ' Progress starts at zero of the record set's RecordCount.
            lblSpellSearchProgress.Text = "Processing spells 0 / " & miTotalRecords.ToString & vbCrLf & "0%"

            ' The short delay lets the progress panel appear before rows start being added.
            Await Task.Delay(125)

            ' Adding the first row starts the chain that the ChildAdded handler keeps going.
            AddRowToGridSpellListIOS()

        Catch ex As Exception
            CriticalError(ex)
        End Try

    End Sub

#End Region

End Class
