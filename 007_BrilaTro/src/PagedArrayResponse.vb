''' <summary>
''' Represents the structure of responses for paged array data from the server.
''' Used when the data property is a JArray.
''' </summary>
Public Class PagedArrayResponse
	Public Property page As Integer
	Public Property limit As Integer
	Public Property totalRows As Integer
	Public Property totalPages As Integer
	Public Property type As String
	''' <summary>
	''' The data is kept as a raw JArray so each caller converts items to its own type.
	''' </summary>
	Public Property data As Newtonsoft.Json.Linq.JArray
End Class
