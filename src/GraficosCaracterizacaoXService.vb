' Builds the characterization charts for a group of classes and one questionnaire. The constructor
' gathers students from basic and professional classes, loads their own and their parents' data
' and their questionnaire answers, then walks the configured questions and makes the chart calls
' for each active one. User-created questions are charted generically from their raw answers, with
' numeric collections first turned into bracketed key/value strings. Built-in questions are
' matched by property text, either to the generic chart with a fixed title or to a dedicated
' per-topic method. The classes' school year selects both the answers and the questionnaire
' configuration, and ManageOutros runs once after every question.
Imports PlanoDeTurma.Helper
Imports InovarMais
Imports InovarMais.Business
Imports InovarMais.Core
Imports InovarMais.Reporting
Imports InovarMais.Reporting.DataHelper
Imports Telerik.Reporting
Imports System.Linq
Imports PlanoDeTurma.Graficos

Partial Public Class GraficosCaracterizacaoXService
    ''' <summary>
    ''' Holds the students of every class passed in, basic and professional together; its count is
    ''' the target length when numeric answers are padded below.
    ''' </summary>
    Private alunos As New List(Of Aluno)
    Private dGraficos As New Dictionary(Of String, GraficoETabela)
    Public Sub New(ByVal lIdsTurma As Dictionary(Of Integer, Core.Shared.AppItem), idQuestionario As String)

        ' Both values come from the first class of each group; when basic and professional classes
        ' are both given, the professional class overwrites them, and with neither they stay 0.
        Dim AnoLectivo As Integer
        Dim AnoCurricular As Integer

        If lIdsTurma.Any(Function(x) x.Value = Core.Shared.AppItem.EB) Then
            Dim turmas = lIdsTurma.Where(Function(x) x.Value = Core.Shared.AppItem.EB).Select(Function(x) x.Key).ToList()
            ' Only the first listed class supplies the year values, while students are loaded from
            ' every class in the group.
            Dim t = New InovarDal.DALENSINOBASICO.Turma(turmas.First())
            AnoLectivo = t.AnoLectivo
            AnoCurricular = t.Fk_Ano

            alunos.AddRange(GetAlunos(turmas))
        End If

        If lIdsTurma.Any(Function(x) x.Value = Core.Shared.AppItem.PROFISSIONAL) Then
            Dim turmas = lIdsTurma.Where(Function(x) x.Value = Core.Shared.AppItem.PROFISSIONAL).Select(Function(x) x.Key).ToList()
            Dim t = New InovarProfissionalDAL.DAL.Turma(turmas.First())
            AnoLectivo = t.AnoLectivo
            AnoCurricular = t.Fk_Ano

            alunos.AddRange(GetAlunosPro(turmas))
        End If


        ' Every student's base, father and mother data are loaded in three full passes before any
        ' answers are fetched or charts built.
        alunos.ForEach(Sub(a) a.GetDadosBase())
        alunos.ForEach(Sub(a) a.GetDadosPAI())
        alunos.ForEach(Sub(a) a.GetDadosMAE())

        ' The loader gets the connection strings of the core, data, inovar, GCE and professional
        ' databases.
        Dim load = New Caracterizacao.Load.Loader(SQL.GetConnectionString(Core.Shared.BdItem.CORE), SQL.GetConnectionString(Core.Shared.BdItem.DADOS), SQL.GetConnectionString(Core.Shared.BdItem.INOVAR), SQL.GetConnectionString(Core.Shared.BdItem.INOVAR_GCE), SQL.GetConnectionString(Core.Shared.BdItem.INOVAR_PROFISSIONAL))

        Dim respostas = New List(Of Caracterizacao.ViewLogic.CaraterizacaoAluno)

        ' Regular students are queried under the CFAE questionnaire type and professional ones
        ' under PROFISSIONAL, so a student whose Fk_TipoEnsino is neither contributes no answers.
        If alunos.Any(Function(a) a.Fk_TipoEnsino = Sifc.EnsinosBasicos.REGULAR) Then respostas.AddRange(load.GetCaracterizacaoTurma(alunos.FindAll(Function(a) a.Fk_TipoEnsino = Sifc.EnsinosBasicos.REGULAR).Select(Function(a) a.IdAluno), AnoLectivo, Caracterizacao.Helpers.TipoDeEnsino.CFAE, idQuestionario))
        If alunos.Any(Function(a) a.Fk_TipoEnsino = Sifc.EnsinosBasicos.PROFISSIONAL) Then respostas.AddRange(load.GetCaracterizacaoTurma(alunos.FindAll(Function(a) a.Fk_TipoEnsino = Sifc.EnsinosBasicos.PROFISSIONAL).Select(Function(a) a.IdAluno), AnoLectivo, Caracterizacao.Helpers.TipoDeEnsino.PROFISSIONAL, idQuestionario))

        Dim serv = New Caracterizacao.Config.ConfigService(AnoLectivo)

        ' A questionnaire id with no configuration for this school year gets an empty one, so no
        ' chart is built. Charts follow Ordem, with Codigo breaking ties.
        Dim perguntas = If(serv.GetConfig.FirstOrDefault(Function(f) f.Id = idQuestionario), New Caracterizacao.Config.Questionario).Perguntas.OrderBy(Function(o) o.Ordem).ThenBy(Function(t) t.Codigo).ToList()

        For Each item As Caracterizacao.Config.Pergunta In perguntas
            If Not item.Ativo Then
                Continue For
            End If
            Dim prop As String = item.Propriadade
            ' Flattens every student's key/value answers and keeps the values whose key equals
            ' this question's property, so the list counts answers, not distinct options.
            Dim respostasPergunta As List(Of String) = respostas.SelectMany(Function(r) r.Respostas).Where(Function(x) x.Key = prop).Select(Function(x) x.Value).ToList()

            If item.CreatedByUser Then
                Dim legendaEmVertical As Boolean
                legendaEmVertical = False

                ' Multi-choice combos always get a vertical legend.
                If item.TipoResposta = Caracterizacao.Helpers.TiposResposta.ComboMultipla Then
                    legendaEmVertical = True
                End If

                ' The threshold counts answer values, not distinct options: 12 answers to a
                ' single-choice combo turn the legend vertical, 10 do not.
                If (item.TipoResposta = Caracterizacao.Helpers.TiposResposta.ComboUnica _
                OrElse item.TipoResposta = Caracterizacao.Helpers.TiposResposta.ColetaMultipla) AndAlso respostasPergunta.Count > 10 Then
                    legendaEmVertical = True
                End If

                ' Each answer equal to an interval key becomes one ["key", "value"] string,
                ' repeated per answer; with Intervalo {"1" to "0-5"} and three answers "1", nr
                ' gets three ["1", "0-5"] entries, and answers matching no key are dropped.
                If item.TipoResposta = Caracterizacao.Helpers.TiposResposta.ColetaNumerica Then
                    Dim nr As New List(Of String)
                    For Each num In item.Intervalo
                        Dim qTotal = respostasPergunta.Where(Function(x) x = num.Key).Count
                        For i = 1 To qTotal
                            nr.Add("[""" & num.Key + """, """ & num.Value + """]")
                        Next
                    Next
                    ' Pads with empty strings up to one entry per student: 20 students with 17
                    ' matched answers add 3 blanks; if nr is already longer, the loop runs zero
                    ' times.
                    If nr.Count <> alunos.Count Then
                        For i = 1 To alunos.Count - nr.Count
                            nr.Add("")
                        Next
                    End If
                    ' The numeric path is the only user-created case that passes True as the
                    ' fourth argument.
                    GraficoGenerico(nr, item.Legenda, legendaEmVertical, True)
                Else
                    GraficoGenerico(respostasPergunta, item.Legenda, legendaEmVertical)
                End If
            Else

                ' Built-in questions are matched on exact property text, accents included; a
                ' property with no Case here produces no chart.
                Select Case prop
                    Case "Saúde"
                        ' The health chart combines the detail answers with the yes/no answers
                        ' stored under the unaccented key "Saude".
                        Dim lSimNao = respostas.SelectMany(Function(r) r.Respostas).Where(Function(x) x.Key = "Saude").Select(Function(x) x.Value).ToList()
                        GraficoGenerico(respostasPergunta, lSimNao, "Tens problemas de saúde?", True)

                    Case "Medicação"
                        ' Same pairing as health, with the yes/no answers taken from the key
                        ' "Medicacao".
                        Dim lSimNao = respostas.SelectMany(Function(r) r.Respostas).Where(Function(x) x.Key = "Medicacao").Select(Function(x) x.Value).ToList()
                        GraficoGenerico(respostasPergunta, lSimNao, "Tomas alguma medicação habitualmente?", True)

                    Case "Agregado"
                        GraficoGenerico(respostasPergunta, "Com quem vives habitualmente?", True)
                    Case "Aprendizagem"
                        GraficoGenerico(respostasPergunta, "Em que situação aprendes melhor?", True)
                    Case "Disciplina favorita"
                        GraficoGenerico(respostasPergunta, "Qual a tua disciplina favorita?", True)
                    Case "Disciplina difícil"
                        GraficoGenerico(respostasPergunta, "Qual a disciplina de que menos gostas?", True)
                    Case "Insucesso"
                        GraficoGenerico(respostasPergunta, "O que contribui mais para o insucesso escolar dos alunos?", True)
                    Case "Gosto pelo estudo"
                        GraficoGenerico(respostasPergunta, "Gostas de estudar?", True)
                    Case "Tempos livres"
                        GraficoGenerico(respostasPergunta, "O que costumas fazer nos tempos livres?", True)
                    Case "Local de estudo"
                        GraficoGenerico(respostasPergunta, "Onde costumas estudar?", True)

                    Case "Apoio no estudo"
                        GraficoGenerico(respostasPergunta, "Tens ajuda no estudo?", True)

                    Case "Profissão"
                        GraficoGenerico(respostasPergunta, "Que profissão gostarias de ter?", True)

                    Case "Horas de descanso"
                        ' From here on the generic built-in charts pass False as the third
                        ' argument instead of True.
                        GraficoGenerico(respostasPergunta, "Quantas horas costumas dormir por dia?", False)

                    Case "Pequeno-almoço"
                        GraficoGenerico(respostasPergunta, "Onde costumas tomar o pequeno-almoço?", False)

                    Case "Diálogo sobre escola"
                        GraficoGenerico(respostasPergunta, "Em casa, falas sobre escola/estudo?", False)

                    Case "Autoavaliação"
                        GraficoGenerico(respostasPergunta, "Consideras-te um aluno...", False)

                    Case "Expetativa"
                        GraficoGenerico(respostasPergunta, "Até quando pensas estudar?", False)

                    Case "Hábitos de estudo"
                        GraficoGenerico(respostasPergunta, "Quando estudas?", False)

                    Case "Nº de negativas no ano anterior"
                        ' From here on each chart comes from a dedicated method that receives only
                        ' a title and, where needed, the year values, not the question's answer
                        ' list.
                        Aluno_Num_de_negativas_no_ano_anterior(AnoLectivo, "Nº de negativas no ano anterior")

                    Case "Retenções no ano de escolaridade atual"
                        Aluno_Retencoes_no_ano_de_escolaridade_atual(AnoCurricular, AnoLectivo, "Retenções no ano de escolaridade atual")

                    Case "Nº de retenções"
                        Aluno_Num_de_retencoes("Nº de retenções")

                    Case "Ano de escolaridade das retenções"
                        Aluno_Ano_de_escolaridade_das_retencoes("Ano de escolaridade das retenções")

                    Case "Sexo"
                        ' The chart title differs from the property text, which is "Sexo".
                        Aluno_Genero("Género")

                    Case "Nacionalidade"
                        Aluno_Nacionalidade("Nacionalidade")

                    Case "Idade 15 Set"
                        ' The school year is passed along with the title for the age chart.
                        Aluno_Idade("Idade a 15 de setembro", AnoLectivo)

                    Case "Escalão ASE"
                        Aluno_ASE("ASE")

                    Case "Ensino articulado"
                        Aluno_Ensino_articulado("Ensino articulado")

                    Case "NEE"
                        Aluno_NEE("Com necessidades educativas específicas")

                    Case "Portugues lingua não materna"
                        Dim lSimNao = respostas.SelectMany(Function(r) r.Respostas).Where(Function(x) x.Key = "PorLngMatern").Select(Function(x) x.Value).ToList()
                        ' Takes its answers from the key "PorLngMatern" rather than from this
                        ' question's property.
                        Aluno_PLNM(lSimNao, "Português é a língua materna?")

                    Case "PC"
                        Aluno_Tens_computador_em_casa("Com computador")

                    Case "Nacionalidade Pai"
                        Pai_Nacionalidade("Nacionalidade do pai")

                    Case "Form. Académica do Pai"
                        Pai_Form_Academica("Formação académica do pai")

                    Case "Sit. Emprego do Pai"
                        Pai_Sit_Emprego("Situação profissional do pai")

                    Case "Idade Pai"
                        Pai_Idade("Idade atual do pai")

                    Case "Nacionalidade Mãe"
                        Mae_Nacionalidade("Nacionalidade da mãe")

                    Case "Form. Académica da Mãe"
                        Mae_Form_Academica("Formação académica da mãe")

                    Case "Sit. Emprego da Mãe"
                        Mae_Sit_Emprego("Situação profissional da mãe")

                    Case "Idade"
                        ' The plain property "Idade" is routed to the mother's age chart.
                        Mae_Idade("Idade atual da mãe")

                    Case "Parentesco do Encarregado de Educação"
                        ' This single property produces two charts, parentage and the guardian's
                        ' age.
                        EE_Parentesco("Encarregado de educação")
                        EE_Idade("Idade atual EE")

                    Case "Nacionalidade Encarregado de Educação"
                        EE_Nacionalidade("Nacionalidade do EE")

                    Case "Form. Académica do Encarregado de Educação"
                        EE_Form_Academica("Formação académica do EE")


                    Case "Sit. Emprego do Encarregado de Educação"
                        EE_Sit_Emprego("Situação profissional do EE")

                End Select
            End If
        Next

        ' Called once, after the loop has handled every configured question.
        ManageOutros()

    End Sub
    
    ''' <summary>
    ''' For a bracketed string such as ["5", "10"] it removes every "[" and returns the text before
    ''' the first comma, trimmed, so the result is "5" with its quotes kept; any other value is
    ''' returned unchanged.
    ''' </summary>
    Private Function GetSortableValue(val As String) As String
        If val.StartsWith("[") Then
            Dim nV = val.Replace("[", "")
            Return nV.Split(","c)(0).Trim()
        Else
            Return val
        End If
    End Function
End Class
