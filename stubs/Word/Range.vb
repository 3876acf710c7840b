' Stand-in for Microsoft Word: ranges, the selection and Find on a document's text.

Public Class Range
    Friend ReadOnly Doc As Document
    Friend ReadOnly Owner As Bookmark
    Private m_iEnd As Integer
    Private m_oFind As Find

    ''' <summary>
    ''' oOwner is the bookmark whose own range this is: text inserted at its ends grows it.
    ''' </summary>
    Friend Sub New(ByVal oDoc As Document, ByVal iStart As Integer, ByVal iEnd As Integer, Optional ByVal oOwner As Bookmark = Nothing)
        Doc = oDoc
        Start = iStart
        [End] = iEnd
        Owner = oOwner
    End Sub

    Public Shared Widening Operator CType(ByVal oRange As Range) As String
        Return oRange.Text
    End Operator

    Public Property Start As Integer

    Public Property [End] As Integer
        Get
            Return m_iEnd
        End Get
        Set(ByVal Value As Integer)
            m_iEnd = Math.Min(Value, Doc.Text.Length)
        End Set
    End Property

    Public Property Text As String
        Get
            Return Doc.Text.Substring(Start, [End] - Start)
        End Get
        Set(ByVal Value As String)
            [End] = Start + Doc.Replace(Start, [End], Value, Nothing, Owner)
        End Set
    End Property

    Public Sub InsertBefore(ByVal Text As String)
        [End] += Doc.Replace(Start, Start, Text, Nothing, Owner)
    End Sub

    Public Sub InsertAfter(ByVal Text As String)
        [End] += Doc.Replace([End], [End], Text, Nothing, Owner)
    End Sub

    ''' <summary>
    ''' Deletes the text and the bookmarks that lie wholly in it; other edits leave a bookmark collapsed.
    ''' </summary>
    Public Sub Delete()
        Doc.BookmarkList.RemoveAll(Function(b) b.Start >= Start AndAlso b.End <= [End] AndAlso b.End > b.Start)
        Doc.Replace(Start, [End], "", Nothing, Nothing)
        [End] = Start
    End Sub

    Public ReadOnly Property Characters As Characters
        Get
            Return New Characters(Doc, Start, [End])
        End Get
    End Property

    Public ReadOnly Property Find As Find
        Get
            If m_oFind Is Nothing Then m_oFind = New Find(Doc, Me)
            Return m_oFind
        End Get
    End Property

    Public ReadOnly Property Bookmarks As Bookmarks
        Get
            Return New Bookmarks(Doc, Doc.BookmarkList.Where(Function(b) b.Start >= Start AndAlso b.End <= [End]))
        End Get
    End Property

    ''' <summary>
    ''' wdWithinTable (12) is False; wdNumberOfPagesInDocument (4) is the page count.
    ''' </summary>
    Public Function Information(ByVal Type As Integer) As Object
        ' Any other Type gives False here, whereas Word answers each wdInformation constant with
        ' its own value.
        If Type = 4 Then Return Doc.PageCount
        Return False
    End Function

    Public Sub Copy()
        Application.ClipboardText = Text
        Application.ClipboardFlags = Doc.Flags.GetRange(Start, [End] - Start)
    End Sub

    Public Sub [Select]()
        Doc.ActiveWindow.Selection.SetRange(Start, [End])
    End Sub

    Private Function AllHave(ByVal iFlag As Integer) As Boolean
        Return [End] > Start AndAlso Doc.Flags.GetRange(Start, [End] - Start).All(Function(f) (f And iFlag) <> 0)
    End Function

    ''' <summary>
    ''' Here this is read-only and Boolean, and a range with mixed or no characters gives False. In
    ''' Word, Range.Bold can be set and gives wdUndefined for mixed formatting.
    ''' </summary>
    Public ReadOnly Property Bold As Boolean
        Get
            Return AllHave(Document.BOLD)
        End Get
    End Property

    Public ReadOnly Property Italic As Boolean
        Get
            Return AllHave(Document.ITALIC)
        End Get
    End Property

    Public ReadOnly Property Underline As Boolean
        Get
            Return AllHave(Document.UNDERLINE)
        End Get
    End Property
End Class

Public Class Characters
    Private ReadOnly m_oDoc As Document
    Private ReadOnly m_iStart As Integer
    Private ReadOnly m_iEnd As Integer

    Friend Sub New(ByVal oDoc As Document, ByVal iStart As Integer, ByVal iEnd As Integer)
        m_oDoc = oDoc
        m_iStart = iStart
        m_iEnd = iEnd
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return m_iEnd - m_iStart
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As Range
        Get
            Return New Range(m_oDoc, m_iStart + Index - 1, m_iStart + Index)
        End Get
    End Property
End Class

''' <summary>
''' The document window's selection; a line is a paragraph.
''' </summary>
Public Class Selection
    Private Const WD_LINE As Integer = 5, WD_STORY As Integer = 6, WD_EXTEND As Integer = 1
    Private ReadOnly m_oDoc As Document
    Private m_oFind As Find
    Friend SelStart As Integer
    Friend SelEnd As Integer

    Friend Sub New(ByVal oDoc As Document)
        m_oDoc = oDoc
    End Sub

    ''' <summary>
    ''' Only stored: moves extend just by their Extend argument. In Word, turning ExtendMode on
    ''' makes moves extend the selection.
    ''' </summary>
    Public Property ExtendMode As Boolean
    Public ReadOnly Property Font As New Font
    Public ReadOnly Property ParagraphFormat As New ParagraphFormat

    Public ReadOnly Property Find As Find
        Get
            If m_oFind Is Nothing Then m_oFind = New Find(m_oDoc, Me)
            Return m_oFind
        End Get
    End Property

    Public Property Start As Integer
        Get
            Return SelStart
        End Get
        Set(ByVal Value As Integer)
            SetRange(Value, Math.Max(Value, SelEnd))
        End Set
    End Property

    Public Property [End] As Integer
        Get
            Return SelEnd
        End Get
        Set(ByVal Value As Integer)
            SetRange(Math.Min(Value, SelStart), Value)
        End Set
    End Property

    ''' <summary>
    ''' Positions are kept inside the document, and an insertion point before its final paragraph mark.
    ''' </summary>
    Public Sub SetRange(ByVal Start As Integer, ByVal [End] As Integer)
        Dim iLen As Integer = m_oDoc.Text.Length
        SelStart = Math.Max(0, Math.Min(Start, iLen))
        SelEnd = Math.Max(SelStart, Math.Min([End], iLen))
        If SelStart = iLen AndAlso SelEnd = iLen Then
            SelStart = iLen - 1
            SelEnd = iLen - 1
        End If
    End Sub

    Public ReadOnly Property Range As Range
        Get
            Return New Range(m_oDoc, SelStart, SelEnd)
        End Get
    End Property

    Public Property Text As String
        Get
            Return Range.Text
        End Get
        Set(ByVal Value As String)
            Dim iStart As Integer = SelStart
            SetRange(iStart, iStart + m_oDoc.Replace(SelStart, SelEnd, Value, Nothing, Nothing))
        End Set
    End Property

    Public Sub TypeText(ByVal Text As String)
        Me.Text = Text
        Collapse(0)
    End Sub

    Public Sub InsertAfter(ByVal Text As String)
        Dim iStart As Integer = SelStart, iEnd As Integer = SelEnd
        SetRange(iStart, iEnd + m_oDoc.Replace(iEnd, iEnd, Text, Nothing, Nothing))
    End Sub

    Public Sub Paste()
        Dim iEnd As Integer = SelStart + m_oDoc.Replace(SelStart, SelEnd, Application.ClipboardText, Application.ClipboardFlags, Nothing)
        SetRange(iEnd, iEnd)
    End Sub

    ''' <summary>
    ''' wdCollapseEnd is 0, wdCollapseStart 1.
    ''' </summary>
    Public Sub Collapse(Optional ByVal Direction As Integer = 1)
        If Direction = 0 Then SetRange(SelEnd, SelEnd) Else SetRange(SelStart, SelStart)
    End Sub

    Public Sub WholeStory()
        SetRange(0, m_oDoc.Text.Length)
    End Sub

    Private Sub MoveTo(ByVal iPos As Integer, ByVal Extend As Integer)
        If Extend = WD_EXTEND Then SetRange(SelStart, iPos) Else SetRange(iPos, iPos)
    End Sub

    ''' <summary>
    ''' Unit is ignored and always counts characters, while Word also moves by words, sentences and
    ''' other units.
    ''' </summary>
    Public Sub MoveRight(Optional ByVal Unit As Integer = 1, Optional ByVal Count As Integer = 1, Optional ByVal Extend As Integer = 0)
        If Extend <> WD_EXTEND AndAlso SelStart <> SelEnd Then Count -= 1
        MoveTo(SelEnd + Count, Extend)
    End Sub

    ''' <summary>
    ''' Moves by lines from iPos, keeping the column; past the last line it goes to the end of the text.
    ''' </summary>
    Private Function LineMoved(ByVal iPos As Integer, ByVal iLines As Integer) As Integer
        Dim iPara As Integer = m_oDoc.ParaIndex(iPos)
        Dim iColumn As Integer = iPos - m_oDoc.ParaStart(iPara)
        Dim iTarget As Integer = Math.Max(0, iPara + iLines)
        If iTarget > m_oDoc.ParaIndex(m_oDoc.Text.Length - 1) Then Return m_oDoc.Text.Length - 1
        Return Math.Min(m_oDoc.ParaStart(iTarget) + iColumn, m_oDoc.ParaEnd(iTarget))
    End Function

    Public Sub MoveUp(Optional ByVal Unit As Integer = WD_LINE, Optional ByVal Count As Integer = 1, Optional ByVal Extend As Integer = 0)
        MoveTo(LineMoved(SelStart, -Count), Extend)
    End Sub

    Public Sub MoveDown(Optional ByVal Unit As Integer = WD_LINE, Optional ByVal Count As Integer = 1, Optional ByVal Extend As Integer = 0)
        MoveTo(LineMoved(SelEnd, Count), Extend)
    End Sub

    Public Sub HomeKey(Optional ByVal Unit As Integer = WD_LINE, Optional ByVal Extend As Integer = 0)
        MoveTo(If(Unit = WD_STORY, 0, m_oDoc.ParaStart(m_oDoc.ParaIndex(SelStart))), Extend)
    End Sub

    Public Sub EndKey(Optional ByVal Unit As Integer = WD_LINE, Optional ByVal Extend As Integer = 0)
        MoveTo(If(Unit = WD_STORY, m_oDoc.Text.Length - 1, m_oDoc.ParaEnd(m_oDoc.ParaIndex(SelEnd))), Extend)
    End Sub

    ''' <summary>
    ''' Goes to (selects) the named bookmark; error 5941 when there is none.
    ''' </summary>
    Public Sub [GoTo](Optional ByVal What As Integer = -1, Optional ByVal Name As String = "")
        ' What is ignored, and Name is always looked up as a bookmark. Word goes to pages, lines
        ' and other targets according to What.
        m_oDoc.Bookmarks(Name).Select()
    End Sub

    ''' <summary>
    ''' Deletes the selection, or Count characters after an insertion point; never the final paragraph mark.
    ''' </summary>
    Public Sub Delete(Optional ByVal Unit As Integer = 1, Optional ByVal Count As Integer = 1)
        ' Unit is ignored, so Count always counts characters, unlike Word's word or paragraph
        ' units.
        m_oDoc.Replace(SelStart, If(SelStart = SelEnd, SelStart + Count, SelEnd), "", Nothing, Nothing)
    End Sub
End Class

Public Class Replacement
    Public Property Text As String = ""

    Public Sub ClearFormatting()
    End Sub
End Class

Public Class FindFont
    Public Property Bold As Object
    Public Property Italic As Object
    Public Property Underline As Object
End Class

''' <summary>
''' Find on a range or the selection: replace-all of plain text (^p a paragraph mark, ^t a tab), and
''' the search for runs of the Font formatting when Format is set and the text is empty.
''' </summary>
Public Class Find
    Private ReadOnly m_oDoc As Document
    Private m_iLastStart As Integer = -1
    Private m_iLastEnd As Integer = -1
    Private m_iScopeEnd As Integer

    Friend Sub New(ByVal oDoc As Document, ByVal oParent As Object)
        m_oDoc = oDoc
        Parent = oParent
    End Sub

    Public ReadOnly Property Parent As Object
    Public Property Text As String = ""
    Public ReadOnly Property Replacement As New Replacement
    Public Property Font As New FindFont
    ''' <summary>
    ''' Forward, Wrap, MatchWholeWord, MatchWildcards, MatchSoundsLike and MatchAllWordForms are
    ''' stored but never read; only MatchCase affects matching here, unlike in Word.
    ''' </summary>
    Public Property Forward As Boolean = True
    Public Property Wrap As Integer
    Public Property Format As Boolean
    Public Property MatchCase As Boolean
    Public Property MatchWholeWord As Boolean
    Public Property MatchWildcards As Boolean
    Public Property MatchSoundsLike As Boolean
    Public Property MatchAllWordForms As Boolean

    Public Sub ClearFormatting()
        Font = New FindFont
    End Sub

    Public Function Execute(Optional ByVal FindText As Object = Nothing, Optional ByVal Forward As Object = Nothing,
                            Optional ByVal Format As Object = Nothing, Optional ByVal Replace As Object = Nothing) As Boolean
        If FindText IsNot Nothing Then Text = FindText
        If Format IsNot Nothing Then Me.Format = Format
        ' Only Replace = 2 (wdReplaceAll) and a formatted search with empty text do anything. A
        ' plain text search or wdReplaceOne gives False here without moving the parent, where Word
        ' would find the text, and the Forward argument is ignored.
        If Replace IsNot Nothing AndAlso Replace = 2 Then Return ReplaceAll()
        If Me.Format AndAlso Text = "" Then Return FindFormatted()
        Return False
    End Function

    Private Shared Function Expand(ByVal s As String) As String
        Return s.Replace("^p", vbCr).Replace("^t", vbTab)
    End Function

    ''' <summary>
    ''' Replaces within a non-empty parent, or from an insertion point to the end; the final paragraph
    ''' mark is never matched, and replaced text is not searched again.
    ''' </summary>
    Private Function ReplaceAll() As Boolean
        Dim sFind As String = Expand(Text)
        Dim sNew As String = Expand(Replacement.Text)
        Dim iPos As Integer = Parent.Start
        Dim iEnd As Integer = If(Parent.End = iPos, m_oDoc.Text.Length, Parent.End)
        iEnd = Math.Min(iEnd, m_oDoc.Text.Length - 1)
        Dim bReplaced As Boolean = False
        If sFind = "" Then Return False
        Do While iPos <= iEnd - sFind.Length
            Dim iMatch As Integer = m_oDoc.Text.IndexOf(sFind, iPos, iEnd - iPos, If(MatchCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase))
            If iMatch < 0 Then Exit Do
            m_oDoc.Replace(iMatch, iMatch + sFind.Length, sNew, Enumerable.Repeat(m_oDoc.Flags(iMatch), sNew.Length), Nothing)
            iEnd += sNew.Length - sFind.Length
            iPos = iMatch + sNew.Length
            bReplaced = True
        Loop
        If TypeOf Parent Is Range AndAlso Parent.End > Parent.Start Then Parent.End = iEnd
        Return bReplaced
    End Function

    Private Function HasFont(ByVal iPos As Integer) As Boolean
        Dim iFlags As Integer = m_oDoc.Flags(iPos)
        Return (Font.Bold Is Nothing OrElse CBool(Font.Bold) = ((iFlags And Document.BOLD) <> 0)) AndAlso
            (Font.Italic Is Nothing OrElse CBool(Font.Italic) = ((iFlags And Document.ITALIC) <> 0)) AndAlso
            (Font.Underline Is Nothing OrElse CBool(Font.Underline) = ((iFlags And Document.UNDERLINE) <> 0))
    End Function

    ''' <summary>
    ''' Redefines the parent to the next run of the Font formatting: the first call searches the parent,
    ''' later ones go on after the run found last, up to the end of the first call's parent.
    ''' </summary>
    Private Function FindFormatted() As Boolean
        Dim iPos As Integer
        If Parent.Start = m_iLastStart AndAlso Parent.End = m_iLastEnd Then
            iPos = Parent.End
        Else
            iPos = Parent.Start
            m_iScopeEnd = Parent.End
        End If
        While iPos < m_iScopeEnd AndAlso Not HasFont(iPos)
            iPos += 1
        End While
        If iPos >= m_iScopeEnd Then Return False
        Dim iEnd As Integer = iPos
        While iEnd < m_iScopeEnd AndAlso HasFont(iEnd)
            iEnd += 1
        End While
        Parent.Start = iPos
        Parent.End = iEnd
        m_iLastStart = iPos
        m_iLastEnd = iEnd
        Return True
    End Function
End Class
