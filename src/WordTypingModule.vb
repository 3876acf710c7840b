' Drives Word through late-bound automation. OpenDocument starts or reuses one Word instance in
' m_wdApp, switches to an already open document whose full name matches, and otherwise closes the
' tracked document and opens the file, repairing a renamed copy when Word reports corruption. The
' bookmark methods work on the active document of m_objWP, each first calling
' ITypingModule_DoDocActionPrivate with the activate action before it moves the selection, adds or
' removes a bookmark, or lists bookmark names. Logging goes through m_MsgLog, which exists only
' while LogFileName is non-empty, and BeforeComplete dispatches on CustomID.
Imports Microsoft.Win32
Imports Microsoft.Win32.Registry
Imports Microsoft.VisualBasic

Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System


''' <summary>
''' WordTypingModule lets Dragon talk to Word by running code in Word itself
''' with automation.
''' </summary>
Partial Public Class WordTypingModule
    Implements IDisposable


  '======================================================================================
#Region "Private variables and objects"

    ''' <summary>
    ''' Contains version information for this object.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_fileVersion As FileVersionInfo = Nothing


    ''' <summary>
    ''' Name of the configuration file.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_ConfigFile As String = ""


    ''' <summary>
    ''' Logs messages to the log file.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_MsgLog As MsgLog = Nothing


    ''' <summary>
    ''' True if the object has been initialized.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_bInit As Boolean = False
    

    ''' <summary>
    ''' The module's custom ID.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_CustomID As Integer = 0


#End Region
  '======================================================================================
#Region "Constants"

    Public Const ClassId As String = "d4a2d034-e45c-4c72-bc2e-202fdb6ab9cb"
    Public Const InterfaceId As String = "fd8f332e-d730-46ca-ba1f-87a2cb8fb9e3"
    Public Const EventsId As String = "c754461e-38ae-41fa-92e9-769a09d30572"
   
#End Region
  '======================================================================================
#Region "Public Methods and Properties"

    Private m_wdApp As Object = Nothing
    Private m_wdDoc As Object = Nothing

    Private Const TM_INTERFACE_EX_FUNC_MAX As Integer = 3
    ''' <summary>
    ''' The declared upper bound is TM_INTERFACE_EX_FUNC_MAX + 1 = 4, so the array holds indices 0
    ''' to 4, and BoldCharCount indexes it directly by the count section; a section value outside 0
    ''' to 4 raises an index error.
    ''' </summary>
    Private m_aCounts(TM_INTERFACE_EX_FUNC_MAX + 1) As TypingModuleSupport.VS_CHAR_COUNT
    Private Const TM_DATA_DELIM As String = "*@!|((~"
    Private Const FMT_STRING As String = "fmt"
    Private Const SEQ_STRING As String = "seq"


    Private WithEvents m_objWP As Object
    Private m_bmPos As Object
    Private m_sDocName As String
    Private m_sForcedExtension As String
    Private m_bVisible As Boolean
    Private m_bDoNotSave As Boolean
    Private m_lNumPages As Integer
    Private m_bAutoMacrosOn As Boolean

    Private m_colNormals As Collection
    Private m_lNormalsCharCount As Integer
    Private m_lNextNormalsID As Integer

    Private m_lTemplateCharCount As Integer

    Private m_colDocNotes As Collection
    Private m_lDocNotesCharCount As Integer
    Private m_lNextDocNotesID As Integer

    Private m_lTotalCharCount As Integer
    Private m_lOrdinaryCharCount As Integer
    Private m_bDocumentLoaded As Boolean

    Private m_sLastErr As String

    Private disposedValue As Boolean

    Public Property LogFileName() As String
        Get
            If m_MsgLog Is Nothing Then
                LogFileName = ""
            Else
                LogFileName = m_MsgLog.FileName
            End If
        End Get
        Set(ByVal Value As String)
            ' An empty name clears the logger's file name and drops the logger. Any other name
            ' creates the logger if needed, writes a blank line without a timestamp, then writes
            ' "Logging started" with one, so setting the name again adds another separator to the
            ' log.
            If Value = "" Then
                If m_MsgLog IsNot Nothing Then
                    m_MsgLog.FileName = ""
                    m_MsgLog = Nothing
                End If
            Else
                If m_MsgLog Is Nothing Then
                    m_MsgLog = New MsgLog
                End If
                With m_MsgLog
                    .FileName = Value
                    .FlushOnWrite = True
                    .DateTimeInMessage = False
                    .Log("")
                    .DateTimeInMessage = True
                    .Log("Logging started")
                End With
            End If
        End Set
    End Property

    'Constructor
    Public Sub New()
        ' The document starts visible with auto macros on, and both note collections start empty
        ' rather than Nothing.
        m_sForcedExtension = ""
        m_sDocName = ""
        m_lNumPages = 0
        m_bVisible = True
        m_bDoNotSave = False
        m_bAutoMacrosOn = True
        m_bDocumentLoaded = False

        m_colDocNotes = New Collection
        m_colNormals = New Collection

    End Sub

#End Region

    Public Property ConfigFileName() As String
        Get
            ConfigFileName = m_ConfigFile
        End Get
        Set(ByVal Value As String)
            m_ConfigFile = Value
        End Set
    End Property


    '--------------------------------------------------------------------------------
    Private Sub OpenDocument(ByVal DocumentFileName As String)
        Dim wdDocToUse As Object = Nothing
        Dim bDocumentCorrupted As Boolean = False
        Dim newDocumentFileName As String = ""

        ' Word is created once and kept in m_wdApp, so later calls reuse the same instance and its
        ' open documents.
        If m_wdApp Is Nothing Then
            'create word application
            m_wdApp = CreateObject("Word.Application")
            m_wdApp.Visible = True
        End If

        Dim wdDoc As Object = Nothing
        'go through all documents and look for open document
        For Each wdDoc In m_wdApp.Documents
            LogMsg("Loaded document " & wdDoc.FullName)
            ' The comparison is plain string equality against Word's FullName, so the path must be
            ' given in the same form Word reports or the file is opened a second time.
            If (wdDoc.FullName = DocumentFileName) Then
                LogMsg("Found document...activating")
                wdDoc.Activate()
                m_wdDoc = wdDoc
                ' Returning here leaves any previously tracked document open; only the matching
                ' one becomes m_wdDoc.
                Return
            End If
        Next

        ' Close the current open doc, before we open the one that is needed
        If m_wdDoc IsNot Nothing Then
            ' Changes are saved before the tracked document is closed, so only one document opened
            ' by this method stays tracked at a time.
            m_wdDoc.Close(SaveChanges:=True)
            m_wdDoc = Nothing
        End If

        ' Try to open the document, if it fails because it is corrupt, try to repair it
        Try
            wdDocToUse = m_wdApp.Documents.Open(FileName:=DocumentFileName)
            m_wdDoc = wdDocToUse
        Catch ex As Exception
            ' A corrupt file is recognised only by message text, and the match covers both
            ' "Corrupt" and "corrupt". Any other open failure is raised to the caller.
            If ex.Message.Contains("orrupt") Then
                bDocumentCorrupted = True
            Else
                Throw
            End If
        End Try

        ' The corrupt file is moved to a free ".corruptedN" name, opened with repair, then saved
        ' back under the original path, so m_wdDoc ends up pointing at the original name while the
        ' renamed copy stays on disk. For example, report.docx is moved to report.corrupted1.docx
        ' and the repaired content is written back to report.docx.
        If bDocumentCorrupted Then
            newDocumentFileName = GetCorruptedDocumentFileName(DocumentFileName)
            System.IO.File.Move(DocumentFileName, newDocumentFileName)

            wdDocToUse = m_wdApp.Documents.Open(FileName:=newDocumentFileName, OpenAndRepair:=True)

            wdDocToUse.SaveAs2(DocumentFileName)
            m_wdDoc = wdDocToUse
        End If

        If m_wdDoc IsNot Nothing Then
            m_wdDoc.Activate()
        End If
    End Sub


    ''' <summary>
    ''' The name is split at its last dot and numbered candidates from 1 to 99 are tried in order
    ''' until one does not exist. For example, if report.corrupted1.docx already exists, report.docx
    ''' yields report.corrupted2.docx.
    ''' </summary>
    Private Function GetCorruptedDocumentFileName(ByVal FileName As String) As String
        Dim lPos As Integer = 0
        Dim sBase As String = ""
        Dim sExtension As String = ""
        Dim lCount As Integer = 0
        Dim sNewFileName As String = ""

        GetCorruptedDocumentFileName = ""

        lPos = FileName.LastIndexOf(".")
        If lPos < 0 Then
            sBase = FileName
        Else
            sBase = FileName.Substring(0, lPos)
            sExtension = FileName.Substring(lPos)
        End If

        For lCount = 1 To 99
            sNewFileName = sBase & ".corrupted" & lCount & sExtension

            If System.IO.File.Exists(sNewFileName) = False Then
                GetCorruptedDocumentFileName = sNewFileName
                GoTo exit_label
            End If
        Next

        ' Reached only when all 99 candidate names already exist; error 1 is raised instead of
        ' returning a name.
        Err.Raise(1, , "Too many corrupt fix attempts for file " & FileName)

exit_label:
        Exit Function
    End Function


    Public Property AutoMacrosOn() As Boolean
        Get
            AutoMacrosOn = m_bAutoMacrosOn
        End Get
        Set(ByVal Value As Boolean)
            m_bAutoMacrosOn = Value
        End Set
    End Property


    Public Function BeforeComplete() As Integer
        BeforeComplete = 1
        ' The active document is read before the dispatch, so m_objWP must be set even when
        ' CustomID selects no macro.
        Dim wdDoc As Object = m_objWP.ActiveDocument

        ' CustomID 1 returns the result of ALGCloseMacro; every other value returns 0, so the
        ' initial 1 never reaches the caller.
        Select Case m_CustomID
            Case 1
                BeforeComplete = ALGCloseMacro(wdDoc)
            Case Else
                BeforeComplete = 0
        End Select
    End Function


    Public Property CustomID() As Integer
        Get
            CustomID = m_CustomID
        End Get
        Set(ByVal Value As Integer)
            m_CustomID = Value
        End Set
    End Property


    Default Public ReadOnly Property BoldCharCount(ByVal CountType As TMSupportPublic.TM_COUNT_SECTION) As Integer
        Get
            BoldCharCount = m_aCounts(CountType).lBoldCount
        End Get
    End Property


    Public Function BookmarkAdd(ByVal BookmarkName As String, ByVal BookmarkText As String, ByVal Param1 As String, ByVal Param2 As String) As Boolean
        BookmarkAdd = False
        ITypingModule_DoDocActionPrivate(TypingModuleSupport.DocAction.ACTION_ACTIVATE, True, "", "")

        With m_objWP.ActiveDocument
            If Len(BookmarkName) > 0 Then
                ' The bookmark is added with no range argument, so Word places it at the current
                ' selection; it is then selected so that the typed text goes in at that spot.
                .Bookmarks.Add(Name:=BookmarkName).Select()
            End If

            If Len(BookmarkText) > 0 Then
                .ActiveWindow.Selection.TypeText(Text:=BookmarkText)
            End If
        End With

        ' True is returned once both steps have run; a failure in either step surfaces as an
        ' error, not as False.
        BookmarkAdd = True
    End Function


    Public Function BookmarkGoTo(ByVal BookmarkName As String, ByVal BookmarkText As String, ByVal SelectText As Boolean, ByVal Param1 As String, ByVal Param2 As String) As Boolean
        BookmarkGoTo = False
        ITypingModule_DoDocActionPrivate(TypingModuleSupport.DocAction.ACTION_ACTIVATE, True, "", "")

        Dim wdBookmark As Object
        Dim wdRange As Object

        With m_objWP
            ' The special names are matched case-insensitively and each positions the selection
            ' itself; any other name is looked up as a real bookmark.
            Select Case BookmarkName.ToUpper()
                Case "__81617DocBegin".ToUpper()
                    With .ActiveDocument.ActiveWindow.Selection
                        .Start = 0
                        .End = 0
                    End With
                    wdRange = .ActiveDocument.ActiveWindow.Selection.Range

                Case "__81617DocEnd".ToUpper()
                    With .ActiveDocument.ActiveWindow.Selection
                        ' End is pushed past the last character of the content and Start is then
                        ' set equal to it, collapsing the selection to an insertion point at the
                        ' end.
                        .End = m_objWP.ActiveDocument.Content.End + 1
                        .Start = .End
                    End With
                    wdRange = .ActiveDocument.ActiveWindow.Selection.Range

                Case "__81617SelectAll".ToUpper()
                    .ActiveDocument.Content.Select()
                    wdRange = .ActiveDocument.ActiveWindow.Selection.Range

                Case Else
                    ' An unknown bookmark name makes the method exit here and return False without
                    ' raising an error.
                    On Error Resume Next
                    wdBookmark = .ActiveDocument.Bookmarks(BookmarkName)
                    If Err.Number <> 0 Then
                        Exit Function
                    End If
                    On Error GoTo 0
                    wdBookmark.Select()
                    wdRange = wdBookmark.Range
            End Select

            ' The range is cut to the length of BookmarkText from its start. If the document text
            ' there matches, ignoring case, the selection moves right by that many characters,
            ' extending over the text when SelectText is True. For example, with the text "Name"
            ' at the start of the bookmark, either "Name" ends up selected or the selection moves
            ' four characters to the right.
            If Len(BookmarkText) > 0 Then
                wdRange.End = wdRange.Start + Len(BookmarkText)
                If UCase(Left(wdRange.Text, Len(BookmarkText))) = UCase(BookmarkText) Then
                    If SelectText Then
                        .ActiveDocument.ActiveWindow.Selection.MoveRight(Unit:=WdUnits.wdCharacter, Count:=Len(BookmarkText), Extend:=WdMovementType.wdExtend)
                    Else
                        .ActiveDocument.ActiveWindow.Selection.MoveRight(Unit:=WdUnits.wdCharacter, Count:=Len(BookmarkText))
                    End If
                End If
            End If
        End With

        BookmarkGoTo = True
    End Function


    Public Function BookmarkRemove(ByVal BookmarkName As String, ByVal BookmarkText As String, ByVal Param1 As String, ByVal Param2 As String) As Boolean
        BookmarkRemove = False
        Dim wdRange As Object
        Dim wdBookmark As Object
        Dim lErrNum As Integer = 0
        Dim sErrDesc As String = ""
        Dim sErrSource As String = ""

        ITypingModule_DoDocActionPrivate(TypingModuleSupport.DocAction.ACTION_ACTIVATE, True, "", "")

        ' Unlike BookmarkGoTo, this lookup is not guarded, so an unknown name raises its error to
        ' the caller.
        wdBookmark = m_objWP.ActiveDocument.Bookmarks(BookmarkName)

        If BookmarkText.Length > 0 Then
            wdRange = wdBookmark.Range
            wdRange.End = wdRange.Start + Len(BookmarkText)
            ' Text is deleted only when the document text at the start of the bookmark matches
            ' BookmarkText, ignoring case; otherwise only the bookmark itself is removed.
            If UCase(Left(wdRange.Text, Len(BookmarkText))) = UCase(BookmarkText) Then
                wdRange.Text = ""
            End If
        End If

        On Error Resume Next
        Err.Clear()
        wdBookmark.Delete()
        ' The error number, source and description are copied before On Error GoTo 0 clears them.
        ' Error 5825 is ignored; any other error is raised again with its original values.
        lErrNum = Err.Number
        sErrDesc = Err.Description
        sErrSource = Err.Source
        On Error GoTo 0

        If lErrNum <> 0 Then
            Select Case lErrNum
                Case 5825
                Case Else
                    Err.Raise(lErrNum, sErrSource, sErrDesc)
            End Select
        End If

        BookmarkRemove = True
    End Function


    ''' <summary>
    ''' Count is returned by reference. For example, bookmarks A and B with delimiter ";" give "A;B"
    ''' and a Count of 2. With no active document, the result is "" and Count is 0.
    ''' </summary>
    Public Function BookmarksGet(ByVal OutputDelimiter As String, ByRef Count As Integer) As String
        BookmarksGet = ""
        Dim sResult As String = ""
        Count = 0

        ITypingModule_DoDocActionPrivate(TypingModuleSupport.DocAction.ACTION_ACTIVATE, True, "", "")

        Dim wdBookmark As Object
        If m_objWP.ActiveDocument IsNot Nothing Then
            With m_objWP.ActiveDocument
                For Each wdBookmark In .Bookmarks
                    Count += 1
                    If Count > 1 Then
                        sResult &= OutputDelimiter
                    End If
                    sResult &= wdBookmark.Name
                Next
            End With
            BookmarksGet = sResult
        End If
    End Function
End Class
