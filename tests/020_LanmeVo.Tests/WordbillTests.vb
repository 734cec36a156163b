Imports LanmeVo
Imports Word = Microsoft.Office.Interop.Word

Public Class WordbillTests

    <Fact>
    Public Sub UpdateData_BuildsTheBillTablesAtTheBookmarks()
        Dim oBill As New BillDocument()
        Dim oWordbill As New Wordbill(oBill.Application, oBill.DataDirectory)

        oWordbill.LWBUpdateData()

        Dim oTables As Word.Tables = oBill.Document.Tables
        Assert.Equal(4, oTables.Count)
        Assert.Equal({"Date|Description|Amount Ex GST",
                      "04/03/2024|Initial conference|450.00",
                      "11/03/2024|Draft lease|500.00",
                      "15/03/2024|Letter to landlord|200.00",
                      "||1150.00"}, BillDocument.Rows(oTables(1)))
        Assert.Equal("||1150.00", BillDocument.Rows(oTables(1)).Last)
        Assert.Equal({"Description|Amount Ex GST", "Title search|30.00", "Court filing fee|100.00", "|130.00"}, BillDocument.Rows(oTables(2)))
        Assert.Equal({"Staff|Hours|Amount Ex GST", "J. Citizen|2.5|750.00", "A. Clerk|2.0|400.00", "|4.5|1150.00"}, BillDocument.Rows(oTables(3)))
        ' The section summary is made from the sections' totals and written back to the bill XML.
        Assert.Equal("Professional Fees|$1,150.00|$115.00|$1,265.00", BillDocument.Rows(oTables(4))(1))
        Assert.Single(XElement.Load(oBill.DataFile).Elements("Section_Summary"))
        Assert.Contains("Professional Fees" & vbCr, oBill.Document.Content.Text)
        Assert.Equal("Harbour Traders Pty Ltd", oBill.Variable("LOWBF_Client_Name"))
        oTables(1).Cell(2, 2).Range.Select()
        Assert.True(oWordbill.LWBIsWordBillTable())
    End Sub

    <Fact>
    Public Sub TableEditor_ColumnsAndTotalRowHighlight_AreSavedAndShownOnRefresh()
        Dim oBill As New BillDocument()
        Dim oWordbill As New Wordbill(oBill.Application, oBill.DataDirectory)
        oWordbill.LWBUpdateData()

        ' On the first tab (Professional Fees): show GST, drop Date, highlight the total row.
        OnEditorShown(Sub(oTab)
                          Find(Of ListBox)(oTab, "lbAvailable").SelectedIndex = 0
                          Find(Of Button)(oTab, "cmdSelectOne").PerformClick()
                          Find(Of ListBox)(oTab, "lbSelected").SelectedIndex = 0
                          Find(Of Button)(oTab, "cmdRemoveOne").PerformClick()
                          Find(Of CheckBox)(oTab, "chkHighlightTotalRow").Checked = True
                      End Sub)
        oWordbill.LWBShowTableEditor()

        Dim oExpected = {"Description|Amount Ex GST|GST", "Initial conference|450.00|45.00", "Draft lease|500.00|50.00",
                         "Letter to landlord|200.00|20.00", "Total|1150.00|115.00"}
        Assert.Equal(oExpected, BillDocument.Rows(oBill.Document.Tables(1)))
        Assert.Equal("True", oBill.Variable("Highlight Total Row"))
        Dim oColumns = XElement.Load(oBill.DataFile).<Invoice_DisplayItems>.Elements.First.<Print_Columns>.Elements
        Assert.Equal({"Description", "Amount_ExTax", "Amount_Tax"}, oColumns.Where(Function(c) c.@Display = "True").Select(Function(c) c.Name.LocalName))
        Assert.Equal(LEAPFunctionResult.Success, oWordbill.SaveData())

        ' A new session on the same document reads the saved bill and builds the same tables, once each.
        Dim oAgain As New Wordbill(oBill.Application, oBill.DataDirectory)
        oAgain.LWBUpdateData()
        Dim sText As String = oBill.Document.Content.Text
        oAgain.LWBUpdateData()
        Assert.Equal(sText, oBill.Document.Content.Text)
        Assert.Equal(4, oBill.Document.Tables.Count)
        Assert.Equal(oExpected, BillDocument.Rows(oBill.Document.Tables(1)))
    End Sub

    <Fact>
    Public Sub UpdateData_KeepsTheFormattingTheUserGaveATable()
        Dim oBill As New BillDocument()
        Dim oWordbill As New Wordbill(oBill.Application, oBill.DataDirectory)
        oWordbill.LWBUpdateData()

        oBill.Document.Tables(1).ApplyStyleRowBands = True
        oWordbill.LWBUpdateData()

        Assert.True(oBill.Document.Tables(1).ApplyStyleRowBands)
    End Sub

    <Fact>
    Public Sub UpdateData_SavesTheColumnFormattingIntoAFormattingPartThatHadNone()
        Dim oBill As New BillDocument()
        oBill.Document.CustomXMLParts.Add("<TableFormatting><Section>Professional Fees</Section><ApplyStyleColumnBands>False</ApplyStyleColumnBands><ApplyStyleFirstColumn>False</ApplyStyleFirstColumn><ApplyStyleHeadingRows>True</ApplyStyleHeadingRows><ApplyStyleLastColumn>False</ApplyStyleLastColumn><ApplyStyleLastRow>True</ApplyStyleLastRow><ApplyStyleRowBands>False</ApplyStyleRowBands><HeadingFormat>True</HeadingFormat></TableFormatting>")
        Dim oWordbill As New Wordbill(oBill.Application, oBill.DataDirectory)
        oWordbill.LWBUpdateData()

        ' The refresh saves the formatting of the tables the first one built.
        oWordbill.LWBUpdateData()

        Dim oParts = Enumerable.Range(1, oBill.Document.CustomXMLParts.Count).Select(Function(i) XElement.Parse(oBill.Document.CustomXMLParts(i).XML))
        Dim oSaved As XElement = oParts.Single(Function(x) x.<Section>.Value = "Professional Fees")
        Assert.Equal({"Date", "Description", "Amount_ExTax"}, oSaved.<ColumnFormatting>.<Column>.Select(Function(c) c.@Name))
    End Sub

    <Fact>
    Public Sub WithoutBillXml_RefreshAndEditorLeaveTheDocumentAsItWas()
        Dim oBill As New BillDocument(bWithBillXml:=False)
        Dim sText As String = oBill.Document.Content.Text
        Dim oWordbill As New Wordbill(oBill.Application, oBill.DataDirectory)

        oWordbill.LWBUpdateData()
        oWordbill.LWBShowTableEditor()

        Assert.Equal(sText, oBill.Document.Content.Text)
        Assert.Equal(0, oBill.Document.Tables.Count)
        Assert.Equal(3, oBill.Document.Bookmarks.Count)
        Assert.False(IO.File.Exists(oBill.DataFile))
    End Sub

    <Fact>
    Public Sub InsertBillField_ShowsTheBillValueOnRefresh()
        Dim oBill As New BillDocument()
        Dim oWordbill As New Wordbill(oBill.Application, oBill.DataDirectory)
        Using oForm As New Form, oInsert As New ucInsert
            oForm.Controls.Add(oInsert)
            oForm.Show()
            oInsert.LoadData(oWordbill)
            oBill.Document.Range(0, 0).Select()
            Dim lvFields = Find(Of ListView)(oInsert, "lvFields")
            lvFields.Items.Cast(Of ListViewItem).First(Function(i) i.Tag = "Client_Name").Selected = True
            Find(Of Button)(oInsert, "cmdInsert").PerformClick()
        End Using

        Dim oField As Word.Field = oBill.Document.Fields(1)
        Assert.Equal("DOCVARIABLE LOWBF_Client_Name", oField.Code.Text.Trim)
        oWordbill.LWBUpdateData()
        Assert.Equal("Harbour Traders Pty Ltd", oField.Result.Text)
    End Sub

    <Fact>
    Public Sub InsertNewRapidpayPlaceholder_PutsTheBookmarkedPlaceholderAtTheCursor()
        Dim oBill As New BillDocument()
        Dim oWordbill As New Wordbill(oBill.Application, oBill.DataDirectory)
        oBill.Document.Range(0, 0).Select()

        oWordbill.InsertNewRapidpayPlaceholder()

        Assert.Equal(1, oBill.Document.Tables.Count)
        Dim oPlaceholder As Word.Bookmark = oBill.Document.Bookmarks("RapidpayPlaceholder")
        Assert.Equal(1, oPlaceholder.Range.Tables.Count)
        Assert.Equal({"RapidPay reference"}, BillDocument.Rows(oBill.Document.Tables(1)))
    End Sub

End Class
