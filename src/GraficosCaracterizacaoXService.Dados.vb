' Builds the data behind the characterisation charts for a set of students held in the shared
' `alunos` list, which the two loaders here fill from the Inovar or Profissional databases. The
' loaders tag each student with its source app and normalise employment-situation codes. The query
' helpers then filter `alunos` by that tag before querying language-support enrolments and
' retention history. `EE_Idade` turns the guardians' ages of Inovar students into at most ten age
' bands and stores the resulting table and chart in `dGraficos`. `CalculaIdade` is the shared
' age-in-whole-years helper.
Imports System.Text.RegularExpressions
Imports Caracterizacao.code
Imports Caracterizacao.Config
Imports Caracterizacao.code.Enums
Imports InovarMais
Imports InovarMais.Core
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Shared
Imports ServiceStack.Text

Partial Public Class GraficosCaracterizacaoXService


    Private Sub EE_Idade(ByVal titulo As String)
        Dim aux = New GraficoETabela()
        aux.Titulo = titulo
        'Aqui do total de EE - Encarregado de eduacao (idades) - são 42
        'EE_Idade
        Dim alunos_ = alunos.FindAll(Function(x) x.App = AppItem.Inovar)
        ' The query is lazy, so it is re-evaluated against `alunos_` each time it is enumerated,
        ' including once per band in the count loop below.
        Dim listaIdades = alunos_.Select(Function(x) x.EE_Idade)
        If listaIdades.Any() Then

            Dim valorIdadeMinimo As Integer = listaIdades.Min
            Dim valorIdadeMaximo As Integer = listaIdades.Max + 1
            ' Band width is a tenth of the span, rounded up, with a floor of 2. For example, ages
            ' 30 to 45 give a maximum of 46 and a span of 16, so ceil(1.6) = 2, which yields eight
            ' bands 30-31 through 44-45.
            Dim intervalo = Math.Ceiling((valorIdadeMaximo - valorIdadeMinimo) / 10.0)
            If intervalo < 2 Then
                intervalo = 2
            End If

            Dim dict = New Dictionary(Of Integer, Integer)()
            Dim currentIni As Integer = valorIdadeMinimo
            ' There are at most ten bands. Because the width is at least a tenth of the span, ten
            ' bands always reach `valorIdadeMaximo`.
            For i As Integer = 1 To 10
                If currentIni + intervalo <= valorIdadeMaximo Then
                    dict(currentIni) = currentIni + intervalo - 1
                    currentIni = currentIni + intervalo
                ElseIf currentIni + intervalo > valorIdadeMaximo And Not (valorIdadeMaximo = currentIni) Then
                    dict(currentIni) = valorIdadeMaximo
                    Exit For
                End If
            Next

            For Each ori In dict
                ' The count includes both ends of the band, although the label uses the half-open
                ' "[a, b[" form.
                Dim count As Integer = listaIdades.Count(Function(x) x >= ori.Key AndAlso x <= ori.Value)
                ' The denominator is every Inovar student, which is the same number as the ages in
                ' `listaIdades`, so the percentages add up to about 100.
                Dim percentagem = Math.Round(count * 100 / alunos_.Count, 1)
                Dim key As String = "[" & ori.Key & ", " & ori.Value & "["
                aux.DSTabela.Add(New GraficoETabela.ItemTabela() With {
                    .Designacao = key,
                    .Valor = count,
                    .Percentagem = percentagem
                })
                aux.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
                    .FieldName = key,
                    .SerieName = key,
                    .Value = count
                })
            Next
            dGraficos(GraphType.EE_Idade) = aux
        End If
    End Sub

    Private Function GetAlunosMatriculadosAPLNM() As List(Of Integer)

        ' Inovar takes precedence. When `alunos` holds students from both apps, only the Inovar
        ' database is queried. When it holds neither, the result is an empty list.
        If alunos.Any(Function(x) x.App = AppItem.Inovar) Then

            ' Selects students enrolled in the 'Português Língua Não Materna' subject whose
            ' enrolment situation is not 5, limited to the enrolments already in `alunos`.
            Dim aux = SQL.Q(BdItem.Inovar, "select          FK_Aluno from M_Matricula inner join M_LinhaMatricula on PK_Matricula = FK_Matricula       inner join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno       inner join M_OfertaCurricular on FK_OfertaCurricular = PK_OfertaCurricular      inner join C_MatrizCurricular on FK_MatrizCurricular = PK_MatrizCurricular       inner join  M_Turma on M_Matricula.FK_Turma = PK_Turma      inner join  C_Disciplina on C_MatrizCurricular.FK_Disciplina = PK_Disciplina  where NomeExtenso like 'Português Língua Não Materna' and FK_SituacaoDaMatricula <> 5  and PK_Matricula in (" & String.Join(", ", (From al As Aluno In alunos.FindAll(Function(x) x.App = AppItem.Inovar) Select al.PK_Matricula)) & ") ")

            Return aux.Distinct("FK_Aluno")
        ElseIf alunos.Any(Function(x) x.App = AppItem.Profissional) Then

            ' Same filter for the Profissional schema, which reaches the curricular matrix through
            ' `C_DistribuicaoCurricular` and uses `FK_SituacaoMatricula`.
            Dim aux = SQL.Q(BdItem.Profissional, "select          FK_Aluno from M_Matricula inner join M_LinhaMatricula on PK_Matricula = FK_Matricula       inner join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno       inner join M_OfertaCurricular on FK_OfertaCurricular = PK_OfertaCurricular      inner join C_DistribuicaoCurricular on FK_DistribuicaoCurricular = PK_DistribuicaoCurricular     inner join C_MatrizCurricular on FK_MatrizCurricular = PK_MatrizCurricular       inner join  M_Turma on M_OfertaCurricular.FK_Turma = PK_Turma      inner join  C_Disciplina on C_MatrizCurricular.FK_Disciplina = PK_Disciplina  where NomeExtenso like 'Português Língua Não Materna' and FK_SituacaoMatricula <> 5  and PK_Matricula in (" & String.Join(", ", (From al As Aluno In alunos.FindAll(Function(x) x.App = AppItem.Profissional) Select al.PK_Matricula)) & ") ")
            Return aux.Distinct("FK_Aluno")
        Else
            Return New List(Of Integer)
        End If
    End Function

    Private Function GetRetencoes() As Dictionary(Of Integer, Integer)
        ' Only Inovar students' identity ids are passed to the loader.
        Return Caracterizacao.Load.RetencoesRegularLoader.HashHistoricoGlobal((From al As Aluno In alunos.FindAll(Function(x) x.App = AppItem.Inovar) Select al.PK_IdentAluno))

    End Function

    Private Function GetAnosRetencoes() As Dictionary(Of Integer, List(Of Integer))
        ' Merges current enrolments (levels above 4, situation not 7) with the recorded school
        ' path from the students database. UNION drops rows that repeat the same student, level
        ' and year. A level that appears in more than one year is a retention. For example, level
        ' 7 in two years gives `Total` = 1 and one row for level 7.
        Dim tmpDT = SQL.Q(BdItem.Inovar, "select      count(FK_Nivel) - 1 Total ,      FK_Aluno ,      fk_nivel   from  ((select       FK_Aluno ,      fk_nivel  , 	AnoLectivo       from M_Matricula  join M_Turma on pk_turma = fk_turma  where FK_Aluno in (" & _
String.Join(", ", (From al As Aluno In alunos.FindAll(Function(x) x.App = AppItem.Inovar) Select al.PK_IdentAluno)) & ") and FK_SituacaoDaMatricula <> 7 and fk_nivel > 4  union SELECT      Pk_IdentAluno as FK_Aluno,     FK_AnoEscolar as FK_Nivel, 	AnoLectivo   		FROM " & _
SQL.GetBdName(BdItem.Alunos) & ".dbo.D_PercursoEscolarAluno	 		join " & SQL.GetBdName(BdItem.Alunos) & ".dbo.I_IdentAluno on Pk_IdentAluno = FK_Aluno where FK_Aluno in (" & _
String.Join(", ", (From al As Aluno In alunos.FindAll(Function(x) x.App = AppItem.Inovar) Select al.PK_IdentAluno)) & ") and FK_AnoEscolar > 4   )) as mergedtable group by FK_Aluno ,fk_nivel  having count(FK_Nivel)  > 1 order by FK_Aluno")

        Dim rt = New Dictionary(Of Integer, List(Of Integer))()

        ' Iterates over every student, Profissional ones included, so each gets a key. Students
        ' with no retention get an empty list, and a repeated id simply overwrites the earlier
        ' entry.
        For Each alunoAtual As Aluno In alunos
            Dim anos = tmpDT.Select("FK_Aluno = " & alunoAtual.PK_IdentAluno)
            Dim retencoes = New List(Of Integer)()
            For Each Row As DataRow In anos
                ' Each row contributes the retained level, with 0 passed as the fallback when
                ' `fk_nivel` cannot be read.
                retencoes.Add(DataRows.Try(Row, "fk_nivel", 0))
            Next
            rt(alunoAtual.PK_IdentAluno) = retencoes
        Next

        Return rt
    End Function

    Private Function GetRetencaoNoAno(ByVal anoLetivo As Integer) As Dictionary(Of Integer, List(Of Integer))
        Return Caracterizacao.Load.RetencoesRegularLoader.HashHistoricoAno((From al As Aluno In alunos.FindAll(Function(x) x.App = AppItem.Inovar) Select al.PK_IdentAluno), anoLetivo)
    End Function

    Private Function GetAlunos(ByVal lIdsTurma As List(Of Integer)) As List(Of Aluno)
        'alunos de Inovar

        Dim aux2 = SQL.Q(BdItem.Inovar, "select PK_Matricula, NumeroProcesso, PK_IdentAluno, i.SEXO, ID_Nacionalidade, NASCIMENTO, EscalaoAse, AlunoComEnsinoArticulado, TemComputador, TemInternet, AlunoComNEE, ID_Nacionalidade_Pai, Codigo_Nivel_Pai, ID_SituacaoEmp_Pai, DataNascimento_Pai, ID_Nacionalidade_Mae, Codigo_Nivel_Mae, ID_SituacaoEmp_Mae, DataNascimento_Mae, ee.Tipo, ee.FK_Nacionalidade, ee.FK_FormacaoProfissional, ee.FK_SituacaoEmprego, ee.DataNascimento from M_Matricula join " & _
SQL.GetBdName(BdItem.Alunos) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno left join " & SQL.GetBdName(BdItem.Alunos) & ".dbo.D_EncarregadoEducacao ee on FK_EncarregadoEducacao = ee.PK_EncarregadoEducacao where FK_Turma in (" & lIdsTurma.ToCsv() & ") and FK_SituacaoDaMatricula in (1, 6, 8)").ToTypedList(Of Aluno)()

        ' Marks every student as Inovar so later code can filter by source. A 0 in any of the
        ' three employment-situation fields is replaced by 9998.
        aux2.ForEach(Sub(x)
                         x.App = AppItem.Inovar
                         If x.FK_SituacaoEmprego = 0 Then
                             x.FK_SituacaoEmprego = 9998
                         End If
                         If x.ID_SituacaoEmp_Pai = 0 Then
                             x.ID_SituacaoEmp_Pai = 9998
                         End If
                         If x.ID_SituacaoEmp_Mae = 0 Then
                             x.ID_SituacaoEmp_Mae = 9998
                         End If
                     End Sub)

        Return aux2

    End Function

    Private Function GetAlunosPro(ByVal lIdsTurma As List(Of Integer)) As List(Of Aluno)
        'alunos de Profissional

        Dim aux = SQL.Q(BdItem.Profissional, "select distinct PK_Matricula, NumeroProcesso, PK_IdentAluno, i.SEXO, ID_Nacionalidade, NASCIMENTO, EscalaoAse, TemComputador, TemInternet, AlunoComNEE,  ID_Nacionalidade_Pai, Codigo_Nivel_Pai, ID_SituacaoEmp_Pai, DataNascimento_Pai,   ID_Nacionalidade_Mae, Codigo_Nivel_Mae, ID_SituacaoEmp_Mae, DataNascimento_Mae,   ee.Tipo, ee.FK_Nacionalidade, ee.FK_FormacaoProfissional, ee.FK_SituacaoEmprego, ee.DataNascimento   from M_OfertaCurricular join M_OfertaTurno on PK_OfertaCurricular = FK_OfertaCurricular join M_LinhaMatricula on PK_OfertaTurno = FK_OfertaTurno join M_Matricula  on FK_Matricula = PK_Matricula join " & _
SQL.GetBdName(BdItem.Alunos) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno   left join  D_EncarregadoEducacao ee on EncarregadoEducacao = ee.PK_EncarregadoEducacao   where FK_Turma in (" & lIdsTurma.ToCsv() & ") and FK_SituacaoMatricula = 1").ToTypedList(Of Aluno)()

        ' Applies the same source tag and the same 0-to-9998 substitution as `GetAlunos`.
        aux.ForEach(Sub(x)
                        x.App = AppItem.Profissional
                        If x.FK_SituacaoEmprego = 0 Then
                            x.FK_SituacaoEmprego = 9998
                        End If
                        If x.ID_SituacaoEmp_Pai = 0 Then
                            x.ID_SituacaoEmp_Pai = 9998
                        End If
                        If x.ID_SituacaoEmp_Mae = 0 Then
                            x.ID_SituacaoEmp_Mae = 9998
                        End If
                    End Sub)

        Return aux

    End Function

    ''' <summary>
    ''' Gives the age in whole years on `outraData`. The year difference is reduced by one if the
    ''' birthday has not yet come that year. For example, a birth date of 20 May 2010 gives 13 on 19
    ''' May 2024 and 14 on 20 May 2024. A 29 February birth date counts from 1 March in non-leap
    ''' years.
    ''' </summary>
    Public Shared Function CalculaIdade(ByVal dn As DateTime, ByVal outraData As DateTime) As Integer
        Dim idade As Integer = outraData.Year - dn.Year
        If outraData.Month < dn.Month OrElse (outraData.Month = dn.Month AndAlso outraData.Day < dn.Day) Then
            idade -= 1
        End If

        Return idade
    End Function

End Class
