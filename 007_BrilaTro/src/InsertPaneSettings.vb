' Carries the settings for an insert pane as plain properties: CardRelations starts as an empty
' list and the accounting flag as False, while every other property, including AccountingDataXML
' and ZendaLio, stays Nothing until the caller assigns it.
Imports ElriZa.Services.Contracts.Response
Imports ElriZa.Services
Imports BrilaTro.LEAPEssentials
Imports System.ServiceModel.Security
Imports ElriZa.Services.Contracts.Request
Imports Microsoft.Office.Core
Imports BrilaTro.AITaskPane
Imports System.ServiceModel
Imports LanmeVo.WordBillHandler
Imports ElriZa.LeapEventsService
Imports ElriZa.Content.Contracts.Models
Imports ElriZa.Utilities
Imports ValbeLio.Api
Imports Newtonsoft.Json
Imports System.Xml.Linq

Public Class InsertPaneSettings


    Public Property AuthToken As String
    Public Property MatterGUID As Guid
    Public Property IsLegalAccountingDocument As Boolean = False
    Public Property AccountingDataXML As XElement = Nothing
    ''' <summary>
    ''' This list is created with the object, so callers can add to it at once; ZendaLio has no
    ''' initializer and must be assigned before use.
    ''' </summary>
    Public Property CardRelations As List(Of CardRelation) = New List(Of CardRelation)
    Public Property DefaultJsPathTable As String
    Public Property DefaultJsPathTableFileOrder As String
    Public Property DefaultAnswerJsPathTable As String
    Public Property DefaultAnswerJsPathTableFileOrder As String
    Public Property ZendaLio As List(Of LEAPTable)


End Class
