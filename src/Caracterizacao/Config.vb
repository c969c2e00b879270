Imports InovarMais.Core
Imports InovarMais.Core.Extensions.Data

Namespace Global.Caracterizacao.Config

    Public Class Questionario
        Public Property Id As String
        Public Property Perguntas As New List(Of Pergunta)
    End Class

    Public Class Pergunta
        Public Property Ordem As Integer
        Public Property Codigo As String
        Public Property Ativo As Boolean
        ''' <summary>
        ''' The key of the answers; for a built-in question, also the name the services switch on.
        ''' </summary>
        Public Property Propriadade As String
        Public Property CreatedByUser As Boolean
        Public Property TipoResposta As Helpers.TiposResposta
        ''' <summary>
        ''' The chart title of a question created by a user.
        ''' </summary>
        Public Property Legenda As String
        ''' <summary>
        ''' Interval key to label, in order.
        ''' </summary>
        Public Property Intervalo As New Dictionary(Of String, String)
    End Class

    ''' <summary>
    ''' The questionnaires configured for one school year.
    ''' </summary>
    Public Class ConfigService
        Private ReadOnly anoLectivo As Integer

        Public Sub New(anoLectivo As Integer)
            Me.anoLectivo = anoLectivo
        End Sub

        Public Function GetConfig() As List(Of Questionario)
            Dim linhas = SQL.Q(BdItem.Caraterizacao, "select FK_Questionario, Codigo, Ordem, Propriadade, Legenda, Ativo, CreatedByUser, TipoResposta, Intervalo from Caracterizacao_Pergunta where AnoLectivo = $1", anoLectivo)
            Return linhas.Rows.Cast(Of DataRow)().GroupBy(Function(l) CStr(l("FK_Questionario"))).Select(Function(q) New Questionario With {
                .Id = q.Key,
                .Perguntas = q.Select(Function(l) New Pergunta With {
                    .Codigo = l("Codigo"),
                    .Ordem = l("Ordem"),
                    .Propriadade = l("Propriadade"),
                    .Legenda = l.Try("Legenda", ""),
                    .Ativo = l("Ativo"),
                    .CreatedByUser = l("CreatedByUser"),
                    .TipoResposta = If(l.IsNull("TipoResposta"), Nothing, [Enum].Parse(Of Helpers.TiposResposta)(l("TipoResposta"))),
                    .Intervalo = If(l.Try(Of String)("Intervalo", Nothing)?.FromJson(Of Dictionary(Of String, String))(), New Dictionary(Of String, String))
                }).ToList()
            }).ToList()
        End Function
    End Class

End Namespace
