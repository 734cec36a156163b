' Loads a matter's XML file, picks the critical-date record whose JSName matches, and computes a
' date offset from that record's Value by days, weeks, months, years or weekend-skipping business
' days. The constructor must run first because it sets MatterXML and CriticalDateXML, which
' CriticalDate reads. CalculateDate stores the offset and interval it used, and
' ReturnCalculationAsXML reports them with the record. Errors are logged and shown rather than
' thrown, so a failed calculation returns the default Date.
Imports System.Xml.Linq
Imports ElriZa.Services


Friend Class CriticalDateCalculator
    Implements IDisposable

    Private ReadOnly _logger as ElriZa.Services.Logging.ILogger
    ''' <summary>
    ''' Holds the latest result. It is reset at the start of each calculation, so a failure partway
    ''' through returns the default Date.
    ''' </summary>
    Private m_oResultDate As Date
    Public ReadOnly Property CriticalDate As Date
        Get
            Dim oResult As Date = Nothing
            ' The VB Value extension on an element sequence gives Nothing when there is no Value
            ' child. That case and an empty Value both yield the default Date instead of a parse.
            If String.IsNullOrEmpty(_CriticalDateXML.Elements("Value").Value) = False Then
                oResult = CType(_CriticalDateXML.Elements("Value").Value, Date)
            End If
            Return oResult
        End Get
    End Property
	Public Property CriticalDateXML As XElement
    Private Property Interval As LEAPDateIntervals
    Private Property MatterXML As XElement
    Private Property OffSet As Integer

    Private disposedValue As Boolean

	Public ReadOnly Property ResultDate As Date
		Get
			Return m_oResultDate
		End Get
	End Property

	Public Sub New(oMatterGlobalID As Guid, jsName as String)
		_logger = ElriZa.Services.Logging.LoggerFactory.Create(Of CriticalDateCalculator)()
		Dim oMatterXMLFile As IO.FileInfo = My.FilePaths.FilePaths.MatterXML(oMatterGlobalID)
		MatterXML = XElement.Load(oMatterXMLFile.FullName)
		' CriticalDateXML stays Nothing when no record has a matching JSName.
		CriticalDateXML = (From oRecord As XElement In MatterXML.Elements("CriticalDates").Elements()
						   Where oRecord.Elements("JSName").Value = jsName).FirstOrDefault()
	End Sub


	''' <summary>
	''' Works in plain calendar days. It only calculates when the record has a Value; otherwise it
	''' returns the default Date.
	''' </summary>
	Public Function CalculateDate(iOffset As Integer) As Date
		Dim oDefaultDate As Date = Nothing
        Try
            If String.IsNullOrEmpty(_CriticalDateXML.Elements("Value").Value) = False Then
                oDefaultDate = CalculateDate(iOffset, LEAPDateIntervals.Days)
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return oDefaultDate
    End Function

	Public Function CalculateDate(iOffset As Integer, oLEAPInterval As LEAPDateIntervals) As Date
		Dim oDateInterval As DateInterval = Microsoft.VisualBasic.DateInterval.Day
        Try
            m_oResultDate = Nothing

            Select Case oLEAPInterval
                Case LEAPDateIntervals.Days
                    oDateInterval = Microsoft.VisualBasic.DateInterval.Day
                Case LEAPDateIntervals.BusinessDays
                    ' Business days begin as plain day addition and are extended past weekends
                    ' below.
                    oDateInterval = Microsoft.VisualBasic.DateInterval.Day
                Case LEAPDateIntervals.Weeks
                    oDateInterval = Microsoft.VisualBasic.DateInterval.WeekOfYear
                Case LEAPDateIntervals.Months
                    oDateInterval = Microsoft.VisualBasic.DateInterval.Month
                Case LEAPDateIntervals.Years
                    oDateInterval = Microsoft.VisualBasic.DateInterval.Year
            End Select

            OffSet = iOffset
            Interval = oLEAPInterval
            m_oResultDate = DateAdd(oDateInterval, iOffset, CriticalDate)
            If oLEAPInterval = LEAPDateIntervals.BusinessDays Then
                ' The direction is -1 for zero or negative offsets, so a zero business-day offset
                ' returns the critical date unchanged.
                m_oResultDate = CalculateBusinessDays(CriticalDate, m_oResultDate, IIf(iOffset > 0, 1, -1))
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
		Return m_oResultDate
	End Function

	''' <summary>
	''' Walks one day at a time from the day after the base toward the due date. Each Saturday or
	''' Sunday it meets pushes the final date one more step, and because the loop bound moves with
	''' it, weekends reached by that extension are counted too. Example: base Friday, offset 1 gives
	''' Saturday; Saturday pushes to Sunday, Sunday pushes to Monday, and Monday ends it.
	''' </summary>
	Private Function CalculateBusinessDays(oBaseDate As Date, oDueDate As Date, iDirection As Integer) As Date
		Dim oSchedDate As Date = oBaseDate.AddDays(iDirection)
		Dim oFinalDate As Date = oDueDate
		Dim iWeekday As Integer

		Do While (iDirection = 1 AndAlso oSchedDate <= oFinalDate) OrElse (iDirection <> 1 AndAlso oFinalDate <= oSchedDate)
			' DatePart counts weekdays from Sunday by default, so Sunday is 1 and Saturday is 7,
			' matching the FirstDayOfWeek values compared here.
			iWeekday = DatePart(DateInterval.Weekday, oSchedDate)
			If iWeekday = FirstDayOfWeek.Sunday OrElse iWeekday = FirstDayOfWeek.Saturday Then
				oFinalDate = oFinalDate.AddDays(iDirection)
			End If
			oSchedDate = oSchedDate.AddDays(iDirection)
		Loop
		Return oFinalDate
	End Function

	Public Function ReturnCalculationAsXML() As XElement
		Dim oReturnMe As XElement = New XElement("LEAPCriticalDate")

        ' Interval and Offset come from the last CalculateDate call. Before any call they are the
        ' enum default and 0.
        oReturnMe.Add(New XElement("Interval", Tools.Toolbox.ReturnEnumDescription(Interval)))
		oReturnMe.Add(New XElement("Offset", OffSet))
		' The record already has a parent, so LINQ to XML adds a copy and MatterXML is left
		' unchanged.
		oReturnMe.Add(_CriticalDateXML)

		Return New XElement(oReturnMe)
	End Function

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		' No resources are held, so disposing only sets the flag.
		If Not Me.disposedValue Then
		End If

		Me.disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

End Class
