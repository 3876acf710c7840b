' Stand-in for Microsoft Word: a document is its text (paragraphs end in vbCr), per-character
' formatting, bookmarks and form fields, read from and saved to a plain text format, a line a paragraph:
' <b> <i> <u> for formatting, <a name="X">...</a> for a bookmark, <input name="X" value="..."> and
' <select name="X" default="2" value="1"><option>...</option></select> for form fields.
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Document
    Friend Const BOLD As Integer = 1, ITALIC As Integer = 2, UNDERLINE As Integer = 4
    Private Shared ReadOnly s_aTags As String() = {"b", "i", "u"}
    ''' <summary>
    ''' A page here is a fixed 54 paragraph marks, so PageCount is the mark count divided by 54 and
    ''' rounded up, at least 1. Word counts pages from the laid-out text.
    ''' </summary>
    Private Const LINES_PER_PAGE As Integer = 54

    Friend Text As String = ""
    Friend ReadOnly Flags As New List(Of Integer)
    Friend ReadOnly BookmarkList As New List(Of Bookmark)
    Friend ReadOnly FormFieldList As New List(Of FormField)
    Private m_sFullName As String
    Private m_bHasFile As Boolean

    Friend Sub New(ByVal oApp As Application, ByVal sFullName As String, ByVal sFile As String)
        Application = oApp
        m_sFullName = sFullName
        m_bHasFile = sFullName = sFile
        ActiveWindow = New Window(Me)
        If Len(sFile) > 0 Then
            Load(IO.File.ReadAllText(sFile))
        End If
        If Not Text.EndsWith(vbCr) Then
            Append(vbCr, 0)
        End If
    End Sub

    Public ReadOnly Property Application As Application
    Public ReadOnly Property ActiveWindow As Window
    Public Property DefaultTabStop As Single = 36

    Public ReadOnly Property FullName As String
        Get
            Return m_sFullName
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return m_sFullName.Substring(m_sFullName.LastIndexOfAny({"/"c, "\"c}) + 1)
        End Get
    End Property

    Public ReadOnly Property Path As String
        Get
            Return m_sFullName.Substring(0, Math.Max(0, m_sFullName.LastIndexOfAny({"/"c, "\"c})))
        End Get
    End Property

    Public ReadOnly Property Bookmarks As Bookmarks
        Get
            Return New Bookmarks(Me, BookmarkList)
        End Get
    End Property

    Public ReadOnly Property Content As Range
        Get
            Return New Range(Me, 0, Text.Length)
        End Get
    End Property

    Public ReadOnly Property Characters As Characters
        Get
            Return Content.Characters
        End Get
    End Property

    Public ReadOnly Property Paragraphs As List(Of Paragraph)
        Get
            Dim aParas As New List(Of Paragraph)
            Dim iStart As Integer = 0
            For i As Integer = 0 To Text.Length - 1
                If Text(i) = vbCr Then
                    aParas.Add(New Paragraph(New Range(Me, iStart, i + 1)))
                    iStart = i + 1
                End If
            Next
            Return aParas
        End Get
    End Property

    ''' <summary>
    ''' Only form fields exist in this stub, so each Field wraps one FormField. Word's Fields also
    ''' holds every other kind of field in the document.
    ''' </summary>
    Public ReadOnly Property Fields As List(Of Field)
        Get
            Return FormFieldList.Select(Function(f) New Field(f)).ToList()
        End Get
    End Property

    Public Function FormFields(ByVal Name As String) As FormField
        Dim oField As FormField = FormFieldList.Find(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase))
        If oField Is Nothing Then
            Err.Raise(5941, , "The requested member of the collection does not exist.")
        End If
        Return oField
    End Function

    ''' <summary>
    ''' A line is a paragraph; only the line count (wdStatisticLines = 1) is kept.
    ''' </summary>
    Public Function ComputeStatistics(ByVal Statistic As Integer) As Integer
        ' The Statistic argument is ignored, so every constant gives the paragraph-mark count.
        ' Word returns words, characters, pages and so on according to the constant.
        Return Text.Count(Function(c) c = vbCr)
    End Function

    Friend ReadOnly Property PageCount As Integer
        Get
            Return Math.Max(1, CInt(Math.Ceiling(ComputeStatistics(1) / LINES_PER_PAGE)))
        End Get
    End Property

    ''' <summary>
    ''' The body is empty here, where Word repaginates the document. This stub's PageCount is
    ''' recomputed from the text each time it is read.
    ''' </summary>
    Public Sub Repaginate()
    End Sub

    Public Sub Activate()
        Application.ActiveDocument = Me
    End Sub

    Public Sub Close(Optional ByVal SaveChanges As Boolean = False)
        If SaveChanges AndAlso m_bHasFile Then
            SaveAs(m_sFullName)
        End If
        Application.Documents.List.Remove(Me)
    End Sub

    Public Sub SaveAs(ByVal FileName As String)
        IO.File.WriteAllText(FileName, Serialize())
        m_sFullName = FileName
        m_bHasFile = True
    End Sub

    ''' <summary>
    ''' The printer stand-in: the document's text goes to FullName &amp; ".prn".
    ''' </summary>
    Public Sub PrintOut()
        IO.File.WriteAllText(m_sFullName & ".prn", Text.Replace(vbCr, vbLf))
    End Sub

    ''' <summary>
    ''' Replaces iStart to iEnd with sNew (formatted by aFlags, plain when Nothing). Bookmarks and the
    ''' selection move with the edit; a bookmark inserted into at its own position stays before the new
    ''' text, except oOwner, the bookmark whose own range is edited, which grows over it. The final paragraph
    ''' mark stays, and a line break in sNew becomes a paragraph mark. Returns the length inserted.
    ''' </summary>
    Friend Function Replace(ByVal iStart As Integer, ByVal iEnd As Integer, ByVal sNew As String, ByVal aFlags As IEnumerable(Of Integer), ByVal oOwner As Bookmark) As Integer
        sNew = sNew.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
        iEnd = Math.Min(iEnd, Text.Length - 1)
        iStart = Math.Min(iStart, iEnd)
        Dim iDel As Integer = iEnd - iStart
        Dim iIns As Integer = Len(sNew)
        Dim oSel As Selection = ActiveWindow.Selection
        Text = Text.Remove(iStart, iDel).Insert(iStart, sNew)
        Flags.RemoveRange(iStart, iDel)
        Flags.InsertRange(iStart, If(aFlags, Enumerable.Repeat(0, iIns)))
        Dim Deleted = Function(x As Integer) If(x <= iStart, x, If(x <= iEnd, iStart, x - iDel))
        For Each oBM As Bookmark In BookmarkList
            oBM.Start = Deleted(oBM.Start)
            oBM.End = Deleted(oBM.End)
            If oBM Is oOwner AndAlso oBM.Start <= iStart AndAlso iStart <= oBM.End Then
                oBM.End += iIns
            ElseIf oBM.Start > iStart OrElse (oBM.Start = iStart AndAlso oBM.End > iStart) Then
                oBM.Start += iIns
                oBM.End += iIns
            ElseIf oBM.End > iStart Then
                oBM.End += iIns
            End If
        Next
        oSel.SelStart = Deleted(oSel.SelStart)
        oSel.SelEnd = Deleted(oSel.SelEnd)
        If oSel.SelStart > iStart Then oSel.SelStart += iIns
        If oSel.SelEnd > iStart Then oSel.SelEnd += iIns
        Return iIns
    End Function

    Friend Function ParaIndex(ByVal iPos As Integer) As Integer
        Return Text.Substring(0, Math.Min(iPos, Text.Length)).Count(Function(c) c = vbCr)
    End Function

    Friend Function ParaStart(ByVal iPara As Integer) As Integer
        Dim iPos As Integer = 0
        For i As Integer = 1 To iPara
            iPos = Text.IndexOf(vbCr, iPos) + 1
        Next
        Return iPos
    End Function

    ''' <summary>
    ''' The position of the paragraph's mark, where its line ends.
    ''' </summary>
    Friend Function ParaEnd(ByVal iPara As Integer) As Integer
        Return Text.IndexOf(vbCr, ParaStart(iPara))
    End Function

    Private Sub Append(ByVal s As String, ByVal iFlags As Integer)
        Text &= s
        Flags.AddRange(Enumerable.Repeat(If(s = vbCr, 0, iFlags), s.Length))
    End Sub

    Private Function AddBookmark(ByVal sName As String, ByVal iStart As Integer) As Bookmark
        Dim oBM As New Bookmark(Me, sName, iStart, iStart)
        BookmarkList.Add(oBM)
        Return oBM
    End Function

    Private Shared Function Attr(ByVal sTag As String, ByVal sName As String) As String
        Return Decode(Regex.Match(sTag, sName & "=""([^""]*)""").Groups(1).Value)
    End Function

    Private Shared Function Decode(ByVal s As String) As String
        Return s.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&amp;", "&")
    End Function

    Friend Shared Function Encode(ByVal s As String) As String
        Return s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

    Private Sub Load(ByVal sFile As String)
        Dim sSrc As String = sFile.Replace(vbCrLf, vbLf).Replace(vbLf, vbCr)
        Dim iFlags As Integer = 0
        Dim aOpen As New Stack(Of Bookmark)
        Dim i As Integer = 0
        While i < sSrc.Length
            If sSrc(i) <> "<"c Then
                Dim iNext As Integer = sSrc.IndexOf("<"c, i)
                If iNext < 0 Then iNext = sSrc.Length
                For Each c As Char In Decode(sSrc.Substring(i, iNext - i))
                    Append(c, iFlags)
                Next
                i = iNext
                Continue While
            End If
            Dim sTag As String = sSrc.Substring(i + 1, sSrc.IndexOf(">"c, i) - i - 1)
            i += sTag.Length + 2
            Dim iTag As Integer = Array.IndexOf(s_aTags, sTag.TrimStart("/"c))
            If iTag >= 0 Then
                iFlags = If(sTag.StartsWith("/"), iFlags And Not (1 << iTag), iFlags Or (1 << iTag))
            ElseIf sTag = "/a" Then
                aOpen.Pop().End = Text.Length
            ElseIf sTag.StartsWith("a ") Then
                aOpen.Push(AddBookmark(Attr(sTag, "name"), Text.Length))
            ElseIf sTag.StartsWith("input ") Then
                Dim oBM As Bookmark = AddBookmark(Attr(sTag, "name"), Text.Length)
                Append(Attr(sTag, "value"), 0)
                oBM.End = Text.Length
                FormFieldList.Add(New FormField(Me, oBM.Name, FormField.TEXT_INPUT, Nothing, 0, 0))
            ElseIf sTag.StartsWith("select ") Then
                Dim iClose As Integer = sSrc.IndexOf("</select>", i)
                Dim aOptions As List(Of String) = Regex.Matches(sSrc.Substring(i, iClose - i), "<option>(.*?)</option>").Cast(Of Match)().Select(Function(m) Decode(m.Groups(1).Value)).ToList()
                i = iClose + "</select>".Length
                Dim oBM As Bookmark = AddBookmark(Attr(sTag, "name"), Text.Length)
                Dim iValue As Integer = CInt(Val(Attr(sTag, "value")))
                Append(aOptions(iValue - 1), 0)
                oBM.End = Text.Length
                FormFieldList.Add(New FormField(Me, oBM.Name, FormField.DROP_DOWN, aOptions, CInt(Val(Attr(sTag, "default"))), iValue))
            End If
        End While
    End Sub

    Private Function Serialize() As String
        Dim sb As New StringBuilder
        Dim iFlags As Integer = 0
        Dim aOpen As New Stack(Of Bookmark)
        Dim aWritten As New List(Of FormField)
        Dim aMarks As List(Of Bookmark) = BookmarkList.Where(Function(b) Not FormFieldList.Exists(Function(f) f.Name = b.Name)).OrderBy(Function(b) b.Start).ThenByDescending(Function(b) b.End).ToList()
        Dim i As Integer = 0
        While True
            Dim oField As FormField = If(i < Text.Length, FormFieldList.Find(Function(f) f.Bookmark.Start = i AndAlso Not aWritten.Contains(f)), Nothing)
            Dim iWant As Integer = If(i >= Text.Length OrElse oField IsNot Nothing OrElse Text(i) = vbCr, 0, Flags(i))
            For iTag As Integer = 0 To 2
                If (iFlags And Not iWant And (1 << iTag)) <> 0 Then sb.Append("</" & s_aTags(iTag) & ">")
            Next
            iFlags = iFlags And iWant
            While aOpen.Count > 0 AndAlso aOpen.Peek().End <= i
                sb.Append("</a>")
                aOpen.Pop()
            End While
            For Each oBM As Bookmark In aMarks.Where(Function(b) b.Start = i).ToList()
                aMarks.Remove(oBM)
                sb.Append("<a name=""" & Encode(oBM.Name) & """>")
                If oBM.End = i Then sb.Append("</a>") Else aOpen.Push(oBM)
            Next
            If i >= Text.Length Then Exit While
            If oField IsNot Nothing Then
                sb.Append(oField.Tag())
                aWritten.Add(oField)
                i = oField.Bookmark.End
                Continue While
            End If
            For iTag As Integer = 0 To 2
                If (iWant And Not iFlags And (1 << iTag)) <> 0 Then sb.Append("<" & s_aTags(iTag) & ">")
            Next
            iFlags = iWant
            sb.Append(If(Text(i) = vbCr, vbLf, Encode(Text(i))))
            i += 1
        End While
        Return sb.ToString()
    End Function
End Class
