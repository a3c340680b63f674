' Stand-in for the host's base class of custom format handlers: the members a handler overrides
' and the error helpers it calls.
Imports System.Xml

Namespace EarthSoft.EDP

    Public Class EddCustomHandler
        Protected _Err As New EddError(String.Empty, Me)

        Public Overridable Sub AddDataHandlers(ByRef efd As EddFormatDefinition)
        End Sub

        ''' <summary>Plain text for the host's own codes.</summary>
        Public Overridable Function ErrorMessage(ByVal err As EddErrors) As String
            Select Case err
                Case EddErrors.DuplicateKey : Return "Duplicate key: another row has the same key values."
                Case EddErrors.NotInLookup : Return "Value is not in the column's lookup list."
                Case EddErrors.ValueRequired : Return "A value is required."
                Case EddErrors.InvalidValue : Return "The value is not valid."
                Case EddErrors.ValueNotAllowed : Return "The value is not allowed."
                Case EddErrors.Required : Return "Required."
                Case EddErrors.RequiredDependent : Return "Required by the value of another field."
                Case EddErrors.TableReact2 : Return "No matching parent record."
                Case EddErrors.CommentNotAllow : Return "A comment is not allowed here."
                Case EddErrors.Custom6 : Return "Required when a related field is populated."
            End Select
            Return "Error " & CInt(err).ToString() & "."
        End Function

        Public Overridable Function Remap(ByVal originalValue As Object, ByVal sourceColumn As String, ByVal eddRow As DataRow,
                                          ByVal targetColumn As String, ByVal targetRow As DataRow) As Object
            Return originalValue
        End Function

        Public Overridable Function Open(ByVal filename As String, ByRef efd As EddFormatDefinition, Optional ByVal tablename As String = "") As Boolean
            Return IO.TextFile.LoadFile(filename, efd.GetTable(tablename))
        End Function

        Public Overridable Sub LoadingPreprocess(ByVal filename As String, ByRef fileContent As String)
        End Sub

        Public Overridable Sub CustomColumnLoading(ByVal filename As String, ByVal column As EddColumn, ByRef parentNode As XmlNode, ByVal eddRow As DataRow, ByVal xNsp As XmlNamespaceManager)
        End Sub

        Public Overridable Function CustomRowSaving(ByVal eddRow As DataRow, ByRef xDoc As XmlDocument, ByVal xNsp As XmlNamespaceManager) As Boolean
            Return False
        End Function

        Public Overridable Sub CustomColumnSaving(ByVal column As EddColumn, ByRef sectionNode As XmlNode, ByVal eddRow As DataRow, ByRef xDoc As XmlDocument, ByVal xNsp As XmlNamespaceManager)
        End Sub

        Public Overridable Sub SavingPostProcess(ByVal filename As String, ByRef xDoc As XmlDocument, ByVal xNsp As XmlNamespaceManager)
        End Sub

        Public Overridable Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        Public Overridable Sub Grid_BeforeCellListDropDown(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        Public Overridable Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        Public Sub AddError(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors)
            EddError.Mark(row, column, code, True)
        End Sub

        Public Sub RemoveError(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors)
            EddError.Mark(row, column, code, False)
        End Sub

        Public Sub AddError(ByVal row As DataRow, ByVal code As EddErrors)
            EddError.Mark(row, Nothing, code, True)
        End Sub

        Public Sub RemoveError(ByVal row As DataRow, ByVal code As EddErrors)
            EddError.Mark(row, Nothing, code, False)
        End Sub
    End Class

End Namespace
