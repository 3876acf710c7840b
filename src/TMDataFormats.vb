''' <summary>
''' The bookmark formats of the configuration file: its [Formats] section holds name=format lines.
''' </summary>
Class TMDataFormats
    Private Const FORMATS_SECTION As String = "Formats"
    Private m_sConfigFile As String

    Public Sub New(ByVal sConfigFile As String)
        m_sConfigFile = sConfigFile
    End Sub

    ''' <summary>
    ''' Returns the format string stored for sName, or "" when the file holds none.
    ''' </summary>
    Public Function GetFormatByName(ByVal sName As String) As String
        GetFormatByName = Useful.GetVBPrivateProfileString(FORMATS_SECTION, sName, 256, m_sConfigFile)
    End Function
End Class
