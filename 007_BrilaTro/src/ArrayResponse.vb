''' <summary>
''' Represents the structure of responses that contain only an array
''' </summary>
Public Class ArrayResponse
	''' <summary>
	''' Kept as a raw JArray, so callers convert the items themselves.
	''' </summary>
	Public Property data As Newtonsoft.Json.Linq.JArray
End Class
