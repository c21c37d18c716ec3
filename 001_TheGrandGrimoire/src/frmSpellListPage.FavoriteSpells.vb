Imports Plugin.InAppBilling
Imports Xamarin.Forms
Imports Xamarin.Essentials

Partial Public Class frmSpellListPage
    Inherits ContentPage

    ''' <summary>
    ''' Picker entries are offset by one from mstFavList, so mstFavList(SelectedIndex - 1) is the
    ''' record for the selected list; the picker's first entry has no list record.
    ''' </summary>
    Private Async Sub imgFavoritesDelete_Tapped(sender As Object, e As Object)
        Try
            Dim sMessage As String

            sMessage = "Are you sure you want to delete the Favorite -'" & pkrFavoritesList.SelectedItem.ToString & "' ?"

            If Await DisplayAlert(String.Empty, sMessage, "Yes", "No") = True Then
                ' The list row and its spell rows are removed by the same key, so no spell rows
                ' are left pointing at a deleted list.
                gadoCustomList.Execute("DELETE FROM FavoritesList WHERE FavoritesListKey = " & mstFavList(pkrFavoritesList.SelectedIndex - 1).lKey.ToString & ";")
                gadoCustomList.Execute("DELETE FROM FavoriteSpells WHERE FavoritesListKey = " & mstFavList(pkrFavoritesList.SelectedIndex - 1).lKey.ToString & ";")

                ' The picker still shows the deleted name here, so this message must be built
                ' before LoadFavoritesList(0) reloads the picker.
                Await DisplayAlert(String.Empty, "Favorite -'" & pkrFavoritesList.SelectedItem.ToString & "' has been removed.", "OK")

                LoadFavoritesList(0)
            End If

        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    Private Async Sub ReturnToSelectScreen()
        Try
            ' This sub is used to return to main Page

            If Await DisplayAlert(String.Empty, "Are you sure you want to return to the selection menu?", "Yes", "No") = True Then
                ' The ad timer is stopped so it does not keep running after this page is replaced.
                mtimShowAd.StopTimer()

                Application.Current.MainPage = New frmSelectScreen
            End If
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    Private Async Sub MainPage_Appearing(sender As Object, e As EventArgs) Handles Me.Appearing
        Try
            ' This event will run once every time the page switches to the form so any new data added to the
            ' form can be viewed right away. It also update the form so it can become reactive to the form being
            ' resumed after it has been sent to the background or has been closed and reopened

            If giBackgroundKey = FavoritesBackground.eCustomBackground Then
                ' Only reload custom background if user has user it

                Await LoadCustomBackground(gstPurchasedFormats.sCustomBackFormat)

                LoadCustomGraphic()
            End If

            If Device.RuntimePlatform = "Android" Then
                If geSpellFormat <> SpellFormats.eRifts Then
                    pkrClass.ResizeFont()
                End If

                pkrSchool.ResizeFont()
                pkrSpellLevel.ResizeFont()
            End If

        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    Private Async Sub AddSpellsToFavsList(iFavListIndex As Integer)
        ' This sub adds a spells to the selected favorite list

        Dim rsFavList As New clsADOLite.Recordset

        Try
            Dim sFavListKey As String
            Dim sSQL As String
            Dim sFavListName As String
            Dim sMessage As String
            Dim sSpellsKey As String
            Dim arlSpellsKey() As String

            sFavListName = mstFavList(iFavListIndex).sDescription

            ' Forms the possessive in any letter case, e.g. "Mages" becomes "Mages'" and "Wizard"
            ' becomes "Wizard's".
            If sFavListName.ToUpper.EndsWith("S") Then
                sFavListName &= "'"
            Else
                sFavListName &= "'s"
            End If

            ' Confirmation is asked only when the picker holds exactly two entries; with any other
            ' count the spells are added without a prompt.
            If pkrFavoritesList.Items.Count = 2 Then
                If lvwSearchSpellList.IsVisible = False Or mlstsFavChecked.Count = 1 Then
                    sMessage = "Add spell to " & sFavListName & " list?"
                Else
                    sMessage = "Add selected spells to " & sFavListName & " list?"
                End If

                If Await DisplayAlert(String.Empty, sMessage, "Yes", "No") = False Then
                    Exit Sub
                End If
            End If

            ' Get the Key for a spell on the displayed list using the currently highlighted row.

            sFavListKey = mstFavList(iFavListIndex).lKey.ToString

            ' The single-spell view adds the current spell, and the visible list view adds every
            ' checked spell.
            If lvwSearchSpellList.IsVisible = False Then
                ReDim arlSpellsKey(0)
                arlSpellsKey(0) = mlCurrentSpellsKey.ToString
            Else
                arlSpellsKey = mlstsFavChecked.ToArray
            End If

            ' Spells already on the list are skipped, so repeating an add never creates duplicate
            ' rows.
            For Each sSpellsKey In arlSpellsKey
                ' Check if the spell is already on the selected favorites list, if is on the list, then do nothing

                sSQL = "SELECT * FROM FavoriteSpells " & _
              " WHERE FavoritesListKey=" & sFavListKey & " AND SpellsListKey=" & sSpellsKey & ";"

                With rsFavList
                    .Open(sSQL, gadoCustomList)

                    If .RecordCount = 0 Then
                        gadoCustomList.Execute("INSERT INTO FavoriteSpells (FavoritesListKey,SpellsListKey) VALUES (" & sFavListKey & "," & sSpellsKey & ");")
                    End If

                    ' The same recordset is reopened for every key, so it must be closed before
                    ' the next pass.
                    .Close()
                End With
            Next


            ' The displayed spells are reloaded only when the target list is the one shown. The
            ' match is by description, so a list with the same name also triggers the reload.
            If mstFavList(iFavListIndex).sDescription = pkrFavoritesList.SelectedItem.ToString Then
                LoadFavoriteSpells(True)
            End If

            sMessage = "Spell"

            ' The count includes spells that were already on the list and were skipped.
            If arlSpellsKey.Length > 1 Then
                sMessage &= "s"
            End If

            sMessage &= " added to " & sFavListName & " list."

            Await DisplayAlert(String.Empty, sMessage, "Ok")

        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    Private Async Sub imgFavSpellDelete_Tapped(sender As Object, e As Object)
        Try
            If Await DisplayAlert(String.Empty, "Are you sure you want to remove selected spells from this list?", "Yes", "No") = True Then
                For Each sSpellsKey In mlstsFavSpellChecked
                    gadoCustomList.Execute("DELETE FROM FavoriteSpells WHERE FavoritesListKey = " & mstFavList(pkrFavoritesList.SelectedIndex - 1).lKey.ToString & " AND SpellsListKey = " & sSpellsKey)
                Next

                LoadFavoriteSpells(False)
            End If

        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    Private Sub PageAppeared(sender As Object, e As EventArgs)
        Try
            ' Back from the help page: put back the filters and name that imgHelp_Tapped saved.
            If gbHelpPageNavigate Then
                pkrSpellLevel.SelectedIndex = giLevelIndex
                If geSpellFormat <> SpellFormats.eRifts Then pkrClass.SelectedIndex = giClassIndex
                pkrSchool.SelectedIndex = giSchoolIndex
                txtNameValue.Text = gsCustomSearch
                gbHelpPageNavigate = False
            End If
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    Private Sub AddSpellsToFavorites(sender As Object, e As Object)
        Try
            ' With one list the spells go straight to it; otherwise the hidden picker asks which list.
            If pkrSelectFavChar.Items.Count = 1 Then
                AddSpellsToFavsList(0)
            Else
                pkrSelectFavChar.SelectedIndex = -1
                pkrSelectFavChar.Focus()
            End If
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    Private Sub FavSpellBack(sender As Object, e As Object)
        Try
            scvFavSpellInfo.IsVisible = False
            imgFavBackButton.IsVisible = False
            lvwFavSpellList.IsVisible = True
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    Private Sub EditFavoriteName(sender As Object, e As Object)
        Try
            mbEditFavName = True
            InputBox("What is the new name of your favorite list?", pkrFavoritesList.SelectedItem.ToString.Replace("`", "'"))
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    Private Sub chkSpells_CheckChanged(sender As Object, e As CheckedChangedEventArgs)
        ' The check box's ClassId carries the same "lblSpellList" + key tag as a list row.
        lvwSpellList_ItemCheck(e.Value, CType(sender, CheckBox).ClassId)
    End Sub

    Private Structure Classes
        Dim sClassName As String
        Dim lKey As Long
    End Structure

    Private Structure FavoritesList
        Dim sDescription As String
        Dim lKey As Long
    End Structure

    Private Structure Schools
        Dim sSchoolName As String
        Dim lKey As Long
    End Structure

    Private Structure stGridSpellMetrics
        Dim dblCol1Width As Double
        Dim dblCol2Width As Double
        Dim dblFontSize As Double
        Dim dblRowHeight As Double
    End Structure
End Class
