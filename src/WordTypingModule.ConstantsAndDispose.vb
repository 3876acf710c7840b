Imports TypingModuleSupport.DocAction
Imports System.IO
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ElteTor.SpeechRecStuff


Partial Public Class WordTypingModule
    Implements IDisposable
    '
    '
    ' wdFieldType constants
    Private Enum WdFieldType
        wdFieldFormTextInput = 70
        wdFieldFormDropDown = 83
    End Enum
    '
    Private Enum WdLineSpacing
        wdLineSpaceSingle = 0
    End Enum
    '
    Private Enum WdOutlineLevel
        wdOutlineLevelBodyText = 10
    End Enum
    '
    Private Enum VS_FORMATTING
        VS_FORMATTING_MIN = 0
        VS_FORMATTING_BOLD = 0
        ''' <summary>
        ''' Implicit values follow BOLD, giving UNDERLINE 1 and ITALIC 2, so MIN to MAX covers 0 to
        ''' 2.
        ''' </summary>
        VS_FORMATTING_UNDERLINE
        VS_FORMATTING_ITALIC
        VS_FORMATTING_MAX = VS_FORMATTING_ITALIC
    End Enum
    '
    Private Enum TM_FORMAT_TYPE
        DATE_FMT = 0
        NUMBER_FMT = 1
        STRING_FMT = 2
    End Enum
    '
    Private Structure TM_BMDATA
        Dim FullName As String
        Dim Name As String
        Dim Format As String
        Dim FormatType As TM_FORMAT_TYPE
        Dim Sequence As Integer
        Dim BookMark As Object
    End Structure
    '
    Private Structure TM_INTERFACE_DATA
        Dim Func As TypingModuleSupport.TM_INTERFACE_FUNCS
        Dim MenuString As String
        Dim FuncString As String
    End Structure
    ' Word object model constants
    Private Enum WdFindWrap
        wdFindStop = 0
        wdFindContinue = 1
        wdFindAsk = 2
    End Enum
    '
    Private Enum WdReplace
        wdReplaceAll = 2
    End Enum
    'VSCPCSTM-48
    Private Enum WdWordDialog
        wdDialogToolsSpellingAndGrammar = 828
    End Enum
    '
    Private Enum WdUnits
        wdCharacter = 1
        wdLine = 5
        wdStory = 6
    End Enum
    '
    Private Enum WdMovementType
        wdMove = 0
        wdExtend = 1
    End Enum
    '
    Private Enum WdCollapseDirection
        wdCollapseStart = 1
        wdCollapseEnd = 0
    End Enum
    '
    Private Enum WdBreakType
        wdPageBreak = 7
        wdLineBreak = 6
    End Enum
    '
    Private Enum WdHeaderFooterIndex
        wdHeaderFooterPrimary = 1
        wdHeaderFooterFirstPage = 2
        wdHeaderFooterEvenPages = 3
    End Enum
    '
    Private Enum WdParagraphAlignment
        wdAlignParagraphLeft = 0
    End Enum
    '
    Private Enum WdGoToItem
        wdGoToBookmark = -1
    End Enum
    '
    Private Enum WdStatistic
        wdStatisticLines = 1
    End Enum
    '
    Private Enum WdInformation
        wdWithinTable = 12
        wdNumberOfPagesInDocument = 4
    End Enum
    '
    Private Enum TM_VERSION_PART
        ALL = 0
        MAJOR = 1
        MINOR = 2
        REVISION = 3
    End Enum

    '
    ' this routine is called only when the typing function list has been
    ' opened from a text file rather than by clicking on a word processing
    ' field in the document
    '
    Private Sub DocumentClearBookmarkData( _
            ByVal sDataSourceFile As String)
        ' A runtime error records its number and description, still applies the count correction
        ' for fields already cleared, then is raised again.
        On Error GoTo ProcError
        '
        Dim sStoredData As String
        Dim uBMData() As TM_BMDATA
        Dim lErrNum As Integer
        Dim sErrDesc As String
        Dim lBMCollapsedCount As Integer
        Dim lBMCount As Integer
        Dim wdDoc As Object
        Dim i As Integer
        '
        lErrNum = 0
        sErrDesc = ""
        lBMCollapsedCount = 0
        lBMCount = 0
        '
        LogMsg("CBD: Activating")
        ' A failed activation exits without raising an error and without changing the stored
        ' count.
        If Me.ITypingModule_DoDocActionPrivate(TypingModuleSupport.DocAction.ACTION_ACTIVATE, True, "", "") <> 0 Then
            GoTo Label_Err
        End If
        LogMsg("CBD: Done Activating")
        Dim sOldResult As String
        wdDoc = m_objWP.ActiveDocument
        LogMsg("CBD: GetOrdered")
        lBMCount = GetOrderedBookmarks(wdDoc, uBMData)
        LogMsg("CBD: Done Get Ordered returned " & lBMCount)
        ' Entries are read from index 1 up to the returned count; a count of zero skips the loop.
        For i = lBMCount To 1 Step -1
            LogMsg("Look at bm at index " & i)
            LogMsg("Name is " & uBMData(i).FullName)
            '
            ' get stored data
            sStoredData = GetTMStoredString("BM_" & uBMData(i).FullName, sDataSourceFile)
            LogMsg("Done getting TMStored String: " & sStoredData)
            ' An empty stored string means no placeholder was recorded for this bookmark, so it is
            ' left alone.
            If Len(sStoredData) Then
                '
                ' we retrieved stored bookmark data, now see if we need to clear the bookmark
                '
                ' test: Is the data in the document the same as the data stored in the ini file?
                '
                Dim objSel As Object
                Dim objFF As Object
                '
                objFF = GetFormFieldFromBookmark(uBMData(i).BookMark)
                If objFF Is Nothing Then
                    LogMsg("Not form field")
                    objSel = uBMData(i).BookMark.Range
                    LogMsg("Getting end of range")
                    ' Limit the range to the stored text's length so only that prefix is compared,
                    ' ignoring case; stored "Date" checks the first 4 characters.
                    objSel.End = objSel.Start + Len(sStoredData)
                    LogMsg("Comparing text")
                    If UCase(Left(objSel.Text, Len(sStoredData))) _
                            = UCase(sStoredData) Then
                        ' Deleting the matching text adds its length to the amount taken off the
                        ' stored character count.
                        objSel.Text = ""
                        lBMCollapsedCount = Len(sStoredData) + lBMCollapsedCount
                    End If
                Else
                    ' we are dealing with a form control

                    With objFF
                        ' Keep the value from before any reset; it decides below whether the
                        ' length is counted.
                        sOldResult = .Result
                        ' get current value
                        Select Case .Type
                            ' A text input is emptied whatever it held; its old length counts only
                            ' if it equaled the stored text.
                            Case WdFieldType.wdFieldFormTextInput
                                ' collapse the text input
                                .Result = ""
                            ' A reset dropdown counts the change in result length: current "Maybe"
                            ' to default "No" adds 5 - 2 = 3, and a longer default makes it
                            ' negative. sOldResult is blanked, so the later match never adds to it.
                            Case WdFieldType.wdFieldFormDropDown
                                ' set dropdown to default
                                If .DropDown.Value <> .DropDown.Default Then
                                    .DropDown.Value = .DropDown.Default
                                    lBMCollapsedCount = lBMCollapsedCount _
                                            + (Len(sOldResult) - Len(.Result))
                                    sOldResult = ""
                                Else
                                    sOldResult = ""
                                End If
                            Case Else
                                ' we ignore these types of form fields
                                sOldResult = ""
                        End Select
                    End With
                    '
                    If UCase(sOldResult) = UCase(sStoredData) Then
                        ' the user has not modified the field data, so
                        ' collapse the length of the data we stored for this field
                        lBMCollapsedCount = lBMCollapsedCount _
                                + Len(sOldResult)
                    End If
                End If
            End If
        Next
Label_Exit:
        ' Errors here are ignored so that any recorded error still reaches the raise below.
        On Error Resume Next
        If lBMCollapsedCount Then
            '
            ' alter ini entity
            Dim iLen As Integer
            iLen = GetInitCharCount()
            iLen = iLen - lBMCollapsedCount
            ' Floored at -1: stored 10 minus 15 collapsed gives -5, saved as -1.
            If iLen < -1 Then
                iLen = -1
            End If
            Call SetInitCharCount(iLen)
        End If
        If lErrNum <> 0 Then
            ' Resume Next must be off first, otherwise the raised error would be swallowed here.
            On Error GoTo 0
            ' Keeps the original error number and description, with this routine named as the
            ' source.
            Call Err.Raise(lErrNum, _
                "DocumentClearBookmarkData", sErrDesc)
        End If
        Exit Sub
ProcError:
        lErrNum = Err.Number
        sErrDesc = Err.Description
        Resume Label_Exit
        Resume
Label_Err:
        GoTo Label_Exit
    End Sub

    '
    Public Sub CopyDocumentContentToClipboard(DocumentName As String, Param1 As String, Param2 As String, Param3 As String, Param4 As String)
        Dim doc As Object
        ' Documents.Add treats the file as a template, so a new untitled copy is opened and the
        ' file itself is not modified; closing without saving discards the copy once its content
        ' is on the clipboard, or when copying it fails.
        doc = m_objWP.Documents.Add(DocumentName)
        Try
            doc.Content.Copy
        Finally
            doc.Close(False)
        End Try
    End Sub

    'VSCPCSTM-48
    Public Sub PasteFromClipboard(Param1 As String, Param2 As String, Param3 As String, Param4 As String)
        ' The activation result is ignored; the paste goes to the selection of whatever document
        ' is active afterwards.
        Me.ITypingModule_DoDocActionPrivate(TypingModuleSupport.DocAction.ACTION_ACTIVATE, True, "", "")
        'Paste it to active document
        m_objWP.ActiveDocument.ActiveWindow.Selection.Paste()
    End Sub


    '--------------------------------------------------------------------------------
    'END TM support routines
    '--------------------------------------------------------------------------------
    '********************************************************************************
    '--------------------------------------------------------------------------------
    'BEGIN IDisposable Support
    '--------------------------------------------------------------------------------

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Later calls do nothing; the flag is set even when no Word instance was held.
        If Not Me.disposedValue Then
            ' Every step runs even if Word has already closed or a call fails.
            On Error Resume Next
            If Not (m_objWP Is Nothing) Then
                LogMsg("Dispose resources")
                If m_bDocumentLoaded Then
                    Dim objWDDoc As Object
                    '
                    ' close any documents that TM may have opened
                    ' Some filenames are returned with lower case drive letters even
                    ' if opened with upper case!
                    '
                    For Each objWDDoc In m_objWP.Documents
                        ' Compared ignoring case because the drive letter may differ in case. Only
                        ' the first document matching the stored full name is closed.
                        If UCase(objWDDoc.Path & "\" & objWDDoc.Name) = UCase(m_sDocName) Then
                            LogMsg("Close Document " & objWDDoc.Name)
                            ' When m_bDoNotSave is set, unsaved edits are discarded; otherwise
                            ' they are saved on close.
                            If m_bDoNotSave Then
                                objWDDoc.Close(SaveChanges:=False)
                            Else
                                objWDDoc.Close(SaveChanges:=True)
                            End If
                            Exit For
                        End If
                    Next
                    LogMsg("Release wdDoc")
                    objWDDoc = Nothing
                Else
                    LogMsg("No documents loaded")
                End If

                LogMsg("Release m_colDocNotes")
                m_colDocNotes = Nothing
                ' Word is quit only when no documents remain, so documents the user still has open
                ' keep it running.
                If m_objWP.Documents.Count = 0 Then
                    LogMsg("Quit word")
                    '
                    ' If this is the last document to close when the client app 
                    ' terminates, then quit Word.
                    m_objWP.Quit(SaveChanges:=False)
                    ' 
                End If

                'now release wdApp
                LogMsg("Release m_objWP")
                m_objWP = Nothing
                LogMsg("Terminate finish")
            End If
        End If
        Me.disposedValue = True
    End Sub

    '   This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
