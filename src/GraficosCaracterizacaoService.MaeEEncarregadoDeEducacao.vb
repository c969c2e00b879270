' Builds the report's chart and table datasets that describe students' mothers and guardians, each
' method reading the shared alunos list and storing one GraficoETabela in dGraficos under its own
' GraphType key. The categorical methods first collect the distinct codes and load their
' designations from a DALMISI lookup table with a SubSonic In query. They then group alunos by
' code, so that each group yields one chart point and one table row with its count and its share
' of all students. The two age methods instead turn birth dates into ages and count them into at
' most ten half-open bands. Every method shown writes a different key, so the order in which they
' are called does not change their results.
Imports System.Drawing
Imports System.Collections.Generic
Imports ServiceStack.Text
Imports InovarDal
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Reporting.ServiceModel.Responses.CustomInternalComponents
Imports InovarMais.Reporting.ServiceModel.Responses.InternalComponents
Imports InovarMais.Reporting.Utilities
Imports InovarMais.Reporting
Imports InovarMais.Reporting.Core

Partial Public Class GraficosCaracterizacaoService

#Region "Alunos"


#Region "Habilitação Académica da Mãe"

    ''' <summary>
    ''' Informa sobre a formação académica da mãe dos alunos do agrupamento.
    ''' </summary>
    ''' <param name="titulo">Titulo a apresentar em relatório para o grafico e tabela.</param>
    ''' <remarks></remarks>
    Private Sub Mae_Form_Academica(titulo As String)
        ' Chart points and table rows are added in the same loop pass, so DSGrafico and DSTabela
        ' stay aligned one to one, in the order in which GroupBy first meets each code in alunos.
        Dim graficoTabela As New GraficoETabela() With {.Circular = True, .Titulo = titulo}
        ' Only codes that occur in alunos are fetched, and the same set of keys drives the
        ' grouping below, so every group key was part of the In filter.
        Dim formacoesAcademicas = (From d In alunos Select d.Codigo_Nivel_Mae).Distinct
        ' Maps each loaded primary key to its Designacao; ToDictionary throws if the query returns
        ' the same key twice.
        Dim formacoesAcademicasDesc = (From fa In New DALMISI.FormacaoAcademica_MisiCollection().Where(DALMISI.FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, SubSonic.Comparison.In, formacoesAcademicas).Load()).ToDictionary(Function(i) i.Pk_FormacaoAcademicaMISI, Function(i) i.Designacao)

        For Each familia In alunos.GroupBy(Function(a) a.Codigo_Nivel_Mae)
            Dim fa = familia.Key
            Dim valor = familia.Count()
            ' VB's / divides as Double, so 7 mothers out of 30 students gives 700 / 30 = 23.33,
            ' which is rounded to 23.3. With no students, GroupBy yields no groups and this
            ' division never runs.
            Dim pct = Math.Round(valor * 100 / alunos.Count(), 1)

            ' A code with no loaded row gets whatever Try returns for a missing key, with Nothing
            ' passed as the fallback, and that value labels both the field and the series.
            graficoTabela.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
                                                                            .FieldName = formacoesAcademicasDesc.Try(fa, Nothing),
                                                                            .SerieName = formacoesAcademicasDesc.Try(fa, Nothing),
                                                                            .Value = valor
                                                                           })
            ' Each row's percentage is rounded on its own, so the rows may not add up to exactly
            ' 100.
            graficoTabela.DSTabela.Add(New GraficoETabela.ItemTabela() With {
                                                                                 .Designacao = formacoesAcademicasDesc.Try(fa, Nothing),
                                                                                 .Valor = valor,
                                                                                 .Percentagem = pct
                                                                                })
        Next

        ' Assigning by key replaces any chart stored earlier for this GraphType.
        dGraficos(GraphType.Mae_Form_Academica) = graficoTabela
    End Sub

#End Region

#Region "Situação de Emprego da Mãe"

    ''' <summary>
    ''' Informa sobre a situação de emprego da mãe dos alunos do agrupamento.
    ''' </summary>
    ''' <param name="titulo">Titulo a apresentar em relatório para o grafico e tabela.</param>
    ''' <remarks></remarks>
    Private Sub Mae_Sit_Emprego(titulo As String)
        Dim graficoTabela As New GraficoETabela() With {.Circular = True, .Titulo = titulo}
        ' Same flow as Mae_Form_Academica, keyed on ID_SituacaoEmp_Mae and resolved against the
        ' employment-situation lookup table.
        Dim situacoesEprego = (From d In alunos Select d.ID_SituacaoEmp_Mae).Distinct
        Dim situacoesEpregoDesc = (From se In New DALMISI.SituacaoEmprego_MisiCollection().Where(DALMISI.SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, SubSonic.Comparison.In, situacoesEprego).Load()).ToDictionary(Function(i) i.Pk_SituacaoEmpregoMISI, Function(i) i.Designacao)

        For Each situacao In alunos.GroupBy(Function(a) a.ID_SituacaoEmp_Mae)
            Dim fa = situacao.Key
            Dim valor = situacao.Count()
            Dim pct = Math.Round(valor * 100 / alunos.Count(), 1)

            graficoTabela.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
                                                                            .FieldName = situacoesEpregoDesc.Try(fa, Nothing),
                                                                            .SerieName = situacoesEpregoDesc.Try(fa, Nothing),
                                                                            .Value = valor
                                                                           })
            graficoTabela.DSTabela.Add(New GraficoETabela.ItemTabela() With {
                                                                                 .Designacao = situacoesEpregoDesc.Try(fa, Nothing),
                                                                                 .Valor = valor,
                                                                                 .Percentagem = pct
                                                                                })
        Next

        dGraficos(GraphType.Mae_Sit_Emprego) = graficoTabela
    End Sub

#End Region

#Region "Idade - dos pais"
    ''' <summary>
    ''' Calcula a idade do progenitor durante o último ano letivo.
    ''' </summary>
    ''' <param name="titulo">Titutlo a apresentar no relatório para o grafico e tabela.</param>
    ''' <remarks></remarks>
    Private Sub Mae_Idade(titulo As String)
        ' No Circular flag is set here, unlike on the categorical charts.
        Dim graficoTabela As New GraficoETabela() With {.Titulo = titulo}
        ' Date.MinValue marks a missing birth date, so those students are left out of the ages but
        ' are still counted in the percentage divisor below.
        Dim alunosComMae = alunos.FindAll(Function(o) o.DataNascimento_Mae <> Date.MinValue)

        ' idades is a deferred query, so Any, Min, Max and every band Count below re-run
        ' CalculaIdade over alunosComMae, each time against Date.Today.
        Dim idades = From a In alunosComMae Select CalculaIdade(a.DataNascimento_Mae, Date.Today)

        ' Min and Max would throw on an empty sequence, so without any mother's birth date the
        ' method returns and leaves dGraficos(GraphType.Mae_Idade) as it was.
        If Not idades.Any() Then Return

        Dim minIdade As Integer = idades.Min()
        ' The +1 makes maxIdade an exclusive bound, so the oldest age still falls inside the last
        ' half-open band.
        Dim maxIdade As Integer = idades.Max() + 1
        ' Integer / Integer gives a Double here, and Ceiling makes the width the smallest whole
        ' number for which ten bands span the range; for ages 31 to 58, (59 - 31) / 10 = 2.8
        ' becomes 3.
        Dim interval As Double = Math.Ceiling((maxIdade - minIdade) / 10)
        ' Bands are never narrower than two years; a single age of 40 gives min 40, max 41 and a
        ' width of 1, which is raised to 2.
        If interval < 2 Then interval = 2
        Dim dict As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)()
        Dim start As Integer = minIdade
        ' Each key is a band start and its value the exclusive end. Ten bands of width interval
        ' always cover maxIdade - minIdade, so every age lands in exactly one band. Ages 31 to 58
        ' give [31, 34[ through [55, 58[ in nine steps, and the tenth step, with start 58 and
        ' ipart 61 beyond 59, is cut to [58, 59[.
        For index = 1 To 10
            Dim ipart = start + interval
            If ipart > maxIdade Then
                ' Reached when the previous band ended exactly at maxIdade, so nothing is left to
                ' cover; the single age 40 instead stores [40, 41[.
                If maxIdade = start Then Exit For
                dict.Item(start) = maxIdade
                Exit For
            End If

            ' interval is always a whole number, so the rounding keeps start and end as exact
            ' integers.
            dict.Item(start) = Math.Round(ipart)
            start = Math.Round(start + interval)
        Next

        For Each keyPair In dict
            ' The test is half-open, so an age equal to a band's end is counted in the next band.
            Dim total = idades.Count(Function(idade) idade >= keyPair.Key AndAlso idade < keyPair.Value)
            Dim descricao = "[" & keyPair.Key & ", " & keyPair.Value & "["
            ' With 40 students of whom 10 lack a mother's birth date, a band of 6 shows 15.0
            ' rather than 20.0.
            Dim pct = Math.Round(total * 100 / alunos.Count, 1)
            graficoTabela.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = descricao, .Valor = total, .Percentagem = pct})
            graficoTabela.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = descricao, .SerieName = descricao, .Value = total})
        Next

        dGraficos(GraphType.Mae_Idade) = graficoTabela
    End Sub

#End Region

#Region "Parentesco"

    ''' <summary>
    ''' Informa sobre o parentesco dos encarregados de educação com os alunos.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EE_Parentesco(titulo As String)
        ' Groups on Tipo and resolves each value by Id in the kinship table, following the same
        ' flow as the other categorical methods.
        Dim graficoTabela As New GraficoETabela() With {.Titulo = titulo}
        Dim pars = (From d In alunos Select d.Tipo).Distinct
        Dim parsDesc = (From a In New DALMISI.Parentesco_MisiCollection().Where(DALMISI.Parentesco_Misi.Columns.Id, SubSonic.Comparison.In, pars).Load()).ToDictionary(Function(i) i.Id, Function(i) i.Designacao)

        ' One row per distinct Tipo; a Tipo missing from the kinship table still gets its row,
        ' labelled by Try's fallback.
        For Each par In alunos.GroupBy(Function(a) a.Tipo)
            Dim idPar = par.Key
            ' desc is looked up once per group and reused for the chart label and the table row.
            Dim desc = parsDesc.Try(idPar, Nothing)
            Dim numEE = par.Count()
            Dim pct As Double = Math.Round(numEE * 100 / alunos.Count(), 1)

            graficoTabela.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                                            .FieldName = desc, .SerieName = desc, .Value = numEE
            })
            graficoTabela.DSTabela.Add(New GraficoETabela.ItemTabela() With {
                                        .Designacao = desc, .Valor = numEE, .Percentagem = pct
            })
        Next

        dGraficos(GraphType.EE_Parentesco) = graficoTabela
    End Sub

#End Region

#Region "Nacionalidade - EE"
    ''' <summary>
    ''' Informa sobre a nacionalidade dos encarregados de educação.
    ''' </summary>
    ''' <param name="titulo">Titulo a apresentar no relatório para grafico e tabela.</param>
    ''' <remarks></remarks>
    Private Sub EE_Nacionalidade(titulo As String)
        Dim graficoTabela As New GraficoETabela() With {.Circular = True, .Titulo = titulo}
        Dim nacs = (From a In alunos Select a.FK_Nacionalidade).Distinct
        ' Keys are Pk_NacionalidadeMISI values, matched against each student's FK_Nacionalidade.
        Dim nacsDesc = (From n In New DALMISI.Nacionalidade_MisiCollection().Where(DALMISI.Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, SubSonic.Comparison.In, nacs).Load).ToDictionary(Function(i) i.Pk_NacionalidadeMISI, Function(i) i.Designacao)

        For Each nac In alunos.GroupBy(Function(a) a.FK_Nacionalidade)
            Dim idNac = nac.Key
            Dim numAlunos = nac.Count()
            Dim pct As Double = Math.Round(numAlunos * 100 / alunos.Count(), 1)

            graficoTabela.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                                            .FieldName = nacsDesc.Try(idNac, Nothing), .SerieName = nacsDesc.Try(idNac, Nothing), .Value = numAlunos
                                        })
            graficoTabela.DSTabela.Add(New GraficoETabela.ItemTabela() With {
                                        .Designacao = nacsDesc.Try(idNac, Nothing), .Valor = numAlunos, .Percentagem = pct
                                        })
        Next

        dGraficos(GraphType.EE_Nacionalidade) = graficoTabela
    End Sub

#End Region

#Region "Habilitação Académica do EE"

    ''' <summary>
    ''' Informa sobre a formação académica dos encarregados de educação dos alunos do agrupamento.
    ''' </summary>
    ''' <param name="titulo">Titulo a apresentar em relatório para o grafico e tabela.</param>
    ''' <remarks></remarks>
    Private Sub EE_Form_Academica(titulo As String)
        Dim graficoTabela As New GraficoETabela() With {.Circular = True, .Titulo = titulo}
        ' This method groups by the guardian's academic level (FK_FormacaoProfissional) and stores
        ' the result in slot 40.
        Dim formacoesAcademicas = (From d In alunos Select d.FK_FormacaoProfissional).Distinct
        ' Designations for these codes come from the same academic-training table that
        ' Mae_Form_Academica uses.
        Dim formacoesAcademicasDesc = (From fa In New DALMISI.FormacaoAcademica_MisiCollection().Where(DALMISI.FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, SubSonic.Comparison.In, formacoesAcademicas).Load()).ToDictionary(Function(i) i.Pk_FormacaoAcademicaMISI, Function(i) i.Designacao)

        For Each familia In alunos.GroupBy(Function(a) a.FK_FormacaoProfissional)
            Dim fa = familia.Key
            Dim valor = familia.Count()
            Dim pct = Math.Round(valor * 100 / alunos.Count(), 1)

            graficoTabela.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
                                                                            .FieldName = formacoesAcademicasDesc.Try(fa, Nothing),
                                                                            .SerieName = formacoesAcademicasDesc.Try(fa, Nothing),
                                                                            .Value = valor
                                                                           })
            graficoTabela.DSTabela.Add(New GraficoETabela.ItemTabela() With {
                                                                                 .Designacao = formacoesAcademicasDesc.Try(fa, Nothing),
                                                                                 .Valor = valor,
                                                                                 .Percentagem = pct
                                                                                })
        Next

        dGraficos(GraphType.EE_Form_Academica) = graficoTabela
    End Sub

#End Region

#Region "Situação de Emprego do EE"

    ''' <summary>
    ''' Informa sobre a situação de emprego dos encarregados de educação dos alunos do agrupamento.
    ''' </summary>
    ''' <param name="titulo">Titulo a apresentar em relatório para o grafico e tabela.</param>
    ''' <remarks></remarks>
    Private Sub EE_Sit_Emprego(titulo As String)
        Dim graficoTabela As New GraficoETabela() With {.Circular = True, .Titulo = titulo}
        ' This method groups by the guardian's job situation (FK_SituacaoEmprego) and stores the
        ' result in slot 41.
        Dim situacoesEprego = (From d In alunos Select d.FK_SituacaoEmprego).Distinct
        ' Resolved against the same employment-situation table as Mae_Sit_Emprego.
        Dim situacoesEpregoDesc = (From se In New DALMISI.SituacaoEmprego_MisiCollection().Where(DALMISI.SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, SubSonic.Comparison.In, situacoesEprego).Load()).ToDictionary(Function(i) i.Pk_SituacaoEmpregoMISI, Function(i) i.Designacao)

        For Each situacao In alunos.GroupBy(Function(a) a.FK_SituacaoEmprego)
            Dim fa = situacao.Key
            Dim valor = situacao.Count()
            Dim pct = Math.Round(valor * 100 / alunos.Count(), 1)

            graficoTabela.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
                                                                            .FieldName = situacoesEpregoDesc.Try(fa, Nothing),
                                                                            .SerieName = situacoesEpregoDesc.Try(fa, Nothing),
                                                                            .Value = valor
                                                                           })
            graficoTabela.DSTabela.Add(New GraficoETabela.ItemTabela() With {
                                                                                 .Designacao = situacoesEpregoDesc.Try(fa, Nothing),
                                                                                 .Valor = valor,
                                                                                 .Percentagem = pct
                                                                                })
        Next

        dGraficos(GraphType.EE_Sit_Emprego) = graficoTabela
    End Sub

#End Region

#Region "Idade - do EE"
    ''' <summary>
    ''' Calcula a idade atual dos encarregados de educação.
    ''' </summary>
    ''' <param name="titulo">Titutlo a apresentar no relatório para o grafico e tabela.</param>
    ''' <remarks></remarks>
    Private Sub EE_Idade(titulo As String)
        Dim graficoTabela As New GraficoETabela() With {.Titulo = titulo}
        ' Only students with a guardian's birth date take part in the age bands.
        Dim alunosComEE = alunos.FindAll(Function(o) o.DataNascimento <> Date.MinValue)

        Dim idades = From a In alunosComEE Select CalculaIdade(a.DataNascimento, Date.Today)

        ' Min and Max throw on an empty sequence. With no guardian's birth dates the method returns
        ' early and slot 42 is not written.
        If Not idades.Any() Then Return

        Dim minIdade As Integer = idades.Min()
        ' The bands are built as in Mae_Idade, from the guardians' ages.
        Dim maxIdade As Integer = idades.Max() + 1
        ' For guardian ages 25 to 44, (45 - 25) / 10 = 2, giving ten bands from [25, 27[ to [43,
        ' 45[, where the last end equals maxIdade and the loop simply runs out.
        Dim interval As Double = Math.Ceiling((maxIdade - minIdade) / 10)
        If interval < 2 Then interval = 2
        Dim dict As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)()
        Dim start As Integer = minIdade
        For index = 1 To 10
            Dim ipart = start + interval
            If ipart > maxIdade Then
                If maxIdade = start Then Exit For
                dict.Item(start) = maxIdade
                Exit For
            End If

            dict.Item(start) = Math.Round(ipart)
            start = Math.Round(start + interval)
        Next

        For Each keyPair In dict
            ' With bands [25, 27[ and [27, 29[, an age of 27 counts only in the second.
            Dim total = idades.Count(Function(idade) idade >= keyPair.Key AndAlso idade < keyPair.Value)
            Dim descricao = "[" & keyPair.Key & ", " & keyPair.Value & "["
            ' The divisor is every student, including those without a guardian's birth date, so the
            ' band percentages add up to less than 100 when some dates are missing.
            Dim pct = Math.Round(total * 100 / alunos.Count, 1)
            graficoTabela.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = descricao, .Valor = total, .Percentagem = pct})
            graficoTabela.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = descricao, .SerieName = descricao, .Value = total})
        Next

        dGraficos(GraphType.EE_Idade) = graficoTabela
    End Sub

#End Region


#End Region

End Class
