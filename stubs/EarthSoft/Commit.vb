' Stand-in for the host's commit: maps the delivery's rows into the package's target tables by the
' format's mapping file (see ALLAFEN-map.xml for its form), each delivery row through the
' consecutive tables of its source before the next row.
Imports System.Reflection
Imports System.Xml

Namespace EarthSoft.EDP

    Public Class Commit

        ''' <summary>Consecutive tables of the mapping that share a source are filled row by row: each
        ''' source row (comment rows skipped) goes through them in order and gives a row in each whose
        ''' condition holds, added to the package table at once so that later functions find it (the
        ''' row's own earlier targets among them). Returns the target tables in the order they were
        ''' first named.</summary>
        Public Shared Function Run(ByVal efd As EddFormatDefinition, ByVal mappingFile As String) As List(Of DataTable)
            Dim handler = efd.CustomHandler
            Dim targets As New List(Of DataTable)
            Dim doc As New XmlDocument()
            doc.Load(mappingFile)
            Dim maps = doc.DocumentElement.SelectNodes("table").Cast(Of XmlElement)().ToList()
            targets.AddRange(maps.Select(Function(m) efd.package.Tables(m.GetAttribute("name"))).Distinct())
            Dim first = 0
            While first < maps.Count
                Dim group = maps.Skip(first).TakeWhile(Function(m) m.GetAttribute("source") = maps(first).GetAttribute("source")).ToList()
                first += group.Count
                For Each eddRow As DataRow In efd.Tables(group(0).GetAttribute("source")).Rows
                    If eddRow.RowState = DataRowState.Deleted OrElse efd.IsComment(eddRow) Then Continue For
                    For Each map In group
                        Dim target = efd.package.Tables(map.GetAttribute("name"))
                        Dim condition = map.GetAttribute("condition")
                        Dim targetRow = target.NewRow()
                        If condition.Length > 0 AndAlso Not CBool(CallFunction(handler, condition, eddRow, targetRow)) Then Continue For
                        For Each column As XmlElement In map.SelectNodes("column")
                            Dim name = column.GetAttribute("name")
                            Dim value As Object
                            If column.HasAttribute("function") Then
                                value = CallFunction(handler, column.GetAttribute("function"), eddRow, targetRow)
                            ElseIf column.HasAttribute("source") Then
                                Dim source = column.GetAttribute("source")
                                value = handler.Remap(eddRow(source), source, eddRow, name, targetRow)
                            Else
                                value = column.GetAttribute("value")
                            End If
                            targetRow(name) = If(value, DBNull.Value)
                        Next
                        Add(target, targetRow)
                    Next
                Next
            End While
            Return targets
        End Function

        ''' <summary>A single-column key the mapping left empty gets the next number. A row whose
        ''' unique key (package.xsd) is already in the table is not added again.</summary>
        Private Shared Sub Add(ByVal target As DataTable, ByVal targetRow As DataRow)
            If target.PrimaryKey.Length = 1 AndAlso targetRow.IsNull(target.PrimaryKey(0)) Then
                Dim max = target.Compute(String.Format("max({0})", target.PrimaryKey(0).ColumnName), String.Empty)
                targetRow(target.PrimaryKey(0)) = If(IsDBNull(max), 1, CInt(max) + 1)
            End If
            Try
                target.Rows.Add(targetRow)
            Catch ex As ConstraintException
            End Try
        End Sub

        ''' <summary>Calls the handler's public function of that name with (eddRow) or (eddRow,
        ''' targetRow) by its parameter count; of two such overloads, the one taking targetRow.</summary>
        Private Shared Function CallFunction(ByVal handler As EddCustomHandler, ByVal name As String, ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Object
            Dim method = handler.GetType().GetMethods().
                Where(Function(m) m.Name = name AndAlso m.GetParameters().Length <= 2 AndAlso m.GetParameters().All(Function(p) p.ParameterType Is GetType(DataRow))).
                OrderByDescending(Function(m) m.GetParameters().Length).First()
            Dim args = If(method.GetParameters().Length = 1, New Object() {eddRow}, New Object() {eddRow, targetRow})
            Try
                Return method.Invoke(handler, args)
            Catch ex As TargetInvocationException
                Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                Throw
            End Try
        End Function
    End Class

End Namespace
