' Builds WQX XML from data rows. Helper routines append frequency classes, feeding groups and
' habit names under a section's BiologicalResultDescription. A generic writer maps each EddColumn
' of a row to elements along the column's XmlXPath. A post-process step adds a header and
' namespace declarations once the tree is complete. Every writer finds an existing parent element
' by XPath through the shared XmlNamespaceManager, creates it only when absent, and appends
' children after whatever is already there, so the order in which the Save routines run decides
' element order.
Imports EarthSoft.EDP
Imports System.Xml

Partial Public Class ALLAFENHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' These fields together identify one test within dt_test; GetTestID compares all of them.
    ''' A value type, so copies compare field by field through ValueType.Equals. ToString lists all
    ''' nine fields.
    ''' </summary>
    Protected Structure WqxTestAlternateKey
        Public sample_id As Integer
        Public analytic_method As String
        ''' <summary>
        ''' Being a Date, this field includes the time of day in comparisons, so two analyses on one
        ''' day at different times give different keys.
        ''' </summary>
        Public analysis_date As Date
        Public fraction As String
        Public column_number As String
        Public test_type As String
        Public biological_intent As String
        Public taxon As String
        Public Unidentified_Species As String

        Public Overrides Function ToString() As String
            ' String.Format prints a Nothing string field as empty text, so a partly filled key
            ' still lists all nine labels; analysis_date uses the current culture's default date
            ' format.
            Return (String.Format("sample_id={0}; analytic_method={1}; analysis_date={2}; fraction={3}; column_number={4}; test_type={5}; biological_intent={6}; taxon={7}; Unidentified_Species={8}", sample_id, analytic_method, analysis_date, fraction, column_number, test_type, biological_intent, taxon, Unidentified_Species))
        End Function
    End Structure

#Region "SaveToWQX. THIS IS WHERE ALL THE PROCESSING GOES ON"

    ''' <summary>
    ''' Gets or creates the BiologicalResultDescription under sectionNode. Then, for each slot 1 to
    ''' 3 that HasFrequencyValue accepts, it appends a new FrequencyClassInformation holding only
    ''' the parts whose columns are non-null. Existing FrequencyClassInformation elements are never
    ''' reused, so a second call for the same row adds another set. Example: slot 2 with only
    ''' Frequency_Class_Lower_Bound_2 = 5 yields one FrequencyClassInformation containing just
    ''' LowerClassBoundValue 5. The table must have all twelve Frequency_Class_* columns, since
    ''' DataRow.IsNull throws for an unknown column name.
    ''' </summary>
    Private Sub SaveFrequencyClassDescriptor(ByRef sectionNode As XmlNode, eddRow As DataRow, ByRef xDoc As XmlDocument, xNsp As XmlNamespaceManager)

        ' The lookup is relative to sectionNode, so a BiologicalResultDescription elsewhere in the
        ' document is not found and a new one is made here.
        Dim resultDescriptionNode As XmlNode = sectionNode.SelectSingleNode("./BiologicalResultDescription", xNsp)

        If resultDescriptionNode Is Nothing Then
            ' Created with no namespace and appended last, so it follows any children sectionNode
            ' already has.
            resultDescriptionNode = xDoc.CreateElement("BiologicalResultDescription", Nothing)
            sectionNode.AppendChild(resultDescriptionNode)

        End If

        ' i is appended to each column prefix, giving names such as Frequency_Class_Descriptor_1
        ' through Frequency_Class_Descriptor_3.
        For i = 1 To 3
            ' A slot with all four columns null produces no element at all, rather than an empty
            ' FrequencyClassInformation.
            If HasFrequencyValue(eddRow, i) Then
                Dim FrequencyClassInformationNode As XmlNode = xDoc.CreateElement("FrequencyClassInformation", Nothing)
                resultDescriptionNode.AppendChild(FrequencyClassInformationNode)

                Dim childNode As XmlNode
                Dim textNode As XmlNode

                ' The children are written in a fixed order (descriptor code, unit, lower bound,
                ' upper bound), whatever order the columns have in the table.
                If Not eddRow.IsNull("Frequency_Class_Descriptor_" & i) Then
                    childNode = xDoc.CreateElement("FrequencyClassDescriptorCode", Nothing)
                    textNode = xDoc.CreateNode(XmlNodeType.Text, Nothing, Nothing)
                    ' ToString writes the value in its default text form; if a bound column is
                    ' numeric, its text follows the current culture's number format.
                    textNode.Value = eddRow("Frequency_Class_Descriptor_" & i).ToString
                    childNode.AppendChild(textNode)
                    FrequencyClassInformationNode.AppendChild(childNode)
                End If

                If Not eddRow.IsNull("Frequency_Class_Bounds_Unit_" & i) Then
                    childNode = xDoc.CreateElement("FrequencyClassDescriptorUnitCode", Nothing)
                    textNode = xDoc.CreateNode(XmlNodeType.Text, Nothing, Nothing)
                    textNode.Value = eddRow("Frequency_Class_Bounds_Unit_" & i).ToString
                    childNode.AppendChild(textNode)

                    FrequencyClassInformationNode.AppendChild(childNode)
                End If

                If Not eddRow.IsNull("Frequency_Class_Lower_Bound_" & i) Then
                    childNode = xDoc.CreateElement("LowerClassBoundValue", Nothing)
                    textNode = xDoc.CreateNode(XmlNodeType.Text, Nothing, Nothing)
                    textNode.Value = eddRow("Frequency_Class_Lower_Bound_" & i).ToString
                    childNode.AppendChild(textNode)
                    FrequencyClassInformationNode.AppendChild(childNode)
                End If
                If Not eddRow.IsNull("Frequency_Class_Upper_Bound_" & i) Then
                    childNode = xDoc.CreateElement("UpperClassBoundValue", Nothing)
                    textNode = xDoc.CreateNode(XmlNodeType.Text, Nothing, Nothing)
                    textNode.Value = eddRow("Frequency_Class_Upper_Bound_" & i).ToString
                    childNode.AppendChild(textNode)
                    FrequencyClassInformationNode.AppendChild(childNode)
                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Adds up to three FunctionalFeedingGroupName elements under
    ''' sectionNode/BiologicalResultDescription/TaxonomicDetails, creating either level that is
    ''' missing. When all three columns are null it returns before touching the tree, so no empty
    ''' BiologicalResultDescription or TaxonomicDetails is left behind.
    ''' </summary>
    Private Sub SaveFunctionalFeedingGroup(ByRef sectionNode As XmlNode, eddRow As DataRow, ByRef xDoc As XmlDocument, xNsp As XmlNamespaceManager)

        If eddRow.IsNull("Functional_Feeding_Group_1") AndAlso eddRow.IsNull("Functional_Feeding_Group_2") AndAlso eddRow.IsNull("Functional_Feeding_Group_3") Then
            Exit Sub
        End If

        ' After the following block the variable no longer holds the BiologicalResultDescription
        ' but the TaxonomicDetails element inside it, which is where names are appended.
        Dim resultDescriptionNode As XmlNode = sectionNode.SelectSingleNode("./BiologicalResultDescription", xNsp)

        If resultDescriptionNode Is Nothing Then
            resultDescriptionNode = xDoc.CreateElement("BiologicalResultDescription", Nothing)
            sectionNode.AppendChild(resultDescriptionNode)
            Dim taxonDetailsNode As XmlNode = xDoc.CreateElement("TaxonomicDetails", Nothing)
            resultDescriptionNode.AppendChild(taxonDetailsNode)
            resultDescriptionNode = taxonDetailsNode

        Else
            Dim taxonDetailsNode As XmlNode = resultDescriptionNode.SelectSingleNode("./TaxonomicDetails", xNsp)
            If taxonDetailsNode Is Nothing Then
                ' A newly created TaxonomicDetails goes after any existing children, such as
                ' FrequencyClassInformation elements written by SaveFrequencyClassDescriptor.
                taxonDetailsNode = xDoc.CreateElement("TaxonomicDetails", Nothing)
                resultDescriptionNode.AppendChild(taxonDetailsNode)
                resultDescriptionNode = taxonDetailsNode
            Else
                resultDescriptionNode = taxonDetailsNode
            End If

        End If

        ' Names are appended after anything already in TaxonomicDetails, so the order of the Save
        ' calls decides element order. If this runs before SaveHabitName, feeding groups precede
        ' habits.
        For i = 1 To 3
            ' Null slots are skipped without leaving gaps, so groups 1 and 3 give two consecutive
            ' FunctionalFeedingGroupName elements.
            If Not eddRow.IsNull("Functional_Feeding_Group_" & i) Then
                Dim childNode As XmlNode = xDoc.CreateElement("FunctionalFeedingGroupName", Nothing)
                resultDescriptionNode.AppendChild(childNode)
                Dim textNode As XmlNode = xDoc.CreateNode(XmlNodeType.Text, Nothing, Nothing)
                textNode.Value = eddRow("Functional_Feeding_Group_" & i).ToString
                childNode.AppendChild(textNode)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Follows the same steps as SaveFunctionalFeedingGroup for the Habit_Name_1 to Habit_Name_3
    ''' columns. It returns early when all three are null; otherwise it finds or creates
    ''' BiologicalResultDescription and its TaxonomicDetails and appends one HabitName per non-null
    ''' column. Both methods reuse the same TaxonomicDetails element, so their names end up side by
    ''' side in call order.
    ''' </summary>
    Private Sub SaveHabitName(ByRef sectionNode As XmlNode, eddRow As DataRow, ByRef xDoc As XmlDocument, xNsp As XmlNamespaceManager)

        If eddRow.IsNull("Habit_Name_1") AndAlso eddRow.IsNull("Habit_Name_2") AndAlso eddRow.IsNull("Habit_Name_3") Then
            Exit Sub
        End If

        Dim resultDescriptionNode As XmlNode = sectionNode.SelectSingleNode("./BiologicalResultDescription", xNsp)

        If resultDescriptionNode Is Nothing Then
            resultDescriptionNode = xDoc.CreateElement("BiologicalResultDescription", Nothing)
            sectionNode.AppendChild(resultDescriptionNode)
            Dim taxonDetailsNode As XmlNode = xDoc.CreateElement("TaxonomicDetails", Nothing)
            resultDescriptionNode.AppendChild(taxonDetailsNode)
            resultDescriptionNode = taxonDetailsNode

        Else
            Dim taxonDetailsNode As XmlNode = resultDescriptionNode.SelectSingleNode("./TaxonomicDetails", xNsp)
            If taxonDetailsNode Is Nothing Then
                taxonDetailsNode = xDoc.CreateElement("TaxonomicDetails", Nothing)
                resultDescriptionNode.AppendChild(taxonDetailsNode)
                resultDescriptionNode = taxonDetailsNode
            Else
                resultDescriptionNode = taxonDetailsNode
            End If

        End If

        For i = 1 To 3
            ' A slot holding an empty string is not null, so it still produces an HabitName
            ' element with empty text.
            If Not eddRow.IsNull("Habit_Name_" & i) Then
                Dim childNode As XmlNode = xDoc.CreateElement("HabitName", Nothing)
                resultDescriptionNode.AppendChild(childNode)
                Dim textNode As XmlNode = xDoc.CreateNode(XmlNodeType.Text, Nothing, Nothing)
                textNode.Value = eddRow("Habit_Name_" & i).ToString
                childNode.AppendChild(textNode)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Returns False only when all four columns for the slot are null; one non-null column, even an
    ''' empty string, is enough for True. Example: index 3 with only Frequency_Class_Upper_Bound_3
    ''' set returns True.
    ''' </summary>
    Private Function HasFrequencyValue(eddrow As DataRow, index As Integer) As Boolean

        If (eddrow.IsNull("Frequency_Class_Descriptor_" & index) AndAlso eddrow.IsNull("Frequency_Class_Bounds_Unit_" & index) AndAlso eddrow.IsNull("Frequency_Class_Lower_Bound_" & index)) AndAlso eddrow.IsNull("Frequency_Class_Upper_Bound_" & index) Then
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Walks a slash-separated path from the document root, reusing each element that exists and
    ''' creating each one that doesn't, and returns the deepest node. The first real token must name
    ''' the root: on an empty document it creates the root, on a matching root it starts there, and
    ''' on any other root it returns Nothing. Example: '/wqx:WQX/Organization' on an empty document
    ''' yields tokens '', 'WQX' and 'Organization'. It creates WQX with an Organization child and
    ''' returns Organization.
    ''' </summary>
    Private Shared Function CreateNodePath(ByRef xdoc As XmlDocument, xNsp As XmlNamespaceManager, path As String) As XmlNode
        Dim lastNode As XmlNode = Nothing
        Dim tokens As String() = path.Split("/"c)
        For Each token As String In tokens
            Dim tag As String = token.Trim
            Dim parts As String() = tag.Split(":"c)
            ' Only the part after the first colon is kept, so created elements carry no prefix and
            ' no namespace.
            If parts.Length > 1 Then tag = parts(1)

            ' Blank tokens, such as the one before a leading slash, are skipped; a path with no
            ' real token leaves lastNode as Nothing, and that is returned.
            If tag.Length > 0 Then
                If lastNode Is Nothing Then
                    If xdoc.DocumentElement Is Nothing Then
                        Dim newNode As XmlNode = xdoc.CreateElement(tag, Nothing)
                        xdoc.AppendChild(newNode)
                        lastNode = newNode
                    Else
                        If xdoc.DocumentElement.LocalName = tag Then
                            lastNode = xdoc.DocumentElement
                        Else
                            Return Nothing
                        End If
                    End If

                Else
                    ' The unprefixed name in XPath matches elements in no namespace; the first
                    ' matching child is reused, so the walk never branches.
                    Dim childNode As XmlNode = lastNode.SelectSingleNode("./" & tag, xNsp)
                    If childNode Is Nothing Then
                        Dim newChildNode As XmlNode = xdoc.CreateNode(XmlNodeType.Element, tag, Nothing)
                        lastNode.AppendChild(newChildNode)
                        lastNode = newChildNode
                    Else
                        lastNode = childNode
                    End If
                End If
            End If
        Next
        Return lastNode
    End Function

    ''' <summary>
    ''' Writes one data row into sectionNode by going through every column of its table; columns
    ''' that are not EddColumn, are null, or hold empty text are skipped. A Place_Code value goes to
    ''' the section's parent element, placed according to that parent's name. Every other column is
    ''' placed along the first alternative of its XmlXPath, relative to sectionNode. Intermediate
    ''' elements on that path are reused or created, and the last element is added with the trimmed
    ''' value unless a same-named sibling already holds that exact text.
    ''' </summary>
    Private Shared Sub SaveBinaryObjectRow(eddRow As DataRow, ByRef sectionNode As XmlNode, ByRef xDoc As XmlDocument, xNsp As XmlNamespaceManager)
        For Each col As DataColumn In eddRow.Table.Columns
            ' Reset for every column, so each column's path starts again from sectionNode rather
            ' than where the previous column ended.
            Dim currentNode As XmlNode = sectionNode
            Dim edc As EddColumn = TryCast(col, EddColumn)
            If edc IsNot Nothing Then
                If eddRow.IsNull(edc.ColumnName) Then Continue For
                ' The empty check uses the untrimmed text; trimming happens only when the value is
                ' written further down.
                If eddRow(edc.ColumnName).ToString.Length <= 0 Then Continue For

                If col.ColumnName = "Place_Code" Then
                    Dim placeCode As String = eddRow(col.ColumnName).ToString
                    Dim childNode As XmlNode = Nothing
                    Dim textNode As XmlNode = Nothing
                    Dim orgNode As XmlNode
                    ' The parent's name is lowercased before matching, so 'Organization' and
                    ' 'organization' take the same branch; a parent with any other name leaves
                    ' Place_Code unwritten.
                    Select Case sectionNode.ParentNode.LocalName.ToLower
                        Case "organization"
                            orgNode = sectionNode.ParentNode
                            Dim organizationDescriptionNode As XmlNode = orgNode.SelectSingleNode(String.Format("./OrganizationDescription/OrganizationIdentifier[text()={0}] | ./OrganizationDescription", XPathLiteral(placeCode)), xNsp)
                            If organizationDescriptionNode Is Nothing Then
                                organizationDescriptionNode = orgNode.SelectSingleNode(String.Format("./OrganizationDescription"), xNsp)
                                If organizationDescriptionNode Is Nothing Then
                                    Dim newOrgDescription As XmlNode = xDoc.CreateElement("OrganizationDescription", Nothing)
                                    orgNode.AppendChild(newOrgDescription)
                                    organizationDescriptionNode = newOrgDescription
                                End If
                                ' A new OrganizationIdentifier goes into the existing
                                ' OrganizationDescription or the one just created under the
                                ' parent, not under sectionNode.
                                childNode = xDoc.CreateElement("OrganizationIdentifier", Nothing)
                                textNode = xDoc.CreateNode(XmlNodeType.Text, Nothing, Nothing)
                                textNode.Value = placeCode
                                childNode.AppendChild(textNode)
                                organizationDescriptionNode.AppendChild(childNode)
                            End If

                        Case "projects"
                            Dim projectNode As XmlNode = sectionNode.ParentNode
                            ' Project_ID sits directly under the parent, and one with the same
                            ' text stops a second copy, so rows sharing one Place_Code give a
                            ' single element.
                            Dim projectId As XmlNode = projectNode.SelectSingleNode(String.Format("./Project_ID[text()={0}]", XPathLiteral(placeCode)), xNsp)
                            If projectId Is Nothing Then
                                childNode = xDoc.CreateElement("Project_ID", Nothing)
                                textNode = xDoc.CreateNode(XmlNodeType.Text, Nothing, Nothing)
                                textNode.Value = placeCode
                                childNode.AppendChild(textNode)
                                projectNode.AppendChild(childNode)
                            End If

                        Case "locations"
                            Dim locationNode As XmlNode = sectionNode.ParentNode

                            ' The duplicate check looks only inside MonitoringLocationIdentity,
                            ' and a new Location_ID joins the first such element, which is created
                            ' if absent.
                            Dim locationIdentityNode As XmlNode = locationNode.SelectSingleNode(String.Format("./MonitoringLocationIdentity/Location_ID[text()={0}]", XPathLiteral(placeCode)), xNsp)
                            If locationIdentityNode Is Nothing Then
                                locationIdentityNode = locationNode.SelectSingleNode(String.Format("./MonitoringLocationIdentity"), xNsp)
                                If locationIdentityNode Is Nothing Then
                                    Dim newLocationIdentity As XmlNode = xDoc.CreateElement("MonitoringLocationIdentity", Nothing)
                                    locationNode.AppendChild(newLocationIdentity)
                                    locationIdentityNode = newLocationIdentity
                                End If
                                childNode = xDoc.CreateElement("Location_ID", Nothing)
                                textNode = xDoc.CreateNode(XmlNodeType.Text, Nothing, Nothing)
                                textNode.Value = placeCode
                                childNode.AppendChild(textNode)
                                locationIdentityNode.AppendChild(childNode)
                            End If

                        Case "activities"
                            Dim activityNode As XmlNode = sectionNode.ParentNode

                            ' Same pattern as locations: Activity_ID goes into the first
                            ' ActivityDescription under the parent, and one with matching text
                            ' already there suppresses the write.
                            Dim activityDescriptionNode As XmlNode = activityNode.SelectSingleNode(String.Format("./ActivityDescription/Activity_ID[text()={0}]", XPathLiteral(placeCode)), xNsp)
                            If activityDescriptionNode Is Nothing Then
                                activityDescriptionNode = activityNode.SelectSingleNode(String.Format("./ActivityDescription"), xNsp)
                                If activityDescriptionNode Is Nothing Then
                                    Dim newActivityDescription As XmlNode = xDoc.CreateElement("ActivityDescription", Nothing)
                                    activityNode.AppendChild(newActivityDescription)
                                    activityDescriptionNode = newActivityDescription
                                End If
                                childNode = xDoc.CreateElement("Activity_ID", Nothing)
                                textNode = xDoc.CreateNode(XmlNodeType.Text, Nothing, Nothing)
                                textNode.Value = placeCode
                                childNode.AppendChild(textNode)
                                activityDescriptionNode.AppendChild(childNode)
                            End If

                        Case "wqx"
                            ' Under a wqx parent the Identifier is appended to sectionNode itself,
                            ' with no check for an existing one, so each row with a Place_Code
                            ' adds another.
                            childNode = xDoc.CreateElement("Identifier", Nothing)
                            textNode = xDoc.CreateNode(XmlNodeType.Text, Nothing, Nothing)
                            textNode.Value = placeCode
                            childNode.AppendChild(textNode)
                            sectionNode.AppendChild(childNode)
                    End Select
                Else
                    ' Only the first alternative of a '|'-separated XmlXPath is used and the rest
                    ' are ignored. Example: 'A/B | C' writes to A/B.
                    Dim xpathoptions() As String = edc.XmlXPath.Split("|"c)
                    If xpathoptions.Length = 0 OrElse xpathoptions(0).Length = 0 Then Continue For

                    ' Segments are taken as element names exactly as written. Example:
                    ' './Site/Name' gives the segments '.', 'Site' and 'Name'.
                    Dim xpaths() As String = xpathoptions(0).Trim.Split("/"c)

                    For pathIndex As Integer = 0 To xpaths.Length - 1
                        Dim xpath As String = xpaths(pathIndex)

                        ' Both '.' and '..' are skipped without moving currentNode, so '..' does
                        ' not climb to the parent.
                        If xpath = "." Then Continue For
                        If xpath = ".." Then Continue For

                        ' The final segment is the element that carries the value; earlier
                        ' segments only position currentNode.
                        If pathIndex = xpaths.Length - 1 Then
                            'last one. lop off to create here
                            Dim elementNode As XmlNode = xDoc.CreateNode(XmlNodeType.Element, xpath, Nothing)

                            Dim value As String = eddRow(edc.ColumnName).ToString.Trim
                            ' A sibling with the same name and identical text stops the write, so
                            ' equal values from several rows give one element while different
                            ' values give separate siblings. Example: 'Lake' twice yields one Name
                            ' element; 'Lake' and 'Pond' yield two.
                            Dim existingNode As XmlNode = currentNode.SelectSingleNode(String.Format("./{0}[text()={1}]", xpath, XPathLiteral(value)), xNsp)
                            If Not existingNode Is Nothing Then Continue For

                            Dim valuenode As XmlNode = xDoc.CreateNode(XmlNodeType.Text, Nothing, Nothing)
                            valuenode.Value = value
                            elementNode.AppendChild(valuenode)
                            currentNode.AppendChild(elementNode)
                        Else
                            Try
                                ' The first existing child of that name is reused, so later
                                ' columns sharing a path prefix add their leaf elements under the
                                ' same parent.
                                Dim childNode As XmlNode = currentNode.SelectSingleNode(String.Format("./{0}", xpath), xNsp)
                                If Not childNode Is Nothing Then
                                    currentNode = childNode
                                    Continue For
                                End If

                                Dim newChild As XmlNode = xDoc.CreateNode(XmlNodeType.Element, xpath, Nothing)
                                currentNode.AppendChild(newChild)
                                currentNode = newChild
                            Catch ex As Exception

                            End Try
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The value as an XPath string literal: in single quotes, in double quotes when it holds a
    ''' single quote, or joined by concat() when it holds both.
    ''' </summary>
    Private Shared Function XPathLiteral(ByVal value As String) As String
        ' Example of the third case: a'b"c becomes concat('a', "'", 'b"c'), with each single quote
        ' moved into its own double-quoted piece.
        If Not value.Contains("'") Then Return "'" & value & "'"
        If Not value.Contains("""") Then Return """" & value & """"
        Return "concat('" & value.Replace("'", "', ""'"", '") & "')"
    End Function

    ''' <summary>
    ''' Four values, Content, Name, Date and Type, numbered 0 to 3 by default.
    ''' </summary>
    Private Enum ColumnType
        Content
        Name
        [Date]
        Type
    End Enum

#End Region

#Region "Saving WQX Post Process"
    ''' <summary>
    ''' Finishes the built document. With a root named Document it prepends a Header holding fixed
    ''' Author, Organization, Title, DataService and ContactInfo text, the local creation time and
    ''' an empty Notification. It then declares namespaces: a WQX root gets the WQX namespace. Any
    ''' other root gets the document namespace, and the first WQX element below it, if any, gets the
    ''' WQX namespace. A document with no root is left unchanged.
    ''' </summary>
    Public Overrides Sub SavingPostProcess(filename As String, ByRef xDoc As XmlDocument, xNsp As XmlNamespaceManager)

        If xDoc.DocumentElement Is Nothing Then Exit Sub
        If xDoc.DocumentElement.LocalName = "Document" Then
            Dim headerNode As XmlNode = xDoc.DocumentElement.SelectSingleNode("./Header", xNsp)
            ' An existing Header ends the whole method, including the namespace steps below, so
            ' repeated calls on a Document root add nothing more.
            If Not headerNode Is Nothing Then Exit Sub
            headerNode = xDoc.CreateElement("Header", Nothing)
            ' PrependChild makes Header the root's first child, ahead of everything the Save
            ' routines appended.
            xDoc.DocumentElement.PrependChild(headerNode)


            Dim cnode As XmlNode = xDoc.CreateElement("Author", Nothing)
            headerNode.AppendChild(cnode)
            Dim tNode As XmlNode = xDoc.CreateNode(XmlNodeType.Text, Nothing, Nothing)
            tNode.Value = "EDP"
            cnode.AppendChild(tNode)

            cnode = xDoc.CreateElement("Organization", Nothing)
            headerNode.AppendChild(cnode)
            tNode = xDoc.CreateNode(XmlNodeType.Text, Nothing, Nothing)
            tNode.Value = "Org"
            cnode.AppendChild(tNode)

            cnode = xDoc.CreateElement("Title", Nothing)
            headerNode.AppendChild(cnode)
            tNode = xDoc.CreateNode(XmlNodeType.Text, Nothing, Nothing)
            tNode.Value = "WQX"
            cnode.AppendChild(tNode)

            cnode = xDoc.CreateElement("CreationTime", Nothing)
            headerNode.AppendChild(cnode)
            tNode = xDoc.CreateNode(XmlNodeType.Text, Nothing, Nothing)
            ' DateTime.Now.ToString gives local time in the current culture's general format, so
            ' the text varies with machine settings.
            tNode.Value = DateTime.Now.ToString
            cnode.AppendChild(tNode)

            cnode = xDoc.CreateElement("DataService", Nothing)
            headerNode.AppendChild(cnode)
            tNode = xDoc.CreateNode(XmlNodeType.Text, Nothing, Nothing)
            tNode.Value = "WQX"
            cnode.AppendChild(tNode)

            cnode = xDoc.CreateElement("ContactInfo", Nothing)
            headerNode.AppendChild(cnode)
            tNode = xDoc.CreateNode(XmlNodeType.Text, Nothing, Nothing)
            tNode.Value = "Contact Info"
            cnode.AppendChild(tNode)

            ' Notification is left empty, with no text node.
            cnode = xDoc.CreateElement("Notification", Nothing)
            headerNode.AppendChild(cnode)

        End If
        If xDoc.DocumentElement.LocalName = "WQX" Then
            ' Only the attribute is added; the NamespaceURI of elements already in the tree is not
            ' changed by it.
            Dim xmlns As XmlAttribute = xDoc.CreateAttribute("xmlns")
            xmlns.Value = "http://www.exchangenetwork.net/schema/wqx/2"
            xDoc.DocumentElement.Attributes.Append(xmlns)
        Else
            Dim xmlns As XmlAttribute = xDoc.CreateAttribute("xmlns")
            xmlns.Value = "http://www.exchangenetwork.net/schema/v1.0/ExchangeNetworkDocument.xsd"
            xDoc.DocumentElement.Attributes.Append(xmlns)
            ' '//WQX' finds the first WQX element anywhere in the document; a root named something
            ' other than WQX or Document also takes this branch.
            Dim wqxNode As XmlNode = xDoc.SelectSingleNode("//WQX", xNsp)
            If Not wqxNode Is Nothing Then
                xmlns = xDoc.CreateAttribute("xmlns")
                xmlns.Value = "http://www.exchangenetwork.net/schema/wqx/2"
                wqxNode.Attributes.Append(xmlns)
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Named zero-based positions 0 through 43 for a location record's fields, one constant per
    ''' field in order, with no gaps; the structure holds only constants.
    ''' </summary>
    Private Structure Locations_
        Public Const Org_Code As Integer = 0
        Public Const Park_Code As Integer = 1
        Public Const Location_ID As Integer = 2
        Public Const Location_Name As Integer = 3
        Public Const Location_Type As Integer = 4
        Public Const Latitude As Integer = 5
        Public Const Longitude As Integer = 6
        Public Const Lat_Lon_Method As Integer = 7
        Public Const Lat_Lon_Datum As Integer = 8
        Public Const Source_Map_Scale_Numeric As Integer = 9
        Public Const Lat_Lon_Accuracy As Integer = 10
        Public Const Lat_Lon_Accuracy_Unit As Integer = 11
        Public Const Location_Description As Integer = 12
        Public Const Travel_Directions As Integer = 13
        Public Const Location_Purpose As Integer = 14
        Public Const Establishment_Date As Integer = 15
        Public Const HUC8_Code As Integer = 16
        Public Const HUC12_Code As Integer = 17
        Public Const Alternate_Location_ID As Integer = 18
        Public Const Alternate_Location_ID_Context As Integer = 19
        Public Const Elevation As Integer = 20
        Public Const Elevation_Unit As Integer = 21
        Public Const Elevation_Method As Integer = 22
        Public Const Elevation_Datum As Integer = 23
        Public Const Elevation_Accuracy As Integer = 24
        Public Const Elevation_Accuracy_Unit As Integer = 25
        Public Const Country_Code As Integer = 26
        Public Const State_Code As Integer = 27
        Public Const County_Code As Integer = 28
        Public Const Drainage_Area As Integer = 29
        Public Const Drainage_Area_Unit As Integer = 30
        Public Const Contributing_Area As Integer = 31
        Public Const Contributing_Area_Unit As Integer = 32
        Public Const Tribal_Land_Indicator As Integer = 33
        Public Const Tribal_Land_Name As Integer = 34
        Public Const Well_ID As Integer = 35
        Public Const Well_Type As Integer = 36
        Public Const Aquifer_Name As Integer = 37
        Public Const Formation_Type As Integer = 38
        Public Const Well_Hole_Depth As Integer = 39
        Public Const Well_Hole_Depth_Unit As Integer = 40
        Public Const Well_Status As Integer = 41
        Public Const Public_Latitude As Integer = 42
        Public Const Public_Longitude As Integer = 43
    End Structure

    ''' <summary>
    ''' Positions 0 to 13 for a project record, in the same scheme as Locations_.
    ''' </summary>
    Private Structure Projects_
        Public Const Org_Code As Integer = 0
        Public Const Project_ID As Integer = 1
        Public Const Project_Name As Integer = 2
        Public Const Project_Description As Integer = 3
        Public Const Project_Start_Date As Integer = 4
        Public Const Project_Duration As Integer = 5
        Public Const Project_Type As Integer = 6
        Public Const QAPP_Summary As Integer = 7
        Public Const QAPP_Approved_Indicator As Integer = 8
        Public Const QAPP_Approval_Agency_Name As Integer = 9
        Public Const Study_Area_Description As Integer = 10
        Public Const Design_Sampling_Summary As Integer = 11
        Public Const Measurement_Quality_Objectives As Integer = 12
        Public Const Contact As Integer = 13
    End Structure

    ''' <summary>
    ''' Positions 0 to 62 for an activity record; Org_Code, Project_ID and Location_ID lead it as
    ''' they lead Indices_, at the same numbers.
    ''' </summary>
    Private Structure Activities_
        Public Const Org_Code As Integer = 0
        Public Const Project_ID As Integer = 1
        Public Const Location_ID As Integer = 2
        Public Const Activity_ID As Integer = 3
        Public Const Activity_Type As Integer = 4
        Public Const Medium As Integer = 5
        Public Const Medium_Subdivision As Integer = 6
        Public Const Assemblage_Sampled_Name As Integer = 7
        Public Const Activity_Start_Date As Integer = 8
        Public Const Activity_Start_Time As Integer = 9
        Public Const Activity_Start_Time_Zone As Integer = 10
        Public Const Activity_End_Date As Integer = 11
        Public Const Activity_End_Time As Integer = 12
        Public Const Activity_End_Time_Zone As Integer = 13
        Public Const Activity_Relative_Depth As Integer = 14
        Public Const Activity_Depth As Integer = 15
        Public Const Activity_Depth_Unit As Integer = 16
        Public Const Activity_Upper_Depth As Integer = 17
        Public Const Activity_Lower_Depth As Integer = 18
        Public Const Activity_Depth_Reference As Integer = 19
        Public Const Additional_Location_Info As Integer = 20
        Public Const Activity_Sampler As Integer = 21
        Public Const Activity_Recorder As Integer = 22
        Public Const Custody_ID As Integer = 23
        Public Const Activity_Conducting_Organization As Integer = 24
        Public Const Station_Visit_Comment As Integer = 25
        Public Const Activity_Comment As Integer = 26
        Public Const Collection_Method_ID As Integer = 27
        Public Const Collection_Equipment_Name As Integer = 28
        Public Const Collection_Equipment_Description As Integer = 29
        Public Const Gear_Deployment As Integer = 30
        Public Const Container_Type As Integer = 31
        Public Const Container_Color As Integer = 32
        Public Const Container_Size As Integer = 33
        Public Const Container_Size_Unit As Integer = 34
        Public Const Preparation_Method_ID As Integer = 35
        Public Const Chemical_Preservative As Integer = 36
        Public Const Thermal_Preservative As Integer = 37
        Public Const Transport_Storage_Description As Integer = 38
        Public Const Activity_Group_ID As Integer = 39
        Public Const Activity_Group_Name As Integer = 40
        Public Const Activity_Group_Type As Integer = 41
        Public Const Collection_Duration As Integer = 42
        Public Const Collection_Duration_Unit As Integer = 43
        Public Const Sampling_Component_Name As Integer = 44
        Public Const Sampling_Component_Place_In_Series As Integer = 45
        Public Const Reach_Length As Integer = 46
        Public Const Reach_Length_Unit As Integer = 47
        Public Const Reach_Width As Integer = 48
        Public Const Reach_Width_Unit As Integer = 49
        Public Const Pass_Count As Integer = 50
        Public Const Net_Type As Integer = 51
        Public Const Net_Surface_Area As Integer = 52
        Public Const Net_Surface_Area_Unit As Integer = 53
        Public Const Net_Mesh_Size As Integer = 54
        Public Const Net_Mesh_Size_Unit As Integer = 55
        Public Const Boat_Speed As Integer = 56
        Public Const Boat_Speed_Unit As Integer = 57
        Public Const Current_Speed As Integer = 58
        Public Const Current_Speed_Unit As Integer = 59
        Public Const Toxicity_Test_Type As Integer = 60
        Public Const Collection_Effort As Integer = 61
        Public Const Collection_Effort_Gear_Type As Integer = 62
    End Structure

    ''' <summary>
    ''' Positions 0 to 16 for an index record; positions 9 to 16 name the same file and resource
    ''' fields that Metrics_ holds at 8 to 15.
    ''' </summary>
    Private Structure Indices_
        Public Const Org_Code As Integer = 0
        Public Const Project_ID As Integer = 1
        Public Const Location_ID As Integer = 2
        Public Const Bio_Habitat_Index_ID As Integer = 3
        Public Const Index_ID As Integer = 4
        Public Const Index_Score As Integer = 5
        Public Const Index_Qualifier_Code As Integer = 6
        Public Const Index_Comment As Integer = 7
        Public Const Index_Calculated_Date As Integer = 8
        Public Const File_Name_or_Resource_ID As Integer = 9
        Public Const Resource_Date As Integer = 10
        Public Const Resource_Title_Name As Integer = 11
        Public Const Resource_Creator_Name As Integer = 12
        Public Const Resource_Publisher_Name As Integer = 13
        Public Const Resource_Publication_Year As Integer = 14
        Public Const Resource_Volume_Pages As Integer = 15
        Public Const Resource_Subject_Text As Integer = 16
    End Structure

    ''' <summary>
    ''' Positions 0 to 15 for a metric record; a resource field taken from both Indices_ and
    ''' Metrics_ needs each structure's own constant, since the two differ by one.
    ''' </summary>
    Private Structure Metrics_
        Public Const Org_Code As Integer = 0
        Public Const Activity_ID As Integer = 1
        Public Const Metric_ID As Integer = 2
        Public Const Metric_Value As Integer = 3
        Public Const Metric_Value_Unit As Integer = 4
        Public Const Metric_Score As Integer = 5
        Public Const Metric_Comment As Integer = 6
        Public Const Index_ID As Integer = 7
        Public Const File_Name_or_Resource_ID As Integer = 8
        Public Const Resource_Date As Integer = 9
        Public Const Resource_Title_Name As Integer = 10
        Public Const Resource_Creator_Name As Integer = 11
        Public Const Resource_Publisher_Name As Integer = 12
        Public Const Resource_Publication_Year As Integer = 13
        Public Const Resource_Volume_Pages As Integer = 14
        Public Const Resource_Subject_Text As Integer = 15
    End Structure

    ''' <summary>
    ''' Positions 0 to 15 for a file record, with Place_Type and Place_Code at 3 and 4.
    ''' </summary>
    Private Structure Files_
        Public Const Org_Code As Integer = 0
        Public Const File_Name_or_Resource_ID As Integer = 1
        Public Const File_Type As Integer = 2
        Public Const Place_Type As Integer = 3
        Public Const Place_Code As Integer = 4
        Public Const Place_Subcode As Integer = 5
        Public Const File_Date As Integer = 6
        Public Const File_Confidential As Integer = 7
        Public Const Title As Integer = 8
        Public Const Author As Integer = 9
        Public Const Publisher As Integer = 10
        Public Const Publication_Year As Integer = 11
        Public Const Volume_Pages As Integer = 12
        Public Const Comments As Integer = 13
        Public Const Citation_Included As Integer = 14
        Public Const File_Content As Integer = 15
    End Structure

    ''' <summary>
    ''' Positions 0 to 16 for an activity site record; its coordinate and elevation fields repeat
    ''' those of Locations_ under different numbers, such as Latitude at 2 here and 5 there.
    ''' </summary>
    Private Structure ActivitySites_
        Public Const Org_Code As Integer = 0
        Public Const Activity_ID As Integer = 1
        Public Const Latitude As Integer = 2
        Public Const Longitude As Integer = 3
        Public Const Lat_Lon_Method As Integer = 4
        Public Const Lat_Lon_Datum As Integer = 5
        Public Const Source_Map_Scale_Numeric As Integer = 6
        Public Const Lat_Lon_Accuracy As Integer = 7
        Public Const Lat_Lon_Accuracy_Unit As Integer = 8
        Public Const Elevation As Integer = 9
        Public Const Elevation_Unit As Integer = 10
        Public Const Elevation_Method As Integer = 11
        Public Const Elevation_Datum As Integer = 12
        Public Const Elevation_Accuracy As Integer = 13
        Public Const Elevation_Accuracy_Unit As Integer = 14
        Public Const Public_Latitude As Integer = 15
        Public Const Public_Longitude As Integer = 16
    End Structure
End Class
