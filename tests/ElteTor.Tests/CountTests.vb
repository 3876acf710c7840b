Imports System.IO
Imports Xunit

''' <summary>
''' The counts that DocumentSave takes of the loaded document.
''' </summary>
Public Class CountTests
    <Fact>
    Public Sub SaveCountsTheDocument()
        Dim sDir As String = NewFolder()
        Dim sData As String = WriteFile(sDir, "job.txt", "[CMP DESC]")
        ' C1 is seeded with the count 10, which the TemplateChars check below expects.
        Useful.PutVBPrivateProfileString("Typing Module", "C1", GetCryptLongString(10), sData)
        Dim sDoc As String = WriteFile(sDir, "job.doc",
            "<b>Bold</b> plain <u>under</u> <b><u>both</u></b> <a name=""VMTMBMNM_6_1"">normal</a>", "DOCUMENT NOTES", "<a name=""VMTMBM_1"">a note</a>")
        Dim tm As WordTypingModule = InitializedModule()
        Assert.Equal(0, tm.DocumentLoad(sDoc, sData, ""))
        Assert.Equal(10, tm.TemplateChars)

        Assert.Equal(0, tm.DocumentSave())
        ' 29 + 15 + 7 characters, paragraph marks included.
        Assert.Equal(51, tm.DocumentTotalChars)
        Assert.Equal(51, tm.RegularCharCount(TM_COUNT_SECTION.DOCUMENT))
        ' Bold covers Bold and both (4 + 4); underline covers under and both (5 + 4).
        Assert.Equal(8, tm.BoldCharCount(TM_COUNT_SECTION.DOCUMENT))
        Assert.Equal(9, tm.UnderlineCharCount(TM_COUNT_SECTION.DOCUMENT))
        ' Less the template (10), the normal (6) and the note with its heading (6 + 2 + 14 + 2).
        Assert.Equal(11, tm.DocumentOrdinaryChars)
        Assert.Equal(1, tm.NumPages)

        Assert.True(tm.BookmarkGoTo("__81617DocBegin", "", False, "", ""))
        tm.InsertText(String.Concat(Enumerable.Repeat("x" & vbCr, 60)), "", "", "")
        Assert.Equal(0, tm.DocumentSave())
        ' Sixty lines of an x and a paragraph mark add 120 characters: 51 + 120 = 171, all
        ' ordinary, so 11 + 120 = 131. Being plain, they leave the bold count at 8.
        Assert.Equal(171, tm.DocumentTotalChars)
        Assert.Equal(131, tm.DocumentOrdinaryChars)
        Assert.Equal(8, tm.BoldCharCount(TM_COUNT_SECTION.DOCUMENT))
        ' The 3 + 60 = 63 paragraph marks exceed the stub's 54 lines a page, so the count is two
        ' pages.
        Assert.Equal(2, tm.NumPages)
    End Sub
End Class
