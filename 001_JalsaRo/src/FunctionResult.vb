''' <summary>
''' A common return result for various functions
''' </summary>
''' <remarks>
''' Notes to Developers: During development, if adding a new value to this Enum, please add the next value only.
''' This is to ensure backwards compatibility.
''' 
''' For example, if the existing enum contains Success, Failure and the new value is Timeout,
''' add this as: Success, Failure, Timeout
''' instead of: Success, Timeout, Failure
''' </remarks>
Friend Enum FunctionResult
    Success
    Failure
    Timeout = 3
End Enum
