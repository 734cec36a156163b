''' <summary>
''' Server locations numbered implicitly, with Unknown as 0 and the default.
''' </summary>
Public Enum ServerLocation
    Unknown
    AU
    UK
    US
    CA
End Enum
