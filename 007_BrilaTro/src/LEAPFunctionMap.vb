''' <summary>
''' Callback signatures for validating a name with its id, and a new test value against the old one.
''' </summary>
Public Delegate Sub ValidateName(name As String, id As String)
Public Delegate Sub ValidateTestValue(newTestValue As String, oldTestValue As String)
