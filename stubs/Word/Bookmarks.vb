' Stand-in for Microsoft Word: bookmarks, form fields and paragraphs of a document.

Public Class Bookmarks
    Implements IEnumerable
    Private ReadOnly m_oDoc As Document
    Private ReadOnly m_aList As List(Of Bookmark)

    ''' <summary>
    ''' The bookmarks of aList in document order.
    ''' </summary>
    Friend Sub New(ByVal oDoc As Document, ByVal aList As IEnumerable(Of Bookmark))
        m_oDoc = oDoc
        ' The list is copied once, so bookmarks that are added or deleted later do not show in
        ' this object, unlike Word, whose Bookmarks collection stays current.
        m_aList = aList.OrderBy(Function(b) b.Start).ToList()
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return m_aList.Count
        End Get
    End Property

    ''' <summary>
    ''' A bookmark by 1-based index or by name; error 5941 when there is none.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As Bookmark
        Get
            Dim oBM As Bookmark
            If TypeOf Index Is String Then
                oBM = m_aList.Find(Function(b) String.Equals(b.Name, Index, StringComparison.OrdinalIgnoreCase))
            Else
                oBM = If(Index >= 1 AndAlso Index <= m_aList.Count, m_aList(Index - 1), Nothing)
            End If
            If oBM Is Nothing Then
                Err.Raise(5941, , "The requested member of the collection does not exist.")
            End If
            Return oBM
        End Get
    End Property

    ''' <summary>
    ''' Adds a bookmark over Range, or over the selection; one of the same name is replaced.
    ''' </summary>
    Public Function Add(ByVal Name As String, Optional ByVal Range As Range = Nothing) As Bookmark
        If Range Is Nothing Then
            Range = m_oDoc.ActiveWindow.Selection.Range
        End If
        ' The name is not checked here, unlike Word, which raises an error for a bookmark name
        ' that is not valid.
        m_oDoc.BookmarkList.RemoveAll(Function(b) String.Equals(b.Name, Name, StringComparison.OrdinalIgnoreCase))
        Dim oBM As New Bookmark(m_oDoc, Name, Range.Start, Range.End)
        m_oDoc.BookmarkList.Add(oBM)
        Return oBM
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_aList.GetEnumerator()
    End Function
End Class

Public Class Bookmark
    Friend Sub New(ByVal oDoc As Document, ByVal sName As String, ByVal iStart As Integer, ByVal iEnd As Integer)
        Parent = oDoc
        Name = sName
        Start = iStart
        [End] = iEnd
    End Sub

    Public ReadOnly Property Parent As Document
    Public ReadOnly Property Name As String
    Public Property Start As Integer
    Public Property [End] As Integer

    Public ReadOnly Property Range As Range
        Get
            Return New Range(Parent, Start, [End], Me)
        End Get
    End Property

    Public Sub [Select]()
        Parent.ActiveWindow.Selection.SetRange(Start, [End])
    End Sub

    Public Sub Delete()
        If Not Parent.BookmarkList.Remove(Me) Then
            Err.Raise(5825, , "Object has been deleted.")
        End If
    End Sub
End Class

''' <summary>
''' A text input (type 70) or drop-down (type 83) form field; a bookmark of its name lies over its result.
''' </summary>
Public Class FormField
    Friend Const TEXT_INPUT As Integer = 70, DROP_DOWN As Integer = 83
    Private ReadOnly m_oDoc As Document
    Friend ReadOnly Options As List(Of String)
    Friend DefaultIndex As Integer
    Friend ValueIndex As Integer

    Friend Sub New(ByVal oDoc As Document, ByVal sName As String, ByVal iType As Integer, ByVal aOptions As List(Of String), ByVal iDefault As Integer, ByVal iValue As Integer)
        m_oDoc = oDoc
        Name = sName
        Type = iType
        Options = aOptions
        DefaultIndex = iDefault
        ValueIndex = iValue
    End Sub

    Friend ReadOnly Property Name As String
    Public ReadOnly Property Type As Integer

    Friend ReadOnly Property Bookmark As Bookmark
        Get
            Return m_oDoc.BookmarkList.Find(Function(b) b.Name = Name)
        End Get
    End Property

    ''' <summary>
    ''' The field's text; setting a drop-down's picks the entry of that text.
    ''' </summary>
    Public Property Result As String
        Get
            Return Bookmark.Range.Text
        End Get
        Set(ByVal Value As String)
            If Type = DROP_DOWN Then
                Dim iIndex As Integer = Options.FindIndex(Function(s) String.Equals(s, Value, StringComparison.OrdinalIgnoreCase))
                If iIndex >= 0 Then DropDown.Value = iIndex + 1
            Else
                Bookmark.Range.Text = Value
            End If
        End Set
    End Property

    Public ReadOnly Property DropDown As DropDown
        Get
            Return New DropDown(Me)
        End Get
    End Property

    Friend Function Tag() As String
        If Type = TEXT_INPUT Then
            Return "<input name=""" & Name & """ value=""" & Document.Encode(Result) & """>"
        End If
        Return "<select name=""" & Name & """ default=""" & DefaultIndex & """ value=""" & ValueIndex & """>" &
            String.Concat(Options.Select(Function(s) "<option>" & Document.Encode(s) & "</option>")) & "</select>"
    End Function
End Class

Public Class DropDown
    Private ReadOnly m_oField As FormField

    Friend Sub New(ByVal oField As FormField)
        m_oField = oField
    End Sub

    Public ReadOnly Property ListEntries As ListEntries
        Get
            Return New ListEntries(m_oField.Options)
        End Get
    End Property

    Public ReadOnly Property [Default] As Integer
        Get
            Return m_oField.DefaultIndex
        End Get
    End Property

    ''' <summary>
    ''' The 1-based index of the chosen entry; setting it puts that entry's text in the result.
    ''' </summary>
    Public Property Value As Integer
        Get
            Return m_oField.ValueIndex
        End Get
        Set(ByVal Value As Integer)
            m_oField.ValueIndex = Value
            m_oField.Bookmark.Range.Text = m_oField.Options(Value - 1)
        End Set
    End Property
End Class

Public Class ListEntries
    Private ReadOnly m_aOptions As List(Of String)

    Friend Sub New(ByVal aOptions As List(Of String))
        m_aOptions = aOptions
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return m_aOptions.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As ListEntry
        Get
            Return New ListEntry(m_aOptions(Index - 1))
        End Get
    End Property
End Class

Public Class ListEntry
    Friend Sub New(ByVal sName As String)
        Name = sName
    End Sub

    Public ReadOnly Property Name As String
End Class

''' <summary>
''' A form field as a member of Document.Fields: its result is the range of its bookmark.
''' </summary>
Public Class Field
    Private ReadOnly m_oField As FormField

    Friend Sub New(ByVal oField As FormField)
        m_oField = oField
    End Sub

    Public ReadOnly Property Type As Integer
        Get
            Return m_oField.Type
        End Get
    End Property

    Public ReadOnly Property Result As Range
        Get
            Return m_oField.Bookmark.Range
        End Get
    End Property
End Class

Public Class Paragraph
    Friend Sub New(ByVal oRange As Range)
        Range = oRange
    End Sub

    Public ReadOnly Property Range As Range
End Class
