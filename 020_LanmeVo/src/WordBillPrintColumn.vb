' Represents one column of a bill print table, built from an XML column definition whose
' attributes set the display flags, order, title, data type, format and list title.
' ReturnItemValue is called once per data row: it finds the row's child element with the same name
' as the definition element, formats it by data type, and returns an Open XML table cell. Along
' the way it adds Numeric and Time values to running totals kept on the instance. TotalAmount and
' AverageAmount read those totals, so they reflect only the rows processed so far. ToXML writes
' the current settings back onto the same element the column was built from.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Linq
Imports ElriZa.Services.Logging
Imports System.Xml.Linq

Friend Class WordBillPrintColumn

#Region "Private Variables"

    Private ReadOnly _logger As ILogger = LoggerFactory.Create(Of WordBillPrintColumn)()

    ''' <summary>
    ''' Starts at -1, but the constructor overwrites it from ColOrder, and SetNewPosition can change
    ''' it later.
    ''' </summary>
    Private m_iColumnOrder As Integer = -1
    Private m_oColumnXML As XElement = Nothing
    Private m_oDataType As WordBillPrintColumnDataType = WordBillPrintColumnDataType.Unknown
    ''' <summary>
    ''' Running sums fed only by ReturnItemValue and never reset, so the totals cover every row this
    ''' instance has processed.
    ''' </summary>
    Private m_dNumericTotal As Double
    Private m_oTimeTotal As TimeSpan

    ''' <summary>
    ''' A value equal to EMPTY_DATE is shown as blank; EMPTY_TIME is a prefix stripped from time
    ''' values before parsing.
    ''' </summary>
    Private Const EMPTY_DATE As String = "0000-00-00"
    Private Const EMPTY_TIME As String = "0000-00-00T"


#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Description, Category and Browsable(False) control how a property grid lists, groups or
    ''' hides these members.
    ''' </summary>
    <System.ComponentModel.Description("True/False flag to determine if the column should have an average displayed in the last row of the table")>
    <System.ComponentModel.Category("Column Totals")>
    Public Property Average As Boolean = False

    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property AverageAmount() As String
        Get
            Dim sAverageAmount As String = String.Empty
            Select Case Me.DataType
                Case WordBillPrintColumnDataType.Numeric
                    ' Divides by RecordCounter minus one. For example, a numeric total of 100 with
                    ' RecordCounter 5 gives 25, formatted with Format; a time total of 7200
                    ' seconds with the same counter gives 1800 seconds, shown as "00:30:00".
                    sAverageAmount = (m_dNumericTotal / (Me.RecordCounter - 1)).ToString(Me.Format)
                Case WordBillPrintColumnDataType.Time
                    sAverageAmount = New TimeSpan(0, 0, CInt(m_oTimeTotal.TotalSeconds() / (Me.RecordCounter - 1))).ToString
            End Select
            Return sAverageAmount
        End Get
    End Property

    <System.ComponentModel.Description("The positon of the column within the table")>
    <System.ComponentModel.Category("Display")>
    Public ReadOnly Property ColumnOrder() As Integer
        Get
            Return m_iColumnOrder
        End Get
    End Property

    <System.ComponentModel.Description("The column heading")>
    <System.ComponentModel.Category("Display")>
    Public Property ColumnTitle As String = String.Empty

    <System.ComponentModel.Description("The type of data for this field")>
    <System.ComponentModel.Category("Display")>
    Public ReadOnly Property DataType() As WordBillPrintColumnDataType
        Get
            Return m_oDataType
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Description("True/False flag to determine if the column is to be displayed")>
    <System.ComponentModel.Category("Display")>
    Public Property Display As Boolean = False

    <System.ComponentModel.Browsable(False)>
    Public Property ElementName As String = String.Empty

    <System.ComponentModel.Description("The format used to display the data")>
    <System.ComponentModel.Category("Display")>
    Public Property Format As String = String.Empty

    <System.ComponentModel.Browsable(False)> Public Property ListTitle As String = String.Empty
    ''' <summary>
    ''' Not changed within this class; AverageAmount uses this value minus one as the row count.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public Property RecordCounter As Integer = 1

    <System.ComponentModel.Description("True/False flag to determine if the column should have a total displayed in the last row of the table")>
    <System.ComponentModel.Category("Column Totals")>
    Public Property Total As Boolean = False

    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property TotalAmount() As String
        Get
            Dim sTotalAmount As String = String.Empty
            Select Case Me.DataType
                Case WordBillPrintColumnDataType.Numeric
                    ' A time total over a day shows the TimeSpan day part; for example, 26.5 hours
                    ' shows as "1.02:30:00".
                    sTotalAmount = m_dNumericTotal.ToString(Me.Format)
                Case WordBillPrintColumnDataType.Time
                    sTotalAmount = m_oTimeTotal.ToString()
            End Select
            Return sTotalAmount
        End Get
    End Property

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' CBool accepts the "True"/"False" text that ToXML writes back, so a saved definition reloads
    ''' with the same flags; absent flags keep their False defaults.
    ''' </summary>
    Public Sub New(ByVal oXML As XElement)
        If Not String.IsNullOrEmpty(oXML.@Average) Then
            Me.Average = CBool(oXML.@Average)
        End If

        If Not String.IsNullOrEmpty(oXML.@Total) Then
            Me.Total = CBool(oXML.@Total)
        End If

        If Not String.IsNullOrEmpty(oXML.@Display) Then
            Me.Display = CBool(oXML.@Display)
        End If

        m_iColumnOrder = CInt(oXML.@ColOrder)
        m_oDataType = Me.ReturnDataType(oXML.@DataType)
        Me.ColumnTitle = oXML.@ColTitle
        ' The definition element's own name doubles as the name of the data element read from each
        ' row.
        Me.ElementName = oXML.Name.ToString
        ' A missing Format or ListTitle attribute leaves the property as Nothing; a Nothing Format
        ' turns off all formatting and totalling in ReturnItemValue.
        Me.Format = oXML.@Format
        Me.ListTitle = oXML.@ListTitle
        m_oColumnXML = oXML
    End Sub

   
    ''' <summary>
    ''' Only the stored order changes; ToXML writes it back to ColOrder.
    ''' </summary>
    Public Sub SetNewPosition(iPos As Integer)
        m_iColumnOrder = iPos
    End Sub

    Public Function ReturnItemValue(ByVal oDataXML As XElement) As TableCell
        Dim sDataValue As String = String.Empty
        Dim sElementName As String = String.Empty
        Try
            sElementName = Me.ElementName
            ' When the row has no such child, FirstOrDefault yields Nothing and reading Value
            ' throws; the error is logged and the cell is left blank.
            sDataValue = (From oRecord As XElement
                          In oDataXML.Elements()
                              Where oRecord.Name = sElementName).FirstOrDefault.Value
        Catch ex As Exception
            _logger.Debug(ex, Nothing)
        End Try

        Try
            If Not String.IsNullOrEmpty(sDataValue) Then
                ' Values are formatted and totalled only when Format is set; without it, the raw
                ' text goes into the cell and no total grows.
                If Not String.IsNullOrEmpty(Me.Format) Then
                    Select Case Me.DataType
                        Case WordBillPrintColumnDataType.Date
                            If (sDataValue = EMPTY_DATE) Then
                                sDataValue = ""
                            Else
                                ' CDate parses using the current culture before the value is
                                ' reformatted.
                                sDataValue = CDate(sDataValue).ToString(Me.Format)
                            End If
                            Exit Select
                        Case WordBillPrintColumnDataType.Numeric
                            'do not format the value of 0
                            'typically for credit note values 

                            If (sDataValue = "0" And Me.Format.ToString() = "$##,###,###,##0.00;($##,###,###,##0.00); ") Then
                                sDataValue = String.Empty
                            Else
                                ' The total is taken from the formatted text, so it adds the
                                ' rounded value: "1234.567" with format "$#,##0.00" becomes
                                ' "$1,234.57", then "1,234.57", which adds 1234.57.
                                sDataValue = CDbl(sDataValue).ToString(Me.Format)
                                Dim sValue As String = RemoveCurrencySymbols(sDataValue)
                                If IsNumeric(sValue) Then
                                    m_dNumericTotal += CDbl(sValue)
                                End If
                            End If

                            Exit Select
                        Case WordBillPrintColumnDataType.Time
                            ' A value such as "0000-00-00T01:30:00" becomes "01:30:00", which
                            ' parses to 90 minutes; the cell shows the stripped text, not a
                            ' formatted one.
                            If (sDataValue.StartsWith(EMPTY_TIME)) Then
                                sDataValue = sDataValue.Replace(EMPTY_TIME, "")
                            End If
                            m_oTimeTotal = m_oTimeTotal.Add(TimeSpan.Parse(sDataValue))
                            Exit Select
                    End Select
                End If
            End If
        Catch ex As Exception
            ' Parse and format failures end the row with a DalteBexbillException instead of a
            ' blank cell.
            Throw New DalteBexbillException(ex.Message, ex)
        End Try
        Return mOpenXMLTable.ReturnNewCell(sDataValue)
    End Function

    ''' <summary>
    ''' Only one kind of symbol is removed: when the text has a pound sign, any dollar signs stay.
    ''' </summary>
    Private Function RemoveCurrencySymbols(text As String) As String
        Dim retVal As String = String.Empty

        Try
            If text.Contains("£") Then
                retVal = text.Replace("£", "")
            ElseIf text.Contains("$") Then
                retVal = text.Replace("$", "")
            Else
                retVal = text
            End If
        Catch ex As Exception
            Throw New DalteBexbillException(ex.Message, ex)
        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Changes and returns the same XElement passed to the constructor, so any other holder of that
    ''' element sees the new values.
    ''' </summary>
    Public Function ToXML() As XElement
        With m_oColumnXML
            .@Average = Me.Average.ToString
            .@ColOrder = CStr(Me.ColumnOrder)
            .@ColTitle = Me.ColumnTitle
            ' The type is stored as its enum number, which ReturnDataType reads back through its
            ' numeric branch.
            .@DataType = CStr(CInt(Me.DataType))
            .@Display = Me.Display.ToString
            .@Format = Me.Format
            .@ListTitle = Me.ListTitle
            .@Total = Me.Total.ToString
        End With
        Return m_oColumnXML
    End Function


#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Accepts either a number, cast straight to the enum, or a case-insensitive name such as
    ''' "numeric". Other names and empty input give Unknown, and errors are logged instead of
    ''' thrown.
    ''' </summary>
    Private Function ReturnDataType(ByVal sValue As String) As WordBillPrintColumnDataType
        Dim oDataType As WordBillPrintColumnDataType = WordBillPrintColumnDataType.Unknown
        Try
            If String.IsNullOrEmpty(sValue) Then Return oDataType
            If IsNumeric(sValue) Then
                oDataType = CType(CInt(sValue), WordBillPrintColumnDataType)
            Else
                Select Case UCase(sValue)
                    Case UCase("Date")
                        oDataType = WordBillPrintColumnDataType.Date
                    Case UCase("Numeric")
                        oDataType = WordBillPrintColumnDataType.Numeric
                    Case UCase("Time")
                        oDataType = WordBillPrintColumnDataType.Time
                        Exit Select
                End Select
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
        Return oDataType
    End Function

#End Region

    ''' <summary>
    ''' ToXML stores these numbers in the DataType attribute, so changing them changes how saved
    ''' definitions load.
    ''' </summary>
    Public Enum WordBillPrintColumnDataType
        Unknown = 0
        Numeric = 1
        [Date] = 2
        Time = 3
    End Enum

End Class
