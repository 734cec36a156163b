''' <summary>
''' A tab-based insert panel that hides some tabs on load depending on the host application and
''' refreshes the remaining tabs' child controls as the user moves to them. The public properties
''' hold context (matter, token, accounting XML, document object, table list) that a caller sets
''' before or after showing the control. When the control loads, it removes the signature tab for
''' every host. It also drops the field tab under Word and drops the ask, ask-result, fill-in,
''' if-then-else and API-table tabs under Outlook.
''' </summary>
Public Class ucInsert

    Private _MatterGUID As Guid
    Public Property MatterGUID() As Guid
        Get
            Return _MatterGUID
        End Get
        Set(ByVal value As Guid)
            _MatterGUID = value
        End Set
    End Property

    Private _IsLegalAccountingDocument As Boolean = False
    Public Property IsLegalAccountingDocument() As Boolean
        Get
            Return _IsLegalAccountingDocument
        End Get
        Set(ByVal value As Boolean)
            _IsLegalAccountingDocument = value
        End Set
    End Property

    Private _AuthToken As String
    Public Property AuthToken() As String
        Get
            Return _AuthToken
        End Get
        Set(ByVal value As String)
            _AuthToken = value
        End Set
    End Property

    Private _LegalAccountingXML As System.Xml.Linq.XElement = Nothing
    Public Property LegalAccountingXML() As System.Xml.Linq.XElement
        Get
            Return _LegalAccountingXML
        End Get
        Set(ByVal value As System.Xml.Linq.XElement)
            _LegalAccountingXML = value
        End Set
    End Property

    Private _AllowDefaultFields As Boolean = True
    Public Property AllowDefaultFields() As Boolean
        Get
            Return _AllowDefaultFields
        End Get
        Set(ByVal value As Boolean)
            _AllowDefaultFields = value
        End Set
    End Property

    ''' <summary>
    ''' Held as Object, so no particular document type is enforced by this property.
    ''' </summary>
    Private _WordDocument As Object
    Public Property WordDocument() As Object
        Get
            Return _WordDocument
        End Get
        Set(ByVal value As Object)
            _WordDocument = value
        End Set
    End Property

    Private _ZendaLio As List(Of LEAPTable)
    Public Property ZendaLio() As List(Of LEAPTable)
        Get
            Return _ZendaLio
        End Get
        Set(ByVal value As List(Of LEAPTable))
            _ZendaLio = value
        End Set
    End Property


    Private Sub ucInsert_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The signature control's mode is set even though its tab is removed on the next line for
        ' every host type.
        UcInsertSignatureField.Mode = InsertFieldMode.Signature
        tabInsertStuff.TabPages.RemoveByKey("tpSignatures")
        ' Any other host type keeps every tab except the signatures tab.
        Select Case My.AutomationSettings.HostApplication.Type
            Case HostApplicationTypes.MicrosoftWord
                tabInsertStuff.TabPages.RemoveByKey("tpField")
            Case HostApplicationTypes.MicrosoftOutlook
                tabInsertStuff.TabPages.RemoveByKey("tpAsk")
                tabInsertStuff.TabPages.RemoveByKey("tpAskResult")
                tabInsertStuff.TabPages.RemoveByKey("tpFillin")
                tabInsertStuff.TabPages.RemoveByKey("tpIfThenElse")
                tabInsertStuff.TabPages.RemoveByKey("tpApiTables")
        End Select
    End Sub

    ''' <summary>
    ''' Enter fires on each visit to the tab, so bookmarks are reloaded every time rather than once
    ''' at load.
    ''' </summary>
    Private Sub tpAskResult_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles tpAskResult.Enter
        UserControlInsertAskResult.LoadBookmarks()
    End Sub

    Private Sub tabInsertStuff_Selected(ByVal sender As Object, ByVal e As System.Windows.Forms.TabControlEventArgs) Handles tabInsertStuff.Selected
        ' Names are compared case-insensitively, so a tab whose name differs only in case also
        ' triggers the refresh.
        If String.Compare(e.TabPage.Name, tpIfThenElse.Name, True) = 0 Then
            UserControlInsertIfThenElse.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Like the ask-result tab, bookmarks are reloaded on every visit so the list reflects the
    ''' current document.
    ''' </summary>
    Private Sub tpAsk_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles tpAsk.Enter
        UserControlInsertAsk.LoadBookmarks()
    End Sub

End Class
