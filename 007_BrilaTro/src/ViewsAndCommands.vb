' Defines the field-insertion modes, with Normal as the default 0, and a function view whose
' ValidateCode returns a ValidateCodeResponse and which raises ParametersChanged with a
' BindingList of parameters.
Imports Microsoft.office.interop
Imports ObjectListView
Imports System.ComponentModel
Imports Newtonsoft.Json.Linq
Imports ElriZa.Content.Models
Imports ElriZa.Content.Contracts.v2_0

Public Enum InsertFieldMode
    Normal
    Signature
    ApiTables
    MatterTables
    Mapping
    BooleanOnlyMapping
End Enum
Public Interface FunctionView
    Function ValidateCode(code As String) As ValidateCodeResponse
    Event ParametersChanged(Parameters As BindingList(Of LeapFunctionParameter))
End Interface
