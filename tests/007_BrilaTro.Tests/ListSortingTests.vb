Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Lists sorted on their Created column: rows without a date ("Not Found") come first, then the dates in order.
''' </summary>
Public Class ListSortingTests

    <Fact>
    Public Sub RowsWithoutADateSortFirstThenByDate()
        Dim oList As New ListView()
        oList.Columns.Add("Name")
        oList.Columns.Add("Created")
        Dim oItems = {"03/02/2020", "Not Found", "01/02/2020", "Not Found", "02/02/2020"}.
            Select(Function(s, i) New ListViewItem({$"Doc{i}", s})).ToArray()

        Array.Sort(oItems, New ListViewItemComparer(oList.Columns(1)) With {.SortOrder = SortOrder.Ascending})

        Assert.Equal({"Not Found", "Not Found", "01/02/2020", "02/02/2020", "03/02/2020"}, oItems.Select(Function(o) o.SubItems(1).Text))
    End Sub

End Class
