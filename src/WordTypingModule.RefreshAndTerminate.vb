#If DEBUG Then
Option Explicit On
#Else
Option Explicit Off
#End If

Imports System.Runtime.InteropServices
Imports ElteTor.TypingModuleSupport

Partial Public Class WordTypingModule
    Implements IDisposable

#Region "Public Functions & Routines"

    Public Function NormalsRefresh() As Integer
        ' populates the m_colNormals array.  If an update is not
        ' necessary, then THIS routine just exits.

        Dim iRet As Integer

        On Error GoTo PROC_ERR

        ' A nonzero result means activation failed, and the exit comes before the reset below, so
        ' the previous normals collection and counts stay as they were.
        iRet = ITypingModule_DoDocActionPrivate(DocAction.ACTION_ACTIVATE, True, "", "")
        If iRet Then GoTo PROC_EXIT

        '-- Initialize our normals collection
        m_colNormals = Nothing
        ' Reset before scanning so that repeated calls rebuild the list and count instead of
        ' adding to them.
        m_colNormals = New Collection
        m_lNextNormalsID = 0
        m_lNormalsCharCount = 0

        Dim oBookMark As Object
        Dim sBMType As String
        Dim oNormal As TMNormal
        Dim lBmId As Integer
        Dim sParts() As String

        With m_objWP.ActiveDocument
            For Each oBookMark In .Bookmarks

                'put the parts in an array for later
                sParts = oBookMark.Name.Split("_")

                'must have at least three parts
                If sParts.Length >= 3 Then
                    sBMType = sParts(0)

                    ' Only bookmarks whose first underscore-separated part is VMTMBMNM are
                    ' normals. For example, "VMTMBMNM_x_12" is kept and its third part gives ID
                    ' 12.
                    If sBMType = "VMTMBMNM" Then
                        oNormal = New TMNormal
                        oNormal.ID = oBookMark.Name
                        oNormal.LongText = oBookMark.Range.Text
                        m_colNormals.Add(oNormal)
                        ' Len counts every character in the range text, including paragraph marks.
                        m_lNormalsCharCount = m_lNormalsCharCount + Len(oNormal.LongText)

                        'get next id to be used in adding to normals
                        lBmId = Val(sParts(2))
                        ' The next ID is the highest one found plus one. With IDs 3 and 12 it
                        ' becomes 13, and with no normals it becomes 1.
                        If lBmId > m_lNextNormalsID Then m_lNextNormalsID = lBmId
                    End If

                End If

            Next

            'next ID
            m_lNextNormalsID = m_lNextNormalsID + 1

        End With


' Any error ends up as Err.Number in the return value, so callers must treat any nonzero result as
' failure.
PROC_EXIT:
        '-- this procedure must never return an error
        On Error Resume Next
        NormalsRefresh = iRet
        Exit Function

PROC_ERR:
        iRet = Err.Number
        Resume PROC_EXIT

    End Function

    Public Function NormalsText(ByVal iIndex As Integer) As String
        ' Collection indexes start at 1. NormalsRefresh must have run first, or m_colNormals is
        ' Nothing.
        NormalsText = m_colNormals.Item(iIndex).LongText
    End Function


    Public ReadOnly Property NumPages() As Integer
        Get
            NumPages = m_lNumPages
        End Get
    End Property

    Public Sub RefreshDemographics()
        'refreshes tm text file and recollects demographics with bms
        On Error GoTo PROC_ERR
        LogMsg("Refresh Demographics")
        ' The order matters: bookmark data is cleared before it is refilled from the text file
        ' that was just reread.
        VW_ReadTextFileTM(gtInfo)
        LogMsg("Clear bookmark data")
        DocumentClearBookmarkData(gtInfo.sTxtFile)
        LogMsg("FillBookmarkData")
        DocumentFillBookmarkData()
PROC_EXIT:
        On Error Resume Next
        Exit Sub
' Errors are only logged, so the caller gets no sign that the refresh failed.
PROC_ERR:
        LogMsg("RefreshDemographics error " & Err.Description)
        Resume PROC_EXIT
    End Sub


    Public ReadOnly Property RegularCharCount(ByVal CountType As TMSupportPublic.TM_COUNT_SECTION) As Integer
        Get
            ' CountType is used directly as the array index and must lie within the bounds of
            ' m_aCounts.
            RegularCharCount = m_aCounts(CountType).lCount
        End Get
    End Property


    Public ReadOnly Property TemplateChars() As Integer
        Get
            TemplateChars = m_lTemplateCharCount
        End Get
    End Property

    Private Function TemplateRefresh() As Integer 'update the info about
        'the template -- this is called when a template file is added even
        'after m_objWP is initialized.  For example, to load a pleading
        'into a firm document.

        On Error GoTo PROC_ERR
        Dim iRet As Integer


        iRet = ITypingModule_DoDocActionPrivate(DocAction.ACTION_ACTIVATE, True, "", "")

        ' If activation fails, m_lTemplateCharCount keeps its previous value.
        If iRet Then GoTo PROC_EXIT

        '-- the character count is set here from the TMForms.ini file
        m_lTemplateCharCount = GetInitCharCount()


PROC_EXIT:
        '-- this procedure must never return an error
        On Error Resume Next
        TemplateRefresh = iRet
        Exit Function

PROC_ERR:
        iRet = Err.Number
        Resume PROC_EXIT
    End Function

    Public ReadOnly Property UnderlineCharCount(ByVal CountType As TMSupportPublic.TM_COUNT_SECTION) As Integer
        Get
            UnderlineCharCount = m_aCounts(CountType).lULCount
        End Get
    End Property

    Private Function VersionOfTM(ByVal VersionPart As TM_VERSION_PART) As String

        'If the version is not retrieved yet
        If m_fileVersion Is Nothing Then
            ' The version info is read once and cached for later calls.
            m_fileVersion = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
        End If

        ' REVISION maps to the product build part. Any other value returns the whole FileVersion
        ' string. For example, product version 4.2.17 gives Version "4.2.17".
        If VersionPart = TM_VERSION_PART.MAJOR Then
            VersionOfTM = m_fileVersion.ProductMajorPart
        ElseIf VersionPart = TM_VERSION_PART.MINOR Then
            VersionOfTM = m_fileVersion.ProductMinorPart
        ElseIf VersionPart = TM_VERSION_PART.REVISION Then
            VersionOfTM = m_fileVersion.ProductBuildPart
        Else : VersionOfTM = m_fileVersion.FileVersion

        End If

    End Function

    Public ReadOnly Property VersionMajor() As String
        Get
            VersionMajor = VersionOfTM(TM_VERSION_PART.MAJOR)
        End Get
    End Property


    Public ReadOnly Property VersionMinor() As String
        Get
            VersionMinor = VersionOfTM(TM_VERSION_PART.MINOR)
        End Get
    End Property

    Public ReadOnly Property VersionRelease() As String
        Get
            VersionRelease = VersionOfTM(TM_VERSION_PART.REVISION)
        End Get
    End Property


    Public ReadOnly Property Version() As String
        Get
            Version = VersionMajor & "." & VersionMinor & "." & VersionRelease
        End Get
    End Property


    Private WriteOnly Property Visible() As Boolean

        Set(ByVal value As Boolean)
            m_bVisible = value
        End Set
    End Property

    Private Function GetTMStoredString(ByVal sKey As String, ByVal sFile As String) As String
        ' just a wrapper for GetVBPrivateProfileString.  If the string starts and ends with
        ' TM_DATA_DELIM, then these characters are stripped off.  In addition the stored
        ' line break markers are turned back into line breaks.

        Dim sRet As String

        sRet = Useful.GetVBPrivateProfileString("Typing Module", sKey, 400, sFile)
        If Len(sRet) <> 0 Then
            ' Each end is checked on its own, so a value with a delimiter on only one side still
            ' loses that delimiter.
            If Left(sRet, Len(TM_DATA_DELIM)) = TM_DATA_DELIM Then
                sRet = Mid(sRet, Len(TM_DATA_DELIM) + 1)
            End If

            If Right(sRet, Len(TM_DATA_DELIM)) = TM_DATA_DELIM Then
                sRet = Left(sRet, Len(sRet) - Len(TM_DATA_DELIM))
            End If

            ' This reverses the encoding in PutTMStoredString. Stored data that already contains
            ' "||||" or "~~~~" comes back as line breaks.
            sRet = sRet.Replace("||||", vbCr)
            sRet = sRet.Replace("~~~~", vbLf)
        End If

        Return sRet

    End Function

    Private Sub PutTMStoredString(ByVal sKey As String, ByVal sFile As String, ByVal sData As String)

        ' LF is replaced before CR, so "a" & vbCrLf & "b" is stored as "*@!|((~a||||~~~~b*@!|((~".
        Useful.PutVBPrivateProfileString("Typing Module", sKey, TM_DATA_DELIM & sData.Replace(vbLf, "~~~~").Replace(vbCr, "||||") & TM_DATA_DELIM, sFile)

    End Sub


#End Region

#Region "Private Functions & Routines"


    Private Sub DocPosRestore()
        ' Errors are suppressed, so a restore without a prior DocPosSave does nothing.
        On Error Resume Next

        m_bmPos.Select()
        m_bmPos.Delete()
    End Sub

    Private Sub DocPosSave()
        On Error Resume Next

        ' The position is kept as a bookmark with a fixed name, so only one saved position exists
        ' at a time.
        m_bmPos = m_objWP.ActiveDocument.Bookmarks.Add("VMTMBM_POS", m_objWP.Selection.Range)

    End Sub

    Private Function ProcErr(ByVal ErrNum As Integer, ByVal ErrText As String) As Integer
        ProcErr = ErrNum
        m_sLastErr = ErrText

    End Function

    Private Function GetInitCharCount() As Integer

        Dim sTemp As String
        Dim lNumChars As Integer
        Dim lMul1 As Integer
        Dim lMul2 As Integer
        Dim lMul3 As Integer

        'preset invalid
        lNumChars = 0

        ' The value has the form count,mul1,mul2,mul3,check. The result is 0 when the key is
        ' missing or has fewer than five fields, and -1 when the check does not match CryptLong.
        sTemp = Useful.GetVBPrivateProfileString("Typing Module", "C1", 50, gtInfo.sTxtFile)
        If Len(sTemp) Then
            'init string is
            's = sNumChars & LongMul1 & "," & LongMul2 & "," & cLongMid1 & cLongMid2 

            Dim sKeyValues() As String = sTemp.Split(",")

            If sKeyValues.Length >= 5 Then
                lNumChars = Val(sKeyValues(0))

                'first key value
                lMul1 = Val(sKeyValues(1))
                lMul2 = Val(sKeyValues(2))
                lMul3 = Val(sKeyValues(3))

                'if int is valid then use it
                If CInt(Val(sKeyValues(4))) <> CryptLong(lNumChars, lMul1, lMul2, lMul3) Then
                    lNumChars = -1
                End If

                GetInitCharCount = lNumChars

            End If

        End If


    End Function

    Private Sub SetInitCharCount(ByVal lNumInitChars As Integer)
        ' GetCryptLongString must produce the five-field form that GetInitCharCount reads back.
        Useful.WritePrivateProfileString("Typing Module", "C1", GetCryptLongString(lNumInitChars), gtInfo.sTxtFile)
    End Sub

 
    Private Sub Class_Terminate()
        On Error Resume Next


        LogMsg("Class Term")

        If m_bDocumentLoaded = True Then

            Dim wdDoc As Object
            For Each wdDoc In m_objWP.Documents
                ' Matching here compares Path\Name without regard to case, while Terminate
                ' compares FullName exactly.
                If UCase(wdDoc.Path & "\" & wdDoc.Name) = UCase(m_sDocName) Then
                    LogMsg("Close Document " & wdDoc.Name)
                    ' With m_bDoNotSave set, edits to the document are discarded when it closes.
                    If m_bDoNotSave = True Then
                        wdDoc.Close(SaveChanges:=False)
                    Else
                        wdDoc.Close(SaveChanges:=True)
                    End If
                    Exit For
                End If
            Next

            LogMsg("Release wdDoc")
            wdDoc = Nothing
        Else
            LogMsg("No documents loaded")


        End If

        'done with doc table
        LogMsg("Release m_colDocNotes")
        m_colDocNotes = Nothing

        '-- if all documents are closed, then quit out of word
        If m_objWP.Documents.Count = 0 Then
            LogMsg("Quit word")
            m_objWP.Quit(SaveChanges:=False)
        End If

        'release   word processor object
        LogMsg("Release m_objWP")

        m_objWP = Nothing

        LogMsg("Terminate finish")


    End Sub

    'GLOG 5881
    Private Sub m_objWP_DocumentChange()


    End Sub

    Private Sub m_objWP_Quit()
        LogMsg("Word quit")
        ' Once Word has quit, m_objWP is Nothing, and later calls on it raise errors unless they
        ' are suppressed.
        m_objWP = Nothing
    End Sub

    Public Function GetSec(ByVal AppDescriptor As String) As String

        Dim result As String = ""

        'key bytes
        Dim Vmstm As Byte() = {0, 0, 0, 0, 0, 0, 0, 0, 0}

        Dim i As Integer = 0

        Dim dTempDate As Date = Now

        ' Characters 0 through 7 are read, so AppDescriptor must have at least eight characters or
        ' Substring throws. Nothing here handles that error.
        Do

            'XOR the current value of |Vmstm| with the current char of |AppDescriptor|
            'and add the result to |result|. This result in a number
            result = result & (Vmstm(i) Xor Asc(AppDescriptor.Substring(i, 1)))

            i = i + 1

        Loop While i <= 7

        'The date 1-2-3-4-5-6-7-8 needs to be changed to 5-6-4-3-7-8-2-1.
        result = CInt(Val(result)) - 1111111

        If dTempDate.ToString("MMddyyyy") = Mid(result, 5, 1) & _
                                            Mid(result, 6, 1) & _
                                            Mid(result, 2, 1) & _
                                            Mid(result, 3, 1) & _
                                            Mid(result, 8, 1) & _
                                            Mid(result, 7, 1) & _
                                            Mid(result, 4, 1) & _
                                            Mid(result, 1, 1) Then
            'Full Init set as real
            m_bInit = True
        End If

        ' m_bInit is only ever set to True here and is never cleared. The second check runs only
        ' when the first one failed.
        If m_bInit = False Then
            If result.Substring(0, 1) = "9" Then
                result = "0" + result.Substring(1)

                If dTempDate.ToString("MMddyyyy") = Mid(result, 5, 1) & _
                                                    Mid(result, 6, 1) & _
                                                    Mid(result, 2, 1) & _
                                                    Mid(result, 3, 1) & _
                                                    Mid(result, 8, 1) & _
                                                    Mid(result, 7, 1) & _
                                                    Mid(result, 4, 1) & _
                                                    Mid(result, 1, 1) Then
                    'Full Init set once
                    m_bInit = True
                End If
            End If
        End If

        ' The assembly name is returned whatever the outcome, so the check shows only in m_bInit.
        Return My.Application.Info.AssemblyName

    End Function

    ''' <summary>
    ''' Terminates communication between Typing Interface and Module
    ''' </summary>
    ''' <returns>ErrNum</returns>
    ''' <remarks>Closes the document loaded by this instance, quits Word when
    ''' no documents remain open and closes the log.</remarks>
    Public Function Terminate() As Boolean
        ' Errors are suppressed so every cleanup step runs even if Word is already gone. The
        ' function never assigns its result, so it returns False.
        On Error Resume Next

        Dim wdDoc As Object

        'this is the final stage 

        LogMsg("Terminate")

        'look for our wdDoc and close it
        If m_bDocumentLoaded = True Then
            LogMsg("Our document: " + m_sDocName)


            'actually close the doc here....
            For Each wdDoc In m_objWP.Documents
                LogMsg("Found document " & wdDoc.FullName)
                ' The comparison is case-sensitive, so m_sDocName must match FullName exactly or
                ' the document stays open.
                If wdDoc.FullName = m_sDocName Then
                    LogMsg("Close Document " & wdDoc.Name)
                    If m_bDoNotSave = True Then
                        wdDoc.Close(SaveChanges:=False)
                    Else
                        wdDoc.Close(SaveChanges:=True)
                    End If
                    Exit For
                End If
            Next

            LogMsg("Release wdDoc")
            wdDoc = Nothing
        Else
            LogMsg("No documents loaded")


        End If

        'done with doc table
        LogMsg("Release m_colDocNotes")
        m_colDocNotes = Nothing

        '-- if all documents are closed, then quit out of word
        If m_objWP.Documents.Count = 0 Then
            LogMsg("Quit word")
            m_objWP.Quit(SaveChanges:=False)
        End If

        'release   word processor object
        LogMsg("Release m_objWP")

        m_objWP = Nothing


        LogMsg("Terminate close log")
        If Not m_MsgLog Is Nothing Then
            m_MsgLog.FileName = ""
            m_MsgLog = Nothing
        End If

    End Function

#End Region

End Class
