''' <summary>
''' The LEAP contact tables whose entry a matter substitutes with the card it names in its
''' Substitution element (the same ids as the service layer's LeapContactsService).
''' </summary>
Public Enum Tables
    Client = 3
    OtherSideSolicitor = 4
    OtherSide = 7
    OtherSideInsurer = 193
    ''' <summary>Not substituted: ids no LEAP table uses here, so they match no table.</summary>
    OtherSideSolicitorsClientsClient = -1004
    OtherSideInsurersClientsClient = -1193
End Enum
