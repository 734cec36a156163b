''' <summary>
''' One Excel workbook the add-in has seen opened or created in this session, kept in
''' Excel2013Miscellaneous.g_workbooks so that its AutoTime timers follow the workbook being activated and left.
''' </summary>
Public Class Excel2013Workbook

    Private WithEvents m_oWorkbook As Microsoft.Office.Interop.Excel.Workbook

    Public Sub New(workbook As Microsoft.Office.Interop.Excel.Workbook)
        m_oWorkbook = workbook
    End Sub

    Public ReadOnly Property WorkBook As Microsoft.Office.Interop.Excel.Workbook
        Get
            Return m_oWorkbook
        End Get
    End Property

    ''' <summary>A wrapper equals another wrapper of, or the Excel workbook itself it wraps.</summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is Excel2013Workbook Then obj = DirectCast(obj, Excel2013Workbook).m_oWorkbook
        Return obj IsNot Nothing AndAlso Object.ReferenceEquals(obj, m_oWorkbook)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return If(m_oWorkbook Is Nothing, 0, m_oWorkbook.GetHashCode())
    End Function

    ''' <summary>Excel activated this workbook: its time recording starts (or carries on).</summary>
    Public Sub TriggerFromWorkbookActivateEvent()
        BrilaTro.OfficeApplications.Excel.Excel.ExcelApplicationWindowActivate(m_oWorkbook)
    End Sub

    ''' <summary>The user left this workbook: its time recording stops.</summary>
    Private Sub m_oWorkbook_Deactivate() Handles m_oWorkbook.Deactivate
        BrilaTro.OfficeApplications.Excel.Excel.ExcelApplicationWindowDeactivate(m_oWorkbook)
    End Sub

End Class
