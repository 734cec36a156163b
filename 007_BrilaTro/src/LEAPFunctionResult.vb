''' <summary>
''' Success is 0, so an unset result reads as success.
''' </summary>
Public Enum LEAPFunctionResult
    IntendedForClosedDocument = -3 ' -3 found in circumstances where it made sense to retun an error.
    Cancel = -2
    Failure = -1
    Success = 0
    Busy = 1
    MoreInformationRequired = 2
    ExitWhenDone = 3
    TryAgain = 4
    WordIsBusy = 5
    ExcelIsBusy = 6
    PartialSuccess = 7
End Enum
