Option Compare Text

Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Namespace OfficeApplications.Word

    Module WordTables

        Private ReadOnly _logger As ILogger = LoggerFactory.Create("WordTables")

        ''' <summary>
        ''' Reads the stored layouts. TableSizes holds "cells:columns" entries and TableFields holds
        ''' the matching field names, both separated by ";". For "6:2;9:3" and
        ''' "PartyTable;AssetTable" it adds (6, 2, PartyTable) and (9, 3, AssetTable). Entries are
        ''' appended, so anything already in uTableData is kept.
        ''' </summary>
        Public Sub ParseTableSizesAndFields(ByRef uTableData As List(Of TableStruct), oTalveRex As TalveRexument)

            Dim iComma As Integer
            Dim iSemicolon As Integer
            Dim iFieldCommma As Integer
            Dim sTableSizes As String
            Dim sFieldNames As String
            Dim oTableStruct As TableStruct
            Dim funcStopWatch As Stopwatch

            funcStopWatch = Stopwatch.StartNew

            Try
                sTableSizes = oTalveRex.TableSizes
                sFieldNames = oTalveRex.TableFields

                iComma = InStr(1, sTableSizes, ":")
                iSemicolon = InStr(1, sTableSizes, ";")
                iFieldCommma = InStr(1, sFieldNames, ";")

                ' A single entry has no ";" in either string. Every entry needs a ":", because
                ' without one Mid gets a negative length and throws.
                If iSemicolon = 0 And iFieldCommma = 0 Then
                    'only one row and column in the table  -  Yes I have seen this on more than one occassion
                    oTableStruct = New TableStruct
                    oTableStruct.TableSize = Mid(sTableSizes, 1, iComma - 1)
                    oTableStruct.ColumnSize = Mid(sTableSizes, iComma + 1, Len(sTableSizes))
                    oTableStruct.FieldName = Mid(sFieldNames, 1, Len(sFieldNames))
                    uTableData.Add(oTableStruct)
                    oTableStruct = Nothing
                Else
                    While iSemicolon <> 0
                        oTableStruct = New TableStruct
                        oTableStruct.TableSize = Mid(sTableSizes, 1, iComma - 1)
                        oTableStruct.ColumnSize = Mid(sTableSizes, iComma + 1, iSemicolon - iComma - 1)
                        oTableStruct.FieldName = Mid(sFieldNames, 1, iFieldCommma - 1)
                        uTableData.Add(oTableStruct)
                        oTableStruct = Nothing

                        sTableSizes = Mid(sTableSizes, iSemicolon + 1, Len(sTableSizes))
                        sFieldNames = Mid(sFieldNames, iFieldCommma + 1, Len(sFieldNames))

                        iComma = InStr(1, sTableSizes, ":")
                        iSemicolon = InStr(1, sTableSizes, ";")
                        iFieldCommma = InStr(1, sFieldNames, ";")

                        ' The last entry has no trailing ";", so it is added here once the loop
                        ' runs out of separators.
                        If iSemicolon = 0 Then
                            oTableStruct = New TableStruct
                            oTableStruct.TableSize = Mid(sTableSizes, 1, iComma - 1)
                            oTableStruct.ColumnSize = Mid(sTableSizes, iComma + 1, Len(sTableSizes))
                            oTableStruct.FieldName = Mid(sFieldNames, 1, Len(sFieldNames))
                            uTableData.Add(oTableStruct)
                            oTableStruct = Nothing
                        End If
                    End While
                End If

            Catch ex As Exception
                ' On a parse error the entries read so far stay in uTableData, and
                ' RecreateZendaLio still rebuilds tables from them.
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End Try

            funcStopWatch.Stop()
            _logger.Debug($"ParseTableSizesAndFields: {funcStopWatch.Elapsed}")

        End Sub



        ''' <summary>
        ''' Takes the Word doc, the table definitions from the DB, and updates the
        ''' Word doc tables so the table design on the Word document reflects what
        ''' the tables should look like.
        ''' </summary>
        ''' <param name="oTalveRex">The document that contains the tables that need
        ''' correcting.</param>        
        Public Sub RecreateZendaLio(ByVal oTalveRex As TalveRexument)

            Dim uTableData As New List(Of TableStruct)

            ParseTableSizesAndFields(uTableData, oTalveRex)

            CleanAndCreateLEAPTableFieldTables(uTableData, oTalveRex)

            uTableData = Nothing

        End Sub


        'the purpose of this sub is to remove all rows under the table header row, unmerge cells in the current table, and
        'copy the row template down for the number of required rows.
        'the table design will already be setup based on the first row of each Word table (which is always merged, 2 columns
        'wide and contains the table's merge field which is used to id the table and the rows
        Private Sub CleanAndCreateLEAPTableFieldTables(ByRef uTableData As List(Of TableStruct), oTalveRex As TalveRexument)

            Dim iTable As Integer
            Dim oTable As Object
            Dim funcStopWatch As Stopwatch


            funcStopWatch = Stopwatch.StartNew

            Try

                ' Tables are walked from last to first. An exception from any table ends the whole
                ' walk, so tables with a lower index are left as they were.
                For iTable = oTalveRex.WordDocument.Tables.Count To 1 Step -1
                    oTable = oTalveRex.WordDocument.Tables(iTable)

                    ClearAndCreateTable(oTable, uTableData)
                Next iTable

            Catch ex As Exception
                _logger.Error(ex)
                ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
            End Try

            funcStopWatch.Stop()
            _logger.Debug($"CleanAndCreateLEAPTableFieldTables: {funcStopWatch.Elapsed}")

        End Sub


        Private Sub ClearAndCreateTable(oTable As Object, uTableData As List(Of TableStruct))

            Dim iRow As Integer
            Dim oRow As Object
            Dim oField As Object

            Try
                ' Tables whose range can't be read are left untouched.
                If Not CanReadTableRangeOK(oTable.Range) Then
                    Exit Sub
                End If
                For iRow = 1 To oTable.Rows.Count
                    Try
                        ' Cell(iRow, 1) throws for rows it can't address, and those rows are
                        ' skipped.
                        oRow = oTable.Cell(iRow, 1)
                    Catch ex As Exception
                        _logger.Debug(ex)
                        Continue For
                    End Try

                    'if the row contains a range of fields then...
                    If oRow.Range.Fields.Count <> 0 Then
                        'loop through the fields and check if there is a field 
                        'we can utilise as the row template (current row will be deleted
                        'and then copied down as many times as necessary)
                        '
                        For Each oField In oRow.Range.Fields
                            ' The first merge field in column 1 whose name matches a definition,
                            ' ignoring case, picks the template row. With duplicate names the
                            ' first definition wins.
                            If oField.Type = WordFieldTypes.wdFieldMergeField Then
                                Dim _fieldName As String = ParseMergefieldForFieldname(oField.Code.Text)


                                '************
                                'use the table definition to improve the table matching task
                                'this will handle the situation where previously and additional empty clumn was 
                                'inserted into the CM table
                                Dim oLEAPTableDef = (
                                    From oRecord In uTableData
                                    Where UCase(oRecord.FieldName) = UCase(_fieldName)
                                    ).FirstOrDefault


                                ' Only one definition is applied per table. Exit Sub also stops
                                ' the row loop before its row count, fixed at loop start, goes
                                ' stale.
                                If Not IsNothing(oLEAPTableDef) Then
                                    ClearTableValues(oTable, iRow)
                                    ' The index is the 1-based position of the definition in
                                    ' uTableData and becomes part of every generated cell field
                                    ' name.
                                    CreateTable(oTable, oLEAPTableDef, uTableData.IndexOf(oLEAPTableDef) + 1, iRow)
                                    Exit Sub
                                End If
                            End If
                        Next
                    End If
                Next

            Catch ex As Exception
                Throw New BrilaTroException(ex.Message, ex)
            End Try

        End Sub


        Private Sub ClearTableValues(oTable As Object, iTableFillFieldRowIndex As Integer)

            Dim iRow As Integer
            Dim oRow As Object

            ' Rows are walked bottom-up to the row below the template, so deleting cells doesn't
            ' shift rows still to be checked. Only rows whose first field contains "xCellx", the
            ' ones CreateTable generates, are cleared; other rows below are kept.
            For iRow = oTable.Rows.Count To iTableFillFieldRowIndex + 1 Step -1
                Try
                    oRow = oTable.Cell(iRow, 1)
                Catch ex As Exception
                    _logger.Debug(ex)
                    Continue For
                End Try

                If oRow.Range.Fields.Count <> 0 AndAlso oRow.Range.Fields(1).Code.Text.ToString().Contains("xCellx") Then
                    For iColumn As Integer = oTable.Columns.Count To 1 Step -1
                        Try
                            oTable.Cell(iRow, iColumn).Delete()
                        Catch ex As Exception
                            _logger.Debug(ex)
                        End Try
                    Next
                End If
            Next

            ' Column 1 of the template row keeps the table's own merge field, while columns 2
            ' onward are emptied so CreateTable can fill them.
            For iColumn As Integer = oTable.Columns.Count To 2 Step -1
                Try
                    oTable.Cell(iTableFillFieldRowIndex, iColumn).Range.Delete()
                Catch ex As Exception
                    _logger.Debug(ex)
                End Try
            Next

        End Sub


        Private Sub CreateTable(oTable As Object, oTableData As TableStruct, iTableDataIndex As Integer, iTableFillFieldRowIndex As Integer)

            Dim iRowCount As Integer
            Dim iLoopCounter As Integer
            Dim oRange As Object

            ' Rows needed beyond the template row. 6 cells in 2 columns gives 3 rows, so 2 are
            ' added. The quotient is rounded up, so 7 cells in 2 columns gives 3.5, rounded
            ' to 4, and 3 rows are added.
            iRowCount = Math.Ceiling(oTableData.TableSize / oTableData.ColumnSize) - 1
            For iLoopCounter = 1 To iRowCount
                ' New rows go directly below the template row: appended when it is the last row,
                ' otherwise inserted before the row that follows it.
                If oTable.Rows(iTableFillFieldRowIndex).IsLast = True Then
                    oTable.Rows.Add()
                Else
                    oTable.Rows.Add(oTable.Rows(iTableFillFieldRowIndex + 1))
                End If
            Next

            'setup the range pointing at the top left cell
            oRange = oTable.Cell(iTableFillFieldRowIndex, 1).Range

            For iLoopCounter = 2 To oTableData.TableSize
                ' 12 is the Word cell unit, so each move steps to the next cell, wrapping onto the
                ' next row. Cell 1 keeps the table field, and cells 2 to TableSize get
                ' "xCellx{index}x{cell}x", for example xCellx2x3x for the third cell of the second
                ' definition.
                oRange.Move(wdCell)
                oRange.Fields.Add(oRange, WordFieldTypes.wdFieldMergeField, $"xCellx{iTableDataIndex}x{iLoopCounter}x")
            Next

        End Sub

    End Module

End Namespace
