' Orders ListView rows by the text of the column chosen at construction. Cells reading "Not Found"
' come first; columns headed "Date" or "Created" are compared as dates parsed with a given or
' default format, and all other columns as strings. The caller sets SortOrder to choose descending
' or ascending order.
Imports System.Globalization

Friend Class ListViewItemComparer
    Implements IComparer
    Private m_iColumn As Integer

    Private m_sColumnName As String

    Private m_sColumnText As String

    Private m_oSortOrder As SortOrder

    Private m_sDateFormat As String = String.Empty

    ''' <summary>
    ''' The column index picks the sub item read in Compare, and the header text decides whether
    ''' date comparison is used.
    ''' </summary>
    Public Sub New(Column As ColumnHeader, Optional dateFormat As String = Nothing)
        m_iColumn = Column.Index
        m_sColumnName = Column.Name
        m_sColumnText = Column.Text

        If Not IsNothing(dateFormat) Then
            Me.m_sDateFormat = dateFormat
        End If
    End Sub

    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        Dim sX As String = CType(x, ListViewItem).SubItems(m_iColumn).Text
        Dim sY As String = CType(y, ListViewItem).SubItems(m_iColumn).Text
        Dim iResult As Integer

        ' A value reading "Not Found" always sorts first, whatever the sort order.
        If sX <> "Not Found" AndAlso sY <> "Not Found" Then
            ' Matches the header text ignoring case, so "date" and "CREATED" also switch to date
            ' comparison.
            If m_sColumnText.ToUpper = "DATE" OrElse m_sColumnText.ToUpper = "CREATED" Then

                If String.IsNullOrEmpty(Me.m_sDateFormat) Then
                    ' The default is stored on the instance, so it applies to every later
                    ' comparison as well.
                    Me.m_sDateFormat = "dd/MM/yyyy"
                End If

                Dim dX As DateTime

                ' A value that fails to parse sorts first; two such values compare equal.
                If DateTime.TryParseExact(sX, Me.m_sDateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, dX) = False Then
                    Return If(DateTime.TryParseExact(sY, Me.m_sDateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, dX), -1, 0)
                End If

                Dim dY As DateTime

                If DateTime.TryParseExact(sY, Me.m_sDateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, dY) = False Then
                    Return 1
                End If

                If m_oSortOrder = SortOrder.Descending Then
                    ' DateDiff counts whole days, so two values on the same day compare equal. For
                    ' example, with ascending order, X 03/01/2020 and Y 01/01/2020 give
                    ' DateDiff(dY, dX) = 2, which puts X after Y; descending swaps the arguments.
                    iResult = CInt(DateDiff("d", dX, dY))
                Else
                    iResult = CInt(DateDiff("d", dY, dX))
                End If

            Else
                If m_oSortOrder = SortOrder.Descending Then
                    ' Culture-aware, case-sensitive comparison; swapping the operands gives
                    ' descending order.
                    iResult = String.Compare(sY, sX)
                Else
                    iResult = String.Compare(sX, sY)
                End If
            End If
        Else
            iResult = If(sX = sY, 0, If(sX = "Not Found", -1, 1))
        End If

        Return iResult
    End Function

    ''' <summary>
    ''' The field starts at SortOrder.None, and any value other than Descending sorts ascending.
    ''' </summary>
    Public Property SortOrder() As SortOrder
        Get
            Return m_oSortOrder
        End Get
        Set(value As SortOrder)
            m_oSortOrder = value
        End Set
    End Property

End Class
