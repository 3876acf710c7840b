Imports System.IO
Imports System.Reflection
Imports Xunit

''' <summary>
''' RefreshDemographics, the close macro, the clipboard, the version and shutting down.
''' </summary>
Public Class LifecycleTests
    <Fact>
    Public Sub RefreshDemographicsRefillsFromTheChangedDataFile()
        Dim sDir As String = NewFolder()
        Dim sData As String = WriteFile(sDir, "job.txt", "[CMP DESC]", "Patient First Name=Ann", "Patient Last Name=Lee", "JobNum=42",
            "[Additional Info]", "Claim=C-9", "Answer=no")
        Dim tm As WordTypingModule = InitializedModule()
        Assert.Equal(0, tm.DocumentLoad(Path.Combine(sDir, "job.doc"), sData, WriteFile(sDir, "job.dot",
            "<a name=""PatientName""></a> job <a name=""JobNumber""></a> <input name=""Claim"" value=""""> <select name=""Answer"" default=""1"" value=""1""><option>Yes</option><option>No</option></select>")))
        ' The load writes a tally under C1 in the data file's Typing Module section, and the part
        ' before the comma is the baseline for the recount after the refresh.
        Assert.StartsWith("22,", Useful.GetVBPrivateProfileString("Typing Module", "C1", 50, sData))

        Useful.PutVBPrivateProfileString("CMP DESC", "Patient First Name", "Bo", sData)
        Useful.PutVBPrivateProfileString("CMP DESC", "JobNum", "7", sData)
        Useful.PutVBPrivateProfileString("Additional Info", "Claim", "C-10", sData)
        Useful.PutVBPrivateProfileString("Additional Info", "Answer", "YES", sData)
        ' The data file is read again and the fields already filled in the open document are
        ' refilled in place.
        tm.RefreshDemographics()

        ' Answer=YES picks the Yes option even though the case differs, so the drop-down is saved
        ' with value 1, the same as its default.
        Assert.Equal("<a name=""PatientName"">Bo Lee</a> job <a name=""JobNumber"">7</a> <input name=""Claim"" value=""C-10""> <select name=""Answer"" default=""1"" value=""1""><option>Yes</option><option>No</option></select>" & vbLf, SavedText(tm, sDir))
        ' 22 less the cleared "Ann Lee", "42" and "C-9" and the reset drop-down ("No" to "Yes": -1), plus
        ' the 14 characters of new data.
        Assert.StartsWith("25,", Useful.GetVBPrivateProfileString("Typing Module", "C1", 50, sData))
        ' The new Claim value is recorded under BM_Claim, with the same marker string on both
        ' sides of it.
        Assert.Equal("*@!|((~C-10*@!|((~", Useful.GetVBPrivateProfileString("Typing Module", "BM_Claim", 50, sData))
    End Sub

    <Fact>
    Public Sub CloseMacroFormatsTheTranscript()
        Dim sDir As String = NewFolder()
        Dim asLines As New List(Of String) From {"Claim interview", "<a name=""DocumentKey"">Claim:C-9</a>"}
        Dim asFormatted As New List(Of String) From {"Claim interview", "<a name=""DocumentKey"">Claim:C-9</a>", ""}
        For i As Integer = 1 To 7
            ' Each pair holds phrases the close macro rewrites: "Alright", "seatbelt", "100%",
            ' "[PAUSE]" and "Okay" become "all right", "seat belt", "100 percent", "[pause]" and
            ' "OK".
            asLines.AddRange({"Q: Alright, a seatbelt " & i & "?", "A: Yes, 100% of the time. [PAUSE] Okay."})
            asFormatted.AddRange({"Q: all right, a seat belt " & i & "?", "", "A: Yes, 100 percent of the time. [pause] OK.", ""})
        Next
        asLines.Add("")
        Dim tm As WordTypingModule = LoadedModule(sDir, asLines.ToArray())

        ' With CustomID not yet set, BeforeComplete succeeds and leaves the text unchanged.
        Assert.Equal(0, tm.BeforeComplete())
        Assert.Equal(String.Join(vbLf, asLines) & vbLf, SavedText(tm, sDir))
        ' Setting CustomID to 1 is what turns on the formatting in the next call.
        tm.CustomID = 1
        Assert.Equal(0, tm.BeforeComplete())
        ' Each paragraph mark is doubled, the blank line this adds above the DocumentKey is taken away
        ' again, and the last extra one is deleted.
        Assert.Equal(String.Join(vbLf, asFormatted) & vbLf, SavedText(tm, sDir))
    End Sub

    <Fact>
    Public Sub ClipboardCarriesASavedDocumentIntoTheLoadedOne()
        Dim sDir As String = NewFolder()
        Dim tm As WordTypingModule = LoadedModule(sDir, "Report:")
        Dim sOther As String = WriteFile(sDir, "other.doc", "<b>Pasted</b> text")
        ' The whole content of the other file, markup included, is copied to the clipboard.
        tm.CopyDocumentContentToClipboard(sOther, "", "", "", "")
        Assert.True(tm.BookmarkGoTo("__81617DocEnd", "", False, "", ""))
        tm.PasteFromClipboard("", "", "", "")
        ' The pasted text keeps its markup and adds a line feed after the pasted text.
        Assert.Equal("Report:<b>Pasted</b> text" & vbLf & vbLf, SavedText(tm, sDir))
        ' The source file is left as WriteFile wrote it, ending in a carriage return and line
        ' feed.
        Assert.Equal("<b>Pasted</b> text" & vbCrLf, File.ReadAllText(sOther))
    End Sub

    <Fact>
    Public Sub VersionIsTheAssemblyVersion()
        Dim tm As New WordTypingModule()
        Dim v As Version = GetType(WordTypingModule).Assembly.GetName().Version
        ' Version joins major, minor and build only, leaving out the revision.
        Assert.Equal(v.Major & "." & v.Minor & "." & v.Build, tm.Version)
        Assert.Equal(CStr(v.Major), tm.VersionMajor)
        Assert.Equal(CStr(v.Minor), tm.VersionMinor)
        Assert.Equal(CStr(v.Build), tm.VersionRelease)
    End Sub

    <Fact>
    Public Sub TerminateClosesTheDocumentAndQuitsWordWhenNoneIsLeft()
        ' Both settings of the non-public DoNotSave flag are run, once with a save on exit and
        ' once without.
        For Each bDoNotSave As Boolean In {False, True}
            Dim sDir As String = NewFolder()
            Dim sDoc As String = WriteFile(sDir, "job.doc", "Typed")
            Dim tm As WordTypingModule = InitializedModule()
            tm.LogFileName = Path.Combine(sDir, "tm.log")
            ' DoNotSave is not public, so it is set by reflection before the load.
            GetType(WordTypingModule).GetProperty("DoNotSave", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(tm, bDoNotSave)
            ' With an empty template argument, the existing job.doc is opened as it is.
            Assert.Equal(0, tm.DocumentLoad(sDoc, WriteFile(sDir, "job.txt", "[CMP DESC]"), ""))
            Assert.True(tm.BookmarkGoTo("__81617DocEnd", "", False, "", ""))
            tm.InsertText(" more", "", "", "")
            tm.Terminate()
            ' With DoNotSave set, the typed " more" is lost on exit, and the file's line endings
            ' are turned into line feeds before the comparison.
            Assert.Equal(If(bDoNotSave, "Typed", "Typed more") & vbLf, File.ReadAllText(sDoc).Replace(vbCrLf, vbLf))
            Dim sLog As String = File.ReadAllText(Path.Combine(sDir, "tm.log"))
            Assert.Contains("Close Document job.doc", sLog)
            Assert.Contains("Quit word", sLog)
            ' The close-log line must be the last thing written, so every other Terminate step is
            ' logged before it.
            Assert.EndsWith("Terminate close log" & Environment.NewLine, sLog)
        Next
    End Sub

    <Fact>
    Public Sub WordStaysWhileAnotherDocumentIsOpen()
        Dim sDir As String = NewFolder()
        Dim tm As WordTypingModule = LoadedModule(sDir, "First")
        tm.LogFileName = Path.Combine(sDir, "tm.log")
        ' The second document is opened while the first stays open, so Terminate closes only the
        ' second one and leaves Word running.
        Assert.Equal(0, tm.DocumentLoad(Path.Combine(sDir, "second.doc"), Path.Combine(sDir, "job.txt"), ""))
        tm.Terminate()
        Dim sLog As String = File.ReadAllText(Path.Combine(sDir, "tm.log"))
        Assert.Contains("Close Document second.doc", sLog)
        Assert.DoesNotContain("Quit word", sLog)
    End Sub

    <Fact>
    Public Sub DisposeClosesADocumentNamedWithBackslashes()
        Dim sDir As String = NewFolder()
        Dim tm As WordTypingModule = InitializedModule()
        tm.LogFileName = Path.Combine(sDir, "tm.log")
        ' The document path is built with a backslash instead of Path.Combine, and the log still
        ' names just job.doc.
        Assert.Equal(0, tm.DocumentLoad(sDir & "\job.doc", WriteFile(sDir, "job.txt", "[CMP DESC]"), WriteFile(sDir, "job.dot", "Body")))
        tm.InsertText("New ", "", "", "")
        tm.Dispose()
        ' Dispose saves before closing, and the insert lands at the start because a fresh load
        ' leaves the cursor there.
        Assert.Equal("New Body" & vbLf, File.ReadAllText(Path.Combine(sDir, "job.doc")))
        Dim sLog As String = File.ReadAllText(Path.Combine(sDir, "tm.log"))
        Assert.Contains("Close Document job.doc", sLog)
        Assert.Contains("Quit word", sLog)
    End Sub
End Class
