Imports Microsoft.Office.Interop.Word

''' <summary>
''' Marks where the RapidPay reference goes: a one-cell table holding the RapidpayPlaceholder bookmark,
''' which the RapidPay helper later replaces with the reference table.
''' </summary>
Public Class RapidpayPlaceholder
    Implements IRapidpayPlaceholder

    Private Const PLACEHOLDER_BOOKMARK As String = "RapidpayPlaceholder"

    Public ReadOnly Property Bitness As Wordbill.OfficeBitness

    Public Sub New(ByVal eBitness As Wordbill.OfficeBitness)
        Bitness = eBitness
    End Sub

    Public Sub InsertReferencePlaceholder(ByVal document As Document, ByVal range As Range) Implements IRapidpayPlaceholder.InsertReferencePlaceholder
        Dim oTable As Table = document.Tables.Add(range, 1, 1)
        oTable.Cell(1, 1).Range.Text = "RapidPay reference"
        document.Bookmarks.Add(PLACEHOLDER_BOOKMARK, oTable.Cell(1, 1).Range)
    End Sub
End Class
