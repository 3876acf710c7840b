' Automates a Word document through late-bound calls: it jumps to bookmarks, runs a transcript
' formatting pass, reads note text and activates the document. ALGFormattingMacro drives
' everything from the active window's Selection and its Find object. It first records the blank
' lines above the document key, then normalizes blank lines, applies a table of text replacements,
' sets a hanging-indent paragraph format and font, and finally hands the recorded count back to
' restore the key's spacing. DocumentFillBookmarkData needs a successful activation before filling
' bookmarks, and it adds the inserted character count to the shared initial character count.
Option Strict Off
Option Explicit On

Partial Public Class WordTypingModule
    Implements IDisposable


    ''' <summary>
    ''' Returns True only when the GoTo call raises no exception; any failure, such as a missing
    ''' bookmark, is swallowed and yields False.
    ''' </summary>
    Private Function GoToBookmark(ByVal Document As Object, ByVal BookmarkName As String) As Boolean
        Dim bRet As Boolean = False
        Try
            With Document.ActiveWindow.Selection
                .GoTo(What:=WdGoToItem.wdGoToBookmark, Name:=BookmarkName)
            End With
            bRet = True
        Catch
        End Try
        GoToBookmark = bRet
    End Function


    Private Sub ALGFormattingMacro(ByVal wdDoc As Object)
        'Pairs of (text to find, replacement text)
        Dim arrWordChanges() As String = {
            "alrighty", "all righty",
            "alright", "all right",
            "air bag", "airbag",
            "Dratatia", "DrataTia",
            "(sounds like)", "[sounds like]",
            "Farmer's", "Farmers",
            "licence", "license",
            "[Pause]", "[pause]",
            "travelling", "traveling",
            "pick-up truck", "pickup truck",
            "mini-van", "minivan",
            "%", " percent",
            "[Laughs]", "[laughs]",
            "drivable", "driveable",
            "seatbelt", "seat belt",
            "stop light", "stoplight",
            "Okay", "OK",
            "lien holder", "lienholder",
            "rear view mirror", "rearview mirror",
            "rear-view mirror", "rearview mirror",
            "onramp", "on-ramp",
            "on ramp", "on-ramp",
            "Onramp", "On-ramp",
            "On ramp", "On-ramp",
            "offramp", "off-ramp",
            "off ramp", "off-ramp",
            "Offramp", "Off-ramp",
            "Off ramp", "Off-ramp",
            "seatbelt", "seat belt",
            "Triple A", "AAA",
            "guard rail", "guardrail",
            "tail light", "taillight",
            "right of way", "right-of-way",
            "Right of way", "Right-of-way",
            "X-ray", "x-ray",
            "^tx-ray", "^tX-ray",
            " ya'll ", " y'all ",
            "^tYa'll ", "^tY'all ",
            ". y'all", ". Y'all",
            ".  y'all", ".  Y'all",
            " where as", " whereas",
            " Where as", " Whereas",
            "^tWhere as", "^tWhereas",
            "north bound", "northbound",
            "North bound", "Northbound",
            "south bound", "southbound",
            "South bound", "Southbound",
            "east bound", "eastbound",
            "East bound", "Eastbound",
            "west bound", "westbound",
            "West bound", "Westbound",
            " ok.", " OK.",
            " ok,", " OK,",
            " ok ", " OK ",
            " Ok.", " OK.",
            " Ok,", " OK,",
            " Ok ", " OK ",
            "^tok.", "^tOK.",
            "^tok,", "^tOK,",
            "^tOk.", "^tOK.",
            "^tOk,", "^tOK,",
            "^tOk ", "^tOK, ",
            "[Sic]", "[sic]",
            "[sp]", "[SP]",
            "[Sp]", "[SP]",
            "[rd]", "[RD]",
            "[Rd]", "[RD]",
            "[Td]", "[RD]",
            "[TD]", "[RD]",
            "[td]", "[RD]",
            "bumper to bumper", "bumper-to-bumper",
            "Bumper to bumper", "Bumper-to-bumper",
            "e-brake", "E-brake",
            "et cetera", "etc.",
            "Et cetera", "Etc."}
        Dim nBlankLinesAboveKey As Integer
        ' The same limit of 10 goes to both key helpers, and the count is taken before the
        ' paragraph doubling below changes the blank lines.
        Dim NumOfBlanksBeforeKey As Integer = 10

        'Count the number of blank lines above the Key columns
        nBlankLinesAboveKey = ALGGetBlankLineCountAboveDocumentKey(wdDoc, NumOfBlanksBeforeKey)

        'Reset the Find & Replace settings
        With wdDoc.ActiveWindow.Selection.Find
            ' Sets known Find defaults so that every later replace is literal, case-insensitive,
            ' forward-only and stops at the end of the document instead of wrapping.
            .ClearFormatting()
            .Replacement.ClearFormatting()
            .Text = ""
            .Replacement.Text = ""
            .Forward = True
            .Wrap = WdFindWrap.wdFindStop
            .Format = False
            ' With MatchCase off, pairs such as "onramp" and "Onramp" can each match either
            ' capitalization.
            .MatchCase = False
            .MatchWholeWord = False
            .MatchWildcards = False
            .MatchSoundsLike = False
            .MatchAllWordForms = False
            .Execute()
        End With

        With wdDoc.ActiveWindow.Selection
            .WholeStory()
            ' WholeStory comes first so custom tab stops are cleared in every paragraph, leaving
            ' only the 0.5 inch (36 point) default stop.
            .ParagraphFormat.TabStops.ClearAll()
            wdDoc.DefaultTabStop = wdDoc.Application.InchesToPoints(0.5)
            .HomeKey(Unit:=WdUnits.wdLine)
            .Find.ClearFormatting()
            .Find.Replacement.ClearFormatting()
            wdDoc.ActiveWindow.DisplayVerticalScrollBar = True
            wdDoc.ActiveWindow.DisplayHorizontalScrollBar = True
            ' Find text is still empty from the reset above when this replace-all runs.
            .Find.Execute(Replace:=WdReplace.wdReplaceAll)

            'Doubles each paragraph marker, then removes more than two blank lines in a row.
            '"^p" = a paragraph marker = one blank line.
            .Find.Text = "^p"
            ' Inserts a blank line after every paragraph, so "A^pB" becomes "A^p^pB", while
            ' existing blank lines grow into runs of three or more marks.
            .Find.Replacement.Text = "^p^p"
            .Find.Execute(Replace:=WdReplace.wdReplaceAll)

            .Find.Text = "^p^p^p"
            .Find.Replacement.Text = "^p^p"
            Dim bFound As Boolean = True
            Dim nPass As Integer
            nPass = 1
            ' Each pass shrinks every run of three marks to two. A run of six goes 6→4→3→2, and
            ' the next pass finds nothing, so Execute returns False and the loop ends. nPass caps
            ' the loop at eight passes.
            Do While bFound And nPass < 9
                bFound = CBool(.Find.Execute(Replace:=WdReplace.wdReplaceAll))
                nPass += 1
            Loop

            'Normal list of words to change
            Dim nWord As Integer
            ' Reads the array in pairs: the even index is the search text and the next index is
            ' its replacement, so the array must keep an even length. Order matters because later
            ' pairs act on earlier results, e.g. "X-ray"→"x-ray" runs first and
            ' "^tx-ray"→"^tX-ray" then restores the capital after a tab.
            For nWord = LBound(arrWordChanges) To UBound(arrWordChanges) Step 2
                .Find.Text = arrWordChanges(nWord)
                .Find.Replacement.Text = arrWordChanges(nWord + 1)
                .Find.Execute(Replace:=WdReplace.wdReplaceAll)
            Next

            With .Find
                ' Resets Find again so the replacement text and flags left by the loop do not
                ' carry over to later searches.
                .ClearFormatting()
                .Replacement.ClearFormatting()
                .Text = ""
                .Replacement.Text = ""
                .Forward = True
                .Wrap = WdFindWrap.wdFindStop
                .Format = False
                .MatchCase = False
                .MatchWholeWord = False
                .MatchWildcards = False
                .MatchSoundsLike = False
                .MatchAllWordForms = False
                .Execute()
            End With

            'these next lines of code reformat text paragraph text to exact settings
            .WholeStory()
            With .ParagraphFormat
                ' Left indent 0.5 inch with first-line indent -0.5 inch gives a hanging indent:
                ' each paragraph's first line starts at the margin, and wrapped lines line up with
                ' the 0.5 inch default tab stop.
                .LeftIndent = wdDoc.Application.InchesToPoints(0.5)
                .RightIndent = wdDoc.Application.InchesToPoints(0)
                .SpaceBefore = 0
                .SpaceBeforeAuto = False
                .SpaceAfter = 0
                .SpaceAfterAuto = False
                .LineSpacingRule = WdLineSpacing.wdLineSpaceSingle
                .Alignment = WdParagraphAlignment.wdAlignParagraphLeft
                .WidowControl = True
                .KeepWithNext = False
                .KeepTogether = False
                .PageBreakBefore = False
                .NoLineNumber = False
                .Hyphenation = True
                .FirstLineIndent = wdDoc.Application.InchesToPoints(-0.5)
                .OutlineLevel = WdOutlineLevel.wdOutlineLevelBodyText
                .CharacterUnitLeftIndent = 0
                .CharacterUnitRightIndent = 0
                .CharacterUnitFirstLineIndent = 0
                .LineUnitBefore = 0
                .LineUnitAfter = 0
            End With

            'Move cursor to beginning of document
            .HomeKey(Unit:=WdUnits.wdStory)

            'moves to the end and back up 1 line, then deletes the "extra" return
            .EndKey(Unit:=WdUnits.wdStory)
            ' Moves up one line from the end and extends the selection two lines down, so Delete
            ' removes the whole selected range at the document's end rather than a single
            ' character.
            .MoveUp(Unit:=WdUnits.wdLine, Count:=1)
            .MoveDown(Unit:=WdUnits.wdLine, Count:=2, Extend:=WdMovementType.wdExtend)
            .Delete(Unit:=WdUnits.wdCharacter, Count:=1)

            .WholeStory()
            ' Applied after WholeStory so the size and font cover all text, including the replaced
            ' words.
            .Font.Size = 12
            .Font.Name = "Times New Roman"
        End With

        ' Uses the count captured before the blank-line rewrite to bring the area above the key
        ' back to its earlier spacing.
        ALGRemoveExtraParagraphsFromDocumentKey(wdDoc, nBlankLinesAboveKey, NumOfBlanksBeforeKey)

    End Sub
    Public Function DocNotesText(ByVal Index As Integer) As String
        ' ===============================================================================
        '   Function:   DocNotesText
        '
        '   Purpose:    Return the text of the note at index #
        '
        '   Arguments:  Index           The number of the note to return
        ' ===============================================================================
        If Index <= 0 Or Index > m_colDocNotes.Count Then
            ' The notes collection is treated as 1-based, so an index of 0 or below, or one past
            ' the count, returns an empty string instead of raising.
            DocNotesText = ""
        Else
            DocNotesText = m_colDocNotes(Index).Text
        End If
    End Function
    Private Sub DocumentFillBookmarkData()
        ' ===============================================================================
        '   Function:   DocumentFillBookmarkData
        '
        '   Purpose:    Fill bookmarks from our field list
        ' ===============================================================================

        Dim nRet As Integer

        LogMsg("DFBD: Activating")
        'Activate the document to make the data globals avail
        nRet = ITypingModule_DoDocActionPrivate(TypingModuleSupport.DocAction.ACTION_ACTIVATE, True, "", "")
        If nRet = 0 Then
            LogMsg("DFBD: Done activation")

            Dim nDocInitCharCount As Integer
            ' The returned value is treated as the number of characters the bookmark data
            ' inserted.
            nDocInitCharCount = FillBookmarksWithData(m_objWP.ActiveDocument, TypingModuleSupport.gtInfo)
            LogMsg("DFBD: Done FBWD call w/ char count=" & nDocInitCharCount)
            ' Shifts the stored starting count by the inserted text, so a start of 100 plus 250
            ' filled characters is stored as 350. A zero fill or a negative stored count leaves
            ' the value unchanged.
            If nDocInitCharCount <> 0 Then
                Dim lDocumentStartCount As Integer
                lDocumentStartCount = GetInitCharCount()
                If lDocumentStartCount >= 0 Then
                    lDocumentStartCount = lDocumentStartCount + nDocInitCharCount
                    SetInitCharCount(lDocumentStartCount)
                End If
            End If
        End If
    End Sub
    Public Function DocumentActivate() As Boolean
        ' ===============================================================================
        '   Function:   DocumentActivate
        '
        '   Purpose:    Activate the document
        '
        '   Arguments:  none
        ' ===============================================================================
        If ITypingModule_DoDocActionPrivate(TypingModuleSupport.DocAction.ACTION_ACTIVATE, True, "", "") = 0 Then
            ' Returns True only when the private action returns 0, the same success code checked
            ' in DocumentFillBookmarkData.
            DocumentActivate = True
        Else
            DocumentActivate = False
        End If
    End Function

End Class
