Option Explicit On

Imports System.IO

Module TypingModuleSupport
    ''' <summary>
    ''' Marks a numeric key that is absent from the file. It is negative so that the summary's
    ''' "&lt;= 0" and "&gt; 0" checks treat it as not available.
    ''' </summary>
    Public Const VD_NODATA As Int32 = -3
    Public gtInfo As VW_TEXTFILE_INFO_TM
    '******** used to be in def_Main *****
    Public Const POS_BMARK = "VMTMBM_POS" 'used to check if none-zero length template that was loaded.

    Public Const MAIN_DEF_BMARK = "VMTMBM_DEF_MAIN"
    Public Const GEN_DEF_BMARK = "VMTMBM" 'In the functional templates, this is the bookmark of the first paragraph.
    Public Const GEN_NORM_BMARK = "VMTMBMNM" 'In the functional templates, this is the bookmark of the normal paragraph.
    Public Const DOCNOTES_HEADTEXT As String = "DOCUMENT NOTES"
    '************** TYPES ******************
    Public Enum TM_INTERFACE_FUNCS
        ''' <summary>
        ''' MIN and MAX share values with REFRESH and SETTINGS to bound the valid range 1 to 3. A
        ''' new function must move MAX as well.
        ''' </summary>
        TM_INTERFACE_FUNC_NONE = 0
        TM_INTERFACE_FUNC_MIN = 1
        TM_INTERFACE_FUNC_REFRESH = 1
        TM_INTERFACE_FUNC_CHANGE_TEMPLATE = 2
        TM_INTERFACE_FUNC_SETTINGS = 3
        TM_INTERFACE_FUNC_MAX = 3

    End Enum
    Enum DocAction
        ACTION_ACTIVATE = 0
        ACTION_CLOSE = 1
        ACTION_SAVE = 2
        ACTION_PRINT = 3
    End Enum
    Structure VS_CHAR_COUNT
        Public lCount As Int32
        Public lCountSpaces As Int32
        Public bULOn As Boolean
        Public lULCount As Int32
        Public lULOnCount As Int32
        Public lULOffCount As Int32
        Public bBoldOn As Boolean
        Public lBoldCount As Int32
        Public lBoldOnCount As Int32
        Public lBoldOffCount As Int32
        Public bItalicOn As Boolean
        Public lItalicCount As Int32
        Public lItalicOnCount As Int32
        Public lItalicOffCount As Int32

        ''' <summary>
        ''' Overwrites every field of this instance from ItemToClone. A field added to the structure
        ''' must be added here too.
        ''' </summary>
        Public Sub Clone(ByVal ItemToClone As VS_CHAR_COUNT)
            Me.bBoldOn = ItemToClone.bBoldOn
            Me.bItalicOn = ItemToClone.bItalicOn
            Me.bULOn = ItemToClone.bULOn
            Me.lBoldCount = ItemToClone.lBoldCount
            Me.lBoldOffCount = ItemToClone.lBoldOffCount
            Me.lBoldOnCount = ItemToClone.lBoldOnCount
            Me.lCount = ItemToClone.lCount
            Me.lCountSpaces = ItemToClone.lCountSpaces
            Me.lItalicCount = ItemToClone.lItalicCount
            Me.lItalicOffCount = ItemToClone.lItalicOffCount
            Me.lItalicOnCount = ItemToClone.lItalicOnCount
            Me.lULCount = ItemToClone.lULCount
            Me.lULOffCount = ItemToClone.lULOffCount
            Me.lULOnCount = ItemToClone.lULOnCount
        End Sub
    End Structure
    ''' <summary>
    ''' Numeric fields hold VD_NODATA when their key is missing from the file. aAdditionalInfo and
    ''' aCMPDescLiteral hold name and value pairs from index 1 on, with index 0 as "".
    ''' </summary>
    Public Structure VW_TEXTFILE_INFO_TM
        '----- declarations for entries from [CMP DESC] section -----
        Public sTxtFile As String
        Public sDoctorID As String
        Public sPatFirstName As String
        Public sPatLastName As String
        Public sPatID As String
        Public lJobNum As Int32
        Public sTranID As String
        Public sVoiceName As String
        Public lVoiceSize As Int32
        Public lVoiceSecs As Int32
        Public sJobs As String
        Public lSourceID As Int32
        Public lOrgJobNum As Int32
        Public lRQError As Int32
        Public lControl As Int32
        '----- names for useful for identifying information -----
        Public sAuthorName As String
        Public sAuthorID As String
        Public sSubjectName As String
        Public sSubjectID As String
        Public sAuthorTime As String

        '----- pulled from a database -----
        Public dWorkType As Double
        Public dDepartment As Double
        Public dLocationCode As Double
        Public dAccount As Double
        Public dUserField1 As Double
        Public dUserField2 As Double
        Public dUserField3 As Double
        Public dUserField4 As Double
        Public sLocationName As String
        Public sDepartmentName As String
        Public sWorkTypeName As String
        Public sAccountName As String
        '----- we need placeholder for the following props -----
        Public iPriority As Int32
        Public iLogicalUnit As Int32
        Public iPhysicalUnit As Int32
        Public lSystemID As Int32
        '----- attending is provided by a database -----
        Public sAttendingID As String
        Public sAttendingName As String
        'The following is from Workstations.
        Public AuthorSig As String
        Public AuthorInitials As String
        Public TranInitials As String
        Public TranName As String
        Public QAInitials As String
        Public QAName As String
        '----- any additional info from [ADDITIONAL INFO] section -----
        Public aAdditionalInfo() As String

        ''' <summary>
        ''' Every [CMP DESC] entry as read, names without spaces, in the pair layout of
        ''' VW_ReadSection.
        ''' </summary>
        Public aCMPDescLiteral() As String
        ''' <summary>
        ''' Lines of "name, delimiter, data" separated by vbCr, as built by ReadDocumentKey.
        ''' </summary>
        Public DocumentKey As String

    End Structure
    Public Structure TM_STATISTICS
        Public lWordCount As Int32
        Public lNormalCount As Int32
    End Structure
    '************ FUNCTIONS ***********************
    Public Sub AddToCounts(ByRef tAddToData As VS_CHAR_COUNT, ByVal tAddFromData As VS_CHAR_COUNT, ByVal iMultiple As Int32)
        With tAddToData
            .lBoldCount += iMultiple * tAddFromData.lBoldCount
            .lBoldOnCount += iMultiple * tAddFromData.lBoldOnCount
            .lBoldOffCount += iMultiple * tAddFromData.lBoldOffCount
            .lItalicCount += iMultiple * tAddFromData.lItalicCount
            .lItalicOnCount += iMultiple * tAddFromData.lItalicOnCount
            .lItalicOffCount += iMultiple * tAddFromData.lItalicOffCount
            .lULCount += iMultiple * tAddFromData.lULCount
            .lULOnCount += iMultiple * tAddFromData.lULOnCount
            .lULOffCount += iMultiple * tAddFromData.lULOffCount
            .lCount += iMultiple * tAddFromData.lCount
            .lCountSpaces += iMultiple * tAddFromData.lCountSpaces
        End With
    End Sub
    Public Sub ClearCounts(ByRef tData As VS_CHAR_COUNT)

        With tData
            .lCount = 0
            .lCountSpaces = 0
            .bBoldOn = False
            .lBoldCount = 0
            .lBoldOnCount = 0
            .lBoldOffCount = 0
            .bULOn = False
            .lULCount = 0
            .lULOnCount = 0
            .lULOffCount = 0
            .bItalicOn = False
            .lItalicCount = 0
            .lItalicOnCount = 0
            .lItalicOffCount = 0
        End With
    End Sub
    ''' <summary>
    ''' Scrambles each decimal character of lValue in place and returns the digits read back as a
    ''' number. For example, 123 with iF1=1, iF2=2 and iF3=3 gives 428. The first digit becomes
    ''' Abs(1+3) Mod 10 = 4. iF3 then moves to 4 and the second digit becomes Abs(2-4) Mod 10 = 2.
    ''' iF3 moves to 5 and the third digit becomes Abs(3+5) Mod 10 = 8. Because Abs is applied
    ''' before Mod, 2-4 gives 2, not 8. A leading minus sign reads as 0 through Val and is replaced
    ''' by a digit as well, so the scrambled text holds only digits.
    ''' </summary>
    Public Function CryptLong(ByVal lValue As Int32, ByVal iF1 As Int32, ByVal iF2 As Int32, ByVal iF3 As Int32) As Int32
        'This procedure will scramble lValue using the passed factors.  This will
        'not generate a secured encrypted string, it is just a light scramble, better
        'than nothing, but by no means a secure algorithm
        On Error Resume Next
        Dim sTemp As String
        Dim iSign As Int32
        Dim iPos As Int32
        Dim iLen As Int32

        sTemp = CStr(lValue)
        iSign = 1
        ' iF2 only sets the sign for the first digit: even adds iF3, odd subtracts it. The sign
        ' then alternates on every following digit.
        If (iF2 Mod 2) = 0 Then iSign = -1
        For iPos = 1 To Len(sTemp)
            iSign = -iSign
            Mid$(sTemp, iPos, 1) = CStr(Math.Abs(Val(Mid$(sTemp, iPos, 1)) + iSign * iF3) Mod 10)
            ' With a non-negative iF1, iF3 stays within 0 to 9 from the second digit on, whatever
            ' its starting value.
            iF3 = (iF3 + iF1) Mod 10
        Next iPos
        ' The scrambled digits can exceed the Int32 range even when lValue fit. Overflow (error 6)
        ' drops the last digit and retries, so 10 digits above 2147483647 come back as 9 digits.
        ' Any other error ends the loop.
        Do
            Err.Clear()
            CryptLong = CInt(CLng(sTemp))
            If Err.Number = 6 Then
                sTemp = Left(sTemp, Len(sTemp) - 1)
            End If
        Loop While Err.Number = 6
    End Function
    ''' <summary>
    ''' A fixed field order and a 24-hour clock make these strings sort correctly as plain text.
    ''' </summary>
    Public Function DateFormatStandard(ByVal dtIn As Date)
        'Return the date in a standard string formatted for consistency
        Return (dtIn.ToString("yyyy-MM-dd HH:mm:ss"))
    End Function
    Public Function GetCryptLongString(ByVal lValue As Int32) As String
        'Prepare a scrambled lValue string, along with the factors, in a "delimited" string
        Dim sCrypt As String
        Dim iF1 As Int32
        Dim iF2 As Int32
        Dim iF3 As Int32
        Dim lCrypt As Int32

        ' CInt rounds, so each factor lies between 0 and 100.
        Randomize()
        iF1 = CInt(Rnd() * 100)
        iF2 = CInt(Rnd() * 100)
        iF3 = CInt(Rnd() * 100)

        lCrypt = CryptLong(lValue, iF1, iF2, iF3)
        ' The result has the form value,f1,f2,f3,scrambled, e.g. "123,1,2,3,428". The plain value
        ' is written as the first field.
        sCrypt = CStr(lValue) & "," & CStr(iF1) & "," & CStr(iF2) & "," & CStr(iF3) & "," & CStr(lCrypt)
        GetCryptLongString = sCrypt
    End Function
    ''' <summary>
    ''' Builds one line per field, each ending in vbCrLf. Numeric fields at or below 0, which
    ''' includes VD_NODATA from a missing key, show "&lt;Not Available&gt;" or are left out. Any
    ''' error returns the text gathered up to that point rather than failing.
    ''' </summary>
    Public Function InitDMTFileText(ByVal sFile As String, ByVal t As VW_TEXTFILE_INFO_TM) As String
        'This routine will gather the dmt information and return it in a 
        'string

        Dim sEOL As String
        Dim sPats As String
        Dim sSubj As String
        Dim sLine As String
        Dim sCMP As String

        Dim sRet As String

        sRet = ""
        On Error GoTo L1
        '*********************************  DMT info  ******************************************
        'start off with the CR for following lines
        sEOL = vbCrLf

        '-- Construct the pats value (unchanged from the old logic)
        If Len(t.sPatID) > 0 Then
            sPats = "Patient: " & t.sSubjectName & " (" & t.sSubjectID & ")"
        Else
            sPats = "Patient: " & t.sSubjectName & " (" & t.sSubjectID & ")"
        End If
        sRet = sRet & sPats & sEOL

        '-- added for relationship - most important for author to be first
        If Len(t.sDoctorID) > 0 Then
            sLine = t.sDoctorID
        Else
            sLine = t.sAuthorID
        End If
        sRet = sRet & "Doctor: " & t.sAuthorName & " (" & sLine & ")" & sEOL

        '-- Doctor Signature Line
        If Len(t.sAuthorTime) > 0 Then
            sLine = "Date\Time: " & t.sAuthorTime & sEOL
            sRet = sRet & sLine
        End If

        '-- Work Type
        sLine = "Work Type: "
        ' The code is printed with CStr on the Double, e.g. 12 prints as "12". The name is
        ' appended only when present.
        If t.dWorkType <= 0 Then
            sLine = sLine & "<Not Available>"
        Else
            sLine = sLine & CStr(t.dWorkType)
            If Len(t.sWorkTypeName) > 0 Then sLine = sLine & " - " & t.sWorkTypeName
        End If
        sRet = sRet & sLine & sEOL

        '-- Department
        sLine = "Department: "
        If t.dDepartment <= 0 Then
            sLine = sLine & "<Not Available>"
        Else
            sLine = sLine & CStr(t.dDepartment)
            If Len(t.sDepartmentName) > 0 Then sLine = sLine & " - " & t.sDepartmentName
        End If
        sRet = sRet & sLine & sEOL

        '-- Location: LocationName or Location Code
        sLine = "Location: "
        If t.dLocationCode <= 0 Then
            sLine = sLine & "<Not Available>"
        Else
            sLine = sLine & CStr(t.dLocationCode)
            If Len(t.sLocationName) > 0 Then sLine = sLine & " - " & t.sLocationName
        End If
        sRet = sRet & sLine & sEOL

        '-- Account
        sLine = "Account: "
        If t.dAccount <= 0 Then
            sLine = sLine & "<Not Available>"
        Else
            sLine = sLine & CStr(t.dAccount)
            If Len(t.sAccountName) > 0 Then sLine = sLine & " - " & t.sAccountName
        End If
        sRet = sRet & sLine & sEOL

        '-- Attending ID and Attending Name Text
        If Len(t.sAttendingID) Then
            sLine = "Attending ID: " & t.sAttendingID
            sRet = sRet & sLine & sEOL
        End If
        If Len(t.sAttendingName) Then
            sLine = "Attending Name: " & t.sAttendingName
            sRet = sRet & sLine & sEOL
        End If
        ' These use .Length, so a Nothing value here raises an error. The handler then returns the
        ' summary only up to this line.
        If t.AuthorSig.Length > 0 Then
            sLine = "AuthorSig: " & t.AuthorSig
            sRet = sRet & sLine & sEOL
        End If
        If t.AuthorInitials.Length > 0 Then
            sLine = "AuthorInitials: " & t.AuthorInitials
            sRet = sRet & sLine & sEOL
        End If
        If t.TranInitials.Length > 0 Then
            sLine = "TranInitials: " & t.TranInitials
            sRet = sRet & sLine & sEOL
        End If
        If t.TranName.Length > 0 Then
            sLine = "TranName: " & t.TranName
            sRet = sRet & sLine & sEOL
        End If
        If t.QAInitials.Length > 0 Then
            sLine = "QAInitials: " & t.QAInitials
            sRet = sRet & sLine & sEOL
        End If
        If t.QAName.Length > 0 Then
            sLine = "QAName: " & t.QAName
            sRet = sRet & sLine & sEOL
        End If
        '-- The Template priority or flowsheet
        '-- This is not required unless needed
        If t.iPriority > 0 Then
            sLine = "Priority: " & t.iPriority
            sRet = sRet & sLine & sEOL
        End If

        '*** begin section only used if included on the CMP DESC tag
        If t.iLogicalUnit > 0 Then
            sLine = "Logical Unit: " & t.iLogicalUnit
            sRet = sRet & sLine & sEOL
        End If
        If t.iPhysicalUnit > 0 Then
            sLine = "Physical Unit: " & t.iPhysicalUnit
            sRet = sRet & sLine & sEOL
        End If
        If t.lSystemID > 0 Then
            sLine = "System ID: " & t.lSystemID
            sRet = sRet & sLine & sEOL
        End If

        '*** begin section only used if included on the CMP DESC tag
        If t.dUserField1 > 0 Then
            sLine = "User Field1: " & t.dUserField1
            sRet = sRet & sLine & sEOL
        End If
        If t.dUserField2 > 0 Then
            sLine = "User Field2: " & t.dUserField2
            sRet = sRet & sLine & sEOL
        End If
        If t.dUserField3 > 0 Then
            sLine = "User Field3: " & t.dUserField3
            sRet = sRet & sLine & sEOL
        End If
        If t.dUserField4 > 0 Then
            sLine = "User Field4: " & t.dUserField4
            sRet = sRet & sLine & sEOL
        End If


L0:
        On Error Resume Next
        InitDMTFileText = sRet
        Exit Function
L1:
        Resume L0
    End Function
    ''' <summary>
    ''' Returns 0 on success, or the error number of the first failure. Fields after the failing
    ''' read keep whatever they held before the call. Numeric keys that are missing get VD_NODATA.
    ''' Present keys go through Val, so "12A" gives 12 and text with no leading number gives 0. A
    ''' value beyond the Int32 range makes CInt fail, which ends the read with that error.
    ''' </summary>
    Public Function VW_ReadTextFileTM(ByRef t As VW_TEXTFILE_INFO_TM) As Int32

        '----------- function that will fill in a VW_TEXTFILE_INFO structure
        '            with information stored in [CMP DESC], [WORD] and [BINARY] 
        '            sections on a text file
        Dim sInFile As String
        Dim sTemp As String
        Dim lError As Int32
        On Error GoTo L1

        lError = 0
        sInFile = t.sTxtFile

        '-- Doctor ID
        t.sDoctorID = Useful.GetVBPrivateProfileString("CMP DESC", "Doctor ID", 8, sInFile)
        '-- Patient First Name
        t.sPatFirstName = Useful.GetVBPrivateProfileString("CMP DESC", "Patient First Name", 20, sInFile)

        '-- Patient Last Name
        t.sPatLastName = Useful.GetVBPrivateProfileString("CMP DESC", "Patient Last Name", 20, sInFile)

        '-- Patient ID
        t.sPatID = Useful.GetVBPrivateProfileString("CMP DESC", "Patient ID", 10, sInFile)

        '-- Tran ID
        t.sTranID = Useful.GetVBPrivateProfileString("CMP DESC", "Tran ID", 10, sInFile)

        '-- Voice File Name - but not the path
        t.sVoiceName = Path.GetFileName(Useful.GetVBPrivateProfileString("CMP DESC", "VoiceName", 200, sInFile))

        '-- Voice Size
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "VoiceSize", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.lVoiceSize = VD_NODATA
        Else
            t.lVoiceSize = CInt(Val(sTemp))
        End If

        '-- Voice Secs
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "VoiceSecs", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.lVoiceSecs = VD_NODATA
        Else
            t.lVoiceSecs = CInt(Val(sTemp))
        End If

        '-- Job Num
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "JobNum", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.lJobNum = VD_NODATA
        Else
            t.lJobNum = CInt(Val(sTemp))
        End If

        '-- Jobs
        t.sJobs = Useful.GetVBPrivateProfileString("CMP DESC", "Jobs", 2000, sInFile)

        '-- Source ID
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "Source ID", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.lSourceID = VD_NODATA
        Else
            t.lSourceID = CInt(Val(sTemp))
        End If

        '-- Original JobNum
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "Original JobNum", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.lOrgJobNum = VD_NODATA
        Else
            t.lOrgJobNum = CInt(Val(sTemp))
        End If

        '-- RQError
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "RQError", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.lRQError = VD_NODATA
        Else
            t.lRQError = CInt(Val(sTemp))
        End If

        '-- Control 
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "Control", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.lControl = VD_NODATA
        Else
            t.lControl = CInt(Val(sTemp))
        End If

        '-- Names (used as alternate lookups
        '-- Author Name
        t.sAuthorName = Useful.GetVBPrivateProfileString("CMP DESC", "Author Name", 40, sInFile)

        '-- Subject Name
        t.sSubjectName = Useful.GetVBPrivateProfileString("CMP DESC", "Subject Name", 40, sInFile)

        '-- Author Times
        t.sAuthorTime = Useful.GetVBPrivateProfileString("CMP DESC", "Author Time", 40, sInFile)

        '-- IDs: preferred 
        '-- Author ID
        t.sAuthorID = Useful.GetVBPrivateProfileString("CMP DESC", "Author ID", 20, sInFile)

        '-- Subject ID
        t.sSubjectID = Useful.GetVBPrivateProfileString("CMP DESC", "Subject ID", 20, sInFile)

        ' Dictated Time takes precedence. The Author Time read earlier is overwritten here and
        ' only used again as the fallback.
        t.sAuthorTime = Useful.GetVBPrivateProfileString("CMP DESC", "Dictated Time", 40, sInFile)
        If Len(t.sAuthorTime) = 0 Then
            t.sAuthorTime = Useful.GetVBPrivateProfileString("CMP DESC", "Author Time", 40, sInFile)
        End If

        '-- work type
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "Work Type", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.dWorkType = VD_NODATA
        Else
            t.dWorkType = Val(sTemp)  'Work type can have character on certain version
        End If

        '-- department
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "Department", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.dDepartment = VD_NODATA
        Else
            t.dDepartment = Val(sTemp)
        End If

        '-- Location Code: LocationName or Location Code
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "Location Code", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.dLocationCode = VD_NODATA
        Else
            t.dLocationCode = Val(sTemp)
        End If

        '-- account
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "Account", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.dAccount = VD_NODATA
        Else
            t.dAccount = Val(sTemp)
        End If

        '-- user field is msot of the time, not needed
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "User Field1", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.dUserField1 = VD_NODATA
        Else
            t.dUserField1 = Val(sTemp)
        End If

        '-- user field is msot of the time, not needed
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "User Field2", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.dUserField2 = VD_NODATA
        Else
            t.dUserField2 = Val(sTemp)
        End If

        '-- user field is msot of the time, not needed
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "User Field3", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.dUserField3 = VD_NODATA
        Else
            t.dUserField3 = Val(sTemp)
        End If

        '-- user field is msot of the time, not needed
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "User Field4", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.dUserField4 = VD_NODATA
        Else
            t.dUserField4 = Val(sTemp)
        End If


        '-- Location Name
        t.sLocationName = Useful.GetVBPrivateProfileString("CMP DESC", "Location Name", 24, sInFile)

        '-- Department Name
        t.sDepartmentName = Useful.GetVBPrivateProfileString("CMP DESC", "Department Name", 24, sInFile)

        '-- Work Type Name
        t.sWorkTypeName = Useful.GetVBPrivateProfileString("CMP DESC", "Work Type Name", 24, sInFile)

        '-- Account Name
        t.sAccountName = Useful.GetVBPrivateProfileString("CMP DESC", "Account Name", 24, sInFile)

        '******** note that the following code matches the functionality of the 
        '******** existing WIP code.  The AttendingID is used as the 
        '******** Attending author as described by the Attending Name
        '******** this is really the diagnosing physician.
        t.sAttendingID = Useful.GetVBPrivateProfileString("CMP DESC", "AttendingID", 15, sInFile)
        t.sAttendingName = Useful.GetVBPrivateProfileString("CMP DESC", "AttendingName", 100, sInFile)

        '******** These values are deprecated but left here for backwards compatability in the extremely unlikely event an older version of the TM writes out these unused values ********
        '******** There is no need to evaluate the Initials or Signature of the Author, Transcriptionist, or Proofer for the purposes of the transcription workflow
        '******** The source of these values is Workstations of the Server/Department Configuration and these actual values may or may not be configured by a customer. Values will always be missing or nonsense.

        t.AuthorInitials = Useful.GetVBPrivateProfileString("CMP DESC", "AuthorInitials", 100, sInFile)
        t.AuthorSig = Useful.GetVBPrivateProfileString("CMP DESC", "AuthorSig", 100, sInFile)
        t.TranInitials = Useful.GetVBPrivateProfileString("CMP DESC", "TranInitials", 100, sInFile)
        t.TranName = Useful.GetVBPrivateProfileString("CMP DESC", "TranName", 100, sInFile)
        t.QAInitials = Useful.GetVBPrivateProfileString("CMP DESC", "QAInitials", 100, sInFile)
        t.QAName = Useful.GetVBPrivateProfileString("CMP DESC", "QAName", 100, sInFile)

        '-- Priority
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "Priority", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.iPriority = VD_NODATA
        Else
            t.iPriority = CInt(Val(sTemp))
        End If

        '-- LogicalUnit
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "Logical Unit", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.iLogicalUnit = VD_NODATA
        Else
            t.iLogicalUnit = CInt(Val(sTemp))
        End If

        '-- Prhysical Unit
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "Physical Unit", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.iPhysicalUnit = VD_NODATA
        Else
            t.iPhysicalUnit = CInt(Val(sTemp))
        End If

        '-- System ID
        sTemp = Useful.GetVBPrivateProfileString("CMP DESC", "System ID", 20, sInFile)
        If Len(sTemp) = 0 Then
            t.lSystemID = VD_NODATA
        Else
            t.lSystemID = CInt(Val(sTemp))
        End If

        '------ Fill AdditionalInfo information
        '------ note in this call the 0 represents the first section
        ReDim t.aAdditionalInfo(1)
        t.aAdditionalInfo(0) = ""
        VW_ReadAdditionalInfoTM(sInFile, t.aAdditionalInfo, 0)

        t.DocumentKey = ReadDocumentKey(t.sTxtFile)

        ReDim t.aCMPDescLiteral(1)
        t.aCMPDescLiteral(0) = ""
        ' True strips spaces from the key names, so the literal copy uses names like "DoctorID".
        VW_ReadSection(sInFile, "CMP DESC", t.aCMPDescLiteral, True)
L0:
        On Error Resume Next
        VW_ReadTextFileTM = lError
        Exit Function
L1:
        lError = Err.Number
        Resume L0
    End Function

    Private Function ReadDocumentKey(ByVal DataFile As String) As String
        Dim result As String = ""
        Dim fcount As Integer
        Dim temp As String
        Dim fnd As Integer
        Dim fnstring As String = ""

        fcount = CInt(Val(Useful.GetVBPrivateProfileString("DocumentKey", "FCount", 20, DataFile)))
        temp = Useful.GetVBPrivateProfileString("DocumentKey", "FNDelim", 20, DataFile)
        If temp.Length > 0 Then
            fnstring = temp
        End If
        temp = Useful.GetVBPrivateProfileString("DocumentKey", "TabAfterFN", 4, DataFile)
        ' Any non-zero number adds the tab; a missing key reads as 0 and adds nothing.
        If Not Val(temp) = 0 Then
            fnstring = fnstring & vbTab
        End If
        For fnd = 1 To fcount
            If result.Length > 0 Then
                result = result & vbCr
            End If
            result = result & Useful.GetVBPrivateProfileString("DocumentKey", "FN" & fnd, 100, DataFile) & fnstring & Useful.GetVBPrivateProfileString("DocumentKey", "FD" & fnd, 100, DataFile)
        Next
        Return result

    End Function

    ''' <summary>
    ''' Section 0 maps to "[Additional Info]"; section n &gt; 0 maps to "[Additional Info n]".
    ''' </summary>
    Private Function VW_ReadAdditionalInfoTM(ByVal sInFile As String, ByRef AdditionalInfo() As String, Optional ByVal iSection As Int32 = 0) As Int32
        '--------- function that fills in the AdditionalInfo() array of strings with 
        '          values stored in [Additional Info] sections of the text file.
        '          The function returns the number of items filled
        '
        '          if iSection is not zero, [Additional Info xx] format is used

        Dim sSection As String

        sSection = "Additional Info"

        If iSection > 0 Then
            sSection = sSection & " " & iSection
        End If

        VW_ReadAdditionalInfoTM = VW_ReadSection(sInFile, sSection, AdditionalInfo, False)
    End Function
    ''' <summary>
    ''' Entry n of the section is stored as name at aData(2n-1) and value at aData(2n), so "A=1" as
    ''' the first entry fills aData(1)="A" and aData(2)="1". Index 0 is never written by this
    ''' function, and the array grows with ReDim Preserve as entries arrive.
    ''' </summary>
    Public Function VW_ReadSection(ByVal sInFile As String, ByVal sSection As String, ByRef aData() As String, ByVal bRemoveNameSpaces As Boolean) As Int32
        Dim lStartLen As Int32
        Dim lRead As Int32
        Dim sInBuf As String
        Dim lIndex As Int32
        Dim iPos As Int32
        Dim sName As String
        Dim sData As String
        lStartLen = 5000
        lIndex = 0
        Do
            lStartLen = lStartLen + 1000
            sInBuf = Space(lStartLen)
            ' A return of exactly buffer size minus 2 is treated as a truncated section. The
            ' buffer then grows by 1000 and the read repeats, from 6000 up to a last try of 33000
            ' characters.
            lRead = Useful.GetPrivateProfileSection(sSection, sInBuf, lStartLen, sInFile)
        Loop While lRead = (lStartLen - 2) And lStartLen <= 32000
        ' Only the characters read count; the NUL that ends the last entry adds no entry.
        sInBuf = Left(sInBuf, lRead).TrimEnd(vbNullChar)
        'read in the buffer from the profile section.
        If Len(sInBuf) Then
            Dim i As Int32
            Dim asNamedData() As String
            ' Entries are separated by vbNullChar in the section buffer.
            asNamedData = sInBuf.Split(vbNullChar)
            For i = 0 To asNamedData.Length - 1
                lIndex = lIndex + 1
                ' Only the first "=" splits name from value, so values may contain "=". An entry
                ' without "=" becomes a name with an empty value.
                iPos = InStr(asNamedData(i), "=")
                If iPos Then
                    sName = Mid(asNamedData(i), 1, iPos - 1)
                    sData = Mid(asNamedData(i), iPos + 1)
                Else
                    sName = asNamedData(i)
                    sData = ""
                End If
                If bRemoveNameSpaces = True Then
                    ' Spaces in names are dropped here, e.g. "Doctor ID" becomes "DoctorID".
                    sName = Replace(sName, " ", "")
                End If

                ReDim Preserve aData(2 * lIndex)
                aData(2 * lIndex - 1) = sName
                aData(2 * lIndex) = sData
            Next i
        End If
        VW_ReadSection = lIndex
    End Function
    ''' <summary>
    ''' The document path needs at least three backslashes, otherwise the result is "". For example,
    ''' "C:\Jobs\Day\Doc\file.doc" has 4 backslashes. The text is kept through the 2nd one, giving
    ''' "C:\Jobs\TEMPLATE\". With exactly three, "C:\A\B\f.doc" gives "C:\TEMPLATE\".
    ''' </summary>
    Public Function GetTemplatePathForDoc(ByVal sDoc As String) As String
        'This function will take a document path and drop the last two directories of the existing path, adds "TEMPLATE" to the end, and return that as a new path.
        Dim iPos As Int32
        Dim iLookIn As Int32
        Dim iCount As Int32
        Dim lPos As Int32
        Dim sPath As String
        On Error GoTo L1
        sPath = ""
        iPos = 1
        iLookIn = 0
        iCount = 0
        iPos = InStr(sDoc, "\")
        While iPos > 0
            iLookIn = iLookIn + 1
            iPos = InStr(iPos + 1, sDoc, "\")
        End While
        If iLookIn >= 3 Then
            iPos = InStr(sDoc, "\")
            While iPos > 0
                iCount = iCount + 1
                ' Stops on the backslash that ends the part to keep; iPos then points at it for
                ' Left$.
                If iCount = iLookIn - 2 Then Exit While
                iPos = InStr(iPos + 1, sDoc, "\")
            End While
            ' The result always ends in a backslash, so a file name can be appended directly.
            If iCount = iLookIn - 2 Then sPath = Left$(sDoc, iPos) & "TEMPLATE\"
        End If

L0:
        GetTemplatePathForDoc = sPath
        Exit Function
' Any error returns "" rather than a partial path.
L1:
        sPath = ""
        Resume L0
    End Function


End Module
