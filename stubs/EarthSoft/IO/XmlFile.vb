' Stand-in for the host's WQX XML loader and saver: each table has a section path (its
' XmlSectionPath), each column an XmlXPath relative to the section node.
Imports System.IO
Imports System.Xml

Namespace EarthSoft.EDP.IO

    Public NotInheritable Class XmlFile

        ''' <summary>Reads the file, lets the handler rewrite its text, then makes one row per node
        ''' on each table's section path, each column's value from its XmlXPath; the handler's
        ''' CustomColumnLoading is called for each column of each row.</summary>
        Public Shared Function LoadFile(ByVal path As String, ByVal efd As EddFormatDefinition) As Boolean
            Dim content = File.ReadAllText(path)
            Dim handler = efd.CustomHandler
            If handler IsNot Nothing Then handler.LoadingPreprocess(path, content)
            Dim xDoc As New XmlDocument()
            xDoc.LoadXml(content)
            Dim xNsp As New XmlNamespaceManager(xDoc.NameTable)
            For Each table As EddTable In efd.Tables
                If table.XmlSectionPath.Length = 0 Then Continue For
                Dim sections = xDoc.SelectNodes(table.XmlSectionPath, xNsp)
                For i = 0 To sections.Count - 1
                    Dim sectionNode = sections(i)
                    Dim values(table.Columns.Count - 1) As Object
                    For c = 0 To table.Columns.Count - 1
                        Dim column = TryCast(table.Columns(c), EddColumn)
                        values(c) = DBNull.Value
                        If column Is Nothing OrElse column.XmlXPath.Length = 0 Then Continue For
                        Dim node = sectionNode.SelectSingleNode(column.XmlXPath, xNsp)
                        If node IsNot Nothing AndAlso node.InnerText.Length > 0 Then values(c) = node.InnerText
                    Next
                    values(table.Columns.IndexOf("line")) = (i + 1).ToString()
                    Dim row = table.Rows.Add(values)
                    If handler Is Nothing Then Continue For
                    For Each column In table.Columns.OfType(Of EddColumn)()
                        handler.CustomColumnLoading(path, column, sectionNode, row, xNsp)
                    Next
                Next
                Loader.Finish(table)
            Next
            Return True
        End Function

        ''' <summary>Writes the delivery as XML: each data row either by the handler's
        ''' CustomRowSaving or as a new node on its table's section path with each column on its
        ''' XmlXPath (CustomColumnSaving called for each column); then SavingPostProcess.</summary>
        Public Shared Sub SaveFile(ByVal path As String, ByVal efd As EddFormatDefinition)
            Dim xDoc As New XmlDocument()
            Dim xNsp As New XmlNamespaceManager(xDoc.NameTable)
            Dim handler = efd.CustomHandler
            For Each table As EddTable In efd.Tables
                For Each row As DataRow In table.Rows
                    If row.RowState = DataRowState.Deleted Then Continue For
                    If efd.IsComment(row) Then Continue For
                    If handler IsNot Nothing AndAlso handler.CustomRowSaving(row, xDoc, xNsp) Then Continue For
                    If table.XmlSectionPath.Length = 0 Then Continue For
                    Dim sectionNode = NewSection(xDoc, table.XmlSectionPath)
                    For Each column In table.Columns.OfType(Of EddColumn)()
                        If column.XmlXPath.Length > 0 AndAlso row(column).ToString().Length > 0 Then
                            WriteValue(xDoc, sectionNode, column.XmlXPath.Split("|"c)(0).Trim(), row(column).ToString())
                        End If
                        If handler IsNot Nothing Then handler.CustomColumnSaving(column, sectionNode, row, xDoc, xNsp)
                    Next
                Next
            Next
            If handler IsNot Nothing Then handler.SavingPostProcess(path, xDoc, xNsp)
            xDoc.Save(path)
        End Sub

        ''' <summary>Appends a new node named by the path's last step, under the path's parents
        ''' (the first existing node of each name is reused, missing ones are created).</summary>
        Private Shared Function NewSection(ByVal xDoc As XmlDocument, ByVal path As String) As XmlNode
            Dim names = path.Split("/"c)
            If xDoc.DocumentElement Is Nothing Then xDoc.AppendChild(xDoc.CreateElement(names(0)))
            If xDoc.DocumentElement.Name <> names(0) Then Throw New InvalidOperationException("The document's root is not " & names(0))
            Dim parent As XmlNode = xDoc.DocumentElement
            For i = 1 To names.Length - 2
                parent = If(parent.SelectSingleNode(names(i)), parent.AppendChild(xDoc.CreateElement(names(i))))
            Next
            Return parent.AppendChild(xDoc.CreateElement(names(names.Length - 1)))
        End Function

        ''' <summary>Writes a value as the text of a new element at a relative path, reusing the
        ''' path's existing parents.</summary>
        Private Shared Sub WriteValue(ByVal xDoc As XmlDocument, ByVal node As XmlNode, ByVal path As String, ByVal value As String)
            Dim names = path.Split("/"c)
            For i = 0 To names.Length - 2
                node = If(node.SelectSingleNode(names(i)), node.AppendChild(xDoc.CreateElement(names(i))))
            Next
            node.AppendChild(xDoc.CreateElement(names(names.Length - 1))).InnerText = value
        End Sub
    End Class

End Namespace
