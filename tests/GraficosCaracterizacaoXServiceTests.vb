Imports InovarMais.Core.Shared

Public Class GraficosCaracterizacaoXServiceTests

    Public Sub New()
        ' This service reads Inovar with the regular shape, Profissional and BO2 (the vocational
        ' classes) with the vocational one.
        Configurar("profissional", "profissional")
        Executar("insert into inovar.M_Turma values (1, 2024, 7, 7);
            insert into profissional.M_Turma values (2, 2024, 10);
            insert into dbo.I_IdentAluno (PK_IdentAluno, SEXO, NASCIMENTO) values (1, 'M', '2011-03-01'), (2, 'F', '2010-06-01'), (3, 'F', '2008-01-01'), (4, 'M', '2008-05-01');
            insert into inovar.M_Matricula values (11, 1, 1, 1, 101), (12, 2, 1, 1, 102);
            insert into profissional.M_OfertaCurricular values (21, 2, null);
            insert into profissional.M_OfertaTurno values (31, 21);
            insert into profissional.M_LinhaMatricula values (13, 31), (14, 31);
            insert into profissional.M_Matricula values (13, 3, 1, 103), (14, 4, 1, 104);
            insert into dbo.Parentesco_Misi values (1, 'Mãe'), (2, 'Pai');")
        ' Birth dates are taken relative to today, so every guardian's age stays at 40 whenever
        ' the tests run; guardian 103 is the only one with Tipo 2, which maps to "Pai".
        Executar("insert into dbo.D_EncarregadoEducacao (PK_EncarregadoEducacao, Tipo, DataNascimento) values (101, 1, $1), (102, 1, $1), (103, 2, $1), (104, 1, $1)", Date.Today.AddYears(-40))
    End Sub

    ''' <summary>
    ''' Class 1 is built as EB and every other id as PROFISSIONAL, so the same helper covers
    ''' regular-only, vocational-only and mixed reports.
    ''' </summary>
    Private Shared Function Gerar(ParamArray turmas() As Integer) As IGraficosCaracterizacaoX
        Return New GraficosCaracterizacaoXService(turmas.ToDictionary(Function(t) t, Function(t) If(t = 1, AppItem.EB, AppItem.PROFISSIONAL)), Questionario)
    End Function

    <Fact>
    Public Sub GenerateRpt_CountsTheStudentsOfEveryClass()
        Pergunta(1, "Agregado")
        Pergunta(2, "Irmaos", "ColetaNumerica", "Número de irmãos", "{""0"":""1"",""2"":""4""}")
        Pergunta(3, "Sexo")
        Pergunta(4, "Idade 15 Set")
        Pergunta(5, "Parentesco do Encarregado de Educação")
        Pergunta(6, "PC")
        Executar("update dbo.I_IdentAluno set TemComputador = PK_IdentAluno < 4, TemInternet = false")
        Resposta(1, "CFAE", "Agregado", "[""Pais""]")
        Resposta(2, "CFAE", "Agregado", "[""Avós""]")
        Resposta(3, "Profissional", "Agregado", "[""Pais""]")
        Resposta(1, "CFAE", "Irmaos", "0")
        Resposta(3, "Profissional", "Irmaos", "2")
        ' Both classes together give four students, so each single student is 25%: Agregado has
        ' Pais for students 1 and 3, Avós for 2 and nothing for 4.
        Dim servico = Gerar(1, 2)

        Dim plano = servico.GenerateRpt("2024/2025", "Ana", "Escola", "7A, 10B", "Caracterização")
        Dim isolado = CType(servico.GenerateRptIsolado("2024/2025", "EB206", "7A, 10B"), Relatorios.Alunos.EB206_CaracterizacaoDaTurmaComGraficos)

        Dim t = Tabelas(plano)
        Assert.Equal({"Avós 1 25", "Pais 2 50", "Sem resposta 1 25"}, Linhas(t("Com quem vives habitualmente?")))
        ' The answers "0" and "2" are shown as "0 / 1" and "2 / 4" through the JSON given to
        ' Irmaos, and the two students with no answer make up half.
        Assert.Equal({"0 / 1 1 25", "2 / 4 1 25", "Sem resposta 2 50"}, Linhas(t("Número de irmãos")))
        Assert.Equal({"Raparigas 2 50", "Rapazes 2 50"}, Linhas(t("Género")))
        ' On 15 September 2024 the birth dates give 13, 14, 16 and 16.
        Assert.Equal({"13 1", "14 1", "16 2"}, t("Idade a 15 de setembro").DadosDoGrafico.Select(Function(d) d.FieldName & " " & d.TotalField))
        ' The mean of those ages, 59 / 4 = 14.75, appears as 14.8.
        Assert.Contains("Média 15 14.8", Linhas(t("Idade a 15 de setembro")))
        Assert.Equal({"Mãe 3 75", "Pai 1 25"}, Linhas(t("Encarregado de educação")))
        ' TemComputador was set from PK_IdentAluno < 4, so students 1 to 3 count as Sim and
        ' student 4 as Não.
        Assert.Equal({"Não 1", "Sim 3"}, t("Com computador").DadosDoGrafico.Select(Function(d) d.FieldName & " " & d.TotalField))
        Assert.True(isolado.ModoComVariasTurmas)
        Assert.Equal("7A, 10B", isolado.Turma)
        ' The standalone report sees both classes and must build the same tables as the plain
        ' report.
        Assert.Equal(t.Keys, Tabelas(isolado).Keys)
        Assert.Equal(Linhas(t("Género")), Linhas(Tabelas(isolado)("Género")))
    End Sub

    <Fact>
    Public Sub Answers_AreReadWithTheTeachingTypeOfEachClass()
        Pergunta(1, "Agregado")
        Pergunta(2, "Nº de negativas no ano anterior")
        Resposta(1, "CFAE", "Agregado", "[""Pais""]")
        Resposta(1, "Academica", "Agregado", "[""Tios""]")
        Resposta(3, "Profissional", "Agregado", "[""Avós""]")
        Resposta(3, "CFAE", "Agregado", "[""Primos""]")

        ' The regular class keeps only its CFAE answer, Pais, and ignores Tios under Academica;
        ' student 2 counts as Sem resposta.
        Dim regular = Tabelas(Gerar(1).GenerateRpt("2024/2025", "Ana", "Escola", "7A", ""))
        Dim profissional = Tabelas(Gerar(2).GenerateRpt("2024/2025", "Ana", "Escola", "10B", ""))

        Assert.Equal({"Pais 1 50", "Sem resposta 1 50"}, Linhas(regular("Com quem vives habitualmente?")))
        Assert.Equal({"Avós 1 50", "Sem resposta 1 50"}, Linhas(profissional("Com quem vives habitualmente?")))
        ' Both vocational students fall under "0" for this question, although no answer was stored
        ' for it.
        Assert.Equal({"0 2 100"}, Linhas(profissional("Nº de negativas no ano anterior")))
    End Sub

    <Fact>
    Public Sub ManageOutros_PastTheCapKeepsTheLargestAnswers()
        Pergunta(1, "Agregado")
        Resposta(1, "CFAE", "Agregado", QuinzeOpcoes)
        Resposta(2, "CFAE", "Agregado", "[""Sim""]")
        Resposta(3, "Profissional", "Agregado", "[""Sim""]")

        ' Student 1 has fifteen answers, students 2 and 3 have Sim and student 4 has none, which
        ' gives seventeen distinct rows before the merge.
        Dim t = Tabelas(Gerar(1, 2).GenerateRpt("2024/2025", "Ana", "Escola", "7A, 10B", ""))("Com quem vives habitualmente?")

        ' Sim, Sem resposta and "A" to "I" are kept; the six answers "J" to "O" are merged.
        Dim esperado = "ABCDEFGHI".Select(Function(c) c & " 1").Concat({"Outras respostas 6", "Sem resposta 1", "Sim 2"})
        Assert.Equal(esperado, t.DadosDoGrafico.Select(Function(d) d.FieldName & " " & d.TotalField))
        ' The chart and the table must apply the same merge and keep the same order.
        Assert.Equal(esperado, t.LinhasDaTabela.Select(Function(l) l.Descricao & " " & l.Numero))
    End Sub

    <Fact>
    Public Sub PLNM_IsReadFromTheRegularDatabaseWhenARegularStudentIsPresent()
        Pergunta(1, "Portugues lingua não materna")
        Resposta(1, "CFAE", "PorLngMatern", "False")
        Resposta(3, "Profissional", "PorLngMatern", "True")
        Executar("insert into inovar.C_Disciplina values (71, 'Português Língua Não Materna');
            insert into inovar.C_MatrizCurricular values (61, 71);
            insert into inovar.M_OfertaCurricular values (51, 61);
            insert into inovar.M_OfertaTurno values (41, 51);
            insert into inovar.M_LinhaMatricula values (11, 41);
            insert into profissional.C_Disciplina values (73, 'Português Língua Não Materna');
            insert into profissional.C_MatrizCurricular values (72, 73);
            insert into profissional.C_DistribuicaoCurricular values (62, 72);
            insert into profissional.M_OfertaCurricular values (52, 2, 62);
            insert into profissional.M_OfertaTurno values (42, 52);
            insert into profissional.M_LinhaMatricula values (13, 42), (14, 42);")

        Dim ambas = Tabelas(Gerar(1, 2).GenerateRpt("2024/2025", "Ana", "Escola", "7A, 10B", ""))("Português é a língua materna?")
        Dim profissional = Tabelas(Gerar(2).GenerateRpt("2024/2025", "Ana", "Escola", "10B", ""))("Português é a língua materna?")

        ' With a regular student present, only student 1 counts as enrolled, so the vocational
        ' enrolments are not seen and the other three count as not enrolled.
        Assert.Equal({"Matriculado PLNM 1", "Não matriculado PLNM 3"}, ambas.DadosDoGrafico.Select(Function(d) d.FieldName & " " & d.TotalField))
        ' The answer table counts only the two stored answers, False as Não and True as Sim, so
        ' each is 50%.
        Assert.Equal({"Não 1 50", "Sim 1 50"}, Linhas(ambas))
        ' Without a regular class, both vocational students are found as enrolled.
        Assert.Equal({"Matriculado PLNM 2", "Não matriculado PLNM 0"}, profissional.DadosDoGrafico.Select(Function(d) d.FieldName & " " & d.TotalField))
    End Sub

    <Fact>
    Public Sub NoQuestionnaireConfigOrNoStudents_GiveAReportWithoutCharts()
        Pergunta(1, "Idade 15 Set")
        Executar("insert into profissional.M_Turma values (3, 2024, 10)")

        ' "Outro" is passed as the questionnaire name instead of the one used by Gerar.
        Dim semConfig = New GraficosCaracterizacaoXService(New Dictionary(Of Integer, AppItem) From {{1, AppItem.EB}}, "Outro")

        Assert.Empty(Tabelas(semConfig.GenerateRpt("2024/2025", "Ana", "Escola", "7A", "")))
        ' Class 3 has a row in M_Turma but no enrolments, so no charts are produced.
        Assert.Empty(Tabelas(Gerar(3).GenerateRpt("2024/2025", "Ana", "Escola", "10C", "")))
    End Sub

End Class
