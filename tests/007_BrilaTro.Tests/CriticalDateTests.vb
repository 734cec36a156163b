Imports System.IO
Imports Microsoft.Extensions.DependencyInjection
Imports Xunit

''' <summary>
''' Critical dates: a deadline is the matter's critical date moved by an offset in days, business
''' days (weekends skipped), weeks, months or years.
''' </summary>
Public Class CriticalDateTests

    Private Shared Function MatterWithCriticalDate(ByVal sValue As String) As Guid
        Dim oMatter As Guid = Guid.NewGuid()
        Dim oFolder As New DirectoryInfo(Path.Combine(Path.GetTempPath(), $"matters_{oMatter:N}"))
        oFolder.Create()
        Global.BrilaTro.My.DirectoryPaths.DirectoryPaths.Matters = oFolder
        Dim oXML = <Matter><CriticalDates><CriticalDate><CriticalDateId>cd-settlement</CriticalDateId><JSName>settlement</JSName><Name>Settlement</Name><Value><%= sValue %></Value></CriticalDate></CriticalDates></Matter>
        oXML.Save(Path.Combine(oFolder.FullName, $"{oMatter}.xml"))
        Return oMatter
    End Function

    <Fact>
    Public Sub BusinessDaysSkipWeekendsForwardAndBack()
        ' 2024-03-08 is a Friday.
        Using oCalc As New CriticalDateCalculator(MatterWithCriticalDate("2024-03-08"), "settlement")
            Assert.Equal(#3/12/2024#, oCalc.CalculateDate(2, LEAPDateIntervals.BusinessDays))
            Assert.Equal(#3/6/2024#, oCalc.CalculateDate(-2, LEAPDateIntervals.BusinessDays))
        End Using
    End Sub

    <Fact>
    Public Sub CalendarIntervalsAndTheCalculationRecord()
        Using oCalc As New CriticalDateCalculator(MatterWithCriticalDate("2024-01-31"), "settlement")
            Assert.Equal(#2/29/2024#, oCalc.CalculateDate(1, LEAPDateIntervals.Months))
            Assert.Equal(#2/14/2024#, oCalc.CalculateDate(2, LEAPDateIntervals.Weeks))
            Dim oRecord = oCalc.ReturnCalculationAsXML()
            Assert.Equal("2", oRecord.<Offset>.Value)
            Assert.Equal("settlement", oRecord.<CriticalDate>.<JSName>.Value)
        End Using
    End Sub

    <Fact>
    Public Sub ADateWithoutValueGivesNoDeadline()
        Using oCalc As New CriticalDateCalculator(MatterWithCriticalDate(""), "settlement")
            Assert.Equal(Nothing, oCalc.CalculateDate(5))
        End Using
    End Sub

    <Fact>
    Public Sub ALegacyTaskTakesItsDueDateFromTheCriticalDateOfItsXml()
        ElriZa.Services.DI.ServiceLocator.ServiceProvider = New ServiceCollection().BuildServiceProvider()
        OfficeApplications.Outlook.Outlook.OutlookApplication = New Microsoft.Office.Interop.Outlook.Application()
        Dim oMatter As Guid = MatterWithCriticalDate("2024-03-08")
        File.WriteAllText(Path.Combine(Global.BrilaTro.My.DirectoryPaths.DirectoryPaths.Matters.FullName, "MatterList.xml"), "<Matters/>")
        Dim oTask As New SuperDiaryAPITask(OfficeApplications.Outlook.Outlook.OutlookApplication.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem)) With {.MatterGUID = oMatter}
        oTask.PopulateFromLegacyXML(<LEAP_Data><CriticalDate><Id>CD-Settlement</Id><Offset>2</Offset><OffsetUnit>1</OffsetUnit></CriticalDate></LEAP_Data>)
        Assert.Equal(#3/12/2024#, oTask.TaskItem.DueDate)
    End Sub

End Class
