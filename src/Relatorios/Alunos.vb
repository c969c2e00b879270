Imports Telerik.Reporting

Namespace Global.Relatorios.Alunos

    ''' <summary>
    ''' Only a container for the nested Construtor, the header that Subreport_CaracterizacaoDaTurma
    ''' takes in its constructor.
    ''' </summary>
    Public Class EB205_PlanoTurma
        ''' <summary>
        ''' The header of the class plan.
        ''' </summary>
        Public Class Construtor
            ''' <summary>
            ''' Plain text with no checks, so Nothing or an empty string is stored as given; the
            ''' tests expect NomeDaTurma to hold the class name passed in.
            ''' </summary>
            Public Property AnoLetivo As String
            Public Property DiretorTurma As String
            Public Property NomeDaEscola As String
            Public Property NomeDaTurma As String
        End Class
    End Class

    ''' <summary>
    ''' The class plan's characterisation section; its tables are its DataSource.
    ''' </summary>
    Public Class Subreport_CaracterizacaoDaTurma
        Inherits Report

        ''' <summary>
        ''' Both are set only by the constructor, so changing the header or title of a built report
        ''' means building a new one.
        ''' </summary>
        Public ReadOnly Property Cabecalho As EB205_PlanoTurma.Construtor
        Public ReadOnly Property Titulo As String

        Public Sub New(construtor As EB205_PlanoTurma.Construtor, titulo As String)
            Cabecalho = construtor
            Me.Titulo = titulo
        End Sub

        ''' <summary>
        ''' Replaces DataSource instead of adding to it, so a second call drops the first list; the
        ''' tests read the tables back by casting DataSource to this same list type.
        ''' </summary>
        Public Sub setToSubTabelaCaracterizacaoDaTurma(tabelas As List(Of Subreport_TabelaCaracterizacaoDaTurma.Tabela))
            DataSource = tabelas
        End Sub
    End Class

    ''' <summary>
    ''' The standalone characterisation report; its tables are its DataSource.
    ''' </summary>
    Public Class EB206_CaracterizacaoDaTurmaComGraficos
        Inherits Report

        Public ReadOnly Property Cabecalho As Construtor
        ''' <summary>
        ''' Public setters let the mode be switched on without a class name, whereas
        ''' AtivarModoComVariasTurmas sets both together.
        ''' </summary>
        Public Property ModoComVariasTurmas As Boolean
        Public Property Turma As String

        Public Sub New(construtor As Construtor)
            Cabecalho = construtor
        End Sub

        Public Sub setToSubTabelaCaracterizacaoDaTurma(tabelas As List(Of Subreport_TabelaCaracterizacaoDaTurma.Tabela))
            DataSource = tabelas
        End Sub

        ''' <summary>
        ''' Switches the report to its several-classes mode, for that class name.
        ''' </summary>
        Public Sub AtivarModoComVariasTurmas(turma As String)
            ModoComVariasTurmas = True
            Me.Turma = turma
        End Sub

        ''' <summary>
        ''' A header type separate from EB205's; the tests expect AnoLetivoTurma to join year and
        ''' class, as "2024/2025 - 7A".
        ''' </summary>
        Public Class Construtor
            Public Property AnoLetivoTurma As String
            Public Property IDRelatorio As String
            Public Property NomeTurma As String
        End Class
    End Class

    Public Class Subreport_TabelaCaracterizacaoDaTurma
        ''' <summary>
        ''' One chart and its table.
        ''' </summary>
        Public Class Tabela
            Public Property isGraficoBarras As Boolean
            Public Property SuprimeColunaNumero As Boolean
            Public Property Titulo As String
            Public Property TituloPercentagem As String
            ''' <summary>
            ''' Table rows and chart data are kept apart and can differ: in the tests a bar chart's
            ''' last DadosDoGrafico entry is "Outras respostas", totalling 7.
            ''' </summary>
            Public Property LinhasDaTabela As List(Of Linha)
            Public Property DadosDoGrafico As List(Of Dados)

            Public Class Linha
                Public Property Descricao As String
                Public Property Numero As Integer
                ''' <summary>
                ''' In the tests this is rounded to one decimal, e.g. 2 of 3 students gives 66.7.
                ''' </summary>
                Public Property Percentagem As Double
            End Class

            Public Class Dados
                Public Property FieldName As String
                Public Property SerieName As String
                Public Property TotalField As Integer
            End Class
        End Class
    End Class

End Namespace
