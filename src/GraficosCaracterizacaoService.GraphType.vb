' Declares GraficosCaracterizacaoService.GraphType, which numbers the chart kinds from 0 to 42 in
' blocks for the student, father (Pai), mother (Mae) and EE.
Imports InovarMais.Caracterizacao
Imports InovarMais.DataExtensions
Imports InovarDal
Imports System.Web

Partial Public Class GraficosCaracterizacaoService

    ''' <summary>
    ''' Every member has an explicit value, so adding or reordering members renumbers nothing, and
    ''' integer conversions to GraphType keep their meaning.
    ''' </summary>
    Public Enum GraphType
        Aluno_Genero = 0

        'Retenções
        Aluno_Retencoes_no_ano_de_escolaridade_atual = 1
        ''' <summary>
        ''' The retention block takes 1 to 3, between gender at 0 and nationality at 4.
        ''' </summary>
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
        ''' Pai and Mae repeat the same four attributes in the same order, so each Mae value is its
        ''' Pai value plus 4, e.g. Pai_Idade 33 and Mae_Idade 37.
        ''' </summary>
        Pai_Nacionalidade = 30
        Pai_Form_Academica = 31
        Pai_Sit_Emprego = 32
        Pai_Idade = 33

        Mae_Nacionalidade = 34
        Mae_Form_Academica = 35
        Mae_Sit_Emprego = 36
        Mae_Idade = 37

        ''' <summary>
        ''' The EE block puts Parentesco first at 38 and then repeats the four parent attributes at
        ''' 39 to 42.
        ''' </summary>
        EE_Parentesco = 38
        EE_Nacionalidade = 39
        EE_Form_Academica = 40
        EE_Sit_Emprego = 41
        EE_Idade = 42

    End Enum


End Class
