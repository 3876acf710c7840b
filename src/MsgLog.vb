Imports System.IO

''' <summary>
''' Writes the typing module's messages to a log file, one line each.
''' </summary>
Class MsgLog
    Private m_sFileName As String = ""
    Private m_oWriter As StreamWriter = Nothing

    ''' <summary>
    ''' Setting a name closes the current file and opens that one for appending. "" only closes.
    ''' </summary>
    Public Property FileName() As String
        Get
            FileName = m_sFileName
        End Get
        Set(ByVal Value As String)
            If m_oWriter IsNot Nothing Then
                m_oWriter.Close()
                m_oWriter = Nothing
            End If
            m_sFileName = Value
            If Len(Value) > 0 Then
                m_oWriter = New StreamWriter(Value, True)
            End If
        End Set
    End Property

    Public Property FlushOnWrite() As Boolean

    Public Property DateTimeInMessage() As Boolean

    Public Sub Log(ByVal sMsg As String)
        If m_oWriter Is Nothing Then
            Exit Sub
        End If
        If DateTimeInMessage Then
            sMsg = DateFormatStandard(Now) & " " & sMsg
        End If
        m_oWriter.WriteLine(sMsg)
        If FlushOnWrite Then
            m_oWriter.Flush()
        End If
    End Sub
End Class
