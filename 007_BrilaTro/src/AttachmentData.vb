Imports ElriZa.Robin.OutlookShare
''' <summary>
''' Class used to store data of a shared attachment
''' </summary>
Public Class AttachmentData
	Public Property FirmGUID As Guid
	Public Property MatterGUID As Guid
	''' <summary>
	''' Guid.Empty marks an attachment with no matter. Any other MatterGUID makes it matter-based.
	''' </summary>
	Public ReadOnly Property IsMatterBased As Boolean
		Get 
			Return Not (MatterGUID.Equals(Guid.Empty))
		End Get
	End Property 
	Public Property Source As LEAPSource
	Public Property AttachmentDocumentOutput As AttachDocumentOutput
End Class
