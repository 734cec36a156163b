' Document list origins; their Descriptions show FileSystem as Local and Server as Online.
Imports System.ComponentModel

Public Enum ElvoBexDocListSource
    <Description("Local")> FileSystem = 0
    <Description("Online")> Server = 1
End Enum
