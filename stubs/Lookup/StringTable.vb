' Stand-in for Lookup.StringTable, the hidden-string table of the original build, which is not in
' this repository. It decodes nothing: it holds no table and no text, and returns String.Empty for
' every number.
Public Module StringTable
    Public Function Decode(number As Integer) As String
        Return String.Empty
    End Function
End Module
