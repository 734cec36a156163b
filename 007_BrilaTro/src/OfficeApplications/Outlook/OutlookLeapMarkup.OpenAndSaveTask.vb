Imports BrilaTro.SharedTools
Imports ElriZa
Imports ElriZa.Services
Imports ElriZa.Services.Client
Imports ElriZa.Services.Contracts.Models
Imports ElriZa.Services.SuperDiary
Imports ValbeLio.Api
Imports Newtonsoft.Json
Imports ElriZa.Services.Contracts
Imports ElriZa.LeapEventsService
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Office.Interop.Outlook
Imports org.leap.model

Namespace OfficeApplications.Outlook
Partial Module OutlookLeapMarkup

#Region "Incoming Email"

    Public Function OpenAndSaveTaskXML(xml As XElement) As XElement
        ' Body, ReminderDateTime, Assignees and Attachments are always sent empty. Without
        ' LinkedOwner, the four owner fields are sent empty.
        OpenAndSaveTaskXML = <LEAP_Data><Action>Open_And_Create_Task</Action>
                                 <MatterId><%= xml.<MatterId>.Value %></MatterId>
                                 <TaskId><%= xml.<TaskId>.Value %></TaskId><Todo_GUID><%= xml.<TaskId>.Value %></Todo_GUID>
                                 <FirmId><%= My.AutomationSettings.FirmGUID.ToString() %></FirmId>
                                 <Task>
                                     <TaskId><%= xml.<TaskId>.Value %></TaskId>
                                     <Subject><%= xml.<Subject>.Value %></Subject>
                                     <Body/>
                                     <Completed_Date><%= xml.<Completed_Date>.Value %></Completed_Date>
                                     <Start_Date><%= xml.<Start_Date>.Value %></Start_Date>
                                     <Due_Date><%= xml.<Due_Date>.Value %></Due_Date>
                                     <Status><%= xml.<Status>.Value %></Status>
                                     <MatterNo><%= xml.<MatterNo>.Value %></MatterNo>
                                     <Importance><%= xml.<Importance>.Value %></Importance>
                                     <ReminderDateTime/>
                                     <Assignees/>
                                     <Attachments/>
                                     <Owner>
                                         <Address><%= xml.<LinkedOwner>?.<Address>.Value %></Address>
                                         <Name><%= xml.<LinkedOwner>?.<Name>.Value %></Name>
                                         <StaffId><%= xml.<LinkedOwner>?.<StaffId>.Value %></StaffId>
                                         <UserId><%= xml.<LinkedOwner>?.<UserId>.Value %></UserId>
                                         <Todo_Guid><%= xml.<TaskId>.Value %></Todo_Guid>
                                     </Owner>
                                 </Task>
                             </LEAP_Data>
        ' Returns a deep copy of the built element.
        Return New XElement(OpenAndSaveTaskXML)
    End Function

#End Region

    ''' <summary>
    ''' Pairs one recipient's display name with its email address as a small value type, so copies
    ''' are independent.
    ''' </summary>
    Private Structure EmailRecpient
        ''' <summary>
        ''' Name as shown to the user, kept apart from the address.
        ''' </summary>
        Friend DisplayName As String
        ''' <summary>
        ''' Address string, held as given with no format check.
        ''' </summary>
        Friend EmailAddress As String
    End Structure

End Module
End Namespace
