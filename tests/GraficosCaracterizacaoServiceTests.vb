Imports InovarMais.Core.Shared
Imports InovarDal.DataStructRegular

''' <summary>
''' Each test writes its own questions, answers and student rows, builds the service for one class
''' and app, and checks the tables it returns, keyed by title.
''' </summary>
Public Class GraficosCaracterizacaoServiceTests

    ''' <summary>
    ''' xUnit builds a new instance per test, so Configurar truncates the three schemas before each
    ''' test; passing Nothing removes the Profissional setting, which then falls back to
    ''' PLANODETURMA_DB.
    ''' </summary>
    Public Sub New()
        ' This service reads its Inovar and "Profissional" databases with the regular shape, BO2
        ' with the vocational one. Class 1 is regular; class 2, with the same students, is only in
        ' the vocational schema.
        Configurar("profissional", Nothing)
        ' The class 1 expectations below count three students, so one student is 33.3 and two are
        ' 66.7.
        Executar("insert into inovar.M_Turma values (1, 2024, 7, 7);
            insert into dbo.I_IdentAluno (PK_IdentAluno, SEXO, NASCIMENTO) values (1, 'M', '2011-03-01'), (2, 'F', '2011-05-01'), (3, 'F', '2010-01-01');
            insert into inovar.M_Matricula values (11, 1, 1, 1, 101), (12, 2, 1, 6, 102), (13, 3, 1, 8, 103), (14, 4, 1, 7, null);
            insert into profissional.M_Turma values (2, 2024, 7);
            insert into profissional.M_OfertaCurricular values (21, 2, null);
            insert into profissional.M_OfertaTurno values (31, 21);
            insert into profissional.M_LinhaMatricula values (11, 31), (12, 31), (13, 31);
            insert into profissional.M_Matricula values (11, 1, 1, null), (12, 2, 1, null), (13, 3, 1, null);")
    End Sub

    ''' <summary>
    ''' Class 1 and an unchanged ConfigTurmaCaracterizacao unless told otherwise; the app decides
    ''' which schemas are read and which charts are built.
    ''' </summary>
    Private Shared Function Gerar(app As AppItem, Optional turma As Integer = 1) As GraficosCaracterizacaoService
        Return New GraficosCaracterizacaoService(turma, app, New ConfigTurmaCaracterizacao())
    End Function

    <Fact>
    Public Sub GenerateRpt_CountsTheClassAnswersIntoOneTablePerQuestion()
        ' Questions without an answer type get their title from the service ("Agregado" becomes
        ' "Com quem vives habitualmente?"), while typed ones use their legend.
        Pergunta(1, "Agregado")
        Pergunta(2, "Desportos", "SeleçãoMultipla", "Desportos favoritos")
        Pergunta(3, "Horas", "Intervalar", "Horas de estudo", "{""0"":""1"",""1"":""3""}")
        Pergunta(4, "Sexo")
        ' Three single answers: Pais 2 of 3 = 66.7, Avós 1 of 3 = 33.3.
        Resposta(1, "Academica", "Agregado", "[""Pais""]")
        Resposta(2, "Academica", "Agregado", "[""Pais""]")
        Resposta(3, "Academica", "Agregado", "[""Avós""]")
        ' Multiple choice counts choices, not students: Futebol 2, Natação 1 and student 3's "Sem
        ' resposta" 1 make 4, hence 50, 25 and 25.
        Resposta(1, "Academica", "Desportos", "[""Futebol"",""Natação""]")
        Resposta(2, "Academica", "Desportos", "[""Futebol""]")
        ' The answers are keys into the interval map: "0" shows as (0, 1) and "1" as (1, 3);
        ' student 3 has no answer, so each of the three rows is 1 of 3.
        Resposta(1, "Academica", "Horas", "0")
        Resposta(2, "Academica", "Horas", "1")
        Dim servico = Gerar(AppItem.Regular)

        Dim plano = CType(servico.GenerateRpt("2024/2025", "Ana", "Escola", "7A", "Caracterização"), Relatorios.Alunos.Subreport_CaracterizacaoDaTurma)
        Dim isolado = CType(servico.GenerateRptIsolado("2024/2025", "EB206", "7A"), Relatorios.Alunos.EB206_CaracterizacaoDaTurmaComGraficos)

        Dim t = Tabelas(plano)
        ' Tables follow the questions' order, and Sexo is read from I_IdentAluno, not from
        ' answers.
        Assert.Equal({"Com quem vives habitualmente?", "Desportos favoritos", "Horas de estudo", "Género"}, t.Keys)
        Assert.Equal({"Pais 2 66.7", "Avós 1 33.3"}, Linhas(t("Com quem vives habitualmente?")))
        Assert.Equal({"Futebol 2 50", "Sem resposta 1 25", "Natação 1 25"}, Linhas(t("Desportos favoritos")))
        Assert.Equal({"(0, 1) 1 33.3", "(1, 3) 1 33.3", "Sem resposta 1 33.3"}, Linhas(t("Horas de estudo")))
        Assert.Equal({"Raparigas 2 66.7", "Rapazes 1 33.3"}, Linhas(t("Género")))
        Assert.Equal("Caracterização", plano.Titulo)
        Assert.Equal("7A", plano.Cabecalho.NomeDaTurma)
        Assert.Equal("2024/2025 - 7A", isolado.Cabecalho.AnoLetivoTurma)
        Assert.Equal(t.Keys, Tabelas(isolado).Keys)
        Assert.Equal(Linhas(t("Desportos favoritos")), Linhas(Tabelas(isolado)("Desportos favoritos")))
    End Sub

    <Fact>
    Public Sub GenerateRpt_ReadsAVocationalClassFromTheVocationalSchema()
        Pergunta(1, "Agregado")
        Pergunta(2, "Sexo")
        ' Only answers tagged with the class's teaching type count: student 2's Academica answer
        ' is ignored, leaving 2 of 3 without an answer.
        Resposta(1, "Profissional", "Agregado", "[""Pais""]")
        Resposta(2, "Academica", "Agregado", "[""Avós""]")

        Dim t = Tabelas(Gerar(AppItem.Profissional, 2).GenerateRpt("2024/2025", "Ana", "Escola", "10P", ""))

        Assert.Equal({"Sem resposta 2 66.7", "Pais 1 33.3"}, Linhas(t("Com quem vives habitualmente?")))
        Assert.Equal({"Raparigas 2 66.7", "Rapazes 1 33.3"}, Linhas(t("Género")))
    End Sub

    <Fact>
    Public Sub ManageOutros_CapsPiesAt12AndBarsAt10Rows()
        Pergunta(1, "Agregado")
        Pergunta(2, "Horas de descanso")
        Pergunta(3, "Nº de retenções")
        ' Student 1 picks fifteen options and the other two answer nothing: 17 entries, each
        ' option 1/17 = 5.9 and "Sem resposta" 2.
        Resposta(1, "Academica", "Agregado", QuinzeOpcoes)
        Resposta(1, "Academica", "Horas de descanso", QuinzeOpcoes)
        ' Ten repeated years give the rows 0 to 10, of which 1 to 9 have no student.
        Executar("insert into dbo.D_PercursoEscolarAluno select 1, 7, generate_series(2014, 2024)")

        Dim t = Tabelas(Gerar(AppItem.caracterizacao, 2).GenerateRpt("2024/2025", "Ana", "Escola", "7A", ""))

        Dim pizza = t("Com quem vives habitualmente?")
        Dim barras = t("Quantas horas costumas dormir por dia?")
        ' The pie keeps "Sem resposta", ten options and "Outras respostas"; the folded five show
        ' 29.5, the sum of five rounded 5.9 shares, not 5/17 = 29.4.
        Assert.Equal(12, pizza.LinhasDaTabela.Count)
        Assert.Equal(12, pizza.DadosDoGrafico.Count)
        Assert.Equal("Outras respostas 5 29.5", Linhas(pizza).Last())
        ' Bars keep nine rows and fold the rest: "Sem resposta" and eight options stay, so the
        ' last bar totals the remaining seven options.
        Assert.Equal(10, barras.LinhasDaTabela.Count)
        Assert.Equal("Outras respostas", barras.DadosDoGrafico.Last().FieldName)
        Assert.Equal(7, barras.DadosDoGrafico.Last().TotalField)
        ' Rows are ranked by count, so 0 and 10 stay and only empty rows are folded, giving 0 and
        ' 0.
        Assert.Equal("Outras respostas 0 0", Linhas(t("Nº de retenções")).Last())
        Assert.Equal(0, t("Nº de retenções").DadosDoGrafico.Last().TotalField)
    End Sub

    <Fact>
    Public Sub PCAndPLNM_ChartCountsComputersAndSharesAreOfTheAnswers()
        Pergunta(1, "PC")
        Pergunta(2, "Portugues lingua não materna")
        Executar("update dbo.I_IdentAluno set TemComputador = PK_IdentAluno < 3, TemInternet = false")
        Resposta(1, "Academica", "Portugues_lingua_material", "1")
        Resposta(2, "Academica", "Portugues_lingua_material", "2")

        Dim t = Tabelas(Gerar(AppItem.Regular).GenerateRpt("2024/2025", "Ana", "Escola", "7A", ""))

        Assert.Equal({"Sim 2", "Não 1"}, t("Com computador").DadosDoGrafico.Select(Function(d) d.FieldName & " " & d.TotalField))
        ' Two answers split one each, so the shares are 50 of the answers, not 33.3 of the three
        ' students.
        Assert.Equal({"Sim 1 50", "Não 1 50"}, Linhas(t("Português é a língua materna?")))
    End Sub

    <Fact>
    Public Sub NoQuestionnaireConfigOrNoStudents_GiveAReportWithoutCharts()
        Pergunta(1, "Idade 15 Set")
        Executar("insert into inovar.M_Turma values (3, 2024, 7, 7)")

        ' A questionnaire with no questions, and class 3 with no enrolments, each give an empty
        ' table list although a question exists.
        Dim semConfig = New GraficosCaracterizacaoService(1, AppItem.Regular, New ConfigTurmaCaracterizacao With {.Questionario = "Outro"})
        Dim semAlunos = Gerar(AppItem.Regular, 3)

        Assert.Empty(Tabelas(semConfig.GenerateRpt("2024/2025", "Ana", "Escola", "7A", "")))
        Assert.Empty(Tabelas(semAlunos.GenerateRpt("2024/2025", "Ana", "Escola", "7C", "")))
    End Sub

    <Fact>
    Public Sub RetentionAndNegativeCharts_RunOnlyForTheCharacterisationApp()
        Pergunta(1, "Nº de negativas no ano anterior")
        Pergunta(2, "Retenções no ano de escolaridade atual")
        Pergunta(3, "Nº de retenções")
        Pergunta(4, "Ano de escolaridade das retenções")
        Executar("insert into inovar.C_Disciplina values (1, 'Matemática'), (2, 'Português');
            insert into inovar.M_NotaFinal values (1, 2023, 1, 2), (1, 2023, 2, 4), (2, 2023, 1, 3), (2, 2023, 2, 5), (3, 2022, 1, 1);
            insert into dbo.D_PercursoEscolarAluno values (1, 6, 2022), (1, 7, 2023), (1, 7, 2024), (2, 6, 2023), (2, 7, 2024), (3, 7, 2024), (3, 7, 2025);
            insert into dbo.NomeAnoEscolar values (7, '7.º ano');")

        ' The same four questions give no tables for the regular app.
        Dim regular = Tabelas(Gerar(AppItem.Regular).GenerateRpt("2024/2025", "Ana", "Escola", "7A", ""))
        Dim caracterizacao = Tabelas(Gerar(AppItem.caracterizacao, 2).GenerateRpt("2024/2025", "Ana", "Escola", "7A", ""))

        Assert.Empty(regular)
        ' The expectations put one student at one negative, in Matemática, and the other two at
        ' none.
        Assert.Equal({"0 2 66.7", "1 1 33.3"}, Linhas(caracterizacao("Nº de negativas no ano anterior")))
        Assert.Equal("Matemática", caracterizacao("Nº de negativas no ano anterior").DadosDoGrafico.Single().FieldName)
        Assert.Equal({"Não 2 66.7", "Sim 1 33.3"}, Linhas(caracterizacao("Retenções no ano de escolaridade atual")))
        ' Sorted here so the check does not depend on row order.
        Assert.Equal({"0 1 33.3", "1 2 66.7"}, Linhas(caracterizacao("Nº de retenções")).OrderBy(Function(l) l))
        ' NomeAnoEscolar supplies the label "7.º ano" for year 7.
        Assert.Equal({"7.º ano 2 66.7"}, Linhas(caracterizacao("Ano de escolaridade das retenções")))
    End Sub

    <Fact>
    Public Sub AgeBands_CountEachAgeOnceAndTheGuardianChartsReadTheGuardian()
        Pergunta(1, "Idade Mãe")
        Pergunta(2, "Parentesco do Encarregado de Educação")
        Pergunta(3, "Form. Académica do Encarregado de Educação")
        ' Dates are relative to today, so the mothers are exactly 30, 32 and 40 and each falls in
        ' its band by the inclusive lower bound; the last band is [40, 41[.
        Executar("update dbo.I_IdentAluno set DataNascimento_Mae = $1, DataNascimento_Pai = $2, Codigo_Nivel_Pai = 1 where PK_IdentAluno = 1", Date.Today.AddYears(-30), Date.Today.AddYears(-70))
        Executar("update dbo.I_IdentAluno set DataNascimento_Mae = $1, Codigo_Nivel_Pai = 1 where PK_IdentAluno = 2", Date.Today.AddYears(-32))
        Executar("update dbo.I_IdentAluno set DataNascimento_Mae = $1, Codigo_Nivel_Pai = 1 where PK_IdentAluno = 3", Date.Today.AddYears(-40))
        ' Guardian ages 40, 42 and 50: three guardians, each counted in one band.
        Executar("insert into dbo.D_EncarregadoEducacao values (101, 1, null, 3, null, $1), (102, 1, null, 3, null, $2), (103, 2, null, 3, null, $3)", Date.Today.AddYears(-40), Date.Today.AddYears(-42), Date.Today.AddYears(-50))
        Executar("insert into dbo.Parentesco_Misi values (1, 'Mãe'), (2, 'Pai'); insert into dbo.FormacaoAcademica_Misi values (1, 'Básico'), (3, 'Licenciatura');")

        Dim t = Tabelas(Gerar(AppItem.Regular).GenerateRpt("2024/2025", "Ana", "Escola", "7A", ""))

        ' Non-empty bands come first, then the empty ones.
        Assert.Equal({"[30, 32[ 1 33.3", "[32, 34[ 1 33.3", "[40, 41[ 1 33.3", "[34, 36[ 0 0", "[36, 38[ 0 0", "[38, 40[ 0 0"}, Linhas(t("Idade atual da mãe")))
        Assert.Equal({"[40, 42[ 1 33.3", "[42, 44[ 1 33.3"}, Linhas(t("Idade atual do EE")).Take(2))
        Assert.Equal(3, t("Idade atual do EE").LinhasDaTabela.Sum(Function(l) l.Numero))
        ' Read from D_EncarregadoEducacao, so all three are Licenciatura even though
        ' Codigo_Nivel_Pai is set to 1 on each student.
        Assert.Equal({"Mãe 2 66.7", "Pai 1 33.3"}, Linhas(t("Encarregado de educação")))
        Assert.Equal({"Licenciatura 3 100"}, Linhas(t("Formação académica do EE")))
    End Sub

End Class
