' Stand-in for the host's shared result checks.
Namespace EarthSoft.EDP.Checks

    Public Class Result
        Private ReadOnly _handler As EddCustomHandler

        Public Sub New(ByVal handler As EddCustomHandler)
            _handler = handler
        End Sub

        ''' <summary>
        ''' Each code in the qualifier cell (separated by commas, semicolons or spaces) must be in
        ''' the package's rt_qualifier, else the cell gets InvalidValue.
        ''' </summary>
        Public Sub VerifyQualifiers(ByVal e As DataColumnChangeEventArgs)
            Dim efd = TryCast(e.Row.Table.DataSet, EddFormatDefinition)
            If efd Is Nothing OrElse efd.package Is Nothing OrElse Not efd.package.Tables.Contains("rt_qualifier") Then Return
            Dim qualifiers = efd.package.Tables("rt_qualifier")
            Dim invalid = e.Row(e.Column).ToString().Split({","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries).
                Any(Function(code) qualifiers.Select(String.Format("qualifier = '{0}'", code.Replace("'", "''"))).Length = 0)
            If invalid Then
                _handler.AddError(e.Row, e.Column, EddErrors.InvalidValue)
            Else
                _handler.RemoveError(e.Row, e.Column, EddErrors.InvalidValue)
            End If
        End Sub
    End Class

End Namespace
