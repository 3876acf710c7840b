Imports System.IO
Imports Xunit

''' <summary>
''' The document actions, bookmarks, normals and doc notes on a loaded document.
''' </summary>
Public Class EditingTests
    <Fact>
    Public Sub DocumentIsSavedPrintedAndClosed()
        Dim sDir As String = NewFolder()
        Dim tm As WordTypingModule = LoadedModule(sDir, "Dear <a name=""PatientName""></a>,")
        ' Going to the document-end bookmark puts the cursor after the last character, so the
        ' inserted text is appended after the comma.
        Assert.True(tm.BookmarkGoTo("__81617DocEnd", "", False, "", ""))
        Assert.True(tm.InsertText(" thanks", "", "", ""))
        Assert.True(tm.DocumentActivate())
        ' SavedText saves first, so the PatientName anchor already holds the first and last name
        ' from the data file, and the saved file ends with a single line feed.
        Assert.Equal("Dear <a name=""PatientName"">Ann Lee</a>, thanks" & vbLf, SavedText(tm, sDir))
        Assert.Equal(0, tm.DocumentPrint())
        ' The printed copy is written next to the document with a .prn suffix and has the anchor
        ' markup stripped.
        Assert.Equal("Dear Ann Lee, thanks" & vbLf, File.ReadAllText(Path.Combine(sDir, "job.doc.prn")))
        Assert.Equal(0, tm.DocumentClose(False))
        ' After DocumentClose returns 0 no document is left to activate, so this returns False.
        Assert.False(tm.DocumentActivate())
    End Sub

    <Fact>
    Public Sub BookmarksAreAddedFoundAndRemoved()
        Dim sDir As String = NewFolder()
        Dim tm As WordTypingModule = LoadedModule(sDir, "Body")
        Dim iCount As Integer
        ' The special name is written here in lower case, so these bookmark names are matched
        ' without regard to case.
        Assert.True(tm.BookmarkGoTo("__81617docend", "", False, "", ""))
        Assert.True(tm.BookmarkAdd("Sig", " Signed", "", ""))
        Assert.True(tm.BookmarkGoTo("__81617DocBegin", "", False, "", ""))
        Assert.True(tm.BookmarkAdd("Top", "", "", ""))
        ' Names come back in document order, Top before Sig although Sig was added first, joined
        ' by the separator, and the count is returned through the ByRef argument.
        Assert.Equal("Top,Sig", tm.BookmarksGet(",", iCount))
        Assert.Equal(2, iCount)

        ' A matching text is passed over, or selected; a text that doesn't match leaves the cursor at the bookmark.
        Assert.True(tm.BookmarkGoTo("Sig", " SIGNED", True, "", ""))
        ' With True the match against " SIGNED" ignores case and selects " Signed", so this insert
        ' replaces it with " Done".
        tm.InsertText(" Done", "", "", "")
        Assert.True(tm.BookmarkGoTo("Top", "xyz", False, "", ""))
        ' "xyz" did not match, so the cursor stayed at the empty Top anchor and "Re: " lands
        ' before "Body".
        tm.InsertText("Re: ", "", "", "")
        ' An unknown name returns False rather than throwing.
        Assert.False(tm.BookmarkGoTo("Missing", "", False, "", ""))
        Assert.Equal("<a name=""Top""></a>Re: Body<a name=""Sig""></a> Done" & vbLf, SavedText(tm, sDir))

        ' The text goes only when it matches the bookmark's start; the bookmark goes either way.
        Assert.True(tm.BookmarkRemove("Top", "Body", "", ""))
        ' " done" matches the " Done" after Sig when case is ignored, so it goes, while "Body" did
        ' not match because "Re: " starts Top, so it stayed.
        Assert.True(tm.BookmarkRemove("Sig", " done", "", ""))
        Assert.Equal("Re: Body" & vbLf, SavedText(tm, sDir))
        ' Removing a bookmark that is already gone throws, unlike BookmarkGoTo on a missing name.
        Assert.ThrowsAny(Of Exception)(Function() tm.BookmarkRemove("Sig", "", "", ""))

        Assert.True(tm.BookmarkGoTo("__81617SelectAll", "", False, "", ""))
        ' The select-all bookmark selects the whole body, so this insert replaces all of it.
        tm.InsertText("All new", "", "", "")
        Assert.Equal("All new" & vbLf, SavedText(tm, sDir))
    End Sub

    <Fact>
    Public Sub NormalsAreAddedCountedAndDeleted()
        Dim sDir As String = NewFolder()
        Dim tm As WordTypingModule = LoadedModule(sDir, "Exam: <a name=""VMTMBMNM_6_4"">normal</a>")
        ' The anchor with the VMTMBMNM_ prefix already in the template is counted as soon as the
        ' document loads.
        Assert.Equal(1, tm.NormalsCount)
        Assert.True(tm.BookmarkGoTo("__81617DocEnd", "", False, "", ""))
        ' A return of 0 means success; each added text is wrapped in a new anchor at the cursor,
        ' whose name is generated rather than taken from "bp" or "hr".
        Assert.Equal(0, tm.NormalsAdd("bp", " BP fine."))
        Assert.Equal(0, tm.NormalsAdd("hr", " HR fine."))
        Assert.Equal(3, tm.NormalsCount)
        ' Indexes start at 1 and follow document order, so 2 is the first normal added.
        Assert.Equal(" BP fine.", tm.NormalsText(2))
        ' 24 is 6 characters for "normal" plus 9 for " BP fine." plus 9 for " HR fine.".
        Assert.Equal(24, tm.NormalsChars)
        Assert.Equal("Exam: <a name=""VMTMBMNM_6_4"">normal</a><a name=""VMTMBMNM_9_5""> BP fine.</a><a name=""VMTMBMNM_9_6""> HR fine.</a>" & vbLf, SavedText(tm, sDir))

        ' Deleting index 2 removes both its anchor and its text, and the later normal moves up to
        ' index 2.
        Assert.Equal(0, tm.NormalsDelete(2))
        Assert.Equal(2, tm.NormalsCount)
        ' 15 is 6 for "normal" plus 9 for " HR fine.".
        Assert.Equal(15, tm.NormalsChars)
        Assert.Equal(" HR fine.", tm.NormalsText(2))
        Assert.Equal("Exam: <a name=""VMTMBMNM_6_4"">normal</a><a name=""VMTMBMNM_9_6""> HR fine.</a>" & vbLf, SavedText(tm, sDir))
        ' Rescanning the document gives the same total that add and delete kept up to date.
        Assert.Equal(0, tm.NormalsRefresh())
        Assert.Equal(15, tm.NormalsChars)
        ' An index past the last normal gives a nonzero code instead of an exception.
        Assert.NotEqual(0, tm.NormalsDelete(5))
    End Sub

    <Fact>
    Public Sub DocNotesAreReadAndModified()
        Dim sDir As String = NewFolder()
        Dim tm As WordTypingModule = LoadedModule(sDir, "Text <a name=""VMTMBM_1"">first</a> and <a name=""VMTMBM_4"">second note</a> end", "<a name=""VMTMBM_POS""></a>")
        ' VMTMBM_POS is the saved cursor, not a note.
        Assert.Equal(0, tm.DocNotesRefresh())
        ' Notes are numbered by position, 1 and 2, although their anchor names end in 1 and 4.
        Assert.Equal("first", tm.DocNotesText(1))
        Assert.Equal("second note", tm.DocNotesText(2))
        ' An index past the last note gives an empty string.
        Assert.Equal("", tm.DocNotesText(3))

        Assert.Equal(0, tm.DocNotesModify(1, "changed note"))
        Assert.Equal("changed note", tm.DocNotesText(1))
        ' The cursor anchor is absent from the saved text, and only an empty second line remains.
        Assert.Equal("Text <a name=""VMTMBM_1"">changed note</a> and <a name=""VMTMBM_4"">second note</a> end" & vbLf & vbLf, SavedText(tm, sDir))
        Assert.Equal(0, tm.DocNotesRefresh())
        Assert.Equal("changed note", tm.DocNotesText(1))
        ' With only two notes, index 7 gives a nonzero code.
        Assert.NotEqual(0, tm.DocNotesModify(7, "x"))
    End Sub
End Class
