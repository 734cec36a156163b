''' <summary>
''' Two regions: uk is 0 and the default, us is 1.
''' </summary>
Public Enum Region
    uk = 0
    us = 1
End Enum
