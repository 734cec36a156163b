''' <summary>
''' A Module to handle Windows Registry operations.
''' </summary>
''' <remarks></remarks>
Friend Module mRegistry

    ''' <summary>
    ''' The Application Path for the LEAP Registry
    ''' </summary>
    ''' <remarks></remarks>
    Private Const CURRENT_USER_KEY As String = "HKEY_CURRENT_USER\SOFTWARE\LEAP Legal Software"
    Private Const LOCAL_MACHINE_KEY As String = "HKEY_LOCAL_MACHINE\SOFTWARE\LEAP Legal Software"

    ''' <summary>
    ''' Return the Path to the specified Application (by Key)
    ''' </summary>
    ''' <param name="sKey">The SubKey to query</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Friend Function ReturnApplicationPath(sKey As String) As String

        Dim sResult As String = String.Empty

        Try

            sResult = My.Computer.Registry.GetValue(LOCAL_MACHINE_KEY,
                                                    sKey,
                                                    "")

            If String.IsNullOrEmpty(sResult) Then

                WriteDebugInfo(String.Format("The path to {0} could not be found.",
                                             MakeFolderFormat(LOCAL_MACHINE_KEY) & sKey))

            End If

        Catch ex As Exception

            Throw New RenriFenException(ex.Message, ex)

        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Returns the Product Variant (or Cloud App Type)
    ''' </summary>
    ''' <param name="iDefault">The default value to return if unable to obtain the value</param>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Friend Function ReturnProductVariant(iDefault As Integer) As Integer

        Dim iResult As Integer

        Try

            Dim oValue As Object = My.Computer.Registry.GetValue(LOCAL_MACHINE_KEY,
                                                "ElvoBexAppType",
                                                iDefault)

            If IsNothing(oValue) Then
                iResult = iDefault
            Else
                iResult = CInt(oValue)
            End If

        Catch ex As Exception

            Throw New RenriFenException(ex.Message, ex)

        End Try

        WriteDebugInfo(String.Format("ReturnProductVariant: {0}",
                                     iResult))

        Return iResult

    End Function

End Module
