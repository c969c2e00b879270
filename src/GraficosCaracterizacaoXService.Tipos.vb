' Describes the student record behind the characterisation charts and the set of chart kinds.
' Aluno receives raw student, father, mother and guardian values, and its three GetDados methods
' copy them into a second set of properties, turning birth dates into ages with CalculaIdade
' against today's date. GraphType numbers the charts 0 to 42, grouped by the person each chart
' describes. The derived properties hold only their defaults until the matching GetDados method
' has run, so callers fill the raw properties first and then call the methods.
Partial Public Class GraficosCaracterizacaoXService


#Region "AlunosByQuestões"


    ''' <summary>
    ''' Each derived property is written by exactly one of GetDadosBase, GetDadosPAI and
    ''' GetDadosMAE, and none of them reads another's output, so the three can run in any order.
    ''' </summary>
    Public Class Aluno
        Public Property PK_Matricula As Integer
        Public Property NumeroProcesso As Integer
        Public Property PK_IdentAluno As Integer
        Public Property AlunoComNEE As Boolean
        Public Property SEXO As String
        Public Property ID_Nacionalidade As Integer
        Public Property NASCIMENTO As Date
        Public Property EscalaoAse As String
        Public Property AlunoComEnsinoArticulado As Boolean

        Public Property TemComputador As Boolean
        Public Property TemInternet As Boolean

        Public Property ID_Nacionalidade_Pai As Integer
        Public Property Codigo_Nivel_Pai As Integer
        Public Property ID_SituacaoEmp_Pai As Integer
        ''' <summary>
        ''' Date.MinValue is the default of Date, so a birth date that was never set is treated as
        ''' unknown by the GetDados methods, here and for the mother and guardian dates.
        ''' </summary>
        Public Property DataNascimento_Pai As Date

        Public Property ID_Nacionalidade_Mae As Integer
        Public Property Codigo_Nivel_Mae As Integer
        Public Property ID_SituacaoEmp_Mae As Integer
        Public Property DataNascimento_Mae As Date

        Public Property Tipo As Integer
        Public Property FK_Nacionalidade As Integer
        Public Property FK_FormacaoProfissional As Integer
        Public Property FK_SituacaoEmprego As Integer
        Public Property DataNascimento As Date

        ''' <summary>
        ''' Only AppItem.Profissional gives the PROFISSIONAL teaching type in GetDadosBase; every
        ''' other value, including the default, gives REGULAR.
        ''' </summary>
        Public Property App As InovarMais.Core.Shared.AppItem

        ' Filled by GetDadosBase, GetDadosPAI and GetDadosMAE from the loaded columns.
        Public Property IdAluno As Integer
        Public Property Fk_TipoEnsino As Sifc.EnsinosBasicos
        Public Property Genero As String
        ''' <summary>
        ''' Declared nullable, but GetDadosBase assigns it from a plain Integer, so after that call
        ''' it is never Nothing; the same holds for Ensino_articulado.
        ''' </summary>
        Public Property NacionalidadeMisi As Integer?
        Public Property NumInternoEscalao As String
        Public Property Ensino_articulado As Boolean?
        Public Property Tem_necessidades_especiais As Boolean
        Public Property Tem_pc As Boolean
        Public Property f_ParentescoEE As Integer
        Public Property f_NacionalidadeEE As Integer
        Public Property f_FormacaoAcademicaEE As Integer
        Public Property f_SituacaoEmpregoEE As Integer
        Public Property EE_Idade As Integer
        Public Property FK_Nacionalidade_Pai As Integer
        Public Property Form_academica_Pai As Integer
        Public Property SituacaoEmprego_Pai As Integer
        Public Property Idade_pai As Integer
        Public Property f_NacionalidadeMae As Integer
        Public Property f_FormacaoAcademicaMae As Integer
        Public Property f_SituacaoEmpregoMae As Integer
        ''' <summary>
        ''' Unlike Idade_pai and EE_Idade, this is Nothing rather than 0 when the birth date is
        ''' unknown, so consumers can tell a missing age from a computed one.
        ''' </summary>
        Public Property MaeIdadeCalculada As Integer?

        ''' <summary>
        ''' The student and the guardian. The guardian's age is 0 when the birth date is unknown.
        ''' </summary>
        Public Sub GetDadosBase()
            IdAluno = PK_IdentAluno
            ' For example, App set to Profissional gives EnsinosBasicos.PROFISSIONAL, while any
            ' other app gives REGULAR.
            Fk_TipoEnsino = If(App = InovarMais.Core.Shared.AppItem.Profissional, Sifc.EnsinosBasicos.PROFISSIONAL, Sifc.EnsinosBasicos.REGULAR)
            Genero = SEXO
            NacionalidadeMisi = ID_Nacionalidade
            NumInternoEscalao = EscalaoAse
            Ensino_articulado = AlunoComEnsinoArticulado
            Tem_necessidades_especiais = AlunoComNEE
            Tem_pc = TemComputador
            f_ParentescoEE = Tipo
            f_NacionalidadeEE = FK_Nacionalidade
            f_FormacaoAcademicaEE = FK_FormacaoProfissional
            f_SituacaoEmpregoEE = FK_SituacaoEmprego
            EE_Idade = If(DataNascimento = Date.MinValue, 0, CalculaIdade(DataNascimento, Date.Today))
        End Sub

        ''' <summary>
        ''' The father. His age is 0 when the birth date is unknown.
        ''' </summary>
        Public Sub GetDadosPAI()
            FK_Nacionalidade_Pai = ID_Nacionalidade_Pai
            Form_academica_Pai = Codigo_Nivel_Pai
            SituacaoEmprego_Pai = ID_SituacaoEmp_Pai
            Idade_pai = If(DataNascimento_Pai = Date.MinValue, 0, CalculaIdade(DataNascimento_Pai, Date.Today))
        End Sub

        ''' <summary>
        ''' The mother. Her age is Nothing when the birth date is unknown.
        ''' </summary>
        Public Sub GetDadosMAE()
            f_NacionalidadeMae = ID_Nacionalidade_Mae
            f_FormacaoAcademicaMae = Codigo_Nivel_Mae
            f_SituacaoEmpregoMae = ID_SituacaoEmp_Mae
            ' The cast is needed: with a bare Nothing, If would take Integer as its result type,
            ' turn Nothing into 0 and lose the unknown-age case.
            MaeIdadeCalculada = If(DataNascimento_Mae = Date.MinValue, CType(Nothing, Integer?), CalculaIdade(DataNascimento_Mae, Date.Today))
        End Sub

    End Class

#End Region


    ''' <summary>
    ''' The values are explicit, so inserting or reordering members leaves each existing integer
    ''' unchanged. Values 0 to 29 describe the student, 30 to 33 the father, 34 to 37 the mother and
    ''' 38 to 42 the guardian.
    ''' </summary>
    Public Enum GraphType As Integer
        Aluno_Genero = 0
        Aluno_Retencoes_no_ano_de_escolaridade_atual = 1
        Aluno_Num_de_retencoes = 2
        Aluno_Ano_de_escolaridade_das_retencoes = 3
        Aluno_Nacionalidade = 4
        Aluno_Idade = 5
        Aluno_ASE = 6
        Aluno_Ensino_articulado = 7
        Aluno_NEE = 8
        Aluno_PLNM = 9
        Aluno_Num_de_negativas_no_ano_anterior = 10
        Aluno_Tens_computador_em_casa = 11
        Aluno_Com_quem_vives_habitualmente = 12
        Aluno_Quantas_horas_costumas_dormir_por_dia = 13
        Aluno_Onde_costumas_tomar_o_pequeno_almoco = 14
        Aluno_Tens_problemas_de_saude = 15
        Aluno_Tomas_alguma_medicacao_habitualmente = 16
        Aluno_Em_que_situacao_aprendes_melhor = 17
        Aluno_Em_casa_falas_sobre_escola_estudo = 18
        Aluno_Qual_a_tua_disciplina_favorita = 19
        Aluno_Qual_a_disciplina_de_que_menos_gostas = 20
        Aluno_O_que_contribui_mais_para_o_insucesso_escolar_dos_alunos = 21
        Aluno_Consideraste_um_aluno = 22
        Aluno_Ate_quando_pensas_estudar = 23
        Aluno_Gostas_de_estudar = 24
        Aluno_O_que_costumas_fazer_nos_tempos_livres = 25
        Aluno_Quando_estudas = 26
        Aluno_Onde_costumas_estudar = 27
        Aluno_Tens_ajuda_no_estudo = 28
        Aluno_Que_profissao_gostarias_de_ter = 29
        ''' <summary>
        ''' Each of the father, mother and guardian groups covers nationality, academic training,
        ''' employment situation and age, the same four aspects the GetDados methods fill for that
        ''' person.
        ''' </summary>
        Pai_Nacionalidade = 30
        Pai_Form_Academica = 31
        Pai_Sit_Emprego = 32
        Pai_Idade = 33
        Mae_Nacionalidade = 34
        Mae_Form_Academica = 35
        Mae_Sit_Emprego = 36
        Mae_Idade = 37
        EE_Parentesco = 38
        EE_Nacionalidade = 39
        EE_Form_Academica = 40
        EE_Sit_Emprego = 41
        ''' <summary>
        ''' This member is separate from the Aluno.EE_Idade property of the same name.
        ''' </summary>
        EE_Idade = 42
    End Enum


End Class
