Option Strict Off
Option Explicit On

Partial Public Class WordTypingModule
    Implements IDisposable


    'Private member vars to hold property values

    Public Function DocNotesModify(ByVal iIndex As Integer, ByVal sNewText As String) As Integer
        'replaces the text of the specified note with the
        'specified text

        Dim iAns As Integer
        Dim tBM As Object
        Dim sBookmark As String

        On Error GoTo wDocNotesModifyError

        'zero error indicator
        iAns = 0

        'save WP's position
        DocPosSave()

        'get bookmark name of note -
        'this may have been modified
        'manually by the user
        sBookmark = m_colDocNotes(iIndex).ID

        'Find Note's text
        'if it moved outside of its
        'bounds, the note will become
        'invalid
        For Each tBM In m_objWP.ActiveDocument.Bookmarks
            If tBM.Name = sBookmark Then
                ' Assigning Range.Text on a bookmark's range deletes the bookmark, so the new text
                ' is inserted first and the old text is then cleared, which keeps the note's
                ' bookmark in place.
                tBM.Range.InsertBefore(sNewText)
                With m_objWP
                    .Selection.ExtendMode = True
                    .Selection.SetRange(Start:=tBM.Range.Start + Len(sNewText), [End]:=tBM.Range.End)
                    .Selection.Text = ""
                    .Selection.ExtendMode = False
                End With

                ' Keeps the running total in step with the edit. For example, replacing a
                ' 10-character note with 14 characters adds 4.
                m_lDocNotesCharCount = m_lDocNotesCharCount + _
                    Len(sNewText) - Len(m_colDocNotes(iIndex).Text)

                'update note text
                m_colDocNotes(iIndex).Text = sNewText

                ' Only the first bookmark with this name is changed. If no bookmark matches,
                ' nothing is edited and 0 is returned.
                Exit For
            End If

        Next tBM

        'restore WP's position
        DocPosRestore()

wModifyError:
        On Error Resume Next

        'return error number that
        'occurred if any
        DocNotesModify = iAns
        Exit Function

' A bad index or a failed Word call ends up here. The error number is returned and the code after
' the edit is skipped.
wDocNotesModifyError:
        iAns = Err.Number
        Resume wModifyError
    End Function

    Public Function DocNotesRefresh() As Integer
        '(re-)reads docnote field data from the current document

        'new note object for refresh
        Dim oDocNote As TMDocNote

        Dim tBM As Object
        Dim sParts() As String
        Dim sBMType As String
        Dim Index As Integer

        Const mPosBMName As String = "VMTMBM_POS"

        On Error GoTo wDocNotesRefreshError

        'zero error indicator
        DocNotesRefresh = 0

        'get only docnotes
        'bookmarks from this doc -
        'restrict to current doc
        DocNotesRefresh = ITypingModule_DoDocActionPrivate(TypingModuleSupport.DocAction.ACTION_ACTIVATE, True, "", "")

        ' A nonzero result means activation failed, and the previous notes collection is kept
        ' unchanged.
        If DocNotesRefresh Then
            Exit Function
        End If

        'redefine and initialize
        'the docnotes collection
        m_colDocNotes = Nothing
        m_colDocNotes = New Collection

        'initialize docnote data
        m_lDocNotesCharCount = 0
        m_lNextDocNotesID = 0

        For Each tBM In m_objWP.ActiveDocument.Bookmarks

            If tBM.Name = "VMTMBM_DEF_MAIN" Then
                'private bookmark that is created whether or not notes
                'are selected - it is not a note and is left alone
            Else
                ' For example, "VMTMBM_12" splits into "VMTMBM" and "12". A name without an
                ' underscore gives one part and is never read as a note.
                sParts = tBM.Name.Split("_")

                If sParts.Length >= 2 Then
                    sBMType = sParts(0)
                Else
                    sBMType = ""
                End If

                'get name docnote field marker -
                'currently the field marker
                'is of type Variable, and has
                'a bookmark name of "VMTMBM_distinctText"
                If sBMType = "VMTMBM" And tBM.Name.ToString.ToUpper <> mPosBMName.ToUpper Then

                    oDocNote = New TMDocNote()

                    oDocNote.ID = tBM.Name
                    oDocNote.Text = tBM.Range.Text

                    m_colDocNotes.Add(oDocNote)

                    'increment cumulative length for docnotes prefix
                    m_lDocNotesCharCount = m_lDocNotesCharCount + Len(oDocNote.Text) + 2

                    'get number of current doc note
                    Index = Val(sParts(1))

                    'get max number of used doc numbers
                    If Index > m_lNextDocNotesID Then
                        m_lNextDocNotesID = Index
                    End If
                End If
            End If

        Next tBM

        If m_colDocNotes.Count > 0 Then
            ' The "DOCUMENT NOTES" heading (14 characters) plus 2 is counted only when there is at
            ' least one note. Two notes of 5 and 7 characters give 7 + 9 + 16 = 32.
            m_lDocNotesCharCount = m_lDocNotesCharCount + Len("DOCUMENT NOTES") + 2
        End If

        'increment number to assign to next doc note added
        m_lNextDocNotesID = m_lNextDocNotesID + 1

wRefreshError:
        On Error Resume Next

        'return error number that occurred if any
        Exit Function

wDocNotesRefreshError:
        DocNotesRefresh = Err.Number
        Resume wRefreshError
    End Function

    Private Function IsWPSet() As Boolean
        Dim lCount As Integer

        On Error Resume Next

        Err.Clear()

        ' Reading Documents.Count tests whether the Word object is still usable. An unset or
        ' closed instance raises here.
        lCount = m_objWP.Documents.Count

        If Err.Number Then
            'could not access docs collection
            IsWPSet = False
            LogMsg("IWS error: " & Err.Description)
        Else
            IsWPSet = True
        End If

        Err.Clear()

    End Function

    Public Function StartApp() As Integer
        Dim iAns As Integer

        On Error Resume Next

        Err.Clear()

        LogMsg("CreateObject Word.Application with error " & Err.Number)
        m_objWP = CreateObject("Word.Application")
        LogMsg("CreateObject done with error " & Err.Number & ": " & Err.Description)

        iAns = Err.Number
        Select Case iAns
            Case 0
                'start succeeded
                If m_bVisible Then
                    ' Word started through automation stays hidden unless Visible is set.
                    m_objWP.Visible = True
                End If

            Case Else
                'there was a problem starting app
                LogMsg("StartApp error: " & Err.Description)
                LogMsg("Will try to set visible anyway")
                Err.Clear()
                ' Even if this succeeds, the creation error is still returned.
                m_objWP.Visible = True
                If Err.Number Then
                    LogMsg("Setting visible error " & Err.Number & _
                    ": " & Err.Description)
                End If
        End Select

wStartAppExit:
        StartApp = iAns
        Exit Function

wStartAppError:
        iAns = Err.Number
        Resume wStartAppExit
    End Function

#Region "Private Methods"
    Private Function ITypingModule_DoDocActionPrivate(ByVal Action As TypingModuleSupport.DocAction, Optional ByVal SaveChanges As Boolean = True,
                                           Optional ByVal sData1 As String = "", Optional ByVal sData2 As String = "") As Integer
        Dim iAns As Integer
        Dim bFound As Boolean
        Dim oDoc As Object

        On Error GoTo wActionError

        'Initialize error state
        iAns = 0

        If Not IsWPSet() Then
            LogMsg("DoDocActionPrivate: StartApp")
            iAns = StartApp()
        End If

        If iAns Then
            'Unable to take any action because the application was not started
            LogMsg("DoDocActionPrivate: StartApp returned " & iAns)
            GoTo wWrapUp
        End If

        'Try to activate if it is already open
        On Error Resume Next
        Err.Clear()
        ' Documents() is indexed by file name only, so an open document with the same name from
        ' another folder also matches.
        oDoc = m_objWP.Documents(System.IO.Path.GetFileName(m_sDocName))

        ' A document that is not open raises an error, which is turned into bFound = False.
        bFound = Err.Number = 0
        Err.Clear()
        On Error GoTo wActionError

        If bFound Then
            'Doc is just open
            LogMsg("DoDocActionPrivate: Found document - activating")
            oDoc.Activate()
        ElseIf Not System.IO.File.Exists(m_sDocName) Then
            LogMsg("DoDocActionPrivate: File does not exist")
            iAns = 1
            GoTo wWrapUp
        Else
            LogMsg("DoDocActionPrivate: Open document " & m_sDocName)
            oDoc = m_objWP.Documents.Open(m_sDocName)

            ' A freshly opened document is saved straight back under the same name unless
            ' m_bDoNotSave is set.
            If Not m_bDoNotSave Then
                'don't save if the doc is being opened "read-only"
                oDoc.SaveAs(m_sDocName)
            End If
        End If

        Select Case Action
            Case TypingModuleSupport.DocAction.ACTION_ACTIVATE
                'document is already active, do nothing
            Case TypingModuleSupport.DocAction.ACTION_CLOSE
                'Close document
                LogMsg("DoDocActionPrivate: Close active document")
                m_objWP.ActiveDocument.Close(SaveChanges)
                ' Once the name is cleared, later actions find no document until a name is set
                ' again.
                m_sDocName = ""
            Case TypingModuleSupport.DocAction.ACTION_SAVE
                LogMsg("DoDocActionPrivate: Save as " & m_sDocName)
                m_objWP.ActiveDocument.SaveAs(m_sDocName)
            Case TypingModuleSupport.DocAction.ACTION_PRINT
                'Print
                LogMsg("DoDocActionPrivate: Print")
                m_objWP.ActiveDocument.PrintOut()
            Case Else
                iAns = 1
        End Select

wWrapUp:
        On Error Resume Next

        'Return error indicator
        ITypingModule_DoDocActionPrivate = iAns
        Exit Function

wActionError:
        iAns = Err.Number
        Resume wWrapUp
    End Function



    Private Sub CountCharacters(ByVal wdRange As Object,
                              ByRef tData As TypingModuleSupport.VS_CHAR_COUNT, ByVal bClearCounts As Boolean)
        'counts the characters per the code contained in tCC
        Dim iCount As Integer
        Dim bFindBoldFailed As Boolean
        Dim iVSTMCountFieldType As VS_FORMATTING

        Dim tCCSave As TypingModuleSupport.VS_CHAR_COUNT

        Dim iStart As Integer
        Dim iEnd As Integer

        bFindBoldFailed = False

        'zero count variables if requested
        If bClearCounts Then
            TypingModuleSupport.ClearCounts(tData)
        End If
        'save data - revert to saved counts if
        'attempts to use Find object fail due
        'to Word/Windows OS limitations
        tCCSave.Clone(tData)


        ' Find redefines wdRange to each match, so the original bounds are kept here to restore
        ' before each pass and for the fallback.
        iStart = wdRange.Start
        iEnd = wdRange.End

        'get total char count
        tData.lCount = wdRange.Characters.Count

        For iVSTMCountFieldType = VS_FORMATTING.VS_FORMATTING_BOLD To VS_FORMATTING.VS_FORMATTING_UNDERLINE
            iCount = 0
            wdRange.Start = iStart
            wdRange.End = iEnd
            ' -6 can never equal a range start, so the first match is never taken as a repeat.
            Dim iLastStart As Integer = -6
            With wdRange.Find
                .ClearFormatting()
                'set a format based on the iteration
                If iVSTMCountFieldType = VS_FORMATTING.VS_FORMATTING_BOLD Then
                    .Font.Bold = True
                ElseIf iVSTMCountFieldType = VS_FORMATTING.VS_FORMATTING_UNDERLINE Then
                    .Font.Underline = True
                Else
                    .Font.Italic = True
                End If
                ' An empty FindText with Format:=True matches each run that has the chosen
                ' formatting.
                While .Execute(FindText:="", Forward:=True, Format:=True) = True
                    With .Parent
                        ' A match starting where the last one started means Find is not advancing.
                        ' The faster count is dropped.
                        If iLastStart = .Start Then
                            bFindBoldFailed = True
                            Exit While
                        Else
                            iLastStart = .Start
                        End If
                        ' For example, a bold run from 10 to 15 adds 5.
                        iCount = iCount + .End - iLastStart
                    End With
                End While
            End With

            If bFindBoldFailed Then
                ' The remaining formats are skipped because the fallback method recounts all of
                ' them.
                Exit For
            End If

            'Update character count
            If iVSTMCountFieldType = VS_FORMATTING.VS_FORMATTING_BOLD Then
                ' Any loop value other than bold or underline is counted as italic.
                tData.lBoldCount = tData.lBoldCount + iCount
            ElseIf iVSTMCountFieldType = VS_FORMATTING.VS_FORMATTING_UNDERLINE Then
                tData.lULCount = tData.lULCount + iCount
            Else
                tData.lItalicCount = tData.lItalicCount + iCount
            End If
        Next iVSTMCountFieldType

        ' Partial counts from the Find loop are discarded so they are not added twice.
        If bFindBoldFailed Then
            'Use alternative method for counting

            'restore info - otherwise doc will
            'continue to be reparsed
            tData.Clone(tCCSave)

            LogMsg("Counting document using long method for " & m_sDocName)
            With wdRange
                .Start = iStart
                .End = iEnd
                CountCharactersUsingWDChars(.Characters, tData, False)
            End With
        End If
    End Sub

#End Region
End Class
