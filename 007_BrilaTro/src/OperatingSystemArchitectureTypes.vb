''' <summary>
''' OS bitness with the same numbers as MicrosoftOfficeArchitectures: Unknown 0, x86 1, x64 2.
''' </summary>
Friend Enum OperatingSystemArchitectureTypes
    Unknown = 0
    x86 = 1
    x64 = 2
End Enum
