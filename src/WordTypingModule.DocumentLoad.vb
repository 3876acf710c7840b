' Loads, prints and saves the Word document the typing module works on, and manages its form-field
' data and "normals" through the late-bound word processor object m_objWP. DocumentLoad reads the
' data source into gtInfo. It then either activates a document that is already open, or builds a
' new one from a template or from generated text. For a new document it stores the starting
' character count in the data source file. Both paths then refresh the normals, document note and
' template lists. Normals are text blocks held both as named bookmarks in the document and as
' entries in m_colNormals, with m_lNormalsCharCount kept in step. DocumentSave subtracts that
' count, the template count and the note count from the total to get the ordinary character count.
Imports TypingModuleSupport
Imports TMSupportPublic
Imports Useful
Imports System.IO

Partial Public Class WordTypingModule
#Region "ITypingModule Interface"
    ''' <summary>
    ''' Returns 0 on success, otherwise an error number; the error description is also kept in
    ''' m_sLastErr so LastErrorText can report it.
    ''' </summary>
    Public Function DocumentLoad(ByVal DocName As String, ByVal DataSourceFile As String, ByVal TemplateFile As String) As Integer
        On Error GoTo VBError

        Dim iErr As Integer = 0
        Dim iCount As Integer
        Dim sErr As String = ""
        Dim objActiveDoc As Object
        Dim bTemplateExists As Boolean

        ' When the module is not initialised, the raise below is caught by VBError, so the call
        ' returns 1 and LastErrorText gives "Invalid Document".
        If m_bInit Then
            'Save document name
            m_sDocName = DocName

            LogMsg("DocumentLoad: " & DocName & "," & DataSourceFile & "," & TemplateFile)

            'Start the word processor if necessary
            If IsWPSet() = False Then
                LogMsg("DocumentLoad: StartApp")
                ' A nonzero result from StartApp jumps to the exit with that code; sErr is still
                ' empty, so no error line is logged.
                iErr = StartApp()

                'Exit if start failed
                If iErr Then _
                    GoTo TryAgain
            End If

            ' Errors are ignored while setting the auto-macro state so that a failure here does
            ' not stop the load; the normal handler is restored straight after.
            On Error Resume Next
            LogMsg("DocumentLoad: AutoMacros off")
            On Error Resume Next
            m_objWP.WordBasic.DisableAutoMacros(IIf(m_bAutoMacrosOn, 0, 1)) 'yes, the logic is reversed
            On Error GoTo VBError

            'Set gtinfo data source file name
            gtInfo.sTxtFile = DataSourceFile

            'Fill gtInfo structure with initial data
            LogMsg("DocumentLoad: Read text file")
            ' gtInfo must be filled before activation, because both the bookmark filling and
            ' InitDMTFileText below read it; a true result makes the call return 1.
            If VW_ReadTextFileTM(gtInfo) Then
                iErr = 1
                GoTo TryAgain
            End If

            'Try to make the document active
            LogMsg("DocumentLoad: Activate")
            ' A successful activation means the document already exists, so no template is applied
            ' and no character count is written.
            iErr = ITypingModule_DoDocActionPrivate(DocAction.ACTION_ACTIVATE, True, "", "")
            If iErr = 0 Then
                m_bDocumentLoaded = True
                LogMsg("DocumentLoad: Activate returned 0")
                NormalsRefresh()
                DocNotesRefresh()
            Else
                ' The failed activation is not reported; the result now depends only on creating
                ' the new document.
                iErr = 0
                ' An empty template name counts as no template without touching the file system.
                If Len(TemplateFile) = 0 Then
                    bTemplateExists = False
                Else
                    bTemplateExists = File.Exists(TemplateFile)
                End If
                'If template is specified and exists, use it
                If bTemplateExists Then
                    LogMsg("DocumentLoad: Template exists - loading")
                    objActiveDoc = m_objWP.Documents.Add(TemplateFile)
                    objActiveDoc.Activate()
                    LogMsg("DocumentLoaded to True")
                    m_bDocumentLoaded = True
                    LogMsg("DocumentLoad: Fill Bookmarks with data")
                    FillBookmarksWithData(objActiveDoc, gtInfo)
                    LogMsg("DocumentLoad: Done Fill Bookmarks with data")
                    ' The count is taken after the bookmarks are filled, so the stored value
                    ' includes the inserted data.
                    iCount = objActiveDoc.Characters.Count
                    LogMsg("DocumentLoad: InitCharCount set to " & iCount)
                    ' m_bDoNotSave is set through the private DoNotSave property; when it is true
                    ' the new document is left unsaved.
                    If Not m_bDoNotSave Then
                        LogMsg("DocumentLoad: Save document as " & DocName)
                        objActiveDoc.SaveAs(DocName)
                    End If

                Else
                    LogMsg("DocumentLoad: Load DMT")
                    ' With no usable template, a blank document receives the text from
                    ' InitDMTFileText through the same BookmarkAdd call InsertText uses, and its
                    ' starting count is taken as 0.
                    objActiveDoc = m_objWP.Documents.Add("")
                    LogMsg("Document Load: init with text")

                    'Fill new form letter with entries made for overwrite everything
                    BookmarkAdd("", InitDMTFileText(DocName, gtInfo), "", "")
                    If Not m_bDoNotSave Then
                        LogMsg("DocumentLoad: Save document as " & DocName)
                        objActiveDoc.SaveAs(DocName)
                    End If
                    LogMsg("DocumentLoad: Activate DMT")
                    objActiveDoc.Activate()
                    LogMsg("DocumentLoaded to True")
                    m_bDocumentLoaded = True
                    iCount = 0
                    LogMsg("DocumentLoad: InitCharCount set to " & iCount)
                End If ' Check for existence of Template

                'Refresh the list of Normals and Document note entries
                NormalsRefresh()
                DocNotesRefresh()

                'Report the template character count that is saved with the document
                LogMsg("DocumentLoad: Setting template character count")
                'Note that if we create it from scratch, counts will be zeroed
                WritePrivateProfileString("Typing Module", "C1", GetCryptLongString(iCount), gtInfo.sTxtFile)
                LogMsg("DocumentLoad: Done Setting template character count")
            End If
            TemplateRefresh()
        Else
            Err.Raise(1, , "Invalid Document")
        End If

TryAgain:
        ' Errors are ignored from here on, so the logging and cleanup cannot re-enter the handler.
        On Error Resume Next
        If Len(sErr) Then
            LogMsg("DocumentLoad Error " & iErr & ": " & sErr)
        End If

        LogMsg("DocumentLoad: Done")
        objActiveDoc = Nothing
        Return iErr
VBError:
        ' Both fields are captured before Resume, which clears the Err object.
        iErr = Err.Number
        sErr = Err.Description
        m_sLastErr = sErr
        Resume TryAgain
        Resume

    End Function

    ''' <summary>
    ''' Returns the opened document or raises the last error to the caller. Only error 5151, which
    ''' the code treats as a corrupt file, prompts the user to retry the open with repair.
    ''' </summary>
    Private Function OpenDocumentWithRecover(ByVal DocName As String) As Object
        On Error Resume Next
        Dim iErr As Integer = 0
        Dim sErr As String = ""
        Dim iRet As Integer
        Dim objDoc As Object

        OpenDocumentWithRecover = Nothing

        Err.Clear()
        objDoc = m_objWP.Documents.Open(DocName)
        iErr = Err.Number
        sErr = Err.Description
        If iErr = 5151 Then
            LogMsg("Corrupt document " & DocName)
            iRet = MsgBox(DocName & vbCrLf & vbCrLf & _
                            "This document appears to be corrupt." & vbCrLf & _
                            "Would you like to try to repair it?", vbYesNo + vbQuestion)
            ' If the user answers No, iErr still holds 5151 and that error is raised below.
            If iRet = vbYes Then
                LogMsg("Will open and try to repair")
                Err.Clear()
                objDoc = m_objWP.Documents.Open(FileName:=DocName, OpenAndRepair:=True)
                iErr = Err.Number
                sErr = Err.Description
                If iErr Then _
                    LogMsg("Open and repair failed (" & iErr & "): " & sErr)
            End If
        Else
            LogMsg("OpenDocumentWithRecover error " & iErr & ": " & sErr)
        End If

        If iErr = 0 Then
            OpenDocumentWithRecover = objDoc
        Else
            ' The Resume Next handler is switched off first, so that Err.Raise reaches the caller
            ' instead of being ignored.
            On Error GoTo 0
            Err.Raise(iErr, , sErr)
        End If
    End Function

    ReadOnly Property DocumentName() As String
        Get
            DocumentName = m_sDocName
        End Get
    End Property

    ReadOnly Property DocumentOrdinaryChars() As Integer
        Get
            DocumentOrdinaryChars = m_lOrdinaryCharCount
        End Get
    End Property

    Function DocumentPrint() As Integer
        DocumentPrint = ITypingModule_DoDocActionPrivate(DocAction.ACTION_PRINT, True, "", "")
    End Function

    ''' <summary>
    ''' After a successful save the whole document is recounted. With a total of 1000, template 200,
    ''' normals 50 and notes 30, the ordinary count becomes 720.
    ''' </summary>
    Function DocumentSave() As Integer
        DocumentSave = ITypingModule_DoDocActionPrivate(DocAction.ACTION_SAVE, True, "", "")
        If DocumentSave = 0 Then
            CountCharacters(m_objWP.ActiveDocument.Content, m_aCounts(TM_COUNT_SECTION.DOCUMENT), True)
            m_lTotalCharCount = m_aCounts(TM_COUNT_SECTION.DOCUMENT).lCount
            m_lOrdinaryCharCount = m_lTotalCharCount - TemplateChars - NormalsChars - m_lDocNotesCharCount
            m_lNumPages = m_objWP.ActiveDocument.Content.Information(WdInformation.wdNumberOfPagesInDocument)
        End If
    End Function

    ReadOnly Property DocumentTotalChars() As Integer
        Get
            DocumentTotalChars = m_lTotalCharCount
        End Get
    End Property

    Private WriteOnly Property DoNotSave() As Boolean
        Set(ByVal Value As Boolean)
            m_bDoNotSave = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when the bookmark maps to a text or drop-down form field among the fields of
    ''' its parent. A drop-down is set only if an entry name matches sData, ignoring case. When no
    ''' entry matches, the field is left unchanged but the function still returns True.
    ''' </summary>
    Private Function FillInBookmarkInField(ByVal tBM As Object, ByVal sData As String, Optional ByVal lCount As Integer = 0) As Boolean
        On Error GoTo VBError

        FillInBookmarkInField = False

        Dim iErr As Integer = 0
        Dim sErr As String = ""
        Dim lIndex As Integer
        'Make sure the count is zero
        lCount = 0
        'Find all the fields
        Dim tField As Object
        Dim tFieldResult As Object
        For Each tField In tBM.Parent.Fields
            If tField.Type = WdFieldType.wdFieldFormDropDown _
                        Or tField.Type = WdFieldType.wdFieldFormTextInput Then

                'Get the result in which data should go
                tFieldResult = GetFormFieldFromBookmark(tBM)
                If tFieldResult Is Nothing Then

                    ' This is used when GetFormFieldFromBookmark returns nothing: the field
                    ' qualifies only if its result holds exactly one bookmark whose name equals
                    ' tBM's name, ignoring case.
                    If tField.Result.Bookmarks.Count = 1 Then
                        If UCase(tBM.Name) = UCase(tField.Result.Bookmarks(1).Name) Then
                            FillInBookmarkInField = True
                            tField.Result.Text = sData
                            sData = tField.Result.Text
                            Exit For
                        End If
                    End If

                ElseIf tFieldResult.Type = WdFieldType.wdFieldFormDropDown Then

                    Dim tDrop As Object = tFieldResult.DropDown.ListEntries
                    For lIndex = 1 To tDrop.Count
                        If UCase(sData) = UCase(tDrop.Item(lIndex).Name) Then
                            FillInBookmarkInField = True
                            tFieldResult.Result = sData
                            GoTo TryAgain
                        End If
                    Next lIndex
                    sData = ""
                    FillInBookmarkInField = True
                    GoTo TryAgain
                Else
                    FillInBookmarkInField = True
                    tFieldResult.Result = sData
                    sData = tFieldResult.Result
                    Exit For
                End If
            End If
        Next

' Errors are logged with the bookmark name and otherwise swallowed, so the function returns
' whatever value was set before the failure.
TryAgain:
        On Error Resume Next
        If iErr Then _
            LogMsg("FillInBookmarkInField error for " & tBM.Name & ": " & sErr)

        Exit Function
VBError:
        iErr = Err.Number
        sErr = Err.Description
        Resume TryAgain
        Resume
    End Function

    ReadOnly Property ForcedExtension() As String
        Get
            ForcedExtension = m_sForcedExtension
        End Get
    End Property

    Function InsertText(ByVal Text As String, ByVal Param1 As String, ByVal Param2 As String, ByVal Param3 As String) As Boolean
        ' Param1 to Param3 are ignored; the text goes through BookmarkAdd with an empty bookmark
        ' name.
        Return BookmarkAdd("", Text, "", "")
    End Function

    Private ReadOnly Property ItalicCharCount(ByVal CountType As TM_COUNT_SECTION) As Integer
        Get
            ItalicCharCount = m_aCounts(CountType).lItalicCount
        End Get
    End Property

    ReadOnly Property LastErrorText() As String
        Get
            LastErrorText = m_sLastErr
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 or an error number. For sLongText "Hello" with m_lNextNormalsID 3, the bookmark is
    ''' named VMTMBMNM_5_3 and the next ID becomes 4. The ID is used up even if the later steps
    ''' fail.
    ''' </summary>
    Function NormalsAdd(ByVal sShortText As String, ByVal sLongText As String) As Integer
        On Error GoTo VBError
        Dim iErr As Integer = 0
        Dim tNormal As New TMNormal
        Dim sBMName As String
        Dim tBM As Object

        'Build the bookmark
        sBMName = "VMTMBMNM_" & Len(sLongText) & "_" & m_lNextNormalsID
        m_lNextNormalsID += 1

        tNormal.ID = sBMName
        tNormal.LongText = sLongText

        'add it to the end of the document
        With m_objWP
            tBM = .ActiveDocument.Bookmarks.Add(sBMName)
            .Selection.InsertAfter(Text:=sLongText)
            ' The bookmark is stretched to cover the inserted text: it starts at the selection and
            ' spans Len(sLongText) characters. The collapse then moves the cursor past the text so
            ' the next insertion follows it.
            tBM.Start = .Selection.Range.Start
            tBM.End = tBM.Range.Start + Len(sLongText)
            .Selection.Collapse(Direction:=WdCollapseDirection.wdCollapseEnd)
        End With

        'Push the new normal onto the collection
        m_colNormals.Add(tNormal)

        'Increase total normals char count
        m_lNormalsCharCount += tNormal.LongText.Length

TryAgain:
        On Error Resume Next
        Return iErr
VBError:
        iErr = Err.Number
        Resume TryAgain
    End Function

    ReadOnly Property NormalsChars() As Integer
        Get
            NormalsChars = m_lNormalsCharCount
        End Get
    End Property

    ReadOnly Property NormalsCount() As Integer
        Get
            NormalsCount = m_colNormals.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 or an error number; an index that is not in m_colNormals raises and is returned as
    ''' an error. The bookmark names are compared case-sensitively. If no bookmark matches, nothing
    ''' is removed and 0 is returned.
    ''' </summary>
    Function NormalsDelete(ByVal iIndex As Integer) As Integer
        On Error GoTo VBError

        Dim iErr As Integer = 0
        Dim sTemp As String
        Dim tNormal As TMNormal
        Dim tBM As Object

        sTemp = m_colNormals.Item(iIndex).ID
        For Each tBM In m_objWP.ActiveDocument.Bookmarks
            If tBM.Name = sTemp Then
                tNormal = m_colNormals.Item(iIndex)
                ' Deleting the range removes the text of the normal from the document before the
                ' matching collection entry and its character count are dropped.
                tBM.Range.Delete()
                m_colNormals.Remove(iIndex)
                'decrease total normals char count
                m_lNormalsCharCount -= tNormal.LongText.Length
                Exit For
            End If
        Next

TryAgain:
        On Error Resume Next
        Return iErr
VBError:
        iErr = Err.Number
        Resume TryAgain
    End Function

#End Region

End Class
