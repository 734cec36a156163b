''' <summary>
''' Builds and caches pick-lists of formatting choices for text, date and number fields, each entry
''' pairing a display label with a switch string and a category. Each list is created on the first
''' read of its property, seeded with an Unformatted entry, and then filled by its Append method.
''' That method reads the location given to the constructor and, for numbers, the configured
''' currency code. Callers fetch a list by field type name, or find an entry by its switch across
''' all three lists. The view-type class beside it only carries a label and an access type that
''' defaults to View.
''' </summary>
Public Class ObvoLioDocumentViewType
    Public Property Display As String
    Public Property ObvolioLinkViewType As ObvoLio.Share.ObvoLioAccessType = ObvoLio.Share.ObvoLioAccessType.View
End Class
Public Class FieldFormats
    Private _location As ServerLocation
    ''' <summary>
    ''' Nothing until first read; each property then builds its list once and returns that same
    ''' instance, so changes a caller makes to it are seen by later callers.
    ''' </summary>
    Private _TextFieldFormats As List(Of FieldFormat) = Nothing
    Private _DateFieldFormats As List(Of FieldFormat) = Nothing
    Private _NumberFieldFormats As List(Of FieldFormat) = Nothing

    Public Sub New(location As ServerLocation)
        _location = location
    End Sub

    Public ReadOnly Property TextFieldFormats() As List(Of FieldFormat)
        Get
            ' Built order: Unformatted, "lower case", "UPPER CASE", "Title Case".
            If _TextFieldFormats Is Nothing Then
                _TextFieldFormats = New List(Of FieldFormat)
                AppendFormat(_TextFieldFormats, "Unformatted", String.Empty, String.Empty)
                AppendTextFieldFormats(_TextFieldFormats)
            End If
            Return _TextFieldFormats
        End Get
    End Property
    Public ReadOnly Property DateFieldFormats() As List(Of FieldFormat)
        Get
            If _DateFieldFormats Is Nothing Then
                _DateFieldFormats = New List(Of FieldFormat)
                AppendFormat(_DateFieldFormats, "Unformatted", String.Empty, String.Empty)
                AppendDateFieldFormats(_DateFieldFormats)
            End If
            Return _DateFieldFormats
        End Get
    End Property
    Public ReadOnly Property NumberFieldFormats() As List(Of FieldFormat)
        Get
            If _NumberFieldFormats Is Nothing Then
                _NumberFieldFormats = New List(Of FieldFormat)
                AppendFormat(_NumberFieldFormats, "Unformatted", String.Empty, String.Empty)
                AppendNumberFieldFormats(_NumberFieldFormats)
            End If
            Return _NumberFieldFormats
        End Get
    End Property

    ''' <summary>
    ''' UCase makes the match case-insensitive, so "date" reaches DateFieldFormats; any other name
    ''' returns Nothing, the function's default.
    ''' </summary>
    Public Function GetFieldformats(fieldType As String) As List(Of FieldFormat)
        Select Case UCase(fieldType)
            Case "TEXT"
                GetFieldformats = TextFieldFormats
            Case "DATE"
                GetFieldformats = DateFieldFormats
            Case "NUMBER"
                GetFieldformats = NumberFieldFormats
        End Select
    End Function

    ''' <summary>
    ''' Searches the text list, then the date list, then the number list, and returns the first
    ''' match. A format held in several lists, such as the shared Unformatted entry, therefore
    ''' resolves to the text one, and no match gives Nothing.
    ''' </summary>
    Public Function GetFieldFormatByFormatString(formatString As String) As FieldFormat
        Dim item As FieldFormat = Nothing

        item = TextFieldFormats.FirstOrDefault(Function(fmt) fmt.Format = formatString)

        If item Is Nothing Then
            item = DateFieldFormats.FirstOrDefault(Function(fmt) fmt.Format = formatString)
        End If

        If item Is Nothing Then
            item = NumberFieldFormats.FirstOrDefault(Function(fmt) fmt.Format = formatString)
        End If

        Return item
    End Function

    Private Sub AppendNumberFieldFormats(ByRef list As IList)
        Const type As String = "Number"
        ' UK with currency code EUR uses euro, other UK uses pound, and every other location uses
        ' dollar; for example a US server adds "$###,###,###.00" with "\#$#,0.00".
        If _location = ServerLocation.UK Then
            If My.AutomationSettings.CurrencyCode = "EUR" Then
                AppendFormat(list, "€###,###,###.00", "\#€#,0.00", type)
                AppendFormat(list, "€###,###,###", "\#€#,0", type)
            Else
                AppendFormat(list, "£###,###,###.00", "\#£#,0.00", type)
                AppendFormat(list, "£###,###,###", "\#£#,0", type)
            End If

        Else
            AppendFormat(list, "$###,###,###.00", "\#$#,0.00", type)
            AppendFormat(list, "$###,###,###", "\#$#,0", type)
        End If
        AppendFormat(list, "###,###,###", "\##,##0", type)
        AppendFormat(list, "Number in Words", "\*cardtext", type)
        AppendFormat(list, "Number in Words - Upper Case", "\*cardtext\*upper", type)
        AppendFormat(list, "Number in Words - First Letter Capitalised", "\*cardtext\*firstcap", type)
        AppendFormat(list, "Currency in Words", "\*dollartext", type)
        AppendFormat(list, "Currency in Words - Upper Case", "\*dollartext\*upper", type)
        AppendFormat(list, "Currency in Words - First Letter Capitalised", "\*dollartext\*firstcap", type)
    End Sub

    Private Sub AppendDateFieldFormats(ByRef list As IList)
        Const type As String = "Date"
        ' US puts the month before the day, and other locations put the day first. Labels embed
        ' the current date in that pattern when the list is first built, and the cache keeps that
        ' sample date for the life of this instance.
        If _location = ServerLocation.US Then
            AppendFormat(list, "Short (" & Now.ToString("MMMM d, yyyy") & ")", "\@ " & "MMMM d, yyyy".EncloseInQuotes, type)
            AppendFormat(list, "Long (" & Now.ToString("dddd, MMMM d yyyy") & ")", "\@ " & "dddd, MMMM d yyyy".EncloseInQuotes, type)
            AppendFormat(list, "Abbreviated + Day (" & Now.ToString("ddd, MMM d yy") & ")", "\@ " & "ddd, MMM d yy".EncloseInQuotes, type)
        Else
            AppendFormat(list, "Short (" & Now.ToString("d MMMM yyyy") & ")", "\@ " & "d MMMM yyyy".EncloseInQuotes, type)
            AppendFormat(list, "Long (" & Now.ToString("dddd, d MMMM yyyy") & ")", "\@ " & "dddd, d MMMM yyyy".EncloseInQuotes, type)
            AppendFormat(list, "Abbreviated + Day (" & Now.ToString("ddd, d MMM yy") & ")", "\@ " & "ddd, d MMM yy".EncloseInQuotes, type)
        End If
    End Sub

    Private Sub AppendTextFieldFormats(ByRef list As IList)
        Const type As String = "Text"
        AppendFormat(list, "Lower Case".ToLower(), "\*lower", type)
        AppendFormat(list, "Upper Case".ToUpper(), "\*upper", type)
        AppendFormat(list, "Title Case", "\*caps", type)
    End Sub

    ''' <summary>
    ''' Entries keep call order, which becomes the list order callers receive.
    ''' </summary>
    Private Sub AppendFormat(ByRef list As List(Of FieldFormat), text As String, format As String, type As String)
        Dim fieldFormat As New FieldFormat(text, format, type)
        list.Add(fieldFormat)
    End Sub
End Class
''' <summary>
''' Read-only entry: Text is the label, Format the switch matched by GetFieldFormatByFormatString,
''' and Type the category name set by the Append methods.
''' </summary>
Public Class FieldFormat
    Private _text, _format, _type As String
    Public Sub New(text As String, format As String, type As String)
        _text = text
        _format = format
        _type = type
    End Sub
    Public ReadOnly Property Text() As String
        Get
            Return _text
        End Get
    End Property
    Public ReadOnly Property Format() As String
        Get
            Return _format
        End Get
    End Property
    Public ReadOnly Property Type() As String
        Get
            Return _type
        End Get
    End Property
End Class
