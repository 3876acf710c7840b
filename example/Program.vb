Imports ElteTor

''' <summary>
''' The host's part: create the typing module, pass it the licence descriptor and load one job's document.
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length < 6 Then
            Console.WriteLine("usage: Example.exe <descriptor> <document> <data file> <template> <config file> <log file>")
            Return 2
        End If
        Dim tm As New WordTypingModule()
        tm.LogFileName = args(5)
        tm.ConfigFileName = args(4)
        Try
            tm.GetSec(args(0))
        Catch ex As Exception
            Console.WriteLine("GetSec failed: " & ex.Message)
        End Try
        Dim iResult As Integer = tm.DocumentLoad(args(1), args(2), args(3))
        Console.WriteLine("DocumentLoad returned " & iResult & If(iResult = 0, "", ": " & tm.LastErrorText))
        tm.Terminate()
        Return iResult
    End Function
End Module
