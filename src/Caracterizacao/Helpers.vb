Namespace Global.Caracterizacao.Helpers

    Public Class Utils
        ''' <summary>
        ''' True when the text is a JSON list, such as ["A","B"]; False for Nothing, "" and plain
        ''' text.
        ''' </summary>
        Public Shared Function EJson(texto As String) As Boolean
            If String.IsNullOrWhiteSpace(texto) Then Return False
            Try
                Return System.Text.Json.JsonDocument.Parse(texto).RootElement.ValueKind = System.Text.Json.JsonValueKind.Array
            Catch ex As System.Text.Json.JsonException
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' The answer type of a question created by a user.
    ''' </summary>
    Public Enum TiposResposta
        ComboMultipla
        ComboUnica
        ColetaMultipla
        ColetaNumerica
        Boleana
        SeleçãoUnica
        SeleçãoMultipla
        Intervalar
    End Enum

    Public Enum TipoDeEnsino
        Academica
        Profissional
        CFAE
    End Enum

End Namespace
