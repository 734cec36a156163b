''' <summary>
''' Holds the column size, table size and source field name of a table; no checks are made on these
''' values.
''' </summary>
Friend Class TableStruct
    Public ColumnSize As Integer
    Public TableSize As Integer

#Disable Warning BC42301 ' XML comment has a tag that doesn't match any parameter [FieldName]. Is the parameter name misspelled?
    ''' <summary>
    ''' The Field Name is the name of the field that gets the multiple values for this table.
    ''' Example is: ClientMatters.Clients,
    ''' It is the REAL name not the display name.
    ''' </summary>
    ''' <FieldName></FieldName>
    ''' <remarks></remarks>
#Enable Warning BC42301 ' XML comment has a tag that doesn't match any parameter [FieldName]. Is the parameter name misspelled?
    Public FieldName As String

End Class
