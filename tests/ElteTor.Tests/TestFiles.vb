Imports System.IO
Imports System.Reflection
Imports Xunit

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

    ''' <summary>
    ''' A module with job.doc loaded in sDir from a template of the given lines and a small data file.
    ''' </summary>
    Public Function LoadedModule(ByVal sDir As String, ByVal ParamArray asTemplate() As String) As WordTypingModule
        Dim tm As WordTypingModule = InitializedModule()
        Dim sData As String = WriteFile(sDir, "job.txt", "[CMP DESC]", "Patient First Name=Ann", "Patient Last Name=Lee", "JobNum=42")
        Assert.Equal(0, tm.DocumentLoad(Path.Combine(sDir, "job.doc"), sData, WriteFile(sDir, "job.dot", asTemplate)))
        Return tm
    End Function

    ''' <summary>
    ''' The loaded document's text as DocumentSave leaves it in sDir's job.doc.
    ''' </summary>
    Public Function SavedText(ByVal tm As WordTypingModule, ByVal sDir As String) As String
        Assert.Equal(0, tm.DocumentSave())
        Return File.ReadAllText(Path.Combine(sDir, "job.doc"))
    End Function
End Module
