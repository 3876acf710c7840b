''' <summary>
''' A doc note: the name of its VMTMBM_n bookmark and the text that bookmark holds.
''' </summary>
Class TMDocNote
    Public Property ID() As String
    Public Property Text() As String
End Class
