' Builds a spell's detail view and the search result list on a page that supports several rule
' systems, and the global spell format decides which fields, labels and lookups appear.
' GetSpellDetail reads one spell row plus related class, subclass, domain, book and school data.
' It appends HTML fragments through AddTextBlockLine into msDisplayInfoHTML, which it clears
' first. Search results come from the shared mrsSearch recordset: on Android they fill a list view
' in one pass, and on iOS one record is added to a grid per timer tick until the records run out
' or the search is cancelled. Tapping an iOS result label, or finding exactly one spell, opens
' that spell through DisplaySearchSpellInfo, and the back and next buttons switch which panels are
' visible.
Imports TheGrandGrimoire.clsADOLite
Imports Plugin.InAppBilling
Imports Xamarin.Forms


Partial Public Class frmSpellListPage
    Inherits ContentPage

    ''' <summary>
    ''' Composes the HTML for spell lKey in a fixed order: name, then book or classes and levels,
    ''' domains, school, format-specific fields and finally the decrypted description. Each label is
    ''' added in bold and each value plain, with "&lt;br /&gt;" ending lines. Any exception goes to
    ''' CriticalError, and whatever HTML was appended before it stays in place.
    ''' </summary>
    Private Sub GetSpellDetail(lKey As Long)

        Dim sDomain As String = String.Empty
        Dim sLevel As String = String.Empty
        Dim sClass As String = String.Empty
        Dim sLevelC As String = String.Empty
        ' Line breaks are HTML tags because the output is rendered as HTML, not plain text.
        Dim sCrLf As String = "<br />"
        Dim sSQL As String
        Dim sSpellLevel As String
        ' sClasses is reused: first for the class list, then for the subclass list.
        Dim sClasses As String = String.Empty
        Dim sLastClass As String = String.Empty

        Try

            Dim rsSpell As New clsADOLite.Recordset
            Dim rsSpellPart As New clsADOLite.Recordset

            sSQL = "SELECT * FROM SpellsList WHERE SpellsListKey=" & lKey.ToString & ";"

            ' Cleared here so each call starts a fresh document instead of appending to the
            ' previous spell.
            msDisplayInfoHTML = String.Empty

            With rsSpell

                .Open(sSQL, modTheGrandGrimoire.gadoSpellsList)
                AddTextBlockLine("Name: ", True)
                ' Stored text uses a backtick where an apostrophe belongs, so displayed text
                ' fields are converted back.
                AddTextBlockLine(.Fields("SpellName").Value.ToString.Replace("`", "'"))
                AddTextBlockLine(sCrLf)

                If modTheGrandGrimoire.geSpellFormat = SpellFormats.eRifts Then

                    ' Rifts spells show their source book in place of class lists, looked up
                    ' through the spell row's BooksKey.
                    rsSpellPart.Open("Select * FROM Books WHERE BooksKey = " &
                                     rsSpell.Fields("BooksKey").Value.ToString, modTheGrandGrimoire.gadoSpellsList)
                    AddTextBlockLine("Book: ", True)
                    AddTextBlockLine(rsSpellPart.Fields("Book").Value.ToString.Replace("`", "'"))
                    AddTextBlockLine(sCrLf)
                    rsSpellPart.Close()

                End If

                If modTheGrandGrimoire.geSpellFormat <> SpellFormats.eRifts Then

                    If modTheGrandGrimoire.geSpellFormat = SpellFormats.eDnd5 Then

                        ' In D&D 5 the spell's own Level field supplies the level, so only class
                        ' names are fetched here.
                        sSQL = "SELECT Classes.Class FROM Classes INNER JOIN SpellsListClass ON Classes.ClassesKey = SpellsListClass.ClassesKey WHERE SpellsListClass.SpellsListKey=" &
                            lKey.ToString & " ORDER BY Classes.Class;"

                    Else

                        ' Other non-Rifts formats store a level per class in ClassLevel, so each
                        ' row is a class with its level, ordered by class name.
                        sSQL = "SELECT Classes.Class, ClassLevel.Level FROM Classes INNER JOIN ClassLevel ON Classes.ClassesKey = ClassLevel.ClassesKey WHERE ClassLevel.SpellsListKey = " &
                        lKey.ToString & " ORDER BY Classes.Class;"

                    End If

                    ' This recordset stays open and is read by the branches below; for Rifts
                    ' nothing is opened here.
                    rsSpellPart.Open(sSQL, modTheGrandGrimoire.gadoSpellsList)

                End If


                If modTheGrandGrimoire.geSpellFormat = SpellFormats.eDnd5 Then

                    sSpellLevel = .Fields("Level").Value.ToString

                    ' Level 0 in D&D 5 is shown as "Cantrip".
                    If sSpellLevel = "0" Then sSpellLevel = "Cantrip"

                    AddTextBlockLine("Level: ", True)
                    AddTextBlockLine(sSpellLevel)
                    AddTextBlockLine(sCrLf)
                    AddTextBlockLine("Class: ", True)

                    With rsSpellPart

                        Do Until .EOF
                            ' Class rows come sorted by name, so comparing with the previous name
                            ' drops repeated classes that sit next to each other.
                            If sLastClass <> .Fields("Class").Value.ToString Then

                                sClasses += .Fields("Class").Value.ToString
                                sLastClass = .Fields("Class").Value.ToString

                                ' EOF is tested before MoveNext, so on the current row it is still
                                ' False and ", " follows every class; the trailing separator is
                                ' removed below.
                                If .EOF = False Then sClasses += ", "

                            End If
                            .MoveNext()

                        Loop

                    End With

                    rsSpellPart.Close()
                    ' Trim drops the final space of the last ", " and the EndsWith check removes
                    ' the comma, e.g. "Bard, Wizard, " becomes "Bard, Wizard".
                    sClasses = sClasses.Trim

                    If sClasses.EndsWith(",") Then

                        sClasses = sClasses.Substring(0, sClasses.Length - 1)

                    End If

                    AddTextBlockLine(sClasses)
                    AddTextBlockLine(sCrLf)

                    ' Subclasses are joined through SpellsListSubClass; the SubClass line is
                    ' written only when at least one row matches.
                    sSQL = "SELECT SubClasses.* FROM SubClasses, SpellsListSubClass WHERE SpellsListSubClass.SubClassesKey = SubClasses.SubClassesKey AND SpellsListSubClass.SpellsListKey = " & lKey.ToString


                    rsSpellPart.Open(sSQL, modTheGrandGrimoire.gadoSpellsList)

                    If rsSpellPart.RecordCount > 0 Then

                        sClasses = String.Empty

                        Do Until rsSpellPart.EOF

                            sClasses += rsSpellPart.Fields("SubClass").Value.ToString
                            rsSpellPart.MoveNext()

                            ' Here MoveNext runs first, so the separator is added only between
                            ' names and no trimming is needed.
                            If rsSpellPart.EOF = False Then sClasses += ", "

                        Loop

                        AddTextBlockLine("SubClass: ", True)
                        AddTextBlockLine(sClasses)
                        AddTextBlockLine(sCrLf)

                    End If

                    rsSpellPart.Close()

                Else

                    If modTheGrandGrimoire.geSpellFormat = SpellFormats.eRifts Then

                        sSpellLevel = .Fields("Level").Value.ToString

                        ' Rifts uses "Special" for level 0 rather than "Cantrip".
                        If sSpellLevel = "0" Then sSpellLevel = "Special"

                        AddTextBlockLine("Level: ", True)
                        AddTextBlockLine(sSpellLevel)
                        AddTextBlockLine(sCrLf)

                    Else

                        ' Class and level pairs are packed up to two per line. A row is held in
                        ' sClass and sLevel until the next row arrives, and then the held pair is
                        ' written. The new class joins it on the same line when the two name
                        ' lengths total under 30; otherwise a line break is written and the new
                        ' class becomes the held pair.
                        Do Until rsSpellPart.EOF

                            With rsSpellPart


                                If sClass.Length > 0 Then
                                    AddTextBlockLine("Class: ", True)
                                    AddTextBlockLine(sClass & "   ")
                                    AddTextBlockLine("Level: ", True)
                                    AddTextBlockLine(sLevel)

                                    ' Example: held "Cleric  " (8 characters) and next "Wizard"
                                    ' (6) give 14 < 30, producing "Class: Cleric     Level: 2,
                                    ' Wizard  Level: 3" and clearing the held pair. A held name of
                                    ' 22 with a next of 10 gives 32, so the new class waits for
                                    ' the following row.
                                    If sClass.Length + .Fields("Class").Value.ToString.Length < 30 Then
                                        sClass = String.Empty
                                        sLevel = String.Empty
                                        AddTextBlockLine(",  " & .Fields("Class").Value.ToString.Replace("`", "'") & "  ")
                                        AddTextBlockLine("Level: ", True)

                                        sSpellLevel = rsSpellPart.Fields("Level").Value.ToString

                                        If sSpellLevel = "0" Then sSpellLevel = "Cantrip"

                                        AddTextBlockLine(sSpellLevel)
                                        AddTextBlockLine(sCrLf)
                                    Else

                                        AddTextBlockLine(sCrLf)
                                        ' The held class keeps two trailing spaces, which count
                                        ' toward the 30-character limit in the next comparison.
                                        sClass = .Fields("Class").Value.ToString.Replace("`", "'") & "  "
                                        sLevel = rsSpellPart.Fields("Level").Value.ToString

                                        If sLevel = "0" Then sLevel = "Cantrip"

                                    End If

                                Else
                                    sClass = .Fields("Class").Value.ToString.Replace("`", "'") & "  "
                                    sLevel = rsSpellPart.Fields("Level").Value.ToString


                                    If sLevel = "0" Then sLevel = "Cantrip"

                                End If

                            End With

                            rsSpellPart.MoveNext()

                        Loop

                        ' Flushes a class still held after the last row, as happens with an odd
                        ' number of classes or when the last one did not fit beside its
                        ' predecessor.
                        If sClass.Length > 0 Then

                            AddTextBlockLine("Class: ", True)
                            AddTextBlockLine(sClass & "   ")
                            AddTextBlockLine("Level: ", True)
                            AddTextBlockLine(sLevel)
                            AddTextBlockLine(sCrLf)
                        End If
                    End If

                End If

                rsSpellPart.Close()

                If modTheGrandGrimoire.geSpellFormat = SpellFormats.ePathfinder Then

                    ' The bloodline line appears only when the spell has a bloodline name.
                    If .Fields("BloodLine").Value.ToString.Length > 0 Then

                        AddTextBlockLine("Blood Line: ", True)
                        AddTextBlockLine(.Fields("BloodLine").Value.ToString & "     ")
                        AddTextBlockLine("Level: ", True)
                        AddTextBlockLine(.Fields("BloodLineLevel").Value.ToString & "     ")
                        AddTextBlockLine(sCrLf)
                    End If

                    ' Pathfinder lists each domain on its own line, and appends a subdomain name
                    ' when SubDomainsKey is above zero.
                    sSQL = "SELECT Domains.Domain, DomainLevel.Level, DomainLevel.SubDomainsKey FROM DomainLevel INNER JOIN Domains ON DomainLevel.DomainsKey = Domains.DomainsKey WHERE DomainLevel.SpellsListKey=" &
                        lKey.ToString & " ORDER BY Domains.Domain"

                    rsSpellPart.Open(sSQL, modTheGrandGrimoire.gadoSpellsList)

                    Do Until rsSpellPart.EOF

                        With rsSpellPart

                            AddTextBlockLine("Domain: ", True)
                            AddTextBlockLine(.Fields("Domain").Value.ToString & "     ")
                            AddTextBlockLine("Level: ", True)
                            AddTextBlockLine(.Fields("Level").Value.ToString)

                            If CLng(.Fields("SubDomainsKey").Value) > 0 Then

                                AddTextBlockLine("     SubDomain: ", True)
                                ' Each subdomain costs a separate query through GetSubDomainName.
                                AddTextBlockLine(GetSubDomainName(.Fields("SubDomainsKey").Value))

                            End If

                            AddTextBlockLine(sCrLf)

                            .MoveNext()

                        End With

                    Loop

                    rsSpellPart.Close()

                ElseIf modTheGrandGrimoire.geSpellFormat = SpellFormats.eDnd35 Then

                    ' D&D 3.5 domains use the same hold-and-pair scheme as the class list, with a
                    ' combined length limit of 25 and " , " as the separator.
                    sSQL = "SELECT Domains.Domain, DomainLevel.* FROM DomainLevel INNER JOIN Domains ON DomainLevel.DomainsKey = Domains.DomainsKey WHERE DomainLevel.SpellsListKey=" &
                    lKey.ToString & " ORDER BY Domains.Domain"

                    rsSpellPart.Open(sSQL, modTheGrandGrimoire.gadoSpellsList)

                    Do Until rsSpellPart.EOF

                        With rsSpellPart

                            If sDomain.Length > 0 Then
                                AddTextBlockLine("Domain: ", True)
                                AddTextBlockLine(sDomain)
                                AddTextBlockLine("Level: ", True)
                                AddTextBlockLine(sLevelC)

                                ' Example: held "Fire  " (6) plus "Sun" (3) is 9 < 25, giving
                                ' "Domain: Fire  Level: 4 , Sun  Level: 4" on one line.
                                If sDomain.Length + .Fields("Domain").Value.ToString.Length < 25 Then
                                    sDomain = String.Empty
                                    sLevelC = String.Empty
                                    AddTextBlockLine(" , " & .Fields("Domain").Value.ToString & "  ")
                                    AddTextBlockLine("Level: ", True)
                                    AddTextBlockLine(.Fields("Level").Value.ToString)
                                Else

                                    sDomain = .Fields("Domain").Value.ToString & "  "
                                    sLevelC = .Fields("Level").Value.ToString

                                End If
                                AddTextBlockLine(sCrLf)
                            Else
                                sDomain = .Fields("Domain").Value.ToString & "  "
                                sLevelC = .Fields("Level").Value.ToString
                            End If

                            .MoveNext()

                        End With

                    Loop

                    rsSpellPart.Close()

                    ' Writes the last domain still held when the loop ends.
                    If sDomain.Length > 0 Then

                        AddTextBlockLine("Domain: ", True)
                        AddTextBlockLine(sDomain)
                        AddTextBlockLine("Level: ", True)
                        AddTextBlockLine(sLevelC)
                        AddTextBlockLine(sCrLf)

                    End If

                End If

                AddTextBlockLine("School: ", True)
                ' School names come from the in-memory mstSchools table rather than a query.
                AddTextBlockLine(ReturnSchoolByKey(.Fields("SchoolsKey").Value))

                If modTheGrandGrimoire.geSpellFormat = SpellFormats.eDnd35 Then

                    ' A second school is appended only for D&D 3.5, and only when SchoolsKeyAlt is
                    ' above zero.
                    If CLng(.Fields("SchoolsKeyAlt").Value) > 0 Then

                        AddTextBlockLine(" & " & ReturnSchoolByKey(.Fields("SchoolsKeyAlt").Value))

                    End If

                End If

                AddTextBlockLine(sCrLf)

                If modTheGrandGrimoire.geSpellFormat = SpellFormats.eDnd5 Then
                    AddTextBlockLine("Ritual: ", True)

                    ' D&D 5 stores Ritual as the text "Y", and any other value, including empty,
                    ' shows "No". Rifts reads the same field as a Boolean further down.
                    If .Fields("Ritual").Value.ToString = "Y" Then
                        AddTextBlockLine("Yes")
                    Else
                        AddTextBlockLine("No")
                    End If

                    AddTextBlockLine(sCrLf)

                End If

                If modTheGrandGrimoire.geSpellFormat <> SpellFormats.eRifts Then
                    AddTextBlockLine("Casting Time: ", True)
                    AddTextBlockLine(.Fields("CastingTime").Value.ToString.Replace("`", "'"))
                    AddTextBlockLine(sCrLf)
                End If

                ' Range is shown in every format but skipped when empty.
                If .Fields("Range").Value.ToString.Length > 0 Then
                    AddTextBlockLine("Range: ", True)
                    AddTextBlockLine(.Fields("Range").Value.ToString.Replace("`", "'"))
                    AddTextBlockLine(sCrLf)
                End If

                If modTheGrandGrimoire.geSpellFormat <> SpellFormats.eRifts Then
                    AddTextBlockLine("Components: ", True)
                    AddTextBlockLine(.Fields("Components").Value.ToString.Replace("`", "'"))
                    AddTextBlockLine(sCrLf)
                End If

                ' Area, Target and Effect apply only to formats other than D&D 5 and Rifts, and
                ' each is skipped when empty.
                If modTheGrandGrimoire.geSpellFormat <> SpellFormats.eDnd5 And modTheGrandGrimoire.geSpellFormat <> SpellFormats.eRifts Then

                    If .Fields("Area").Value.ToString.Length > 0 Then
                        AddTextBlockLine("Area: ", True)
                        AddTextBlockLine(.Fields("Area").Value.ToString.Replace("`", "'"))
                        AddTextBlockLine(sCrLf)
                    End If

                    If .Fields("Target").Value.ToString.Length > 0 Then
                        AddTextBlockLine("Target: ", True)
                        AddTextBlockLine(.Fields("Target").Value.ToString.Replace("`", "'"))
                        AddTextBlockLine(sCrLf)
                    End If

                    If .Fields("Effect").Value.ToString.Length > 0 Then
                        AddTextBlockLine("Effect: ", True)
                        AddTextBlockLine(.Fields("Effect").Value.ToString.Replace("`", "'"))
                        AddTextBlockLine(sCrLf)
                    End If

                End If

                If .Fields("Duration").Value.ToString.Length > 0 Then
                    AddTextBlockLine("Duration: ", True)
                    AddTextBlockLine(.Fields("Duration").Value.ToString.Replace("`", "'"))
                    AddTextBlockLine(sCrLf)
                End If

                ' Saving Throw is shown for every format except D&D 5; Spell Resistance also
                ' excludes Rifts.
                If modTheGrandGrimoire.geSpellFormat <> SpellFormats.eDnd5 Then

                    If .Fields("SavingThrow").Value.ToString.Length > 0 Then
                        AddTextBlockLine("Saving Throw: ", True)
                        AddTextBlockLine(.Fields("SavingThrow").Value.ToString.Replace("`", "'"))
                        AddTextBlockLine(sCrLf)
                    End If

                    If modTheGrandGrimoire.geSpellFormat <> SpellFormats.eRifts Then
                        If .Fields("SpellResistance").Value.ToString.Length > 0 Then
                            AddTextBlockLine("Spell Resistance: ", True)
                            AddTextBlockLine(.Fields("SpellResistance").Value.ToString.Replace("`", "'"))
                            AddTextBlockLine(sCrLf)
                        End If
                    End If

                End If


                If modTheGrandGrimoire.geSpellFormat = SpellFormats.eRifts Then

                    ' Curse and Ritual are Boolean fields in Rifts and produce a line only when
                    ' true.
                    If CBool(.Fields("Curse").Value) Then

                        AddTextBlockLine("Curse: ", True)
                        AddTextBlockLine("Yes")
                        AddTextBlockLine(sCrLf)

                    End If

                    If CBool(.Fields("Ritual").Value) Then

                        AddTextBlockLine("Ritual: ", True)
                        AddTextBlockLine("Yes")
                        AddTextBlockLine(sCrLf)

                    End If

                    If .Fields("Radius").Value.ToString.Length > 0 Then
                        AddTextBlockLine("Radius: ", True)
                        AddTextBlockLine(.Fields("Radius").Value.ToString.Replace("`", "'"))
                        AddTextBlockLine(sCrLf)
                    End If

                    If .Fields("AreaAffected").Value.ToString.Length > 0 Then
                        AddTextBlockLine("Area Affected: ", True)
                        AddTextBlockLine(.Fields("AreaAffected").Value.ToString.Replace("`", "'"))
                        AddTextBlockLine(sCrLf)
                    End If

                    If .Fields("Damage").Value.ToString.Length > 0 Then
                        AddTextBlockLine("Damaged: ", True)
                        AddTextBlockLine(.Fields("Damage").Value.ToString.Replace("`", "'"))
                        AddTextBlockLine(sCrLf)
                    End If

                    If .Fields("Note").Value.ToString.Length > 0 Then
                        AddTextBlockLine("Note: ", True)
                        AddTextBlockLine(.Fields("Note").Value.ToString.Replace("`", "'"))
                        AddTextBlockLine(sCrLf)
                    End If


                    ' PPE is written for every Rifts spell, even when empty.
                    AddTextBlockLine("PPE: ", True)
                    AddTextBlockLine(.Fields("PPE").Value.ToString.Replace("`", "'"))
                    AddTextBlockLine(sCrLf)


                End If

                AddTextBlockLine("Description:", True)
                AddTextBlockLine(sCrLf)
                ' The description is stored encrypted. Backticks are restored before decryption,
                ' and the decrypted Windows line breaks become "<br />" so paragraphs survive in
                ' the HTML.
                AddTextBlockLine(mclsEncrypt.Decrypt(.Fields("Description").Value.ToString.Replace("`", "'"),
                             "YOUR_DECRYPTION_KEY").Replace(vbCrLf, sCrLf))
                AddTextBlockLine(sCrLf)

                .Close()

            End With

        Catch Ex As Exception
            CriticalError(Ex)
        End Try

    End Sub

    ''' <summary>
    ''' Searches mstSchools in order and returns the first name whose key equals lValue, or an empty
    ''' string when none matches.
    ''' </summary>
    Private Function ReturnSchoolByKey(lValue As Long) As String

        Dim i As Integer
        Dim sRet As String = String.Empty

        Try

            For i = 0 To mstSchools.Length - 1

                If lValue = mstSchools(i).lKey Then

                    sRet = mstSchools(i).sSchoolName
                    Exit For

                End If

            Next i

        Catch Ex As Exception
            CriticalError(Ex)
        End Try

        Return sRet

    End Function

    ''' <summary>
    ''' Tells whether the current spell already appears in any custom list for the active spell
    ''' format. Each custom list row holds its spell keys as one comma-separated string, which is
    ''' split and compared element by element as text.
    ''' </summary>
    Private Function CustomSpellExists() As Boolean

        Dim bRet As Boolean = False
        Dim sCurrentKey As String = mlCurrentSpellsKey.ToString
        Dim sSQL As String
        Dim rsCustom As New clsADOLite.Recordset

        Try

            ' The format is stored in SpellDB as the enum's integer value.
            sSQL = "Select * From SpellList Where SpellDB = " & CInt(modTheGrandGrimoire.geSpellFormat)
            rsCustom.Open(sSQL, modTheGrandGrimoire.gadoCustomList)

            Do Until rsCustom.EOF

                ' Whole-element matching means key 45 is found in "12,45,7" but not in "12,145";
                ' an element with a space, such as " 45", also fails to match.
                If Array.FindIndex(rsCustom.Fields("SpellsListKeys").Value.ToString.Split(","c), Function(sKey) sKey = sCurrentKey) > -1 Then

                    bRet = True
                    Exit Do

                End If

                rsCustom.MoveNext()

            Loop

            rsCustom.Close()

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

        Return bRet

    End Function

    ''' <summary>
    ''' Appends sValue to msDisplayInfoHTML, wrapping it in &lt;strong&gt; tags when bBold is set;
    ''' callers supply line breaks themselves.
    ''' </summary>
    Private Sub AddTextBlockLine(sValue As String, Optional bBold As Boolean = False)

        Try

            If bBold Then sValue = "<strong>" & sValue & "</strong>"
            msDisplayInfoHTML &= sValue

        Catch Ex As Exception
            CriticalError(Ex)

        End Try

    End Sub

    ''' <summary>
    ''' Looks up the display name of one subdomain by key; on an exception it reports the error and
    ''' returns an empty string.
    ''' </summary>
    Private Function GetSubDomainName(lKey As Long) As String

        Dim sRet As String = String.Empty
        Dim rsDomains As New Recordset
        Dim sSQL As String


        Try

            sSQL = "Select * FROM SubDomains WHERE SubDomainsKey=" & lKey.ToString

            rsDomains.Open(sSQL, modTheGrandGrimoire.gadoSpellsList)
            sRet = rsDomains.Fields("SubDomain").Value.ToString
            rsDomains.Close()

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

        Return sRet

    End Function

    ''' <summary>
    ''' Fills the Android list view from mrsSearch in a single pass. It then opens the spell
    ''' directly when exactly one distinct spell was found, or otherwise shows the list and sort
    ''' controls. The recordset is closed at the end, so mrsSearch must be reopened before the next
    ''' call.
    ''' </summary>
    Private Sub LoadGridSpellListAndroid()

        Dim iRecCount As Integer = 0
        Dim lKey As Long = 0
        Dim sLevel As String
        Dim sSpellName As String
        Dim sSpellNamePrev As String = String.Empty

        Try

            lvwSearchSpellList.ClearItems()
            lvwSearchSpellList.CheckBoxVisible = True
            lvwSearchSpellList.ForeColor = modTheGrandGrimoire.GetHexString(mclCustomColor)
            ' Starting a new result list also clears the set of checked favorites.
            mlstsFavChecked.Clear()

            Do Until mrsSearch.EOF

                lKey = mrsSearch.Fields("SpellsListKey").Value
                sSpellName = mrsSearch.Fields("SpellName").Value.ToString.Replace("`", "'")

                ' Only consecutive rows with the same name collapse into one entry, so rows for
                ' one spell must be adjacent in mrsSearch.
                If sSpellName <> sSpellNamePrev Then

                    iRecCount += 1
                    sSpellNamePrev = sSpellName
                    sLevel = mrsSearch.Fields("Level").Value.ToString

                    ' Level 0 displays as "None" for Rifts and "Cantrip" otherwise.
                    If sLevel = "0" Then

                        If modTheGrandGrimoire.geSpellFormat = SpellFormats.eRifts Then
                            sLevel = "None"
                        Else
                            sLevel = "Cantrip"
                        End If

                    End If

                    Dim sValue As String = mrsSearch.Fields("SpellsListKey").Value.ToString
                    ' The item id is "lblSpellList" plus the key, the same pattern the iOS labels
                    ' use in ClassId.
                    lvwSearchSpellList.AddItem(sSpellName & " (Level: " & sLevel & ")", "lblSpellList" & sValue, False)

                End If

                mrsSearch.MoveNext()

            Loop

            mrsSearch.Close()

            ' lKey holds the key of the last row read, which is the single spell when iRecCount is
            ' 1.
            If iRecCount = 1 Then

                DisplaySearchSpellInfo(lKey)

            Else

                SetSortVisible(True)
                Me.lvwSearchSpellList.IsVisible = True

            End If

            imgSearch.IsVisible = True
            imgSearchAnimate.IsVisible = False


        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Adds at most one search result to the iOS grid per call and schedules the next call on a 50
    ''' ms timer, so the interface can redraw and show progress between rows. The chain stops when
    ''' mrsSearch reaches EOF or mbCancelSpellSearch is set. That final call closes the recordset,
    ''' sizes the grid, shows the result and resets miSpellCount and miRecordCount. These counters
    ''' and msSpellNamePrev live at page level because they must survive between calls.
    ''' </summary>
    Private Sub AddRowToGridSpellListIOS()

        Dim iPercentComplete As Integer
        ' Kept between calls, so the end of the records still knows the key of the last row read.
        Static lKey As Long = 0
        Dim sLevel As String = String.Empty
        Dim sSpellName As String = String.Empty
        Dim sKey As String = String.Empty
        Dim chkSpells As CheckBox
        Dim lblSpell As Label
        Dim tapSpell As TapGestureRecognizer

        Try

            miRecordCount += 1
            ' The percentage is records processed against miTotalRecords, e.g. 50 of 200 gives 25.
            iPercentComplete = CInt((miRecordCount / miTotalRecords) * 100)
            miPrevComplete = iPercentComplete
            lblSpellSearchProgress.Text = "Processing spells " & miRecordCount.ToString & " / " & miTotalRecords.ToString & vbCrLf & iPercentComplete & "%"

            If mrsSearch.EOF Or mbCancelSpellSearch Then

                mrsSearch.Close()
                ' The grid's height is row height times the number of distinct spells, because
                ' every row was given that fixed height.
                Me.mgrdSpellList.HeightRequest = mpsGridSpellMetrics.dblRowHeight * miSpellCount
                Console.WriteLine("Grid Top - " & Me.mgrdSpellList.Margin.Top)
                Console.WriteLine("Scroll - " & Me.scvSearchSpellList.Margin.Top)

                If miSpellCount = 1 Then

                    DisplaySearchSpellInfo(lKey)

                Else

                    SetSortVisible(True)
                    SetSpellListVisible(True)

                End If

                Me.imgSearch.IsVisible = True
                Me.imgSearchAnimate.IsVisible = False
                Me.ablSpellSearchIOs.IsVisible = False
                miSpellCount = 0
                miRecordCount = 0

                Exit Sub

            End If

            lKey = mrsSearch.Fields("SpellsListKey").Value
            sSpellName = mrsSearch.Fields("SpellName").Value.ToString.Replace("`", "'")

            ' As on Android, repeated names collapse only when adjacent.
            If sSpellName <> msSpellNamePrev Then

                miSpellCount += 1
                msSpellNamePrev = sSpellName
                sLevel = mrsSearch.Fields("Level").Value.ToString

                If sLevel = "0" Then

                    If modTheGrandGrimoire.geSpellFormat = SpellFormats.eRifts Then
                        sLevel = "None"
                    Else
                        sLevel = "Cantrip"
                    End If

                End If

                sKey = mrsSearch.Fields("SpellsListKey").Value.ToString

                chkSpells = New CheckBox
                chkSpells.WidthRequest = mpsGridSpellMetrics.dblCol1Width
                chkSpells.HeightRequest = mpsGridSpellMetrics.dblCol1Width
                ' ClassId carries the spell key after the "lblSpellList" prefix, and the tap
                ' handler reads it back from that position.
                chkSpells.ClassId = "lblSpellList" & sKey
                chkSpells.IsVisible = True
                AddHandler chkSpells.CheckedChanged, AddressOf chkSpells_CheckChanged


                tapSpell = New TapGestureRecognizer
                AddHandler tapSpell.Tapped, AddressOf lblSpellList_Tapped
                lblSpell = New Label
                lblSpell.ClassId = "lblSpellList" & sKey
                lblSpell.TextColor = mclCustomColor
                lblSpell.FontSize = mpsGridSpellMetrics.dblFontSize
                lblSpell.WidthRequest = mpsGridSpellMetrics.dblCol2Width
                lblSpell.HeightRequest = mpsGridSpellMetrics.dblRowHeight
                lblSpell.Text = sSpellName & " (Level: " & sLevel & ")"
                lblSpell.GestureRecognizers.Add(tapSpell)
                ' A row definition is added per spell, and the check box and label go in columns 0
                ' and 1 of that row. miSpellCount was already incremented, so the row index is
                ' miSpellCount - 1.
                Me.mgrdSpellList.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(mpsGridSpellMetrics.dblRowHeight)})

                Me.mgrdSpellList.Children.Add(chkSpells, 0, miSpellCount - 1)
                Me.mgrdSpellList.Children.Add(lblSpell, 1, miSpellCount - 1)

            End If

            mrsSearch.MoveNext()
            ' Returning False below makes each timer fire once, so the next record is reached by
            ' this chained call rather than by a loop.
            Device.StartTimer(New TimeSpan(0, 0, 0, 0, 50),
                Function()

                    AddRowToGridSpellListIOS()

                    ' True = Repeat again, False = Stop the timer.
                    Return False
                End Function)

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the spell behind a tapped result label.
    ''' </summary>
    Private Sub lblSpellList_Tapped(s As Object, e As Object)

        Dim lblSpell As Label

        Try

            lblSpell = CType(s, Label)
            ' "lblSpellList" is 12 characters, so Substring(12) leaves the key, e.g.
            ' "lblSpellList317" gives 317; a shorter ClassId throws and is reported through
            ' CriticalError.
            DisplaySearchSpellInfo(CLng(lblSpell.ClassId.Substring(12)))

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Handles going back from either the sort panel or the spell detail view. With the sort panel
    ''' open it only closes it. Otherwise it leaves the detail view for the list, restores the sort
    ''' controls and shows the add-to-favorites button only when at least one spell is checked.
    ''' </summary>
    Private Sub imgSpellBackButton_Tapped(sender As Object, e As Object)

        Try

            If ablSort.IsVisible = True Then

                ablSort.IsVisible = False
                SetSpellListVisible(True)

            Else

                SetSpellListVisible(True)
                scvSearchSpellInfo.IsVisible = False

                SetSortVisible(True)

                imgAddSpellsToFav.Source = ImageSource.FromFile("AddSpellsToFav.png")
                imgAddSpellsToFav.IsVisible = (mlstsFavChecked.Count <> 0)

            End If

            imgSearchBackButton.IsVisible = False

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Switches the top box from the search form to the favorites list, and does nothing when the
    ''' search box is already hidden.
    ''' </summary>
    Private Sub imgTopBoxNext_Tapped(sender As Object, e As Object)

        Try

            If ablSearchBox.IsVisible = True Then

                ablSearchBox.IsVisible = False
                ablFavoritesList.IsVisible = True
                ablSort.IsVisible = False
                imgTopBoxNext.IsVisible = False
                imgTopBoxPrev.IsVisible = True

                ' RaiseChild moves each view to the front in turn, so the last one raised ends on
                ' top: the favorites list first, then the previous button, menu and help icons
                ' above it.
                Me.ablBackground.RaiseChild(Me.ablFavoritesList)
                Me.ablBackground.RaiseChild(Me.imgTopBoxPrev)
                Me.ablBackground.RaiseChild(Me.imgMainMenu)
                Me.ablBackground.RaiseChild(Me.imgHelp)

            End If

        Catch ex As Exception
            modTheGrandGrimoire.CriticalError(ex)
        End Try
    End Sub

End Class
