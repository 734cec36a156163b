Namespace Branding
''' <summary>
''' Factory class responsible for creating <see cref="IBrand"/> 
''' </summary>
Public Class BrandFactory

	''' <summary>
	''' Creates a brand, defaults to the main brand
	''' </summary>
	''' <param name="brandName">The brand that should be created</param>
	Public Function CreateBrand(ByVal brandName As String) As IBrand
		' Matching ignores case through ToLower. A Nothing brandName throws NullReferenceException
		' before any case is tried.
		Select Case brandName.ToLower()
			Case "garsaria"
				Return New GarsaRiaOnlineBrand()
			Case "leap"
				Return New LEAPBrand()
			Case "valdalor"
				Return New ValdalorBrand()
			Case "leap conveyancer"
				Return New LEAPConveyancerBrand()
			' Any other name, including an empty string, gets the main brand.
			Case Else
				Return New LEAPBrand()
		End Select 
	End Function
End Class 
End Namespace
