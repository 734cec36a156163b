''' <summary>
''' View model that is represents the rows that will be shown on the assign to matter form
''' </summary>
Public Class AssignToMatterRowData 
	''' <summary>
	''' Each property only stores and returns its backing field. Nothing is validated or trimmed, so
	''' Nothing and empty strings are kept and shown exactly as given.
	''' </summary>
	Private newMatterNum As String
	Private newClient As String
	Private newDescription As String
	Private newOther As String
	Private newStaff As String
	Private newStatus As String
	Private newState As String
	Private newTag As String
	
	''' <summary>
	''' MatterNumber of a matter  
	''' </summary>
	Public Property MatterNum As String
		Get
			Return newMatterNum
		End Get
		Set(value As String)
			newMatterNum = value
		End Set
	End Property
	''' <summary>
	''' Client for a specific matter
	''' </summary>
	Public Property Client As String
		Get
			Return newClient
		End Get
		Set(value As String)
			newClient = value
		End Set
	End Property
	''' <summary>
	''' Description of a matter 
	''' </summary>
	Public Property Description As String
		Get
			Return newDescription
		End Get
		Set(value As String)
			newDescription = value
		End Set
	End Property
	''' <summary>
	''' Staff for a specific matter
	''' </summary>
	Public Property Staff As String
		Get
			Return newStaff
		End Get
		Set(value As String)
			newStaff = value
		End Set
	End Property
	''' <summary>
	''' representation of other people for a specific matter
	''' </summary>
	Public Property Other As String
		Get
			Return newOther
		End Get
		Set(value As String)
			newOther = value
		End Set
	End Property
	''' <summary>
	''' Status of specific matter
	''' </summary>
	Public Property Status As String
		Get
			Return newStatus
		End Get
		Set(value As String)
			newStatus = value
		End Set
	End Property
	''' <summary>
	''' State of specific matter
	''' </summary>
	Public Property State As String
		Get
			Return newState
		End Get
		Set(value As String)
			newState = value
		End Set
	End Property
	''' <summary>
	''' Tag of a matter
	''' </summary>
	Public Property Tag As String
		Get
			Return newTag
		End Get
		Set(value As String)
			newTag = value
		End Set
	End Property
End Class
