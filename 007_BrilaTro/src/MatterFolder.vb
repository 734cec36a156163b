' Describes one node of a folder tree read from JSON; each node may hold nested child folders.
Imports Newtonsoft.Json

'Used in deserializing MatterFolderDisplayNames.json
Public Class MatterFolder
    <JsonProperty("folderName")>
    Public FolderName As String

    <JsonProperty("folderId")>
    Public FolderId As String

    <JsonProperty("folders")>
    Public Folders As IList(Of MatterFolder)
End Class
