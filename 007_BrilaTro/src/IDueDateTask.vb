''' <summary>
''' Gives access to a task's due-date XML and critical-date elements, the underlying task object,
''' its property accessor and the matter it belongs to.
''' </summary>
Friend Interface IDueDateTask
    ReadOnly Property PropertyAccessor() As LEAPMAPIPropertyAccessor

    Property DueDateXML() As System.Xml.Linq.XElement
    ReadOnly Property CriticalDatesXML() As IEnumerable(Of System.Xml.Linq.XElement)
    Property TaskItem() As Object
    Property MatterGUID() As Guid
    Property MatterFileNumber() As String
End Interface
