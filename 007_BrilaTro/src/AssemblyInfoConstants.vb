''' <summary>
''' Holds the year as a String constant, which is inlined at compile time wherever it is referenced.
''' </summary>
Public Class AssemblyInfoConstants
    Public Const Year = "2026"
End Class
