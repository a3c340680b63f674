' Stand-in for the host's error codes and the error text kept on a cell or a row.
Namespace EarthSoft.EDP

    ''' <summary>Error codes. ERRnn is nn; a named code shares the number of the message it stands for.</summary>
    Public Enum EddErrors
        ERR01 = 1 : ERR02 = 2 : ERR03 = 3 : ERR04 = 4 : ERR05 = 5 : ERR06 = 6 : ERR07 = 7 : ERR08 = 8
        ERR10 = 10 : ERR11 = 11 : ERR12 = 12 : ERR13 = 13 : ERR14 = 14 : ERR15 = 15 : ERR16 = 16
        ERR17 = 17 : ERR18 = 18 : ERR19 = 19 : ERR20 = 20 : ERR21 = 21 : ERR22 = 22 : ERR23 = 23
        ERR24 = 24 : ERR25 = 25 : ERR26 = 26 : ERR27 = 27 : ERR28 = 28 : ERR29 = 29 : ERR30 = 30
        ERR31 = 31 : ERR32 = 32 : ERR33 = 33 : ERR34 = 34 : ERR35 = 35 : ERR36 = 36 : ERR37 = 37
        ERR65 = 65 : ERR111 = 111 : ERR115 = 115 : ERR116 = 116 : ERR117 = 117 : ERR118 = 118
        ERR119 = 119 : ERR120 = 120 : ERR121 = 121 : ERR122 = 122 : ERR123 = 123 : ERR124 = 124
        ERR125 = 125 : ERR126 = 126 : ERR127 = 127 : ERR128 = 128 : ERR129 = 129
        Custom3 = 3 : Custom7 = 10 : Custom8 = 11 : Custom9 = 12 : ActivityMedium = 13
        ActivityLowerDepthReq = 15 : ActivityDepthsIntgReq = 16 : TableReact1 = 17
        ResultTextChoiceList = 18 : ExpectedComment = 19 : RequiredPublicationLiteratureReference = 20
        FilteredFractionMustReported = 23 : ActivityLocationRequired = 24
        Custom15 = 115 : Custom16 = 116 : Custom17 = 117 : Custom18 = 118 : Custom19 = 119 : Custom20 = 120
        AnalyticalMethodRequired = 126 : SpeciationRequired = 127 : SubjectTaxonMedium = 128 : BlnkIndvdReprted = 129
        ' The host's own codes.
        DuplicateKey = 64 : NotInLookup = 69
        ValueRequired = 201 : InvalidValue = 202 : ValueNotAllowed = 203 : Required = 204
        RequiredDependent = 205 : TableReact2 = 206 : CommentNotAllow = 207 : Custom6 = 208
    End Enum

    ''' <summary>
    ''' The codes on one cell or row, kept as text ("7;22") in the row's column or row error.
    ''' </summary>
    Public Class EddError
        Private ReadOnly _codes As New List(Of Integer)
        Private ReadOnly _handler As EddCustomHandler

        Public Sub New(text As String, handler As EddCustomHandler)
            _handler = handler
            Parse(text)
        End Sub

        Public Sub Parse(text As String)
            _codes.Clear()
            If String.IsNullOrEmpty(text) Then Return
            For Each part In text.Split(";"c)
                Dim code As Integer
                If Integer.TryParse(part.Trim, code) AndAlso Not _codes.Contains(code) Then _codes.Add(code)
            Next
        End Sub

        Public Function Check(code As EddErrors) As Boolean
            Return _codes.Contains(CInt(code))
        End Function

        Public Sub Add(code As EddErrors)
            If Not _codes.Contains(CInt(code)) Then _codes.Add(CInt(code))
        End Sub

        Public Sub Remove(code As EddErrors)
            _codes.Remove(CInt(code))
        End Sub

        Public ReadOnly Property Codes As IList(Of Integer)
            Get
                Return _codes.AsReadOnly()
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return String.Join(";", _codes)
        End Function

        ''' <summary>Adds or removes a code on a cell; column Nothing means the row.</summary>
        Friend Shared Sub Mark(row As DataRow, column As DataColumn, code As EddErrors, add As Boolean)
            Dim err As New EddError(If(column Is Nothing, row.RowError, row.GetColumnError(column)), Nothing)
            If add Then err.Add(code) Else err.Remove(code)
            If column Is Nothing Then row.RowError = err.ToString() Else row.SetColumnError(column, err.ToString())
        End Sub
    End Class

End Namespace
