''' <summary>
''' Office bitness: Unknown 0, x86 1, x64 2, all implicit.
''' </summary>
Public Enum MicrosoftOfficeArchitectures
    Unknown
    x86
    x64
End Enum
