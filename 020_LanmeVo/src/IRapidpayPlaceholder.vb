Imports Microsoft.Office.Interop.Word

''' <summary>
''' Interface implemented by components that enable rapid pay placeholder support, typically these would be MAS product components.
''' </summary>
''' <remarks></remarks>
Public Interface IRapidpayPlaceholder

    ''' <summary>
    ''' Optionally Insert Rapidpay reference placeholder if it has some value at the range location.
    ''' </summary>
    ''' <param name="document"></param>
    ''' <param name="range">Location to insert the placeholder at.</param>
    ''' <remarks></remarks>
    Sub InsertReferencePlaceholder(ByVal document As Document, ByVal range As Range)

End Interface
