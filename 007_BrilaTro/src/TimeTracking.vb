Imports Microsoft.Office.Interop.Outlook
Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.DI

Public Module TimeTracking

#Region "Public Properties"

    Private _ManualActivateOnComputerUnlock As Boolean

    Private m_isComputerLocked As Boolean?

    Public Property ManualActivateOnComputerUnlock() As Boolean
        Get
            Return _ManualActivateOnComputerUnlock
        End Get
        Set(ByVal value As Boolean)
            _ManualActivateOnComputerUnlock = value
        End Set
    End Property

    ''' <summary>
    ''' The lock state is queried once and then cached. Later reads return the cached value until
    ''' the setter changes it.
    ''' </summary>
    Public Property IsComputerLocked() As Boolean
        Get
            If Not m_isComputerLocked.HasValue Then
                m_isComputerLocked = SessionStateInfoService.IsComputerLocked()
            End If
            ' If the query still gives no value, False is returned and the next read queries
            ' again.
            Return If(Not m_isComputerLocked.HasValue, False, m_isComputerLocked.Value)
        End Get
        Set
            ' A value set here replaces the cached state, so the lock state is not queried again.
            m_isComputerLocked = Value
        End Set
    End Property

    Public Property ActiveInspector As Inspector

    Public Property ActivePelvaVik As PelvaVik

#End Region

    ''' <summary>Get LEAP matter time recorded flag, if true timing will be activate automatically (if enabled), if false timing will not be activate automatically (if enabled) </summary>
    ''' <param name="matterGUID">Leap Matter GUID</param>
    Public Function GetTimeRecordedMatterFlag(ByVal matterGUID As Guid) As Boolean
        Dim matterFlag As Boolean = False
        ' When the application is not running, the matter service is never resolved and the flag
        ' stays False.
        If My.AutomationSettings.ApplicationRunning Then
            Dim matterService = ServiceLocator.Resolve(Of IMatterService)
            matterFlag = matterService.GetTimeRecordedMatterValue(matterGUID)
        End If
        Return matterFlag
    End Function

    ''' <summary>Return Billable Default for a new appointment with details from LEAP (stored in Automation Table):
    ''' - Time Tracking Active
    ''' - Billable Default </summary>
    Public Function GetAppointmentBillableDefault(ByVal oXML As XElement) As Boolean
        Dim billableDefault As Boolean
        ' With auto time disabled the result is always False, whatever the XML holds.
        If [Public].PublicInformation.AutoTimeEnabled Then
            'Check we have an answer from LEAP for billableDefault (it may return nothing if time tracking is disabled for a user)
            If oXML.<Billable>.Value IsNot Nothing Then
                billableDefault = oXML.<Billable>.Value.ToBoolean()
            Else
                billableDefault = True
            End If
        Else
            billableDefault = False
        End If
        Return billableDefault
    End Function


End Module
