' Presents the XML held in TableXml as a flat list of field records for the ILEAPTable interface.
' Reading Fields calls PopulateFields, which uses ReturnNamesAndValues to walk the tree
' recursively and collect each leaf element's dotted path and text. CreateNameFromElement builds
' that path from the leaf up to the root, adding a position suffix to elements that share their
' name with a sibling. Each pair is then wrapped in a Field element with fixed metadata. TableXml
' must be assigned before Fields is read, because ReloadTableXML loads nothing and reports
' success.
Namespace Classes.Data
    Public Class LeapAccountingDataTable
        Implements ILEAPTable

#Region "Member Variables"
        Private _TableXml As XElement
        Private _Name As String
        Private _Value As String 'Ldoc Value
        Private _DisplaySequence As Integer
        Private _IsDownloaded As Boolean
        Private _TableId As String
        Private _CardId As String
        Private _BasedOnCard As Boolean
#End Region

#Region "Properties"

        Public Property TableXml As XElement
            Get
                Return _TableXml
            End Get
            Set(value As XElement)
                _TableXml = value
            End Set
        End Property


        Public ReadOnly Property TableClassName() As String Implements ILEAPTable.TableClassName
            Get
                Return "Legal Accounting Data"
            End Get
        End Property

        Public Property Name As String Implements ILEAPTable.Name
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
            End Set
        End Property


        Public Property Value As String
            Get
                Return _Value
            End Get
            Set(value As String)
                _Value = value
            End Set
        End Property

        Public Property DisplaySequence As Integer Implements ILEAPTable.DisplaySequence
            Get
                Return _DisplaySequence
            End Get
            Set(value As Integer)
                _DisplaySequence = value
            End Set
        End Property

        Public Property IsDownloaded As Boolean Implements ILEAPTable.IsDownloaded
            Get
                Return _IsDownloaded
            End Get
            Set(value As Boolean)
                _IsDownloaded = value
            End Set
        End Property

        Public Property TableId As String Implements ILEAPTable.TableId
            Get
                Return _TableId
            End Get
            Set(value As String)
                _TableId = value
            End Set
        End Property

        Public Property CardId As String Implements ILEAPTable.CardId
            Get
                Return _CardId
            End Get
            Set(value As String)
                _CardId = value
            End Set
        End Property

        Public Property BasedOnCard As Boolean Implements ILEAPTable.BasedOnCard
            Get
                Return _BasedOnCard
            End Get
            Set(value As Boolean)
                _BasedOnCard = value
            End Set
        End Property
#End Region

#Region "Method Implementations"
        ''' <summary>
        ''' Returns Success whatever bPerformVersionCheck is, without touching TableXml, so Fields
        ''' always reflects the XML last assigned to TableXml.
        ''' </summary>
        Public Function ReloadTableXML(bPerformVersionCheck As Boolean) As LEAPFunctionResult Implements ILEAPTable.ReloadTableXML
            Return LEAPFunctionResult.Success
        End Function

        ''' <summary>
        ''' Returns the table's XML data as a list of fields.
        ''' </summary>
        ''' <value>XElement</value>
        ''' <returns>XElement</returns>
        Public ReadOnly Property Fields(bShowHidden As Boolean) As XElement Implements ILEAPTable.Fields
            Get
                ' Builds a new element on every read, so later changes to TableXml appear on the
                ' next access; bShowHidden does not affect the result.
                Return PopulateFields()
            End Get
        End Property

        ''' <summary>
        ''' Depth-first walk: elements with children are descended into, and only leaf elements
        ''' become entries, keyed by their full path. A Nothing oParent throws
        ''' NullReferenceException, and Dictionary.Add throws ArgumentException if two leaves
        ''' produce the same name.
        ''' </summary>
        Private Sub ReturnNamesAndValues(ByRef oResult As Dictionary(Of String, String), oParent As XElement)

            For Each el As XElement In oParent.Elements
                If el.HasElements Then
                    ReturnNamesAndValues(oResult, el)
                Else
                    oResult.Add(CreateNameFromElement(el), el.Value)
                End If

            Next

        End Sub

        ''' <summary>
        ''' Example: for
        ''' &lt;Root&gt;&lt;Item&gt;&lt;Amt&gt;5&lt;/Amt&gt;&lt;/Item&gt;&lt;Item&gt;&lt;Amt&gt;7&lt;/Amt&gt;&lt;/Item&gt;&lt;/Root&gt;
        ''' the first Amt gives "Root.Item.Amt" and the second gives "Root.Item.2.Amt", because only
        ''' the second Item has a preceding sibling.
        ''' </summary>
        Private Function CreateNameFromElement(ByVal oElement As XElement) As String
            Dim sResult As String = ""

            ' Building the fields needs to know if an element is collection of matching child names
            ' If so the tag name has to be appended with the record seq number to create a unique identifier

            While Not IsNothing(oElement)
                ' True when any sibling before or after this element has the same name, meaning
                ' the element belongs to a repeated group and needs a position to keep its path
                ' unique.
                If (oElement.ElementsAfterSelf.Where(Function(oRecord) oRecord.Name.ToString = oElement.Name.ToString).ToList.Count <> 0) Or (oElement.ElementsBeforeSelf.Where(Function(oRecord) oRecord.Name.ToString = oElement.Name.ToString).ToList.Count <> 0 AndAlso oElement.ElementsBeforeSelf.Count <> 0) Then
                    'We will add with a sequence number suffix
                    If oElement.ElementsBeforeSelf.Count + 1 = 1 Then
                        ' The first element in the parent has no preceding siblings, so it keeps
                        ' the bare name.
                        sResult = oElement.Name.ToString & sResult
                    Else
                        ' The suffix is the 1-based position among all siblings, including
                        ' differently named ones. For example, in <Root><X/><Item/><Item/></Root>
                        ' the two Items become Item.2 and Item.3.
                        sResult = String.Format("{0}.{1}", oElement.Name.ToString, oElement.ElementsBeforeSelf.Count + 1) & sResult
                    End If
                Else
                    'We will add with simple name if no matches for child elements
                    sResult = oElement.Name.ToString & sResult

                End If

                ' Moves up one level each pass. The root's Parent is Nothing, which ends the loop,
                ' so the root name is always the first segment.
                oElement = oElement.Parent
                If Not IsNothing(oElement) Then
                    ' Dots are placed only between levels, so the result never starts or ends with
                    ' a dot.
                    sResult = "." & sResult
                End If

            End While
            Return sResult

        End Function


        Private Function PopulateFields() As XElement

            ' Field elements are added to the copy made from this TableFields element, and that
            ' copy is what is returned.
            Dim oResult As New XElement(XName.Get("TableFields", ""))

            oResult.Add("")
            'Add fields
            Dim oFields As New XElement(oResult)

            Dim dValues As New Dictionary(Of String, String)
            ReturnNamesAndValues(dValues, Me.TableXml)

            For Each kvPair In dValues

                ' Only Name and Value vary between fields. Every Field gets TableId -1, DataType
                ' string, Sort 1, Hidden false, DeleteCode 0, JSName "Field 1", an empty JSCalc
                ' and Type Accounting_Data.
                oFields.Add(New XElement(XName.Get("Field", ""),
                                       New XElement(XName.Get("TableId", ""), "-1"),
                                       New XElement(XName.Get("Name", ""), kvPair.Key),
                                       New XElement(XName.Get("DataType", ""), "string"),
                                       New XElement(XName.Get("Sort", ""), "1"),
                                       New XElement(XName.Get("Hidden", ""), "false"),
                                       New XElement(XName.Get("DeleteCode", ""), "0"),
                                       New XElement(XName.Get("Value", ""), kvPair.Value),
                                       New XElement(XName.Get("JSName", ""), "Field 1"),
                                       New XElement(XName.Get("JSCalc", "")),
                                       New XElement(XName.Get("Type", ""), "Accounting_Data")))
            Next


            Return oFields
        End Function

#End Region

    End Class
End Namespace
