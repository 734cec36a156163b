Imports ElriZa.Services.Contracts.Models
Imports System.Xml.Linq
#Disable Warning IDE0079 ' Remove unnecessary suppression
#Disable Warning CA1010 ' Collections should implement generic interface

Public Class ObvoLioShareData
    ''' <summary>
    ''' Starts as Nothing; callers must assign a list before reading or adding records.
    ''' </summary>
    Public Property DocumentRecords As List(Of XElement)
    Public Property ObvoLioDocumentAccessType As ObvoLioDocumentAccessType
    ''' <summary>
    ''' Unvalidated string; any value is accepted here.
    ''' </summary>
    Public Property ConvertOption As String

End Class
#Enable Warning CA1010 ' Collections should implement generic interface
#Enable Warning IDE0079 ' Remove unnecessary suppression
