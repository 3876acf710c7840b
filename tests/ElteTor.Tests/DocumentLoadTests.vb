Imports System.IO
Imports Xunit

''' <summary>
''' DocumentLoad's three paths: from a template, with no template, and a document already there.
''' </summary>
Public Class DocumentLoadTests
    ''' <summary>
    ''' The expected documents are filled from these values. [Additional Info] holds five entries,
    ''' and [DocumentKey] names one field, Claim with C-9, which the colon delimiter joins into
    ''' Claim:C-9 in the DocumentKey bookmark.
    ''' </summary>
    Private Function DataFile(ByVal sDir As String) As String
        Return WriteFile(sDir, "job.txt",
            "[CMP DESC]", "Patient First Name=Ann", "Patient Last Name=Lee", "JobNum=42", "Dictated Time=01/02/2026",
            "AttendingID=A7", "AttendingName=Dr Hale", "Work Type=12", "Work Type Name=Letter",
            "[Additional Info]", "Claim=C-9", "Doctor Note=see me", "Answer=no", "Other=maybe", "Visit=#04/05/2026#",
            "[DocumentKey]", "FCount=1", "FNDelim=:", "FN1=Claim", "FD1=C-9")
    End Function

    ''' <summary>
    ''' C1 holds the count and its scramble: count,f1,f2,f3,CryptLong(count,f1,f2,f3).
    ''' </summary>
    Private Function StoredCount(ByVal sData As String) As Integer
        ' There are five fields: the count, three scramble inputs, and the CryptLong of all four.
        ' The assert checks the fifth against the other four before the count is returned.
        Dim asC1() As String = Useful.GetVBPrivateProfileString("Typing Module", "C1", 50, sData).Split(","c)
        Assert.Equal(CryptLong(CInt(asC1(0)), CInt(asC1(1)), CInt(asC1(2)), CInt(asC1(3))), CInt(asC1(4)))
        Return CInt(asC1(0))
    End Function

    <Fact>
    Public Sub TemplateBookmarksAreFilledAndRecorded()
        Dim sDir As String = NewFolder()
        Dim sData As String = DataFile(sDir)
        ' Same-place bookmarks show the fill order: the one filled later stands first. A format the
        ' configuration lacks (snote) leaves the data as it is. A date written between # marks is taken as it is.
        Dim sTemplate As String = WriteFile(sDir, "letter.dot",
            "<b>Re:</b> <a name=""PatientName_seq1""></a><a name=""JobNumber_fmtnum_seq2""></a>",
            "Name <a name=""PatientName_2""></a>, date <a name=""DateDictated_fmtlong""></a> <a name=""Visit_fmtlong""></a>, <a name=""Claim""></a> <a name=""Doctor_space_Note_fmtsnote""></a>",
            "Answer <select name=""Answer"" default=""1"" value=""1""><option>Yes</option><option>No</option></select> <select name=""Other"" default=""1"" value=""2""><option>Yes</option><option>No</option></select> <input name=""Claim_3"" value="""">",
            "<a name=""DocumentKey""></a>")
        Dim tm As WordTypingModule = InitializedModule()
        ' With num=00000, JobNum 42 is expected as 00042. With long=yyyy/MM/dd, Dictated Time
        ' 01/02/2026 is expected as 2026/01/02 and Visit #04/05/2026# as 2026/04/05.
        tm.ConfigFileName = WriteFile(sDir, "tm.ini", "[Formats]", "num=00000", "long=yyyy/MM/dd")
        Dim sDoc As String = Path.Combine(sDir, "job.doc")

        Assert.Equal(0, tm.DocumentLoad(sDoc, sData, sTemplate))
        tm.Terminate()

        ' The four expected lines have 17, 53, 17 and 10 characters with their marks, which gives
        ' the 97 asserted below.
        Dim sSaved As String = File.ReadAllText(sDoc)
        ' Answer=no picks option 2, No, so its value goes from 1 to 2. Other=maybe matches no
        ' option and keeps its value 2. Claim_3 and PatientName_2 take the same data as Claim and
        ' PatientName. _space_ in Doctor_space_Note stands for the space in Doctor Note.
        Assert.Equal(
            "<b>Re:</b> <a name=""PatientName_seq1"">Ann Lee</a><a name=""JobNumber_fmtnum_seq2"">00042</a>" & vbLf &
            "Name <a name=""PatientName_2"">Ann Lee</a>, date <a name=""DateDictated_fmtlong"">2026/01/02</a> <a name=""Visit_fmtlong"">2026/04/05</a>, <a name=""Claim"">C-9</a> <a name=""Doctor_space_Note_fmtsnote"">see me</a>" & vbLf &
            "Answer <select name=""Answer"" default=""1"" value=""2""><option>Yes</option><option>No</option></select> <select name=""Other"" default=""1"" value=""2""><option>Yes</option><option>No</option></select> <input name=""Claim_3"" value=""C-9"">" & vbLf &
            "<a name=""DocumentKey"">Claim:C-9</a>" & vbLf, sSaved)
        ' Each BM_ entry is expected to hold the bookmark's filled text between two copies of the
        ' same marker string.
        Assert.Equal("*@!|((~00042*@!|((~", Useful.GetVBPrivateProfileString("Typing Module", "BM_JobNumber_fmtnum_seq2", 100, sData))
        Assert.Equal("*@!|((~see me*@!|((~", Useful.GetVBPrivateProfileString("Typing Module", "BM_Doctor_space_Note_fmtsnote", 100, sData))
        ' Characters.Count of the filled document: its text, a paragraph mark a line.
        Assert.Equal(97, StoredCount(sData))
        ' The sections read as their entries alone, and a missing one as none.
        Assert.Equal(10, UBound(gtInfo.aAdditionalInfo))
        Assert.Equal(0, VW_ReadSection(sData, "No Such Section", gtInfo.aAdditionalInfo, False))
    End Sub

    <Fact>
    Public Sub WithoutTemplateTheSummaryIsTyped()
        ' Both an empty template path and a path to a file never written lead to the typed
        ' summary.
        For Each sTemplate As String In {"", "missing.dot"}
            Dim sDir As String = NewFolder()
            Dim sData As String = DataFile(sDir)
            Dim tm As WordTypingModule = InitializedModule()
            Assert.Equal(0, tm.DocumentLoad(Path.Combine(sDir, "job.doc"), sData, If(sTemplate = "", "", Path.Combine(sDir, sTemplate))))
            tm.Terminate()
            ' The stub encodes the angle brackets as &lt; and &gt;. The two empty strings end the
            ' text with the last line's mark and then an empty final paragraph.
            Assert.Equal(String.Join(vbLf, "Patient:  ()", "Doctor:  ()", "Date\Time: 01/02/2026", "Work Type: 12 - Letter",
                "Department: &lt;Not Available&gt;", "Location: &lt;Not Available&gt;", "Account: &lt;Not Available&gt;",
                "Attending ID: A7", "Attending Name: Dr Hale", "", ""), File.ReadAllText(Path.Combine(sDir, "job.doc")))
            ' A typed summary is expected to leave a count of 0 in C1.
            Assert.Equal(0, StoredCount(sData))
        Next
    End Sub

    <Fact>
    Public Sub ExistingDocumentIsOpenedWithItsNormalsAndNotes()
        Dim sDir As String = NewFolder()
        Dim sData As String = DataFile(sDir)
        ' The document exists before DocumentLoad, so the template's PatientName bookmark is
        ' expected to go unused. VMTMBMNM_10_3 is expected as the one normal and VMTMBM_2 as note
        ' 1, while VMTMBM_DEF_MAIN gives no second note.
        Dim sDoc As String = WriteFile(sDir, "job.doc", "Typed <a name=""VMTMBMNM_10_3"">normal one</a> <a name=""VMTMBM_2"">note</a>", "<a name=""VMTMBM_DEF_MAIN"">main</a>")
        Dim tm As WordTypingModule = InitializedModule()

        Assert.Equal(0, tm.DocumentLoad(sDoc, sData, WriteFile(sDir, "letter.dot", "<a name=""PatientName""></a>")))

        Assert.Equal(1, tm.NormalsCount)
        Assert.Equal("normal one", tm.NormalsText(1))
        Assert.Equal("note", tm.DocNotesText(1))
        Assert.Equal("", tm.DocNotesText(2))
        ' Opening an existing document is expected to write no C1 entry at all.
        Assert.Equal("", Useful.GetVBPrivateProfileString("Typing Module", "C1", 50, sData))
        tm.Terminate()
        ' Terminate is expected to save the document with its typed text and normal bookmark as
        ' they were.
        Assert.StartsWith("Typed <a name=""VMTMBMNM_10_3"">normal one</a>", File.ReadAllText(sDoc))
    End Sub
End Class
