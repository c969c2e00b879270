' Builds the characterization charts for one class when the object is constructed. The constructor
' loads the class and its students from the regular or the professional data layer and fetches the
' students' questionnaire answers through Load.Loader. It then walks the year's questionnaire
' configuration and, for each active question, passes answer values to GraficoGenerico or to one
' of the Aluno_, Pai_, Mae_ and EE_ chart builders. These helpers share the alunos list and the
' dGraficos dictionary declared at the end of the class, so alunos is filled before any of them
' runs. ManageOutros is called last, after every question has been handled.
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarDal.DataStructRegular
Imports Caracterizacao
Imports Caracterizacao.Config
Imports Caracterizacao.Helpers

Partial Public Class GraficosCaracterizacaoService
    ''' <summary>
    ''' Application kind given to the constructor, stored before anything else; the constructor
    ''' itself branches on the app parameter.
    ''' </summary>
    Dim myApp As AppItem
    ''' <summary>
    ''' configQ must not be Nothing, because its Questionario is read unconditionally. Only
    ''' AppItem.Regular takes the basic-education branch; any other value loads the class through
    ''' the professional data layer.
    ''' </summary>
    Public Sub New(idTurma As Integer, app As AppItem, configQ As ConfigTurmaCaracterizacao)
        Me.myApp = app
        Dim anoLectivo As Integer

        Dim fkAnoQ As Integer

        If app = AppItem.Regular Then
            Dim turma = New InovarDal.DALENSINOBASICO.Turma(idTurma)
            anoLectivo = turma.AnoLectivo
            fkAnoQ = turma.Fk_Ano
            alunos = Me.GetAlunos(idTurma)
        Else
            Dim turma = New InovarProfissionalDAL.DAL.Turma(idTurma)
            anoLectivo = turma.AnoLectivo
            fkAnoQ = turma.Fk_Ano
            alunos = GetAlunosPro(idTurma)
        End If

        ' All three sortable-data flags are set on every student before any chart code runs.
        alunos.ForEach(Sub(f) f.UseSortableData = True)
        alunos.ForEach(Sub(f) f.UseSortableDataUi = True)
        alunos.ForEach(Sub(f) f.UseSortableDataEsc = True)


        ' Distinct collapses repeated students, so a student listed twice yields one id and
        ' answers are requested once per student.
        Dim alunosIds = alunos.[Select](Function(f) f.PK_IdentAluno).Distinct


        ' The five connection strings are positional, so swapping two of them changes which
        ' database each lookup reads.
        Dim loader = New Load.Loader(SQL.GetConnectionString(BdItem.Inovar_Mais_Dev__Admin), SQL.GetConnectionString(BdItem.Inovar_Mais_Dev__Base), SQL.GetConnectionString(BdItem.Inovar_Mais_DEV), SQL.GetConnectionString(BdItem.Inovar_Mais_DevServer__Base_MEDIAS), SQL.GetConnectionString(BdItem.Caraterizacao))

        ' Default questionnaire id, used when configQ.Questionario is Nothing. The same id then
        ' both fetches the answers and selects the config, which keeps the two aligned.
        Dim questionarioVal As String = "994DE5B7-023B-4505-A3C0-F2693879F9C9"
        If configQ.Questionario IsNot Nothing Then
            questionarioVal = configQ.Questionario
        End If


        ' Answers are filtered by teaching type: Profissional for the professional app and
        ' Academica for every other value.
        Dim tEn = TipoDeEnsino.Academica
        If app = AppItem.Profissional Then
            tEn = TipoDeEnsino.Profissional
        End If
        Dim caracterizacoes = loader.GetCaracterizacaoTurma(alunosIds, anoLectivo, tEn, questionarioVal)

        Dim cService = New ConfigService(anoLectivo)
        ' With no config for this questionnaire id in the year, an empty one is used: it has no
        ' questions, so no chart is built.
        Dim configQuestionario As Config.Questionario = If(cService.GetConfig().FirstOrDefault(Function(f) f.Id = questionarioVal), New Config.Questionario)


        ' Charts are created in Ordem order, with Codigo breaking ties.
        For Each perg In configQuestionario.Perguntas.OrderBy(Function(f) f.Ordem).ThenBy(Function(f) f.Codigo).ToList
            If perg.Ativo Then
                Dim prop = perg.Propriadade

                ' Collects, across all students, every answer whose key equals the question's
                ' property, keeping duplicates. A student with no such answer adds nothing, so
                ' vals can be shorter than alunos.
                Dim vals = caracterizacoes.SelectMany(Function(h) h.Respostas).Where(Function(g) g.Key = prop).Select(Function(c) c.Value).ToList

                ' User-created questions are charted generically from their own configuration,
                ' while built-in ones are matched by property name in the Select Case below.
                If perg.CreatedByUser Then
                    ' The flag is true for boolean questions and for single or multiple selection
                    ' with more than 10 values. For example, 11 values gives True and 10 gives
                    ' False. Every other type leaves it False.
                    Dim numeroRespostas As Boolean = False
                    If perg.TipoResposta = TiposResposta.Boleana Then
                        numeroRespostas = True
                    End If
                    If perg.TipoResposta = TiposResposta.SeleçãoUnica OrElse perg.TipoResposta = TiposResposta.SeleçãoMultipla Then
                        If vals.Count > 10 Then numeroRespostas = True
                    End If
                    If perg.TipoResposta = TiposResposta.Intervalar Then
                        ' Each answer matching an interval key becomes one "[key, label]" string.
                        ' For example, Intervalo {"1": "0-2h"} with vals "1", "1" gives two
                        ' entries ["1", "0-2h"]. Answers matching no key are dropped.
                        Dim nVals = New List(Of String)

                        For Each intervalo As KeyValuePair(Of String, String) In perg.Intervalo
                            Dim ct = vals.Where(Function(f) f = intervalo.Key).Count
                            For numAl = 1 To ct
                                nVals.Add("[""" + intervalo.Key + """, """ + intervalo.Value + """]")
                            Next
                        Next

                        ' Pads with empty strings up to one entry per student, so 25 students and
                        ' 22 mapped answers adds 3 "". If nVals is already longer, the range 1 To
                        ' a negative number runs zero times.
                        If nVals.Count <> alunos.Count() Then
                            For numAl = 1 To alunos.Count() - nVals.Count
                                nVals.Add("")
                            Next
                        End If

                        ' Only this interval path passes True as the last argument; every other
                        ' GraficoGenerico call in the loop passes False.
                        Me.GraficoGenerico(nVals, perg.Legenda, numeroRespostas, True)
                    Else

                        Me.GraficoGenerico(vals, perg.Legenda, numeroRespostas, False)

                    End If

                Else

                    ' Built-in properties are matched by exact string to fixed chart titles, and a
                    ' property not listed here produces no chart.
                    Select Case perg.Propriadade
                        Case "Saúde"
                            ' Saúde and Medicação use a two-list overload: the question's own
                            ' answers plus the answers stored under a second key ("Necessidades"
                            ' or "Tomas medicação").
                            Dim valuesList = caracterizacoes.SelectMany(Function(h) h.Respostas).Where(Function(f) f.Key = "Necessidades").Select(Function(f) f.Value).ToList
                            Me.GraficoGenerico(vals, valuesList, "Tens problemas de saúde?", True)
                        Case "Medicação"
                            Dim valuesList = caracterizacoes.SelectMany(Function(h) h.Respostas).Where(Function(f) f.Key = "Tomas medicação").Select(Function(f) f.Value).ToList
                            Me.GraficoGenerico(vals, valuesList, "Tomas alguma medicação habitualmente?", True)
                        Case "Agregado"
                            Me.GraficoGenerico(vals, "Com quem vives habitualmente?", True, False)

                        Case "Aprendizagem"
                            Me.GraficoGenerico(vals, "Em que situação aprendes melhor?", True, False)
                        Case "Disciplina favorita"
                            Me.GraficoGenerico(vals, "Qual a tua disciplina favorita?", True, False)
                        Case "Disciplina difícil"
                            Me.GraficoGenerico(vals, "Qual a disciplina de que menos gostas?", True, False)
                        Case "Insucesso"
                            Me.GraficoGenerico(vals, "O que contribui mais para o insucesso escolar dos alunos?", True, False)
                        Case "Gosto pelo estudo"
                            Me.GraficoGenerico(vals, "Gostas de estudar?", True, False)
                        Case "Tempos livres"
                            Me.GraficoGenerico(vals, "O que costumas fazer nos tempos livres?", True, False)
                        Case "Local de estudo"
                            Me.GraficoGenerico(vals, "Onde costumas estudar?", True, False)
                        Case "Apoio no estudo"
                            Me.GraficoGenerico(vals, "Tens ajuda no estudo?", True, False)
                        Case "Profissão"
                            Me.GraficoGenerico(vals, "Que profissão gostarias de ter?", True, False)
                        Case "Horas de descanso"
                            Me.GraficoGenerico(vals, "Quantas horas costumas dormir por dia?", False, False)
                        Case "Pequeno-almoço"
                            Me.GraficoGenerico(vals, "Onde costumas tomar o pequeno-almoço?", False, False)
                        Case "Diálogo sobre escola"
                            Me.GraficoGenerico(vals, "Em casa, falas sobre escola/estudo?", False, False)
                        Case "Autoavaliação"
                            Me.GraficoGenerico(vals, "Consideras-te um aluno...", False, False)
                        Case "Expetativa"
                            Me.GraficoGenerico(vals, "Até quando pensas estudar?", False, False)
                        Case "Hábitos de estudo"
                            Me.GraficoGenerico(vals, "Quando estudas?", False, False)
                            'ALUNO
                        Case "Nº de negativas no ano anterior" 'Nr Negativas aluno ano anterior
                            ' From here on, the helpers take only a title, plus the year or grade
                            ' where needed, rather than the collected vals.
                            Me.Aluno_Num_de_negativas_no_ano_anterior(anoLectivo, "Nº de negativas no ano anterior")
                        Case "Retenções no ano de escolaridade atual"
                            Me.Aluno_Retencoes_no_ano_de_escolaridade_atual(fkAnoQ, anoLectivo, "Retenções no ano de escolaridade atual")
                        Case "Nº de retenções"
                            Me.Aluno_Num_de_retencoes("Nº de retenções")
                        Case "Ano de escolaridade das retenções"
                            Me.Aluno_Ano_de_escolaridade_das_retencoes("Ano de escolaridade das retenções")
                        Case "Sexo"
                            ' The property key "Sexo" is charted under the title "Género".
                            Me.Aluno_Genero("Género")
                        Case "Nacionalidade"
                            Me.Aluno_Nacionalidade("Nacionalidade")
                        Case "Idade 15 Set"
                            Me.Aluno_Idade("Idade a 15 de setembro", anoLectivo)
                        Case "Escalão ASE"
                            Me.Aluno_ASE("ASE")
                        Case "Ensino articulado"
                            Me.Aluno_Ensino_articulado("Ensino articulado")
                        Case "NEE"
                            Me.Aluno_NEE("Com necessidades educativas específicas")
                        Case "Portugues lingua não materna"
                            Dim valuesList = caracterizacoes.SelectMany(Function(h) h.Respostas).Where(Function(f) f.Key = "Portugues_lingua_material").Select(Function(f) f.Value).ToList
                            ' PLNM uses only the answers stored under "Portugues_lingua_material",
                            ' not the vals collected for this question.
                            Me.Aluno_PLNM(valuesList, "Português é a língua materna?")
                        Case "PC"
                            Me.Aluno_Tens_computador_em_casa("Com computador")

                            'PAI
                        Case "Nacionalidade Pai"
                            Me.Pai_Nacionalidade("Nacionalidade do pai")
                        Case "Form. Académica do Pai"
                            Me.Pai_Form_Academica("Formação académica do pai")
                        Case "Sit. Emprego do Pai"
                            Me.Pai_Sit_Emprego("Situação profissional do pai")
                        Case "Idade Pai"
                            Me.Pai_Idade("Idade atual do pai")

                            'MAE

                        Case "Nacionalidade Mãe"
                            Me.Mae_Nacionalidade("Nacionalidade da mãe")
                        Case "Form. Académica da Mãe"
                            Me.Mae_Form_Academica("Formação académica da mãe")
                        Case "Sit. Emprego da Mãe"
                            Me.Mae_Sit_Emprego("Situação profissional da mãe")
                        Case "Idade Mãe"
                            Me.Mae_Idade("Idade atual da mãe")

                            'ee
                        Case "Parentesco do Encarregado de Educação"
                            ' This case builds two charts, guardian relationship and guardian age;
                            ' no other case calls EE_Idade.
                            Me.EE_Parentesco("Encarregado de educação")
                            Me.EE_Idade("Idade atual do EE")
                        Case "Nacionalidade Encarregado de Educação"
                            Me.EE_Nacionalidade("Nacionalidade do EE")
                        Case "Form. Académica do Encarregado de Educação"
                            Me.EE_Form_Academica("Formação académica do EE")
                        Case "Sit. Emprego do Encarregado de Educação"
                            Me.EE_Sit_Emprego("Situação profissional do EE")
                    End Select
                End If
            End If

        Next

        ' Runs once after the loop, when every active question has been processed.
        ManageOutros()
    End Sub

    ''' <summary>
    ''' Reduces a value to its sort key. Nothing gives "", and a string starting with "[" loses
    ''' every "[" and keeps the trimmed text before the first comma. For example, ["1", "0-2h"]
    ''' becomes "1" with its quotes kept. Any other string is returned unchanged.
    ''' </summary>
    Private Function GetSortableValue(val As String) As String
        If val Is Nothing Then Return ""
        If val.StartsWith("[") Then
            Dim r = val.Replace("[", "")
            Return r.Split(","c)(0).Trim()
        Else
            Return val
        End If
    End Function

    ''' <summary>
    ''' Starts as an empty list and is replaced in the constructor by GetAlunos or GetAlunosPro.
    ''' </summary>
    Private alunos As New List(Of Aluno)
    ''' <summary>
    ''' Chart store keyed by string, empty for each new instance.
    ''' </summary>
    Private dGraficos As New Dictionary(Of String, GraficoETabela)
End Class
