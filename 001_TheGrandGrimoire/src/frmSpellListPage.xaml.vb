' Fills the class, school and level pickers from the spells database, turns the picker choices,
' the name box and, for the Rifts format, an ISP/PPE range into one SQL query, and shows the
' outcome as a message, a single spell's detail or a list. The arrays mstClasses and mstSchools
' hold database keys in the same order as the picker items that follow each picker's placeholder.
' SearchSpell reads the selected index against those arrays, so LoadLevelsClassesSchools has to
' run before any search. The detail methods render HTML held in msDisplayInfoHTML into a scroll
' view. On iOS they first rebuild that scroll view and raise the overlay buttons above it.
Option Strict On
Imports Xamarin.Forms
Imports TheGrandGrimoire.clsADOLite
Partial Public Class frmSpellListPage
    Inherits ContentPage


#Region "Form Methods"
    ''' <summary>
    ''' Index 0 of each picker is a placeholder, so picker index n matches array element n-1. The
    ''' Rifts format skips loading classes and hides sorting by class. It offers levels 1 to 15 with
    ''' level 0 labelled "Special"; the other formats offer levels 1 to 9 with level 0 labelled
    ''' "Cantrip".
    ''' </summary>
    Private Sub LoadLevelsClassesSchools()
        Try
            Dim i As Integer
            ' Highest numbered level added to the level picker. The Rifts branch raises it to 15.
            Dim iMaxLength As Integer = 9
            Dim sSpecial As String = "Cantrip"

            Dim sSQL As String
            Dim sTemp As String
            Dim rs As New Recordset
            With rs
                If gstSelectedBook.eSpellFormat = SpellFormats.eRifts Then
                    iMaxLength = 15
                    sSpecial = "Special"
                    imgSortClass.IsVisible = False
                    lblSortByClass.IsVisible = False
                Else
                    'Default Class
                    sSQL = "SELECT * FROM Classes ORDER BY Class;"
                    .Open(sSQL, gadoSpellsList)
                    ' The single element with key 0 acts as an empty marker. The first row fills
                    ' element 0 without growing the array, and later rows grow it by one because
                    ' element 0 then has a key above zero. Example: three classes give lengths 1,
                    ' 2, 3. This relies on the first stored key being greater than zero.
                    ReDim mstClasses(0)
                    mstClasses(0).lKey = 0
                    pkrClass.Items.Clear()
                    pkrClass.Items.Add("Class")

                    'Load Class Picker with Classes
                    i = 5
                    Do While Not .EOF
                        sTemp = .Fields("Class").Value.ToString
                        If i < sTemp.Length Then i = sTemp.Length
                        pkrClass.Items.Add(sTemp)
                        If mstClasses(0).lKey > 0 Then ReDim Preserve mstClasses(mstClasses.Length)
                        mstClasses(mstClasses.Length - 1).lKey = CLng(.Fields("ClassesKey").Value)
                        mstClasses(mstClasses.Length - 1).sClassName = sTemp
                        .MoveNext()
                    Loop

                    .Close()

                    pkrClass.SelectedIndex = 0
                    pkrClass.MaxWidthItem = i
                    pkrClass.CurrentFontSize = CInt(14 * mdblFontResize)
                End If
                'Load School Picker
                sSQL = "Select * From Schools ORDER BY School"
                .Open(sSQL, gadoSpellsList)
                pkrSchool.Items.Clear()
                pkrSchool.Items.Add("School")
                ReDim mstSchools(0)
                mstSchools(0).lKey = 0
                ' Unlike the class width, this starts at 0, so the "School" placeholder does not
                ' count toward the picker width.
                Dim iLongestSchool As Integer = 0
                Do While Not .EOF
                    sTemp = .Fields("School").Value.ToString
                    If iLongestSchool < sTemp.Length Then iLongestSchool = sTemp.Length
                    pkrSchool.Items.Add(sTemp)
                    If mstSchools(0).lKey > 0 Then ReDim Preserve mstSchools(mstSchools.Length)
                    mstSchools(mstSchools.Length - 1).lKey = CLng(.Fields("SchoolsKey").Value)
                    mstSchools(mstSchools.Length - 1).sSchoolName = sTemp
                    .MoveNext()
                Loop

                .Close()

                pkrSchool.SelectedIndex = 0
                pkrSchool.MaxWidthItem = iLongestSchool
                pkrSchool.CurrentFontSize = CInt(14 * mdblFontResize)
            End With
            'Load Level Picker
            With pkrSpellLevel
                ' Resulting items are "Level" at index 0, the level 0 label at index 1, then "1"
                ' up to iMaxLength. SearchSpell reads the selected item's text rather than its
                ' index.
                .Items.Add("Level")
                .Items.Add(sSpecial)
                For i = 1 To iMaxLength
                    pkrSpellLevel.Items.Add(i.ToString)
                Next

                .SelectedIndex = 0
                ' Seven characters fit both "Cantrip" and "Special", the longest entries.
                .MaxWidthItem = 7
                .CurrentFontSize = CInt(14 * mdblFontResize)
            End With
        Catch Excep As Exception
            CriticalError(Excep)
        End Try

    End Sub

    Private Sub imgSearch_Tapped(sender As Object, e As Object)
        Try
            ' The try block sends errors from the search to CriticalError, so they do not escape
            ' the tap handler.
            Search()
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only digits that make a whole number CInt can take pass, so an empty string or one too
    ''' long returns False. Signs, spaces and decimal points return False.
    ''' </summary>
    Function IsNumeric(ByVal sValue As String) As Boolean
        ' TryParse settles empty and out-of-range text first. The loop then rejects any character
        ' that TryParse allows but is not a digit. Example: "-3" parses, but '-' fails
        ' Char.IsDigit, so the result is False.
        IsNumeric = Integer.TryParse(sValue, Nothing)
        Try
            For Each [cChar] As Char In sValue.ToCharArray
                ' AndAlso keeps the result False once any character fails.
                IsNumeric = IsNumeric AndAlso Char.IsDigit([cChar])
            Next

        Catch Excep As Exception
            CriticalError(Excep)
        End Try

    End Function

    Private Sub SetSpellListVisible(bVisible As Boolean)
        Try
            'Making the spell List disappearing broke the back button
            'to solve this instead of making it disappear when the data
            'was not being displayed I raise the back button to the top
            If Device.RuntimePlatform = "iOS" Then
                scvSearchSpellList.IsVisible = bVisible
                If bVisible = True Then ' raise back button
                    ablBackground.RaiseChild(scvSearchSpellList)
                    ablBackground.RaiseChild(imgMainMenu)
                    ablBackground.RaiseChild(imgHelp)
                End If
            Else

                ' Only iOS uses the scroll view version of the list; other platforms toggle the
                ' list view alone.
                lvwSearchSpellList.IsVisible = bVisible

            End If
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills msCategorySearch with the group headings for the current sort label. Class and School
    ''' copy every picker item, including the placeholder at index 0. Level uses ten fixed entries
    ''' and Name uses eight letter ranges. Any other label leaves the array unchanged.
    ''' </summary>
    Private Sub LoadSearchCategoryArray()
        Try
            Dim i As Integer

            Select Case lblSortByDisplay.Text
                Case "Class"
                    ReDim msCategorySearch(pkrClass.Items.Count - 1)
                    For i = 0 To pkrClass.Items.Count - 1
                        msCategorySearch(i) = pkrClass.Items(i)
                    Next
                Case "Level"
                    ReDim msCategorySearch(9)
                    msCategorySearch(0) = "Cantrip"
                    msCategorySearch(1) = "1"
                    msCategorySearch(2) = "2"
                    msCategorySearch(3) = "3"
                    msCategorySearch(4) = "4"
                    msCategorySearch(5) = "5"
                    msCategorySearch(6) = "6"
                    msCategorySearch(7) = "7"
                    msCategorySearch(8) = "8"
                    msCategorySearch(9) = "9"
                Case "Name"
                    ReDim msCategorySearch(7)
                    msCategorySearch(0) = "A-C"
                    msCategorySearch(1) = "D-F"
                    msCategorySearch(2) = "G-I"
                    msCategorySearch(3) = "J-L"
                    msCategorySearch(4) = "M-O"
                    msCategorySearch(5) = "P-S"
                    msCategorySearch(6) = "T-V"
                    msCategorySearch(7) = "W-Z"
                Case "School"
                    ReDim msCategorySearch(pkrSchool.Items.Count - 1)
                    For i = 0 To pkrSchool.Items.Count - 1
                        msCategorySearch(i) = pkrSchool.Items(i)
                    Next

            End Select

        Catch Excep As Exception
            CriticalError(Excep)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the page to its starting state. The name box gets back the "Search by Name" text
    ''' that SearchSpell treats as no name filter. The sort label goes back to "Name", and the
    ''' favourites selection is cleared.
    ''' </summary>
    Private Sub ClearFields(Optional bAnimateBroom As Boolean = True)
        Try

            ablSort.IsVisible = False
            scvSearchSpellInfo.IsVisible = False

            SetSpellListVisible(False)

            If geSpellFormat = SpellFormats.eRifts Then
                ' "From" and "To" are not digits, so SearchSpell skips the PPE filter until real
                ' numbers are entered.
                txtISPPEFrom.Text = "From"
                txtISPPETo.Text = "To"
            Else

                pkrClass.SelectedIndex = 0
            End If
            pkrSchool.SelectedIndex = 0
            pkrSpellLevel.SelectedIndex = 0
            txtNameValue.Text = "Search by Name"
            lblSortByDisplay.Text = "Name"
            imgSearchBackButton.IsVisible = False
            imgAddSpellsToFav.IsVisible = False
            miFavoritesCheckedCount = 0
            mlstsFavChecked.Clear()
            SetSortVisible(False)
            miFavoritesCheckedCount = 0
            If bAnimateBroom = True Then
                imgClearFieldsAnimate.IsVisible = True
                ablBackground.RaiseChild(imgClearFieldsAnimate)
                imgClearFields.IsVisible = False
                ' Returning False makes the timer fire only once, swapping the animated broom back
                ' to the still image after 1.5 seconds.
                Device.StartTimer(TimeSpan.FromMilliseconds(1500), Function()
                                                                       imgClearFieldsAnimate.IsVisible = False
                                                                       imgClearFields.IsVisible = True
                                                                       Return False
                                                                   End Function)
            End If
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the query in three parts: a SELECT chosen by spell format, a WHERE made from
    ''' whichever filters are set, and an ORDER BY from the sort label. The number of rows returned
    ''' decides which view is shown.
    ''' </summary>
    Private Sub SearchSpell()
        Dim sSQL As String = String.Empty
        Dim sTemp As String = String.Empty
        Dim sSort As String = String.Empty
        Dim sWhere As String = String.Empty

        Try
            SetSpellListVisible(False)
            scvSearchSpellInfo.IsVisible = False

            Dim sSearchColumn() As String
            ReDim sSearchColumn(0)
            'Load up Spell Names
            txtNameValue.Text = txtNameValue.Text.Trim
            sSearchColumn(0) = String.Empty
            'Build SQL with Class or School Key
            If geSpellFormat = SpellFormats.eDnd5 Then
                ' The LEFT JOINs keep spells that have no class rows. A spell linked to several
                ' classes comes back once per class.
                sSQL = "SELECT " &
                                   "SpellsList.SpellsListKey AS SpellsListKey, " &
                                   "SpellsList.SpellName  AS SpellName, " &
                                   "SpellsList.Level AS Level, " &
                                   "Schools.School AS School, " &
                                   "Classes.Class AS Class, " &
                                   "Classes.ClassesKey AS ClassesKey " &
                              "FROM ((SpellsList LEFT JOIN SpellsListClass ON SpellsList.SpellsListKey = SpellsListClass.SpellsListKey) LEFT JOIN Classes ON SpellsListClass.ClassesKey = Classes.ClassesKey) INNER JOIN Schools ON SpellsList.SchoolsKey = Schools.SchoolsKey "
            ElseIf geSpellFormat = SpellFormats.eRifts Then
                ' The Rifts query joins the PPE table and has no class columns; the class picker
                ' is hidden for this format.
                sSQL = "SELECT " &
                                    "SpellsList.SpellsListKey AS SpellsListKey, " &
                                    "SpellsList.SpellName AS SpellName, " &
                                    "SpellsList.Level AS Level, " &
                                    "Schools.School AS School, " &
                                    "SpellsPPE.PPE AS PPE " &
                                     "FROM (SpellsList INNER JOIN SpellsPPE ON SpellsList.SpellsListKey = SpellsPPE.SpellsListKey) INNER JOIN Schools ON SpellsList.SchoolsKey = Schools.SchoolsKey "
            Else
                ' The level here comes from ClassLevel, so the same spell can appear at a
                ' different level for each class.
                sSQL = "SELECT " &
                                   "SpellsList.SpellsListKey AS SpellsListKey, " &
                                   "SpellsList.SpellName  AS SpellName, " &
                                   "ClassLevel.Level AS Level, " &
                                   "Schools.School AS School, " &
                                   "Classes.Class AS Class " &
                              "FROM (SpellsList INNER JOIN Schools ON SpellsList.SchoolsKey = Schools.SchoolsKey) INNER JOIN (Classes INNER JOIN ClassLevel ON Classes.ClassesKey = ClassLevel.ClassesKey) ON SpellsList.SpellsListKey = ClassLevel.SpellsListKey "

            End If
            'Build Where
            'School
            If pkrSchool.SelectedIndex > 0 Then
                ' The placeholder is skipped by subtracting one. Example: picker index 3 reads
                ' mstSchools(2).
                sWhere = "Schools.SchoolsKey=" & mstSchools(pkrSchool.SelectedIndex - 1).lKey.ToString
            End If
            'Spell Level
            If pkrSpellLevel.SelectedIndex > 0 Then
                ' " AND " goes in only when a clause already exists. Clauses join in this order:
                ' school, level, PPE or class, then name.
                If sWhere.Length > 0 Then
                    sWhere &= " AND "
                End If
                sTemp = pkrSpellLevel.SelectedItem.ToString
                ' Cantrips, and Special in Rifts, are stored as level 0.
                If sTemp = "Cantrip" Or sTemp = "Special" Then sTemp = "0"
                sWhere &= "Level = " & sTemp
            End If
            'ISPP/PPE
            If geSpellFormat = SpellFormats.eRifts Then
                ' The range applies only when both boxes hold plain digits, so only digits are
                ' pasted into the SQL. If either box is not numeric, no PPE filter is added.
                If IsNumeric(txtISPPEFrom.Text) And IsNumeric(txtISPPETo.Text) = True Then
                    ' Example: From 10 and To 5 shows the alert, restores the search icon and
                    ' leaves before any query runs.
                    If CInt(txtISPPEFrom.Text) > CInt(txtISPPETo.Text) Then
                        MyBase.DisplayAlert("", "From can not be greater than To on ISP/PPE.", "Ok")
                        imgSearch.IsVisible = True
                        imgSearchAnimate.IsVisible = False
                        Exit Sub
                    Else
                        If sWhere.Length > 0 Then
                            sWhere &= " AND "
                        End If
                        sWhere &= "SpellsPPE.PPE >= " & txtISPPEFrom.Text & " AND SpellsPPE.PPE <= " & txtISPPETo.Text
                    End If
                End If
            Else
                'Class
                If pkrClass.SelectedIndex > 0 Then
                    If sWhere.Length > 0 Then
                        sWhere &= " AND "
                    End If
                    sWhere &= "Classes.ClassesKey = " & mstClasses(pkrClass.SelectedIndex - 1).lKey.ToString
                End If
            End If

            'Spell Names
            If (txtNameValue.Text.Length > 0) And txtNameValue.Text <> "Search by Name" Then
                If sWhere.Length > 0 Then
                    sWhere &= " AND "
                End If
                ' The name is matched anywhere in SpellName. Apostrophes become backticks so they
                ' cannot close the quoted SQL literal.
                sWhere &= "SpellName Like '%" & txtNameValue.Text.Trim.Replace("'", "`") & "%'"
            End If
            'Build Order
            Select Case lblSortByDisplay.Text
                Case "Class"
                    sSort = "Class, SpellName"
                Case "Level"
                    sSort = "Level, SpellName"
                Case "Name"
                    sSort = "SpellName"
                Case "School"
                    sSort = "School, SpellName"
            End Select

            ' The WHERE keyword is added only when at least one filter was set.
            If sWhere.Length > 0 Then sWhere = "WHERE " & sWhere

            sSQL &= sWhere & " ORDER BY " & sSort & ";"
            'Open Recordset with the search
            mrsSearch = New Recordset
            With mrsSearch
                .Open(sSQL, gadoSpellsList)
                ' With no rows, a message label takes the place of the list. With one row, the
                ' detail is shown directly. With more rows, mrsSearch stays open for the list
                ' loader to read.
                If .RecordCount = 0 Then
                    scvSearchSpellInfo.Content = New Label With {.Text = "No Spells were found."}
                    scvSearchSpellInfo.IsVisible = True
                    SetSpellListVisible(False)
                    SetSortVisible(False)
                    imgSearch.IsVisible = True
                    imgSearchAnimate.IsVisible = False
                    .Close()
                ElseIf .RecordCount = 1 Then

                    DisplaySearchSpellInfo(CLng(.Fields("SpellsListKey").Value))
                    imgSearch.IsVisible = True
                    imgSearchAnimate.IsVisible = False
                    .Close()
                Else
                    If Device.RuntimePlatform = "iOS" Then
                        LoadGridSpellListAndroid()
                    Else
                        LoadGridSpellListAndroid()
                    End If
                End If
            End With

            ' This is set after any completed query, even one with no rows. The early exit for a
            ' bad PPE range leaves it unchanged.
            mbSearchReturn = True

            Exit Sub
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records the key in mlCurrentSpellsKey, hides the sort and list views, and renders
    ''' msDisplayInfoHTML as it stands after GetSpellDetail(lKey). The font size scales with width:
    ''' a gdblResizeWidth of 1.25 gives 20.
    ''' </summary>
    Private Sub DisplaySearchSpellInfo(ByVal lKey As Long)
        Try
            mlCurrentSpellsKey = lKey
            Dim b As Double
            b = 16 * gdblResizeWidth
            If Device.RuntimePlatform = "iOS" Then
                ' On iOS the scroll view is replaced by a new one. The back, menu and help images
                ' are then raised so the newly added view does not cover them.
                ablBackground.Children.Remove(scvSearchSpellInfo)
                scvSearchSpellInfo = New ScrollView With {.ClassId = "scvSearchSpellInfo", .HeightRequest = 380 * gdblResizeHeight, .WidthRequest = 369 * gdblResizeWidth, .IsVisible = False, .Margin = ReturnResizedMargin(New Thickness(11, 160, 0, 0))}
                ' This overrides the constructor's margin: the top sits at the bracket's Y plus
                ' its requested height, and the left edge uses the new view's X.
                scvSearchSpellInfo.Margin = New Thickness(scvSearchSpellInfo.X, imgSpellNameBracket.Y + imgSpellNameBracket.HeightRequest, 0, 0)


                ablBackground.Children.Add(scvSearchSpellInfo)
                ablBackground.RaiseChild(imgSearchBackButton)
                ablBackground.RaiseChild(imgMainMenu)
                ablBackground.RaiseChild(imgHelp)

            End If

            SetSortVisible(False)
            SetSpellListVisible(False)

            GetSpellDetail(lKey)

            If Device.RuntimePlatform = "iOS" Then
                'Add Font Color and font size to text
                msDisplayInfoHTML = "<font style='" & "font-size:" & b.ToString & "pt'" & "fireball Color ='#" & mclCustomColor.ToHex.Substring(3) & "'>" & msDisplayInfoHTML & "</font>"
            End If
            imgSearchBackButton.IsVisible = True
            scvSearchSpellInfo.Content = New HtmlFormattedLabelXamForms.clsHtmlFormattedLabel With {.IsVisible = True, _
                                                                                                .TextColor = mclCustomColor, _
                                                                                                .Text = msDisplayInfoHTML, _
                                                                                                .FontSize = b, _
                                                                                                .WidthRequest = 369 * gdblResizeWidth}
            scvSearchSpellInfo.IsVisible = True
            ' The add-to-favourites image is raised inside the search box so it stays above its
            ' siblings once shown.
            imgAddSpellsToFav.Source = ImageSource.FromFile("AddSpellToFav.png")
            imgAddSpellsToFav.IsVisible = True
            ablSearchBox.RaiseChild(imgAddSpellsToFav)

            ' Every detail display ends with a full-screen ad request.
            ShowFullAd()
        Catch ex As Exception
            CriticalError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Favourites counterpart of the search detail view. It hides the favourites list, shows the
    ''' favourites back button and puts the HTML into scvFavSpellInfo. It neither records
    ''' mlCurrentSpellsKey nor changes the sort or search list views.
    ''' </summary>
    Private Sub DisplayFavSpellInfo(ByVal lKey As Long)
        Try
            Dim b As Double
            b = 16 * gdblResizeWidth

            If Device.RuntimePlatform = "iOS" Then
                ablBackground.Children.Remove(scvSearchSpellInfo)
                scvSearchSpellInfo = New ScrollView With {.ClassId = "scvSearchSpellInfo", .HeightRequest = 380 * gdblResizeHeight, .WidthRequest = 369 * gdblResizeWidth, .IsVisible = False, .Margin = ReturnResizedMargin(New Thickness(11, 160, 0, 0))}
                scvSearchSpellInfo.Margin = New Thickness(scvSearchSpellInfo.X, imgSpellNameBracket.Y + imgSpellNameBracket.HeightRequest, 0, 0)


                ablBackground.Children.Add(scvSearchSpellInfo)
                ablBackground.RaiseChild(imgSearchBackButton)
                ablBackground.RaiseChild(imgMainMenu)
                ablBackground.RaiseChild(imgHelp)
            End If
            lvwFavSpellList.IsVisible = False
            GetSpellDetail(lKey)

            If Device.RuntimePlatform = "iOS" Then

                'Add Font Color and font size to text
                msDisplayInfoHTML = "<font style='" & "font-size:" & b.ToString & "pt'" & "fireball Color ='#" & mclCustomColor.ToHex.Substring(3) & "'>" & msDisplayInfoHTML & "</font>"
            End If
            imgFavBackButton.IsVisible = True
            scvFavSpellInfo.Content = New HtmlFormattedLabelXamForms.clsHtmlFormattedLabel With {.IsVisible = True, _
                                                                                                         .TextColor = mclCustomColor, _
                                                                                                         .Text = msDisplayInfoHTML, _
                                                                                                         .FontSize = b, _
                                                                                                         .WidthRequest = 369 * gdblResizeWidth}
            scvFavSpellInfo.IsVisible = True


            ShowFullAd()
        Catch ex As Exception
            CriticalError(ex)
        End Try


    End Sub

#End Region
End Class
