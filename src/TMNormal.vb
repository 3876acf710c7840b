''' <summary>
''' A normal: the name of its VMTMBMNM_ bookmark and the text that bookmark holds.
''' </summary>
Class TMNormal
    Public Property ID() As String
    Public Property LongText() As String
End Class
