' Builds chart-plus-table objects (GraficoETabela) that describe the students in the shared alunos
' collection, and stores each one in the shared dGraficos dictionary under its GraphType key,
' replacing any earlier entry for that key. Every method fills DSGrafico with chart points and
' DSTabela with table rows holding a count and a percentage rounded to one decimal place. Some
' methods return at once unless myApp is AppItem.caracterizacao. Figures come from alunos itself,
' from the Caracterizacao loaders and retention helpers, and from SubSonic collection queries that
' turn ids into display names.
Imports InovarDal
Imports InovarDal.DALIDENT
Imports InovarDal.DALMISI
Imports MilaLia.Core.Shared
Imports MilaLia.Reporting
Imports SubSonic

Partial Public Class GraficosCaracterizacaoService

    Private Sub Aluno_Num_de_negativas_no_ano_anterior(anoLetivo As Integer, titulo As String)
        ' Outside the caracterizacao app this chart is never produced, so dGraficos keeps whatever
        ' it held for this key.
        If myApp <> AppItem.caracterizacao Then Return
        ' Both loaders look at the previous school year (anoLetivo - 1), keyed by student id;
        ' students missing from dNegativas are treated as having zero negatives.
        Dim dNegativas = Caracterizacao.Load.NotasDoRegularLoader.GetNegativas(alunos.Select(Function(_a) _a.PK_IdentAluno), anoLetivo - 1)
        Dim dDisciplinasComNegativas = Caracterizacao.Load.NotasDoRegularLoader.DaDisciplinasComNegativas(alunos.Select(Function(_a) _a.PK_IdentAluno), anoLetivo - 1)
        Dim g As New GraficoETabela() With {
            .Circular = True,
            .Titulo = titulo
        }
        If dNegativas.Values.Any() Then
            ' Makes one table row per negative count from 0 to the maximum found. For example,
            ' with 10 students and dNegativas {A:1, B:1, C:2}, row 0 gets 0 + 7 students not in
            ' the dictionary, row 1 gets 2 and row 2 gets 1.
            For i = 0 To dNegativas.Values.Max()
                Dim valor = dNegativas.Where(Function(_kv) _kv.Value = i).Count()
                If i = 0 Then
                    Dim alunosSemNegativas = alunos.Select(Function(_a) _a.PK_IdentAluno).Except(dNegativas.Select(Function(_kv) _kv.Key)).Count()
                    valor += alunosSemNegativas
                End If

                ' Counts with no students are left out, so the table can have gaps between 0 and
                ' the maximum.
                If valor = 0 Then Continue For

                Dim percentagem = Math.Round((valor * 100) / dNegativas.Count, 1)

                g.DSTabela.Add(New GraficoETabela.ItemTabela() With {
                    .Designacao = i,
                    .Valor = valor,
                    .Percentagem = percentagem
                })
            Next
        End If

        If dDisciplinasComNegativas.Values.Any() Then
            ' The chart shows disciplines, not counts: there is one point per distinct discipline
            ' name across all students' lists, and its value is the number of students whose list
            ' contains that name.
            For Each DesignacaoDaDisciplina As String In dDisciplinasComNegativas.SelectMany(Function(_kv1) _kv1.Value).Distinct()
                Dim valor = dDisciplinasComNegativas.Where(Function(_kv) _kv.Value.Contains(DesignacaoDaDisciplina)).Count()
                Dim percentagem = Math.Round((valor * 100) / dDisciplinasComNegativas.Count, 1)

                g.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
                    .FieldName = DesignacaoDaDisciplina,
                    .SerieName = DesignacaoDaDisciplina,
                    .Value = valor
                })
            Next
        End If

        dGraficos(GraphType.Aluno_Num_de_negativas_no_ano_anterior) = g
    End Sub

    Private Sub Aluno_Retencoes_no_ano_de_escolaridade_atual(idAno As Integer, anoLetivo As Integer, titulo As String)
        If myApp <> AppItem.caracterizacao Then Return
        ' dAlunosComRetencao maps a student id to a list of school-year ids; students missing from
        ' it are counted as "Não".
        Dim dAlunosComRetencao = GetRetencaoNoAno(anoLetivo)
        Dim g As New GraficoETabela() With {
            .Circular = True,
            .Titulo = titulo
        }

        Dim nSim As Integer = 0
        Dim nNao As Integer = 0
        For Each aluno In alunos
            If dAlunosComRetencao.ContainsKey(aluno.PK_IdentAluno) Then
                Dim nRetencoesNoAno = dAlunosComRetencao(aluno.PK_IdentAluno).Where(Function(_ano) _ano = idAno).Count()
                ' A student counts as "Sim" only when idAno appears at least twice in their list.
                ' For example, {5, 5, 7} with idAno 5 gives 2 − 1 = 1 > 0, so "Sim"; {5, 7} gives
                ' 0, so "Não".
                If (nRetencoesNoAno - 1) > 0 Then
                    nSim += 1
                    Continue For
                End If
            End If

            nNao += 1
        Next

        ' Both percentages are taken over all students, so pSim and pNao add up to about 100.
        Dim pSim As Double = Math.Round((nSim * 100) / alunos.Count, 1)
        Dim pNao As Double = Math.Round((nNao * 100) / alunos.Count, 1)

        g.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
            .FieldName = "Sim",
            .SerieName = "Sim",
            .Value = nSim
        })
        g.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
            .FieldName = "Não",
            .SerieName = "Não",
            .Value = nNao
        })

        g.DSTabela.Add(New GraficoETabela.ItemTabela() With {
            .Designacao = "Sim",
            .Valor = nSim,
            .Percentagem = pSim
        })
        g.DSTabela.Add(New GraficoETabela.ItemTabela() With {
            .Designacao = "Não",
            .Valor = nNao,
            .Percentagem = pNao
        })

        dGraficos(GraphType.Aluno_Retencoes_no_ano_de_escolaridade_atual) = g
    End Sub

    Private Sub Aluno_Num_de_retencoes(titulo As String)
        If myApp <> AppItem.caracterizacao Then Return
        Dim dNumRetencoes = GetRetencoes()
        Dim g As New GraficoETabela() With {
            .Circular = False,
            .Titulo = titulo
        }
        ' Emits every bucket from 0 to the largest retention count, even buckets with no students.
        ' For example, a maximum of 2 gives the rows "0", "1" and "2".
        For i = 0 To dNumRetencoes.Values.Max()
            Dim valor = dNumRetencoes.Where(Function(_kv) _kv.Value = i).Count()
            Dim percentagem = Math.Round((valor * 100) / alunos.Count, 1)
            Dim texto As String = i.ToString()

            g.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
                .FieldName = texto,
                .SerieName = texto,
                .Value = valor
            })

            g.DSTabela.Add(New GraficoETabela.ItemTabela() With {
                .Designacao = texto,
                .Valor = valor,
                .Percentagem = percentagem
            })
        Next
        dGraficos(GraphType.Aluno_Num_de_retencoes) = g
    End Sub

    Private Sub Aluno_Ano_de_escolaridade_das_retencoes(titulo As String)
        If myApp <> AppItem.caracterizacao Then Return
        Dim dAnos = GetAnosRetencoes()
        Dim g As New GraficoETabela() With {
            .Circular = False,
            .Titulo = titulo
        }
        ' distinctKeys is a deferred query, so it is evaluated again by the name lookup and by the
        ' loop below.
        Dim distinctKeys = dAnos.Values.SelectMany(Function(_ls) _ls).Distinct()
        ' Fetches the names of all the years involved in a single IN query, keyed by
        ' Pk_NomeAnoEscolar.
        Dim dNomesAnos = New NomeAnoEscolarCollection().Where(NomeAnoEscolar.Columns.Pk_NomeAnoEscolar, Comparison.In, distinctKeys).Load().ToDictionary(Function(_na1) _na1.Pk_NomeAnoEscolar, Function(_na) _na.Nome)
        For Each idNAE In distinctKeys
            ' A student counts once per distinct year in their list and may count under several
            ' years, so the percentages can add up to more than 100.
            Dim valor = dAnos.Where(Function(_kv) _kv.Value.Contains(idNAE)).Count()
            Dim percentagem = Math.Round((valor * 100) / alunos.Count, 1)
            Dim chave = dNomesAnos(idNAE)

            g.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
                .FieldName = chave,
                .SerieName = chave,
                .Value = valor
            })

            g.DSTabela.Add(New GraficoETabela.ItemTabela() With {
                .Designacao = chave,
                .Valor = valor,
                .Percentagem = percentagem
            })
        Next
        dGraficos(GraphType.Aluno_Ano_de_escolaridade_das_retencoes) = g
    End Sub

    Private Sub Aluno_Genero(titulo As String)
        Dim g As New GraficoETabela() With {
            .Circular = True,
            .Titulo = titulo
        }

        ' Groups by the raw SEXO value; only the label below is derived from it.
        For Each dBySex In alunos.GroupBy(Function(_a) _a.SEXO)
            Dim sexo As String = dBySex.Key
            Dim valor = dBySex.Count()
            Dim percentagem = Math.Round((valor * 100) / alunos.Count, 1)
            ' Any SEXO other than "M", including Nothing, is labelled Raparigas.
            Dim chave = If(sexo = "M", "Rapazes", "Raparigas")

            g.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
                .FieldName = chave,
                .SerieName = chave,
                .Value = valor
            })

            g.DSTabela.Add(New GraficoETabela.ItemTabela() With {
                .Designacao = chave,
                .Valor = valor,
                .Percentagem = percentagem
            })
        Next

        dGraficos(GraphType.Aluno_Genero) = g
    End Sub

    Private Sub Aluno_Nacionalidade(titulo As String)
        Dim g As New GraficoETabela() With {
            .Circular = True,
            .Titulo = titulo
        }
        ' Loads the designation of every nationality present among the students in one IN query.
        Dim dNAcionalidade = New Nacionalidade_MisiCollection().Where(Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, Comparison.In, alunos.Select(Function(_al) _al.ID_Nacionalidade).Distinct()).Load().ToDictionary(Function(_na) _na.Pk_NacionalidadeMISI, Function(_na1) _na1.Designacao)
        For Each dByNacionalidade In alunos.GroupBy(Function(_a) _a.ID_Nacionalidade)
            Dim idNacionalidade As Integer = dByNacionalidade.Key
            ' Students whose nationality id has no matching record are left out, yet the
            ' percentages still divide by the full alunos.Count.
            If Not dNAcionalidade.ContainsKey(idNacionalidade) Then Continue For
            Dim valor As Integer = dByNacionalidade.Count()
            Dim percentagem = Math.Round((valor * 100) / alunos.Count, 1)

            g.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
                .FieldName = dNAcionalidade(idNacionalidade),
                .SerieName = dNAcionalidade(idNacionalidade),
                .Value = valor
            })

            g.DSTabela.Add(New GraficoETabela.ItemTabela() With {
                .Designacao = dNAcionalidade(idNacionalidade),
                .Valor = valor,
                .Percentagem = percentagem
            })
        Next

        dGraficos(GraphType.Aluno_Nacionalidade) = g
    End Sub

    Private Sub Aluno_Idade(titulo As String, anoLetivo As Integer)
        Dim g As New GraficoETabela() With {
            .Titulo = titulo,
            .EscondeColunaNumero = True,
            .EscondeTituloPercentagem = True
        }
        ' Age is anoLetivo minus the birth year, whatever the birth month: a student born in year
        ' anoLetivo − 12 counts as 12. The query is deferred and runs again for each statistic
        ' below.
        Dim dIdade = alunos.Select(Function(_a) anoLetivo - _a.NASCIMENTO.Year)
        ' Min, Max and Average need at least one student, so an empty class gets no age chart.
        If Not alunos.Any() Then Return
        Dim minimo As Integer = dIdade.Min()
        Dim maximo As Integer = dIdade.Max()
        Dim media As Double = Math.Round(dIdade.Average(), 1)
        ' The mode is the age with the most students. Because OrderByDescending is stable, a tie
        ' goes to the age that appears first in alunos; for example, ages {12, 13, 13, 12} give
        ' 12.
        Dim moda As Decimal = Math.Round(dIdade.GroupBy(Function(_i) _i).OrderByDescending(Function(_ig) _ig.Count()).Select(Function(_ig) _ig.Key).FirstOrDefault(), 1)

        ' Chart points are sorted by ascending age, one per distinct age, valued by how many
        ' students have it.
        For Each dByIdade In dIdade.GroupBy(Function(_i) _i).OrderBy(Function(_ig) _ig.Key)
            g.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
                .FieldName = dByIdade.Key,
                .SerieName = dByIdade.Key,
                .Value = dByIdade.Count()
            })
        Next

        ' These rows carry a statistic rather than a count, so the same number goes into both
        ' Valor and Percentagem, and the Esconde flags set above hide the column and title that
        ' would not apply.
        g.DSTabela.Add(New GraficoETabela.ItemTabela() With {
            .Designacao = "Mínimo",
            .Percentagem = minimo,
            .Valor = minimo
        })
        g.DSTabela.Add(New GraficoETabela.ItemTabela() With {
            .Designacao = "Máximo",
            .Percentagem = maximo,
            .Valor = maximo
        })
        g.DSTabela.Add(New GraficoETabela.ItemTabela() With {
            .Designacao = "Moda",
            .Percentagem = moda,
            .Valor = moda
        })
        g.DSTabela.Add(New GraficoETabela.ItemTabela() With {
            .Designacao = "Média",
            .Percentagem = media,
            .Valor = media
        })

        dGraficos(GraphType.Aluno_Idade) = g
    End Sub

    Private Sub Aluno_ASE(titulo As String)
        Dim g As New GraficoETabela() With {
            .Circular = True,
            .Titulo = titulo
        }

        Dim dByASE = alunos.GroupBy(Function(_a) _a.EscalaoAse)
        For Each dASE In dByASE
            Dim valor_ase As String = dASE.Key
            Dim valor = dASE.Count()
            Dim percentagem = Math.Round((valor * 100) / alunos.Count, 1)

            ' Students with a null or empty escalão are shown under the label "Sem escalão".
            If String.IsNullOrEmpty(valor_ase) Then
                valor_ase = "Sem escalão"
            End If

            g.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
                .FieldName = valor_ase,
                .SerieName = valor_ase,
                .Value = valor
            })

            g.DSTabela.Add(New GraficoETabela.ItemTabela() With {
                .Designacao = valor_ase,
                .Valor = valor,
                .Percentagem = percentagem
            })
        Next

        dGraficos(GraphType.Aluno_ASE) = g
    End Sub

    Private Sub Aluno_Ensino_articulado(titulo As String)
        If myApp <> AppItem.caracterizacao Then Return
        Dim g As New GraficoETabela() With {
            .Circular = True,
            .Titulo = titulo
        }
        Dim dEnsinoArticulado = alunos.GroupBy(Function(_a) _a.AlunoComEnsinoArticulado)
        ' Either Boolean group may be missing; counting a missing group as 0 means both "Sim" and
        ' "Não" are always emitted.
        Dim dEAS As IGrouping(Of Boolean, Aluno) = dEnsinoArticulado.FirstOrDefault(Function(_g) _g.Key = True)
        Dim dEAN As IGrouping(Of Boolean, Aluno) = dEnsinoArticulado.FirstOrDefault(Function(_g) _g.Key = False)
        Dim aSim As Integer = If(dEAS Is Nothing, 0, dEAS.Count())
        Dim aNao As Integer = If(dEAN Is Nothing, 0, dEAN.Count())
        Dim pSim As Double = Math.Round((aSim * 100) / alunos.Count, 1)
        Dim pNao As Double = Math.Round((aNao * 100) / alunos.Count, 1)
        g.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
            .FieldName = "Sim",
            .SerieName = "Sim",
            .Value = aSim
        })
        g.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
            .FieldName = "Não",
            .SerieName = "Não",
            .Value = aNao
        })

        g.DSTabela.Add(New GraficoETabela.ItemTabela() With {
            .Designacao = "Sim",
            .Percentagem = pSim,
            .Valor = aSim
        })
        g.DSTabela.Add(New GraficoETabela.ItemTabela() With {
            .Designacao = "Não",
            .Percentagem = pNao,
            .Valor = aNao
        })

        dGraficos(GraphType.Aluno_Ensino_articulado) = g
    End Sub
End Class
