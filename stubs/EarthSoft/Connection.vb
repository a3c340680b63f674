' Stand-in for the host's database connection (EarthSoft.Common.Data).
Namespace EarthSoft.Common.Data

    ''' <summary>SQL text that the caller vouches for.</summary>
    Public Class SafeSqlString
        Public ReadOnly Property Text As String

        Public Sub New(ByVal sql As String)
            Text = sql
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Class Connection
        Public Enum Ids
            dt_facility
            PrimaryKey
        End Enum

        Public Enum FillModes
            Schema
        End Enum

        Public Class Facility
            Public Property Id As Integer
        End Class

        Public Property SelectedFacility As New Facility()

        Public Sub Fill(ByVal ds As DataSet, ByVal table As String, ByVal sql As SafeSqlString)
            Throw New NotImplementedException()
        End Sub

        Public Sub Fill(ByVal ds As DataSet, ByVal table As String, ByVal mode As FillModes)
            Throw New NotImplementedException()
        End Sub

        Public Function CreateCommand(ByVal sql As String) As IDbCommand
            Throw New NotImplementedException()
        End Function

        Public Function CreateDataParameter(ByVal name As String, ByVal value As Object, ByVal type As DbType) As IDataParameter
            Throw New NotImplementedException()
        End Function

        Public Sub PrepareTextCommand(ByVal cmd As IDbCommand)
            Throw New NotImplementedException()
        End Sub

        Public Function NewId(ByVal id As Ids) As Integer
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
