Imports System.IO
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
        Dim oXML = <Matter><CriticalDates><CriticalDate><JSName>settlement</JSName><Name>Settlement</Name><Value><%= sValue %></Value></CriticalDate></CriticalDates></Matter>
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

End Class
