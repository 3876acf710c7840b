' Stand-in for Microsoft Word: the application object that CreateObject("Word.Application") makes,
' its Documents collection, windows and the settings the project only sets.
Imports System.Runtime.InteropServices

''' <summary>
''' Quit here only closes the open documents, and the object stays usable afterwards, unlike Word,
''' where Quit also ends the application.
''' </summary>
<ProgId("Word.Application")>
Public Class Application
    Friend Shared ClipboardText As String = ""
    Friend Shared ClipboardFlags As New List(Of Integer)
    Private m_oActive As Document = Nothing

    Public Sub New()
        Documents = New Documents(Me)
    End Sub

    Public Property Visible As Boolean
    Public ReadOnly Property Documents As Documents
    Public ReadOnly Property WordBasic As New WordBasic

    Public Property ActiveDocument As Document
        Get
            If m_oActive Is Nothing OrElse Not Documents.List.Contains(m_oActive) Then
                ' With no document open this gives Nothing, unlike Word, where reading
                ' ActiveDocument then raises an error.
                m_oActive = If(Documents.List.Count = 0, Nothing, Documents.List(Documents.List.Count - 1))
            End If
            Return m_oActive
        End Get
        Friend Set(ByVal Value As Document)
            m_oActive = Value
        End Set
    End Property

    Public ReadOnly Property Selection As Selection
        Get
            Return ActiveDocument.ActiveWindow.Selection
        End Get
    End Property

    Public Sub Quit(Optional ByVal SaveChanges As Boolean = False)
        For Each oDoc As Document In Documents.List.ToArray()
            oDoc.Close(SaveChanges)
        Next
    End Sub

    Public Function Dialogs(ByVal Index As Integer) As Dialog
        ' Index is ignored and every call gives the same kind of dialog, unlike Word, where the
        ' index picks the built-in dialog.
        Return New Dialog
    End Function

    Public Function InchesToPoints(ByVal Inches As Single) As Single
        Return Inches * 72
    End Function
End Class

Public Class Documents
    Implements IEnumerable
    Friend ReadOnly List As New List(Of Document)
    Private ReadOnly m_oApp As Application
    Private m_iNextNumber As Integer = 1

    Friend Sub New(ByVal oApp As Application)
        m_oApp = oApp
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    ''' <summary>
    ''' An open document by full name or file name; error 4160 when none is open under it.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Name As String) As Document
        Get
            For Each oDoc As Document In List
                If oDoc.FullName = Name OrElse oDoc.Name = Name OrElse oDoc.FullName.EndsWith("/" & Name) OrElse oDoc.FullName.EndsWith("\" & Name) Then
                    Return oDoc
                End If
            Next
            Err.Raise(4160, , "Bad file name.")
            Return Nothing
        End Get
    End Property

    Public Function Open(ByVal FileName As String, Optional ByVal OpenAndRepair As Boolean = False) As Document
        If Not IO.File.Exists(FileName) Then
            Err.Raise(5174, , "This file could not be found. (" & FileName & ")")
        End If
        Return Opened(New Document(m_oApp, FileName, FileName))
    End Function

    ''' <summary>
    ''' A new document: empty, or a copy of the template file with no name of its own.
    ''' </summary>
    Public Function Add(Optional ByVal Template As String = "") As Document
        Dim sName As String = "Document" & m_iNextNumber
        m_iNextNumber += 1
        If Len(Template) > 0 AndAlso Not IO.File.Exists(Template) Then
            Err.Raise(5151, , "Word was unable to read this document. (" & Template & ")")
        End If
        Return Opened(New Document(m_oApp, sName, Template))
    End Function

    Private Function Opened(ByVal oDoc As Document) As Document
        List.Add(oDoc)
        m_oApp.ActiveDocument = oDoc
        Return oDoc
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return List.ToArray().GetEnumerator()
    End Function
End Class

Public Class Window
    Public Sub New(ByVal oDoc As Document)
        Selection = New Selection(oDoc)
    End Sub

    Public ReadOnly Property Selection As Selection
    Public Property DisplayVerticalScrollBar As Boolean
    Public Property DisplayHorizontalScrollBar As Boolean
End Class

''' <summary>
''' A built-in dialog; the spelling and grammar check always passes.
''' </summary>
Public Class Dialog
    Public Function Show() As Integer
        Return -1
    End Function
End Class

''' <summary>
''' The stand-in runs no macros, so there are none to disable.
''' </summary>
Public Class WordBasic
    Public Sub DisableAutoMacros(ByVal Disable As Integer)
    End Sub
End Class

Public Class Font
    Public Property Size As Single
    Public Property Name As String
End Class

Public Class TabStops
    ''' <summary>
    ''' Nothing is cleared in this stub because it keeps no tab stops, unlike Word, which removes
    ''' the custom tab stops of the paragraphs.
    ''' </summary>
    Public Sub ClearAll()
    End Sub
End Class

Public Class ParagraphFormat
    Public ReadOnly Property TabStops As New TabStops
    Public Property LeftIndent As Single
    Public Property RightIndent As Single
    Public Property SpaceBefore As Single
    Public Property SpaceBeforeAuto As Boolean
    Public Property SpaceAfter As Single
    Public Property SpaceAfterAuto As Boolean
    Public Property LineSpacingRule As Integer
    Public Property Alignment As Integer
    Public Property WidowControl As Boolean
    Public Property KeepWithNext As Boolean
    Public Property KeepTogether As Boolean
    Public Property PageBreakBefore As Boolean
    Public Property NoLineNumber As Boolean
    Public Property Hyphenation As Boolean
    Public Property FirstLineIndent As Single
    Public Property OutlineLevel As Integer
    Public Property CharacterUnitLeftIndent As Single
    Public Property CharacterUnitRightIndent As Single
    Public Property CharacterUnitFirstLineIndent As Single
    Public Property LineUnitBefore As Single
    Public Property LineUnitAfter As Single
End Class
