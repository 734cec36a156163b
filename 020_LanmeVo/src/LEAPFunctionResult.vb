''' <summary>
''' Outcome code for helpers such as SaveXML: Failure is -1, Success is 0.
''' </summary>
Public Enum LEAPFunctionResult
    Failure = -1
    Success = 0
End Enum
