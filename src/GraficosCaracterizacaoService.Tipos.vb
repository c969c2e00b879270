' Plain data holders nested in the partial GraficosCaracterizacaoService class, with no behaviour
' of their own: GraficoETabela pairs a list of table rows with a list of chart points plus display
' flags, and Aluno is a flat record of one student, including fields for the father and mother.
Imports ServiceStack.Text
Imports Telerik.Reporting
Imports InovarDal.DALMISI
Imports InovarMais.Core

Partial Public Class GraficosCaracterizacaoService

#Region "Tipos Utilizados"

    Public Class GraficoETabela
        ''' <summary>
        ''' Both lists are created empty with each instance, so items can be added straight away
        ''' without a null check.
        ''' </summary>
        Public Property DSTabela As New List(Of ItemTabela)
        Public Property DSGrafico As New List(Of ItemGrafico)
        Public Property Titulo As String
        Public Property EscondeColunaNumero As Boolean
        Public Property EscondeTituloPercentagem As Boolean
        Public Property Circular As Boolean
        Public Property Intervalos As Boolean

        ''' <summary>
        ''' One table row: a name, its value and its percentage; nothing here computes Percentagem
        ''' from Valor or checks that the two agree.
        ''' </summary>
        Public Class ItemTabela
            Public Property Designacao As String
            Public Property Valor As Double
            Public Property Percentagem As Double
        End Class

        ''' <summary>
        ''' One plotted value, identified by a series name and a field name.
        ''' </summary>
        Public Class ItemGrafico
            Public Property SerieName As String
            Public Property FieldName As String
            Public Property Value As Double
        End Class

    End Class

    Public Class Aluno
        Public Property PK_Matricula As Integer
        Public Property NumeroProcesso As Integer
        Public Property PK_IdentAluno As Integer
        Public Property AlunoComNEE As Boolean
        Public Property SEXO As String
        Public Property ID_Nacionalidade As Integer
        ''' <summary>
        ''' Date properties left unset hold the Date default (January 1 of year 1), not Nothing.
        ''' </summary>
        Public Property NASCIMENTO As Date
        Public Property EscalaoAse As String
        Public Property AlunoComEnsinoArticulado As Boolean
        Public Property TemComputador As Boolean
        Public Property TemInternet As Boolean
        Public Property ID_Nacionalidade_Pai As Integer
        Public Property Codigo_Nivel_Pai As Integer
        Public Property ID_SituacaoEmp_Pai As Integer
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
        Public Property UseSortableData As Boolean
        Public Property UseSortableDataUi As Boolean
        Public Property UseSortableDataEsc As Boolean
    End Class

#End Region

End Class
