Namespace Global.Caracterizacao.ViewLogic

    ''' <summary>
    ''' One student's answers: the question's property, and the answer's text (a JSON list where
    ''' several options were chosen).
    ''' </summary>
    Public Class CaraterizacaoAluno
        Public Property Respostas As New List(Of KeyValuePair(Of String, String))
    End Class

End Namespace
