' Caches the current staff member's GUID and fills it on first read by fetching the staff list
' from a resolved service and matching the logged-in user's ID. The getter blocks until the async
' lookup finishes, and a failed lookup leaves the field empty so the next read tries again.
Namespace My.Staff
    Public Module Staff
        Dim m_oStaffGUID As Guid

        Public Property StaffGUID() As Guid
            Get
                If m_oStaffGUID = Guid.Empty Then
                    ' Running the lookup on the thread pool keeps its await from resuming on the
                    ' caller's context, so the Wait here doesn't deadlock.
                    Task.Run(Function() PopulateStaffInfo()).Wait()
                End If

                Return m_oStaffGUID
            End Get
            Set(value As Guid)
                m_oStaffGUID = value
            End Set
        End Property
        Private Async Function PopulateStaffInfo() As Task(Of LEAPFunctionResult)
            Dim eParseError As LEAPFunctionResult = LEAPFunctionResult.Failure

            Dim oStaffInfoList As List(Of ElriZa.Services.Contracts.Models.StaffInfoListDTO) = Nothing
            Dim oStaff As ElriZa.Services.Contracts.Models.StaffInfoListDTO = Nothing

            Try

                oStaffInfoList = Await ElriZa.Services.DI.ServiceLocator.Resolve(Of ElriZa.Services.Contracts.ISqliteStaffInfoListService).GetStaffInfoList()
                If IsNothing(oStaffInfoList) OrElse oStaffInfoList.Count = 0 Then Return eParseError


                'Find the current logged in staff member
                oStaff = (From s As ElriZa.Services.Contracts.Models.StaffInfoListDTO
                         In oStaffInfoList
                          Where s.UserId = UserInformation.UserInformation.UserGUID.ToString
                  ).FirstOrDefault()

                If IsNothing(oStaffInfoList) Then Return eParseError

                ' A missing match or a blank StaffId returns Failure without setting the GUID.
                If String.IsNullOrEmpty(oStaff?.StaffId) Then Return eParseError
                ' A StaffId that isn't GUID text throws here; with no Catch, it reaches the
                ' getter's Wait as an AggregateException.
                StaffGUID = New Guid(oStaff.StaffId)

                eParseError = LEAPFunctionResult.Success

            Finally
                'Release memory.
                oStaffInfoList = Nothing
            End Try

            Return eParseError

        End Function
    End Module

End Namespace
