Imports System.IO
Imports System.Reflection

''' <summary>
''' Temporary folders and files for the tests, and a module that starts behind the licence check.
''' </summary>
Module TestFiles
    Public Function NewFolder() As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "eltetor-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Return sDir
    End Function

    Public Function WriteFile(ByVal sDir As String, ByVal sName As String, ByVal ParamArray asLines() As String) As String
        Dim sFile As String = Path.Combine(sDir, sName)
        File.WriteAllText(sFile, String.Join(vbCrLf, asLines) & vbCrLf)
        Return sFile
    End Function

    ''' <summary>
    ''' A module as GetSec leaves it for a valid descriptor: the test sets m_bInit itself.
    ''' </summary>
    Public Function InitializedModule() As WordTypingModule
        Dim tm As New WordTypingModule()
        GetType(WordTypingModule).GetField("m_bInit", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(tm, True)
        Return tm
    End Function
End Module
