Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Partial Public Class WordTypingModule

#Region "ZenneRix Methods"
    Private Sub CountCharactersUsingWDChars(ByVal wdChars As Object, ByRef tData As TypingModuleSupport.VS_CHAR_COUNT, _
                                            ByVal bClearCounts As Boolean)
        Dim i As Integer
        Dim wdChr
        Dim lCharCount As Integer

        ' Without clearing, both the counts and the on/off state carry over from the previous
        ' call, so a run can continue across calls.
        If bClearCounts Then TypingModuleSupport.ClearCounts(tData)

        lCharCount = wdChars.Count
        ' Word collections start at 1.
        For i = 1 To lCharCount
            wdChr = wdChars(i)
            tData.lCount = tData.lCount + 1
            ' Only the plain space character (32) is counted, not tabs or other white space.
            If Asc(wdChars(i)) = 32 Then
                tData.lCountSpaces = tData.lCountSpaces + 1
            End If
            If wdChr.Bold Then
                ' On and off counts record changes between runs, not characters. Bold "ab", plain
                ' "c", bold "d" gives lBoldCount 3, lBoldOnCount 2 and lBoldOffCount 1.
                If Not tData.bBoldOn Then
                    tData.bBoldOn = True
                    tData.lBoldOnCount = tData.lBoldOnCount + 1
                End If
                tData.lBoldCount = tData.lBoldCount + 1
            Else
                If tData.bBoldOn Then
                    tData.bBoldOn = False
                    tData.lBoldOffCount = tData.lBoldOffCount + 1
                End If
            End If
            If wdChr.Underline Then
                If Not tData.bULOn Then
                    tData.bULOn = True
                    tData.lULOnCount = tData.lULOnCount + 1
                End If
                tData.lULCount = tData.lULCount + 1
            Else
                If tData.bULOn Then
                    tData.bULOn = False
                    tData.lULOffCount = tData.lULOffCount + 1
                End If
            End If
            If wdChr.Italic Then
                If Not tData.bItalicOn Then
                    tData.bItalicOn = True
                    tData.lItalicOnCount = tData.lItalicOnCount + 1
                End If
                tData.lItalicCount = tData.lItalicCount + 1
            Else
                If tData.bItalicOn Then
                    tData.bItalicOn = False
                    tData.lItalicOffCount = tData.lItalicOffCount + 1
                End If
            End If

        Next
    End Sub
#End Region
#Region "TypingModule Methods"

    Public Function DocumentClose( _
        ByVal SaveChanges As Boolean _
        ) As Integer

        'This function handles closing commands as opposed to the WithEvents that handle other Document related events.

        Dim nCloseIt As Integer
        LogMsg("Document Close, " & SaveChanges)

        nCloseIt = ITypingModule_DoDocActionPrivate(TypingModuleSupport.DocAction.ACTION_CLOSE, _
             SaveChanges, "", "")
        LogMsg("Document Close complete, " & nCloseIt)
        Return nCloseIt
    End Function

#End Region

#Region "Private Functions"
    Private Function ALGCloseMacro( _
        ByVal wdDoc As Object) As Integer

        ' 1 means the document was not completed. The result becomes 0 only when the spelling
        ' dialog returns -1 and the user accepts every warning.
        Dim nRet As Integer = 1
        Dim oPara
        Dim wdPara
        Dim tPara
        Dim sLastToken As Object
        Dim nColon As Object
        Dim sDup As String = ""
        Dim MsgResult As Microsoft.VisualBasic.MsgBoxResult
        'call to macro
        ALGFormattingMacro(wdDoc)
        ' "XX" matches no token, so the first speaker paragraph is never flagged.
        sLastToken = "XX"
        For Each oPara In wdDoc.Paragraphs
            wdPara = oPara.Range
            ' Empty paragraphs and paragraphs inside tables are skipped for the duplicate check.
            If (wdPara.Text.Length > 0) And (Not wdPara.Information(WdInformation.wdWithinTable)) Then
                tPara = wdPara.Text
                If tPara IsNot Nothing Then
                    nColon = InStr(1, tPara, ":")
                    If nColon > 0 Then
                        Dim sToken As Object = Left(tPara, nColon)
                        'New check for duplicates
                        Select Case sToken
                            Case "Q:", "A:", "B:", "C:", "D:", "E:", "F:", "ATTY:", "INT:"
                                If UCase(sToken) = UCase(sLastToken) Then
                                    sDup = "Y"
                                End If
                        End Select
                        ' Any colon prefix becomes the last speaker, not only the listed tokens.
                        ' "Q:", "Note:", "Q:" is therefore not a duplicate.
                        sLastToken = sToken
                    ElseIf InStr(1, tPara, "[") > 0 Then
                        ' A bracketed line with no colon breaks a run of tokens. Lines with
                        ' neither a colon nor a bracket leave sLastToken unchanged, so blank
                        ' lines between two "Q:" paragraphs still count as a duplicate.
                        sLastToken = Left(tPara, 1)
                    End If
                End If
            End If
        Next
        wdPara = Nothing

        'This uses ActiveWindow instead of ActiveDocument since VBA will sometimes throw an 
        'error even though ActiveDocument does not return nothing.
        wdDoc.ActiveWindow.Selection.WholeStory()
        If wdDoc.Application.Dialogs(WdWordDialog.wdDialogToolsSpellingAndGrammar).Show() = -1 Then
            wdDoc.Repaginate()
            If sDup = "Y" Then
                ' 262144 keeps the box on top of other windows; No is the default button.
                MsgResult = MsgBox("There are duplicate speaker token paragraphs in this document. Example:  Two ""Q:""s in a row, two ""A:""s in a row." & vbNewLine & _
                                vbNewLine & "Click Yes if you want to Complete the document without fixing it." & vbNewLine & vbNewLine & _
                                "Click No to stop the Completion process so you can fix the document." & vbNewLine & vbNewLine & _
                                "Continue with document completion?", 262144 + vbYesNo + vbDefaultButton2 + vbExclamation, "VoiceScribe")
                ' Jumping here skips setting nRet to 0, so the function returns 1.
                If MsgResult <> Microsoft.VisualBasic.MsgBoxResult.Yes Then GoTo abortcompletion
            End If
            '******************
            'Adding a check for document length of less than 1/2 page.
            If wdDoc.ComputeStatistics(WdStatistic.wdStatisticLines) < 27 Then
                ' Fewer than 27 lines is treated as less than half a page.
                MsgResult = MsgBox("Error!!! This document is less than ½ page. If this is not to be processed, please check the QA box on the main VoiceScribe window before you return it." & vbNewLine & _
                                vbNewLine & "Click Yes if you have checked the QA box and want to Complete the document now." & vbNewLine & vbNewLine & _
                                "Click No to stop the Completion process so you can fix the document." & vbNewLine & vbNewLine & _
                                "Continue with document completion?", 262144 + vbYesNo + vbDefaultButton2 + vbExclamation, "VoiceScribe")
                If MsgResult <> Microsoft.VisualBasic.MsgBoxResult.Yes Then GoTo abortcompletion
            End If
            '*******************
            nRet = 0
        End If
        'we didn't make it through the spell check
abortcompletion:
        Return nRet

    End Function
    ''' <summary>
    ''' "Q: yes" gives "Q:". The first colon anywhere counts, so "At 10:30" gives "At 10:". A line
    ''' with no colon gives "".
    ''' </summary>
    Private Function ALGSpeakerTokenFromLine( _
        ByVal DocumentLine As String) As String
        'Takes a line and attempts to find the first : 
        'and returns everything up to and including it.
        Dim nCol As Integer
        Dim sST As String
        nCol = InStr(1, DocumentLine, ":")
        If nCol > 0 Then
            sST = Left(DocumentLine, nCol)
        Else
            sST = ""
        End If
        Return sST

    End Function
    ''' <summary>
    ''' Only Nothing, an empty string, or exactly one CR, LF or CRLF counts as blank. A line with
    ''' spaces is not blank.
    ''' </summary>
    Private Function BlankDocumentLine(ByVal DocumentLine As String) As Boolean
        Dim bBlank As Boolean

        If DocumentLine Is Nothing Then
            bBlank = True
        ElseIf DocumentLine.Length <= 0 Then
            bBlank = True
        ElseIf DocumentLine = vbCr Then
            bBlank = True
        ElseIf DocumentLine = vbLf Then
            bBlank = True
        ElseIf DocumentLine = vbCrLf Then
            bBlank = True
        Else
            bBlank = False
        End If
        Return bBlank
    End Function
    ''' <summary>
    ''' Counts consecutive blank lines directly above the DocumentKey bookmark, up to
    ''' MaxBlankLineCount. Returns 0 when the bookmark is missing or the line just above is not
    ''' blank. The selection is left moved.
    ''' </summary>
    Private Function ALGGetBlankLineCountAboveDocumentKey( _
        ByVal wdDoc As Object, _
        ByVal MaxBlankLineCount As Integer _
    ) As Integer
        Dim nCnt As Integer = 0
        ' -100 can never be a range start, so the first pass never stops here.
        Dim nLast As Integer = -100
        Dim sLine As String
        Dim wdSel As Object

        'If we find the DocumentKey, then we expect there to be a blank line
        'above the DocumentKey, but there may be other blank a line above that
        If GoToBookmark(wdDoc, "DocumentKey") Then
            wdSel = wdDoc.ActiveWindow.Selection
            While nCnt < MaxBlankLineCount
                wdSel.MoveUp(Unit:=WdUnits.wdLine, Count:=1, Extend:=WdMovementType.wdMove)
                wdSel.HomeKey(Unit:=WdUnits.wdLine, Extend:=WdMovementType.wdMove)
                wdSel.EndKey(Unit:=WdUnits.wdLine, Extend:=WdMovementType.wdExtend)
                ' MoveUp does not move from the first line, so a repeated start means the top of
                ' the document has been reached.
                If wdSel.Range.Start = nLast Then
                    'We're at the top so we are done
                    Exit While
                End If
                nLast = wdSel.Range.Start
                sLine = wdSel.Range.Text
                If BlankDocumentLine(sLine) Then
                    'we found a blank line to count
                Else
                    'Not a blank line so we're done
                    Exit While
                End If
                nCnt = nCnt + 1
            End While
            wdSel = Nothing
        End If
        Return nCnt
    End Function
    Private Sub ALGRemoveExtraParagraphsFromDocumentKey( _
        ByVal wdDoc As Object, _
        ByVal BlankLinesAboveDocKeyCountAtStart As Integer, _
        ByVal BlankLinesADKLimit As Integer _
        )

        Dim sLine As String
        Dim nSpeakerChanges As Integer = 0
        Dim nBlankParas As Integer = 0
        Dim nLast As Integer = -100
        Dim bAtTop As Boolean = False
        Dim nKeepCount As Integer = 0
        Dim nParasToKeep As Integer = 0
        Dim bWillKeep As Boolean = False
        Dim nBlankLinesAboveDocKeyMinusCurrentCount As Integer = 0

        'To find the last paragraph we need to keep on interviewer change
        'Prior to this being done, the Document Key will be after the
        'first speaker token, NOT BEFORE IT
        If GoToBookmark(wdDoc, "DocumentKey") Then
            With wdDoc.ActiveWindow.Selection
                While (Not bAtTop)
                    .HomeKey(Unit:=WdUnits.wdLine, Extend:=WdMovementType.wdMove)
                    .MoveRight(Unit:=WdUnits.wdCharacter, Count:=1, Extend:=WdMovementType.wdExtend)
                    ' A first character that is empty or a bare paragraph mark would give no
                    ' token, so the whole line is taken instead and tested as blank.
                    If (.Range.Text = "") Or (.Range.Text = vbCr) Or (.Range.Text = vbLf) Then
                        'in a table and no characters in this column on this row
                        .HomeKey(Unit:=WdUnits.wdLine, Extend:=WdMovementType.wdMove)
                        .EndKey(Unit:=WdUnits.wdLine, Extend:=WdMovementType.wdExtend)
                    Else
                        'Paragraph is long enough to grab 4 characters
                        .MoveRight(Unit:=WdUnits.wdCharacter, Count:=4, Extend:=WdMovementType.wdExtend)
                    End If
                    If .Range.Start = nLast Then
                        'we're at the top
                        bAtTop = True
                    Else
                        nLast = .Range.Start
                    End If
                    If Not bAtTop Then
                        bWillKeep = False
                        sLine = .Range.Text
                        If BlankDocumentLine(sLine) Then
                            nBlankParas = nBlankParas + 1
                        Else
                            Select Case UCase(ALGSpeakerTokenFromLine(sLine))
                                Case "Q:"
                                    ' Q: is kept only when it is the first speaker line found. A
                                    ' Q: after any kept line stops the scan.
                                    If nSpeakerChanges = 0 Then
                                        'first speaker change to Q: so keep setting even blank lines
                                        bWillKeep = True
                                    Else
                                        'This is another Q: change
                                        'Stop here because we already have one
                                        bWillKeep = False
                                    End If
                                Case "A:", "B:", "C:", "D:", "E:", "F:", "ATTY:", "INT:"
                                    'any other speaker change
                                    bWillKeep = True
                                Case Else
                                    'not a paragraph with a speaker change
                                    bWillKeep = False
                            End Select
                            If bWillKeep Then
                                'a speaker change indicates break off point
                                nSpeakerChanges = nSpeakerChanges + 1
                                ' Blank lines seen since the last kept speaker line are added
                                ' here. For example, "Q:", blank, "A:", then plain text gives
                                ' nKeepCount = 3 and stops at the plain text.
                                nKeepCount = nKeepCount + nBlankParas + 1
                                nBlankParas = 0
                            Else
                                bAtTop = True
                            End If
                        End If
                    End If
                    ' The scan runs downward from the DocumentKey line, one line per pass. An
                    ' unchanged start after MoveDown means the end of the document has been
                    ' reached.
                    .MoveDown(Unit:=WdUnits.wdLine, Count:=1, Extend:=WdMovementType.wdMove)
                End While
            End With
            ' This moves the selection, so the bookmark has to be found again below.
            nBlankLinesAboveDocKeyMinusCurrentCount = ALGGetBlankLineCountAboveDocumentKey(wdDoc, BlankLinesADKLimit)

            'We want to be before the DocumentKey bookmark and to include any
            'blank lines that we decided earlier to keep.
            If Not GoToBookmark(wdDoc, "DocumentKey") Then
                ' The bookmark was found at the start of this method, so losing it now is raised
                ' as an error rather than ignored.
                Err.Raise(vbObjectError + 1, , "DocumentKey bookmark found previously is no longer there")
            End If
            'leave the requested number of blank lines above the DocumentKey
            With wdDoc.ActiveWindow.Selection
                ' When there are more blank lines above the key now than at the start, the range
                ' begins 2 lines higher so those blanks fall inside it.
                If nBlankLinesAboveDocKeyMinusCurrentCount > BlankLinesAboveDocKeyCountAtStart Then
                    'We want there to be only BlankLinesAboveDocKeyCountAtStart amount there
                    'prior to it.
                    nParasToKeep = 2
                    .MoveUp(Unit:=WdUnits.wdLine, Count:=nParasToKeep, Extend:=WdMovementType.wdMove)
                End If
                .MoveDown(Unit:=WdUnits.wdLine, Count:=nKeepCount + nParasToKeep, Extend:=WdMovementType.wdExtend)
                'At this point, the extra blank lines should be on the same line as the Document Key.
                'Now we pick up the extra blank lines from the DocumentKey.
                With .Range
                    ' Replace-all is limited to this range and does not rescan its own output.
                    ' Three paragraph marks in a row leave two, and four leave two.
                    .Find.Text = "^p^p" 'This is two paragraph marks in a row.
                    .Find.Replacement.Text = "^p" 'This assumes that one paragraph mark is enough.
                    .Find.Execute(Replace:=WdReplace.wdReplaceAll)
                End With

            End With
        End If
    End Sub
#End Region

End Class
