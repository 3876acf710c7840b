Option Strict Off
Option Explicit On

Imports System
Imports System.Linq

Partial Public Class WordTypingModule
  Implements IDisposable
#Region "Constants, Enums and Structures"


#End Region


  ' ******************************************************************************
  '   FillBookmarksWithData()
  '
  ' Description: Fills in bookmarks in template document with data specified
  '
  ' Parameters: wdDoc - Word Document object that is being operated on
  '             tTxt - Structure with template file information
  ' 
  ' Returns: long - # of bytes of text inserted
  '
  ' Modification history
  '
  ' Date      Reason
  ' 08/21/13  Fix crash if string id has a date extension to it.
  ' 10/31/13  Support bookmark format options
  '***********************************************************************************
  Private Function FillBookmarksWithData(ByVal wdDoc As Object, ByVal tTxt As TypingModuleSupport.VW_TEXTFILE_INFO_TM) As Integer

    Dim sData As String
    Dim i As Integer

    Dim iNumBk As Integer

    Dim lBytes As Integer
    Dim lErr As Integer
    Dim sErr As String
    Dim bFound As Boolean

    Dim j As Integer
    Dim sDataOrg As String = ""
    Dim sFormat As String = ""

    Dim i5 As Integer

    Dim bp As Object

    Dim bPassedOne As Boolean

    Dim bmSorted() As TM_BMDATA

    lBytes = 0
    lErr = 0
    sErr = ""

    On Error GoTo ERROR_LABEL
    FillBookmarksWithData = 0


    LogMsg("Get bookmarks")
    iNumBk = GetOrderedBookmarks(wdDoc, bmSorted)
    LogMsg("Got " & iNumBk)

    ' bmSorted is only allocated when the document has bookmarks. With none, iNumBk is 0 and the
    ' loop does not run.
    If (bmSorted Is Nothing) Then
      LogMsg("BM array NULL")
    End If


    '**************** Fill in data for each bookmark
    For i = 1 To iNumBk
      LogMsg("BM " & i)

      bp = bmSorted(i).BookMark
      LogMsg("BM name is " & bmSorted(i).Name)

      bFound = False
      bPassedOne = False

      ' Pass 2 runs only when pass 1 found nothing. bFound stays True for every named case and is
      ' cleared only when neither lookup list matches. Pass 2 retries with a trailing _digits
      ' suffix removed, so UserField1_2 becomes UserField1.
      For j = 1 To 2 'Check the bookmark name and the bookmark name with _space_
        If (bFound) Then Exit For
        sData = ""
        bFound = True

        If (j = 1) Then
          sDataOrg = bmSorted(i).Name
          sFormat = bmSorted(i).Format
        Else
          'Last pass, try stripping out last _###
          sDataOrg = GetDupBMName(sDataOrg)
          If (Len(sDataOrg) = 0) Then Exit For
        End If

        LogMsg("Pass " & j & " Name=" & bmSorted(i).Name & " ; Format=" & bmSorted(i).Format)

        Select Case UCase(sDataOrg)
          Case UCase("StartTyping")
            ' This only places the selection. sData stays empty, so nothing is inserted, but the
            ' stored string is still written.
            bp.Select()
          Case UCase("PatientName")
            ' The subject name wins. Otherwise the first and last names are used, joined with a
            ' space when both are present.
            sData = gtInfo.sSubjectName
            If (Len(sData) = 0) Then
              If (Len(gtInfo.sPatFirstName) = 0) Then
                sData = gtInfo.sPatLastName
              ElseIf (Len(gtInfo.sPatLastName) = 0) Then
                sData = gtInfo.sPatFirstName
              Else
                sData = gtInfo.sPatFirstName & " " & gtInfo.sPatLastName
              End If
            End If
          Case UCase("PatientID")
            sData = gtInfo.sSubjectID
            If (Len(sData) = 0) Then
              sData = gtInfo.sPatID
            End If
          Case UCase("JobNumber")
            sData = gtInfo.lJobNum
          Case UCase("OriginalJobNumber")
            ' When lOrgJobNum is VD_NODATA, sData stays empty and the bookmark is left unfilled.
            If (gtInfo.lOrgJobNum <> VD_NODATA) Then
              sData = gtInfo.lOrgJobNum
            End If
          Case UCase("DoctorID")
            sData = gtInfo.sAuthorID
            If (Len(sData) = 0) Then
              sData = gtInfo.sDoctorID
            End If
          Case UCase("DoctorName")
            sData = gtInfo.sAuthorName

          Case UCase("DateDictated")
            sData = gtInfo.sAuthorTime
            If (Len(sData) <> 0) Then
              If (Len(sFormat) = 0) Then
                sFormat = "MMM dd, yyyy"
              End If
            End If

          Case UCase("CurrentDate")
            sData = Now
            If (Len(sFormat) = 0) Then
              sFormat = "MMM dd, yyyy"
            End If
            bPassedOne = True
            LogMsg("CurrentDate data is " & sData & " and format is " & sFormat)

          Case UCase("LocationCode")
            sData = gtInfo.dLocationCode
          Case UCase("LocationName")
            sData = gtInfo.sLocationName
          Case UCase("Department")
            sData = gtInfo.dDepartment  'can be string or number
          Case UCase("DepartmentName")
            sData = gtInfo.sDepartmentName
          Case UCase("WorkType")
            sData = gtInfo.dWorkType 'can be number or string
          Case UCase("WorkTypeName")
            sData = gtInfo.sWorkTypeName
          Case UCase("Account")
            sData = gtInfo.dAccount  'can be string or number
          Case UCase("AccountName")
            sData = gtInfo.sAccountName
          Case UCase("UserField1")
            sData = gtInfo.dUserField1
          Case UCase("UserField2")
            sData = gtInfo.dUserField2
            bPassedOne = True
          Case UCase("UserField3")
            sData = gtInfo.dUserField3
          Case UCase("UserField4")
            sData = gtInfo.dUserField4
          Case UCase("TranID")
            sData = gtInfo.sTranID
          Case UCase("AttendingID")
            sData = gtInfo.sAttendingID
          Case UCase("AuthorSig")
            sData = gtInfo.AuthorSig
          Case UCase("AuthorInitials")
            sData = gtInfo.AuthorInitials
          Case UCase("TranInitials")
            sData = gtInfo.TranInitials


          Case UCase("AttendingName")
            sData = gtInfo.sAttendingName
          Case UCase("DocumentKey")
            sData = gtInfo.DocumentKey
            LogMsg("Document Key Data set to " & sData)
          Case Else 'Start looking in additional info / CMP fields for other items
            bFound = False
            ' Both lists hold name/value pairs from index 1: the odd index is the name and the
            ' next index is the value. Names compare case-insensitively.
            For i5 = 1 To UBound(gtInfo.aAdditionalInfo) Step 2
              If (UCase(gtInfo.aAdditionalInfo(i5)) = UCase(sDataOrg)) Then
                sData = gtInfo.aAdditionalInfo(i5 + 1)
                bFound = True
                Exit For
              End If
            Next
            If (Not bFound) Then
              For i5 = 1 To UBound(gtInfo.aCMPDescLiteral) Step 2
                If (UCase(gtInfo.aCMPDescLiteral(i5)) = UCase(sDataOrg)) Then
                  sData = gtInfo.aCMPDescLiteral(i5 + 1)
                  bFound = True
                  Exit For
                End If
              Next
            End If
        End Select

        If (Len(sData) <> 0) Then
          LogMsg("Data: " & sData & " ;  Format: " & sFormat)

          If (Len(sFormat) <> 0) Then
            'Special case: Format this data
            On Error Resume Next
            If (bmSorted(i).FormatType = TM_FORMAT_TYPE.NUMBER_FMT) Then
              LogMsg("Format number " & sFormat)
              sData = Format(Val(sData), sFormat)
            ElseIf (bmSorted(i).FormatType = TM_FORMAT_TYPE.STRING_FMT) Then
              LogMsg("Format string " & sFormat)
              sData = Format(sData, sFormat)
            Else
              'Date
              Dim dtData As Date

              If (sData.Trim.Substring(0, 1) = "#") Then
                LogMsg("Literal date")
                dtData = sData
              Else
                LogMsg("Adding # to date")
                dtData = "#" & sData & "#"
              End If


              sData = dtData.ToString(sFormat)
            End If
            If (bPassedOne) Then
              LogMsg("Formatted data is " & sData)
              LogMsg("Error (if any) is " & Err.Description)
            End If
            On Error GoTo ERROR_LABEL
          End If

          If (bp.Name = "BK_LEFTRIGHT") Then
          End If

          'Replace with function and fill backwards.  When inserting forwards, word messes up the
          'bookmark starts sometimes.
          If (Not FillInBookmarkInField(bp, sData, 0)) Then
            bp.Range.InsertAfter(sData)
          End If

          ' This counts characters from Len, not encoded bytes.
          lBytes = lBytes + Len(sData)
        End If

        ' This is stored even when sData is empty, as for StartTyping or a field with no value.
        ' The key uses the full bookmark name, including the fmt and seq parts.
        If (bFound) Then
          'special case for bookmarks that become strings
          PutTMStoredString("BM_" & bmSorted(i).FullName, gtInfo.sTxtFile, sData)
        End If
      Next
    Next


EXIT_LABEL:
    On Error Resume Next
    FillBookmarksWithData = lBytes
    ' Any error stops the loop. Bookmarks filled so far keep their text, and the error is raised
    ' again to the caller with this function as the source.
    If (lErr <> 0) Then
      On Error GoTo 0
      Err.Raise(lErr, "FillBookmarksWithData", sErr)
    End If
    Exit Function

ERROR_LABEL:
    lErr = Err.Number
    sErr = Err.Description
    Resume EXIT_LABEL
  End Function
  ' ******************************************************************************
  '   RemoveBMSpecialString()
  '
  ' Description: Given a bookmark name like BK_FMTdateSEQ001, remove special 
  '              strings like FMT and SEQ
  '
  ' Parameters: sBMName - full bookmark name
  '             sSpecial - special value string to remove
  '             sData - Function returns data between special string and the
  '                  bookmark name
  ' 
  ' Returns: String with special string and sData removed (i.e. BK_FMteSEQ001)
  '
  '***********************************************************************************
  Private Function RemoveBMSpecialString(ByVal sBMName As String, ByVal sSpecial As String, ByRef sData As String) As String
    Dim s As String
    Dim i As Integer
    Dim j As Integer

    s = sBMName
    sData = ""

    ' IndexOf is case-sensitive, so the special strings must appear in lower case in the name. A
    ' match at position 0 is ignored.
    i = sBMName.IndexOf(sSpecial)

    If (i > 0) Then 'String starts with bk_; no need to do anything

      j = sBMName.IndexOf("_", i)
      If (j > 0) Then
        ' Example: "JobNumber_fmtnum_seq2" gives sData "num" and returns "JobNumber_seq2". The
        ' separator before the special string is dropped along with it.
        sData = sBMName.Substring(i + sSpecial.Length, j - (i + Len(sSpecial)))
        s = sBMName.Substring(0, i - 1) & sBMName.Substring(j)
      Else
        ' With no later underscore the rest of the name is the value: "JobNumber_seq2" gives sData
        ' "2" and returns "JobNumber".
        sData = sBMName.Substring(i + Len(sSpecial))

        'SEQ001 is imbedded in the bookmark name with no underscore
        If (sBMName.Substring(i - 1, 1) = "_") Then
          i = i - 1
        End If

        s = sBMName.Substring(0, i)
      End If
    End If

    RemoveBMSpecialString = s
  End Function


  ' ******************************************************************************
  '   GetDupBMName(sBMName)
  '
  ' Description: Given a bookmark name like BK_Xxxx, strip out anything after the
  '  last underscore if it is all numbers, resulting in BK_Xxxz
  ' Duplicate bookmarks will normally be named like this
  '
  ' Parameters: sBmName - original bookmark name
  '
  ' Returns: stripped name or null string if no name or no stripping done
  '
  ' Modification history:
  '  06/10/09  Handle null BmName
  '***********************************************************************************
  Private Function GetDupBMName(ByVal sBMName As String) As String
    Dim i As Integer
    Dim j As Integer
    Dim s As String
    Dim c As Integer
    Dim bOk As Boolean

    'Make sure failure on InStrRev or InStr
    '  just causes the name to not be cleaned up
    On Error Resume Next

    ' An empty result means nothing was stripped. This covers names without an underscore,
    ' non-numeric suffixes, null names, and any error under Resume Next.
    GetDupBMName = ""

    i = InStrRev(sBMName, "_")
    If (i <> 0) Then

      'See if there is a number after the last underscore

      s = Mid(sBMName, i + 1)
      bOk = True
      For j = 1 To Len(s)
        c = Asc(Mid(s, j, 1))
        ' An empty suffix also passes this check, so "Name_" becomes "Name".
        If (c < Asc("0") Or c > Asc("9")) Then
          'Not all numbers, not duplicate bookmark
          bOk = False
          Exit For
        End If
      Next
      'If rest of string is all numeric, strip it out to get bookmark name
      If (bOk) Then
        ' InStrRev is 1-based, so i - 1 characters is everything before the underscore.
        GetDupBMName = sBMName.Substring(0, i - 1)
      End If
    End If
  End Function

  ' ******************************************************************************
  '   GetOrderedBookmarks(wdDoc, aBMSorted)
  '
  ' Description: Fill array with info about bookmarks extracted from template
  ' document, ordering bookmarks based on SEQxxx values
  ' The BM name is cleaned up so that BK_FMTdateSEQ001 becomes BK_, and the
  '    format information and sequence are stored in the array appropriately
  '
  ' Parameters: wdDoc - word document to search
  '             aBMSorted - Returns sorted array of bookmark info
  ' 
  ' Returns: # of bookmarks found
  '           
  '***********************************************************************************
  Private Function GetOrderedBookmarks(ByVal wdDoc As Object, ByRef aBMSorted() As TM_BMDATA) As Integer
    Dim sFmt As String = "", s As String
    Dim iNumBk As Integer
    Dim tFmt As TMDataFormats
    Dim i As Integer
    Dim j As Integer
    Dim tBMSort() As TM_BMDATA
    Dim bm As Object
    Dim k As Integer
    Dim iLastSeq As Integer

    GetOrderedBookmarks = 0

    tFmt = Nothing 'Don't load formats until they are needed

    iLastSeq = 0

    '*************************** Get all of the bookmarks
    iNumBk = wdDoc.Bookmarks.Count
    If (iNumBk > 0) Then
      ' The arrays are sized iNumBk + 1 and used from index 1, matching the 1-based Word Bookmarks
      ' collection.
      ReDim tBMSort(iNumBk + 1)
      ReDim aBMSorted(iNumBk + 1)
    End If

    For i = 1 To iNumBk
      LogMsg("BM " & i)
      bm = wdDoc.Bookmarks(i)
      LogMsg("Bookmark " & i & ": " & bm.Name)

      With tBMSort(i)
        .BookMark = bm
        .FullName = bm.Name
        .Name = bm.Name
        .Format = ""
        .Sequence = 0 'New default is no sequence
        ' The replacement is case-insensitive and happens before parsing, so matched names can
        ' contain spaces. FullName keeps the original name.
        .Name = Replace(.Name, "_space_", " ", 1, -1, vbTextCompare)
        s = .Name


        '********************** Clean up Format and Sequence options
        s = RemoveBMSpecialString(s, FMT_STRING, sFmt)

        LogMsg("Format Name = " & sFmt & " ; Name is now " & s)

        If (Len(sFmt) <> 0) Then

          ' The first letter of the format name picks the type: S for string, N for number, and
          ' anything else for date.
          Select Case sFmt.Substring(0, 1).ToUpper
            Case "S"
              .FormatType = TM_FORMAT_TYPE.STRING_FMT
            Case "N"
              .FormatType = TM_FORMAT_TYPE.NUMBER_FMT
            Case Else
              .FormatType = TM_FORMAT_TYPE.DATE_FMT
          End Select

          LogMsg("Look up format in " & m_ConfigFile & " with format type " & .FormatType)
          ' The config file is loaded at most once per call, and only if some bookmark has a
          ' format.
          If (tFmt Is Nothing) Then
            tFmt = New TMDataFormats(m_ConfigFile)
          End If
          .Format = tFmt.GetFormatByName(sFmt)
          LogMsg("Format is " & .Format)
        End If

        s = RemoveBMSpecialString(s, SEQ_STRING, sFmt)
        ' Val("") is 0, so a name without seq gets sequence 0.
        .Sequence = Val(sFmt)
        LogMsg("Seq=" & .Sequence & " ; New Name is " & s)

        If (.Sequence > iLastSeq) Then
          iLastSeq = .Sequence
        End If

        .Name = s

      End With
    Next

    '**************************** Sort the bookmarks
    k = 0
    ' Sequences run from highest down to 0, so a larger SEQ value is filled earlier and bookmarks
    ' with no sequence (0) come last. Ties keep document order. This takes iLastSeq + 1 passes
    ' over all bookmarks, so seq999 means 1000 passes.
    For j = iLastSeq To 0 Step -1
      LogMsg("Sorting seq=" & j)
      For i = 1 To iNumBk
        LogMsg("Sorting index is " & i)
        If (tBMSort(i).Sequence = j) Then
          k = k + 1
          LogMsg("Sorted index to " & k)
          With aBMSorted(k)
            .BookMark = tBMSort(i).BookMark
            .Format = tBMSort(i).Format
            .FormatType = tBMSort(i).FormatType
            .FullName = tBMSort(i).FullName
            .Name = tBMSort(i).Name
            .Sequence = tBMSort(i).Sequence
          End With
        End If
      Next
    Next

    LogMsg("Returning " & iNumBk & " bookmarks")
    GetOrderedBookmarks = iNumBk

  End Function

  ' ******************************************************************************
  '   GetFormFieldFromBookmark()
  '
  ' Description: Given a bookmark, get a form field with the same name as the
  '   bookmark that lies inside the bookmark
  '
  ' Parameters: tBM - bookmark to use
  ' 
  ' Returns: Form field if it exists
  '
  '***********************************************************************************
  Private Function GetFormFieldFromBookmark(ByVal tBM As Object) As Object


    On Error GoTo ERROR_LABEL
    GetFormFieldFromBookmark = Nothing

    ' Any failure, such as no form field of that name, returns Nothing.
    GetFormFieldFromBookmark = tBM.Parent.FormFields(tBM.Name)


EXIT_LABEL:
    On Error Resume Next
    Exit Function

ERROR_LABEL:
    Resume EXIT_LABEL

  End Function

  ' ******************************************************************************
  '   GetInterfaceString()
  '
  ' Description: Private routine to build interface string based on request
  '
  ' Parameters: FunctionIndex - Index of interface
  '             bMenu - TRUE if string is for the menu / toolbar
  ' 
  ' Returns: Interface text
  '***********************************************************************************
  Private Function GetInterfaceString(ByVal FunctionIndex As Integer, ByVal bMenu As Boolean) As String
    Dim sRet As String
    Dim sSecondPart As String = ""
    Dim bSelect As Boolean

    sRet = "Unknown function"
    bSelect = False

    Dim bValid As Boolean = True

    ' Valid indexes are 1 to 3. Any other index returns "Unknown function" with no accelerator
    ' added.
    Select Case FunctionIndex

      Case 3
        sSecondPart = "Settings"
        bSelect = True

      Case 1
        sSecondPart = "Refresh Demographics"
        bSelect = False

      Case 2
        sSecondPart = "Change Template"
        bSelect = True

      Case Else
        bValid = False

    End Select

    If bValid And bMenu Then
      ' For example, index 2 for a menu gives "&Change Template...".
      sSecondPart = "&" & sSecondPart 'Add accelerator character for menus
      If (bSelect) Then
        sSecondPart = sSecondPart & "..."
      End If

    End If


    If (Len(sSecondPart) <> 0) Then
      sRet = sSecondPart
    End If

    GetInterfaceString = sRet


  End Function


  ' ******************************************************************************
  '   Log(string)
  '
  ' Description: log message if message log is active
  '
  ' Parameters: sMsg - Message to log
  ' 
  ' Returns: None
  '***********************************************************************************
  Private Sub LogMsg(ByVal sMsg As String)
    ' Logging does nothing when no message log is set.
    If m_MsgLog IsNot Nothing Then
      m_MsgLog.Log(sMsg)
    End If
  End Sub

End Class
