Imports InovarMais.Core
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Extensions.Collections
Imports Caracterizacao.Helpers
Imports Caracterizacao.ViewLogic

Namespace Global.Caracterizacao.Load

    Public Class Loader
        Private ReadOnly ligacaoCaracterizacao As String

        ''' <summary>
        ''' The answers are read through the fifth connection string, the characterisation store.
        ''' </summary>
        Public Sub New(ligacaoAdmin As String, ligacaoBase As String, ligacaoDev As String, ligacaoMedias As String, ligacaoCaracterizacao As String)
            Me.ligacaoCaracterizacao = ligacaoCaracterizacao
        End Sub

        ''' <summary>
        ''' One entry per given student that has answers for that year, teaching type and
        ''' questionnaire.
        ''' </summary>
        Public Function GetCaracterizacaoTurma(alunoIds As IEnumerable(Of Integer), anoLectivo As Integer, tipoDeEnsino As TipoDeEnsino, idQuestionario As String) As List(Of CaraterizacaoAluno)
            Dim linhas = SQL.Q(ligacaoCaracterizacao, "select FK_Aluno, Chave, Valor from Caracterizacao_Resposta where FK_Aluno = any($1) and AnoLectivo = $2 and TipoDeEnsino = $3 and FK_Questionario = $4 order by FK_Aluno", alunoIds.ToArray(), anoLectivo, tipoDeEnsino.ToString(), idQuestionario)
            Return linhas.Rows.Cast(Of DataRow)().GroupBy(Function(l) l.Try("FK_Aluno", 0)).Select(Function(a) New CaraterizacaoAluno With {
                .Respostas = a.Select(Function(l) New KeyValuePair(Of String, String)(l("Chave"), l.Try(Of String)("Valor", Nothing))).ToList()
            }).ToList()
        End Function
    End Class

    ''' <summary>
    ''' Final grades of regular (basic) schooling, from 1 to 5; below 3 is negative.
    ''' </summary>
    Public Class NotasDoRegularLoader

        ''' <summary>
        ''' For every given student (0 when none, or when the student has no final grades that year),
        ''' how many of the final grades that year are negative.
        ''' </summary>
        Public Shared Function GetNegativas(alunoIds As IEnumerable(Of Integer), anoLectivo As Integer) As Dictionary(Of Integer, Integer)
            Dim linhas = SQL.Q(BdItem.Inovar, "select FK_Aluno, count(*) filter (where Nota < 3) as Negativas from M_NotaFinal where FK_Aluno = any($1) and AnoLectivo = $2 group by FK_Aluno", alunoIds.ToArray(), anoLectivo)
            Return ContagemPorAluno(alunoIds, linhas, "Negativas")
        End Function

        ''' <summary>
        ''' For each given student with at least one negative that year, the subjects' names.
        ''' </summary>
        Public Shared Function DaDisciplinasComNegativas(alunoIds As IEnumerable(Of Integer), anoLectivo As Integer) As Dictionary(Of Integer, List(Of String))
            Dim linhas = SQL.Q(BdItem.Inovar, "select FK_Aluno, NomeExtenso from M_NotaFinal join C_Disciplina on FK_Disciplina = PK_Disciplina where FK_Aluno = any($1) and AnoLectivo = $2 and Nota < 3", alunoIds.ToArray(), anoLectivo)
            Return linhas.Rows.Cast(Of DataRow)().GroupBy(Function(l) l.Try("FK_Aluno", 0)).ToDictionary(Function(a) a.Key, Function(a) a.Select(Function(l) l.Try("NomeExtenso", "")).ToList())
        End Function
    End Class

    ''' <summary>
    ''' The students' school paths (D_PercursoEscolarAluno, in the shared database).
    ''' </summary>
    Public Class RetencoesRegularLoader

        ''' <summary>
        ''' For each given student with a school path, the school-year ids of every year up to and
        ''' including anoLectivo; a school year that appears twice was repeated.
        ''' </summary>
        Public Shared Function HashHistoricoAno(alunoIds As IEnumerable(Of Integer), anoLectivo As Integer) As Dictionary(Of Integer, List(Of Integer))
            Dim linhas = SQL.Q(BdItem.SIGE, "select FK_Aluno, FK_AnoEscolar from D_PercursoEscolarAluno where FK_Aluno = any($1) and AnoLectivo <= $2 order by AnoLectivo", alunoIds.ToArray(), anoLectivo)
            Return linhas.Rows.Cast(Of DataRow)().GroupBy(Function(l) l.Try("FK_Aluno", 0)).ToDictionary(Function(a) a.Key, Function(a) a.Select(Function(l) l.Try("FK_AnoEscolar", 0)).ToList())
        End Function

        ''' <summary>
        ''' For every given student (0 when none), how many school years were repeated over the
        ''' whole path.
        ''' </summary>
        Public Shared Function HashHistoricoGlobal(alunoIds As IEnumerable(Of Integer)) As Dictionary(Of Integer, Integer)
            Dim linhas = SQL.Q(BdItem.SIGE, "select FK_Aluno, count(FK_AnoEscolar) - count(distinct FK_AnoEscolar) as Repetidos from D_PercursoEscolarAluno where FK_Aluno = any($1) group by FK_Aluno", alunoIds.ToArray())
            Return ContagemPorAluno(alunoIds, linhas, "Repetidos")
        End Function
    End Class

    Friend Module Contagens
        ''' <summary>
        ''' The count in coluna of each given student's row (FK_Aluno), 0 for a student with no row.
        ''' </summary>
        Public Function ContagemPorAluno(alunoIds As IEnumerable(Of Integer), linhas As DataTable, coluna As String) As Dictionary(Of Integer, Integer)
            Dim contagens = linhas.Rows.Cast(Of DataRow)().ToDictionary(Function(l) l.Try("FK_Aluno", 0), Function(l) l.Try(coluna, 0))
            Return alunoIds.Distinct().ToDictionary(Function(id) id, Function(id) contagens.Try(id, 0))
        End Function
    End Module

End Namespace
