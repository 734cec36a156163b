' Date interval units numbered 0 to 4; only BusinessDays has a Description.
Imports System.ComponentModel

Public Enum LEAPDateIntervals
    Days = 0
    <Description("Business Days")> BusinessDays = 1
    Weeks = 2
    Months = 3
    Years = 4
End Enum
