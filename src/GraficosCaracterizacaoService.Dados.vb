' Builds the per-student data used to characterise a class, reading from the Profissional or BO2
' database and the SIGE database according to myApp. GetAlunos and GetAlunosPro load a class's
' students as Aluno objects. The other methods read the alunos collection and key their results by
' its matriculation or student ids, so alunos must be filled before they run. CalculaIdade is a
' standalone age helper.
Imports Caracterizacao
Imports InovarDal
Imports InovarDal.DALMISI
Imports ServiceStack.Text
Imports InovarMais.Core
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Shared
Imports InovarMais.Core.Shared.Caracterizacao

Partial Public Class GraficosCaracterizacaoService

    ''' <summary>
    ''' Returns the distinct FK_Aluno ids of students in alunos who have a matriculation line in the
    ''' discipline named exactly 'Português Língua Não Materna', excluding matriculation situation
    ''' 5. For any myApp other than Profissional or BO2, it returns an empty list without querying.
    ''' </summary>
    Private Function GetAlunosMatriculadosAPLNM() As List(Of Integer)
        If myApp = AppItem.Profissional Then
            Dim dtMatriculas = SQL.Q(BdItem.Profissional, "select          FK_Aluno from M_Matricula inner join M_LinhaMatricula on PK_Matricula = FK_Matricula       inner join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno       inner join M_OfertaCurricular on FK_OfertaCurricular = PK_OfertaCurricular      inner join C_MatrizCurricular on FK_MatrizCurricular = PK_MatrizCurricular       inner join  M_Turma on M_Matricula.FK_Turma = PK_Turma      inner join  C_Disciplina on C_MatrizCurricular.FK_Disciplina = PK_Disciplina  where NomeExtenso like 'Português Língua Não Materna' and FK_SituacaoDaMatricula <> 5  and PK_Matricula in (" & String.Join(", ", alunos.Select(Function(f) f.PK_Matricula)) & ") ")

            Return dtMatriculas.Distinct("FK_Aluno")

        ElseIf myApp = AppItem.BO2 Then

            ' BO2 needs an extra join through C_DistribuicaoCurricular. It takes the class from
            ' M_OfertaCurricular.FK_Turma rather than the matriculation, and its situation column
            ' is FK_SituacaoMatricula.
            Dim dtMatriculas = SQL.Q(BdItem.BO2, "select          FK_Aluno from M_Matricula inner join M_LinhaMatricula on PK_Matricula = FK_Matricula       inner join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno       inner join M_OfertaCurricular on FK_OfertaCurricular = PK_OfertaCurricular      inner join C_DistribuicaoCurricular on FK_DistribuicaoCurricular = PK_DistribuicaoCurricular     inner join C_MatrizCurricular on FK_MatrizCurricular = PK_MatrizCurricular       inner join  M_Turma on M_OfertaCurricular.FK_Turma = PK_Turma      inner join  C_Disciplina on C_MatrizCurricular.FK_Disciplina = PK_Disciplina  where NomeExtenso like 'Português Língua Não Materna' and FK_SituacaoMatricula <> 5  and PK_Matricula in (" & String.Join(", ", alunos.Select(Function(f) f.PK_Matricula)) & ") ")

            Return dtMatriculas.Distinct("FK_Aluno")

        End If

        Return New List(Of Integer)
    End Function

    Private Function GetRetencoes() As Dictionary(Of Integer, Integer)
        ' Delegates to the loader with the students' PK_IdentAluno ids, so the dictionary is keyed
        ' by student id.
        Return Caracterizacao.Load.RetencoesRegularLoader.HashHistoricoGlobal(alunos.Select(Function(a) a.PK_IdentAluno))
    End Function

    Private Function GetAnosRetencoes() As Dictionary(Of Integer, List(Of Integer))

        ' Unions levels above 4 from this database's matriculations (situation not 7) with school
        ' years above 4 from SIGE's path table. It then keeps each level a student appears in more
        ' than once. UNION drops identical (student, level, year) rows, so the same year recorded
        ' in both sources counts once. For example, level 7 in two different years gives one row
        ' with Total 1. The query always runs against BdItem.Profissional, whatever myApp is.
        Dim dtAnosSobrepostos = SQL.Q(BdItem.Profissional, "select      count(FK_Nivel) - 1 Total ,      FK_Aluno ,      fk_nivel   from  ((select       FK_Aluno ,      fk_nivel  , " & vbTab & "AnoLectivo       from M_Matricula  join M_Turma on pk_turma = fk_turma  where FK_Aluno in (" + String.Join(", ", alunos.Select(Function(f) f.PK_IdentAluno)) + ") and FK_SituacaoDaMatricula <> 7 and fk_nivel > 4  union SELECT      Pk_IdentAluno as FK_Aluno,     FK_AnoEscolar as FK_Nivel, " & vbTab & "AnoLectivo   " & vbTab & vbTab & "FROM " + SQL.GetBdName(BdItem.SIGE) + ".dbo.D_PercursoEscolarAluno" & vbTab & " " & vbTab & vbTab & "join " + SQL.GetBdName(BdItem.SIGE) + ".dbo.I_IdentAluno on Pk_IdentAluno = FK_Aluno where FK_Aluno in (" & String.Join(", ", alunos.Select(Function(f) f.PK_IdentAluno)) & ") and FK_AnoEscolar > 4   )) as mergedtable group by FK_Aluno ,fk_nivel  having count(FK_Nivel)  > 1 order by FK_Aluno")

        Dim res As New Dictionary(Of Integer, List(Of Integer))

        ' Every student in alunos gets an entry, even an empty list when no level repeats. Callers
        ' can therefore index by any student id.
        For Each aluno In alunos
            Dim allRows = dtAnosSobrepostos.Select("FK_Aluno = " & aluno.PK_IdentAluno)

            Dim x As New List(Of Integer)

            For Each row In allRows
                ' Try is given 0 as its fallback value for fk_nivel.
                x.Add(row.Try("fk_nivel", 0))
            Next

            res(aluno.PK_IdentAluno) = x
        Next

        Return res
    End Function

    Private Function GetRetencaoNoAno(anoLetivo As Integer) As Dictionary(Of Integer, List(Of Integer))
        ' Same as GetRetencoes but restricted to the given school year. Each value is a list per
        ' student.
        Return Caracterizacao.Load.RetencoesRegularLoader.HashHistoricoAno(alunos.Select(Function(a) a.PK_IdentAluno), anoLetivo)
    End Function

    Private Function GetAlunos(idTurma As Integer) As List(Of Aluno)
        ' Keeps matriculations in situations 1, 6 and 8 for the class. The guardian comes from
        ' SIGE's D_EncarregadoEducacao by left join, so students without one still appear with
        ' empty guardian columns.
        Dim data = SQL.Q(BdItem.Profissional, "select PK_Matricula, NumeroProcesso, PK_IdentAluno, i.SEXO, ID_Nacionalidade, NASCIMENTO, EscalaoAse, AlunoComEnsinoArticulado, TemComputador, TemInternet, AlunoComNEE, ID_Nacionalidade_Pai, Codigo_Nivel_Pai, ID_SituacaoEmp_Pai, DataNascimento_Pai, ID_Nacionalidade_Mae, Codigo_Nivel_Mae, ID_SituacaoEmp_Mae, DataNascimento_Mae, ee.Tipo, ee.FK_Nacionalidade, ee.FK_FormacaoProfissional, ee.FK_SituacaoEmprego, ee.DataNascimento from M_Matricula join " & SQL.GetBdName(BdItem.SIGE) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno left join " & SQL.GetBdName(BdItem.SIGE) & ".dbo.D_EncarregadoEducacao ee on FK_EncarregadoEducacao = ee.PK_EncarregadoEducacao where FK_Turma = " & idTurma & " and FK_SituacaoDaMatricula in (1, 6, 8)")

        ' ToTypedList fills Aluno from the selected columns. Renaming a column in the query will
        ' likely leave the matching property unfilled.
        Return data.ToTypedList(Of Aluno)()
    End Function

    Private Function GetAlunosPro(idTurma As Integer) As List(Of Aluno)
        ' The BO2 variant reaches students through offer, shift and matriculation line. DISTINCT
        ' collapses the duplicate rows that several lines per matriculation would produce. Only
        ' situation 1 is kept, AlunoComEnsinoArticulado is not selected, and the guardian table is
        ' read from the BO2 database.
        Dim data = SQL.Q(BdItem.BO2, "select distinct " & _
                                    "PK_Matricula, " & _
                                    "NumeroProcesso, " & _
                                    "PK_IdentAluno, " & _
                                    "i.SEXO, ID_Nacionalidade, " & _
                                    "NASCIMENTO, " & _
                                    "EscalaoAse, " & _
                                    "TemComputador, " & _
                                    "TemInternet, " & _
                                    "AlunoComNEE,  " & _
                                    "ID_Nacionalidade_Pai, " & _
                                    "Codigo_Nivel_Pai, " & _
                                    "ID_SituacaoEmp_Pai, " & _
                                    "DataNascimento_Pai,   " & _
                                    "ID_Nacionalidade_Mae, " & _
                                    "Codigo_Nivel_Mae, " & _
                                    "ID_SituacaoEmp_Mae, " & _
                                    "DataNascimento_Mae,   " & _
                                    "ee.Tipo, " & _
                                    "ee.FK_Nacionalidade, " & _
                                    "ee.FK_FormacaoProfissional, " & _
                                    "ee.FK_SituacaoEmprego, " & _
                                    "ee.DataNascimento   " & _
                                "from M_OfertaCurricular " & _
                                    "join M_OfertaTurno on PK_OfertaCurricular = FK_OfertaCurricular " & _
                                    "join M_LinhaMatricula on PK_OfertaTurno = FK_OfertaTurno " & _
                                    "join M_Matricula  on FK_Matricula = PK_Matricula " & _
                                    "join " & SQL.GetBdName(BdItem.SIGE) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno  " & _
                                    " left join  D_EncarregadoEducacao ee on EncarregadoEducacao = ee.PK_EncarregadoEducacao   " & _
                                "where FK_Turma = " & idTurma & " and FK_SituacaoMatricula = 1")

        Return data.ToTypedList(Of Aluno)()
    End Function

    ''' <summary>
    ''' Gives age in whole years by subtracting years and then taking one off when the birthday has
    ''' not yet come that year. For example, someone born on 20 May gets 14 - 1 = 13 on 19 May
    ''' fourteen years later.
    ''' </summary>
    Public Function CalculaIdade(dn As DateTime, outraData As DateTime) As Integer
        Dim idade = outraData.Year - dn.Year
        If (outraData.Month < dn.Month OrElse (outraData.Month = dn.Month AndAlso outraData.Day < dn.Day)) Then idade -= 1
        Return idade
    End Function

End Class
