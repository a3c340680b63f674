' Stand-in for the host's format definition: reads a format .xsd into EddTables, EddColumns
' (in file order, then a trailing "line" column) and EddRelations. Host metadata rides on
' msprop: attributes of the schema's elements.
Imports System.Xml
Imports System.Xml.Schema

Namespace EarthSoft.EDP

    Public Class EddFormatDefinition
        Inherits DataSet

        Public Const MsProp As String = "urn:schemas-microsoft-com:xml-msprop"

        Public Enum EddLoadModes
            All
            Preserve
        End Enum

        Public Property Schema As XmlSchema
        Public Property package As Package
        Public Property CommentIndicator As String() = {"#"}
        Public Property FileSectionName As String = String.Empty
        Public Property LoadMode As EddLoadModes = EddLoadModes.Preserve
        ''' <summary>The handler the host created for this format; the loaders call its hooks.</summary>
        Public Property CustomHandler As EddCustomHandler

        Public Sub New()
            EnforceConstraints = False
        End Sub

        Public Shared Function FromFile(ByVal xsdPath As String, ByVal package As Package) As EddFormatDefinition
            Dim efd As New EddFormatDefinition With {.package = package}
            Dim schemas As New XmlSchemaSet With {.XmlResolver = New XmlUrlResolver()}
            Using reader = XmlReader.Create(xsdPath)
                efd.Schema = schemas.Add(Nothing, reader)
            End Using
            schemas.Compile()
            Dim root = efd.Schema.Items.OfType(Of XmlSchemaElement)().First()
            efd.DataSetName = root.Name
            efd.CommentIndicator = Prop(root, "CommentIndicator", "#").Split(","c)
            efd.FileSectionName = Prop(root, "FileSectionName", String.Empty)
            For Each tableElement In Particles(root)
                efd.Tables.Add(EddTable.FromSchema(tableElement, package))
            Next
            For Each constraint In root.Constraints.OfType(Of XmlSchemaIdentityConstraint)()
                Dim table = efd.GetTable(constraint.Selector.XPath.TrimStart("."c, "/"c))
                Dim columns = constraint.Fields.OfType(Of XmlSchemaXPath)().Select(Function(f) table.Columns(f.XPath)).ToArray()
                If TypeOf constraint Is XmlSchemaKeyref Then
                    Dim refer = CType(constraint, XmlSchemaKeyref).Refer.Name
                    Dim parentTable = efd.GetTable(refer.Substring(refer.IndexOf("_"c) + 1))
                    Dim parentColumns = parentTable.PrimaryKey
                    efd.Relations.Add(New EddRelation(constraint.Name, parentColumns, columns))
                ElseIf TypeOf constraint Is XmlSchemaKey Then
                    table.PrimaryKey = columns
                    For Each c In columns
                        c.AllowDBNull = True
                    Next
                End If
            Next
            Return efd
        End Function

        Friend Shared Function Particles(ByVal element As XmlSchemaElement) As IEnumerable(Of XmlSchemaElement)
            Dim type = CType(element.ElementSchemaType, XmlSchemaComplexType)
            Return CType(type.ContentTypeParticle, XmlSchemaGroupBase).Items.OfType(Of XmlSchemaElement)()
        End Function

        Friend Shared Function Prop(ByVal item As XmlSchemaAnnotated, ByVal name As String, ByVal fallback As String) As String
            If item.UnhandledAttributes IsNot Nothing Then
                For Each a In item.UnhandledAttributes
                    If a.NamespaceURI = MsProp AndAlso a.LocalName = name Then Return a.Value
                Next
            End If
            Return fallback
        End Function

        ''' <summary>A row whose first column starts with a comment indicator.</summary>
        Friend Function IsComment(ByVal row As DataRow) As Boolean
            Return CommentIndicator.Any(Function(prefix) row(0).ToString().StartsWith(prefix))
        End Function

        Public Function GetTable(ByVal name As String) As EddTable
            Return CType(Tables(name), EddTable)
        End Function

        ''' <summary>The check pass: every cell of every table, in table order.</summary>
        Public Sub CheckAll()
            For Each table As EddTable In Tables
                table.Refresh()
            Next
        End Sub
    End Class

    ''' <summary>Thrown by a loader when the user cancels a load.</summary>
    Public Class CancelLoadException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
