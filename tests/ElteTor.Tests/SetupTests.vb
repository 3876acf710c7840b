Imports System.IO
Imports Xunit

''' <summary>
''' The licence check, logging, and the data file reading that every document job rests on.
''' </summary>
Public Class SetupTests
    <Fact>
    Public Sub WrongDescriptorLeavesDocumentLoadRefused()
        Dim sDir As String = NewFolder()
        Dim tm As New WordTypingModule()
        ' For this descriptor GetSec still returns the name, but the module is not started, so the
        ' load below is refused with 1.
        Assert.Equal("ElteTor", tm.GetSec(New String(Chr(1), 8)))
        Assert.Equal(1, tm.DocumentLoad(Path.Combine(sDir, "job.doc"), Path.Combine(sDir, "job.txt"), ""))
        Assert.Equal("Invalid Document", tm.LastErrorText)
        ' A refused load creates no document file.
        Assert.False(File.Exists(Path.Combine(sDir, "job.doc")))
    End Sub

    <Fact>
    Public Sub LogFileNameLogsUntilCleared()
        Dim sLog As String = Path.Combine(NewFolder(), "tm.log")
        Dim tm As New WordTypingModule()
        tm.LogFileName = sLog
        tm.DocumentLoad("a.doc", "a.txt", "")
        Assert.Equal(sLog, tm.LogFileName)
        tm.LogFileName = ""
        tm.DocumentLoad("b.doc", "b.txt", "")
        Dim sText As String = File.ReadAllText(sLog)
        Assert.Contains("Logging started", sText)
        Assert.Contains("DocumentLoad Error 1: Invalid Document", sText)
        ' Splitting on the marker and subtracting one counts how often it occurs, and exactly one
        ' occurrence shows that the load made after clearing the name went unlogged.
        Assert.Equal(1, sText.Split(New String() {"DocumentLoad: Done"}, StringSplitOptions.None).Length - 1)
        Assert.Equal("", tm.LogFileName)
    End Sub

    <Fact>
    Public Sub DataFileIsReadIntoTheJobInfo()
        Dim sDir As String = NewFolder()
        Dim t As New VW_TEXTFILE_INFO_TM
        ' Keys are written with odd spacing and mixed case, and one value contains its own "=".
        t.sTxtFile = WriteFile(sDir, "job.txt",
            "[CMP DESC]", "Patient First Name = Ann ", "patient last name=Lee", "JobNum=42", "Work Type=12A",
            "Author Time=2026-01-02", "Dictated Time=", "Doctor ID=D1234567890",
            "[Additional Info]", "Claim=C-9", "Adjuster=Bo = Bob",
            "[DocumentKey]", "FCount=2", "FNDelim=:", "TabAfterFN=1", "FN1=Name", "FD1=Ann", "FN2=Job", "FD2=42")
        Assert.Equal(0, VW_ReadTextFileTM(t))
        ' The value is trimmed, and the key matches despite its spaces and case.
        Assert.Equal("Ann", t.sPatFirstName)
        Assert.Equal("Lee", t.sPatLastName)
        Assert.Equal(42, t.lJobNum)
        ' "12A" is read as the number 12.
        Assert.Equal(12.0, t.dWorkType)
        ' Keys that are absent from the data file come back as VD_NODATA.
        Assert.Equal(VD_NODATA, t.lVoiceSize)
        Assert.Equal(CDbl(VD_NODATA), t.dAccount)
        Assert.Equal("2026-01-02", t.sAuthorTime)
        ' Doctor ID is read with room for 8 characters, terminator included.
        Assert.Equal("D123456", t.sDoctorID)
        ' The extra section is a flat array from index 1 of alternating keys and values, with
        ' index 0 empty, and each line is split only at its first "=".
        Assert.Equal(New String() {"", "Claim", "C-9", "Adjuster", "Bo = Bob"}, t.aAdditionalInfo.Take(5).ToArray())
        ' Literal keys are stored with their spaces removed.
        Assert.Equal("PatientFirstName", t.aCMPDescLiteral(1))
        ' Each FNn is joined to its FDn by FNDelim, a tab follows because TabAfterFN is 1, and the
        ' entries are separated by carriage returns.
        Assert.Equal("Name:" & vbTab & "Ann" & vbCr & "Job:" & vbTab & "42", t.DocumentKey)
    End Sub

    <Fact>
    Public Sub FormatsComeFromTheConfigFile()
        Dim sConfig As String = WriteFile(NewFolder(), "tm.ini", "[Formats]", "money=#,##0.00", "long=MMMM d, yyyy")
        Dim tFmt As New TMDataFormats(sConfig)
        ' Format names are matched without regard to case.
        Assert.Equal("#,##0.00", tFmt.GetFormatByName("Money"))
        Assert.Equal("", tFmt.GetFormatByName("short"))
        ' A missing config file gives an empty format instead of an exception.
        Assert.Equal("", New TMDataFormats(sConfig & ".missing").GetFormatByName("money"))
    End Sub
End Class
