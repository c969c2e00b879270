' Groups the parts of a report as plain settable properties with no logic of their own: table
' results for each moment, a whole-year result, a global view, statistics and chart objects, and
' stacked-bar series.
Imports Relatorios.PAA
Imports ServiceStack.Text

Public Class ObjPAA
    ''' <summary>
    ''' The momentos list and the three single momento properties are set separately, and nothing
    ''' here keeps them consistent with each other.
    ''' </summary>
    Public Property momentos As List(Of PAA_002Tabela.Formula)

    Public Property momento1 As PAA_002Tabela.Formula
    Public Property momento2 As PAA_002Tabela.Formula
    Public Property momento3 As PAA_002Tabela.Formula

    Public Property aoLongoDoAno As PAA_002Tabela.Formula

    Public Property VisaoGlobal As PAA_002Global.Formula

    Public Property GeraGraficosTabela As PAA_002TabelaEstatistica.formula
    Public Property GeraGraficos As PAA_002Graficos.formula

    Public Property GeraGraficoCategoriaModalidadeStack As List(Of PAA_002Graficos_BarrasStackadas.Dados)
    Public Property GeraGraficoEstruturaAreaStack As List(Of PAA_002Graficos_BarrasStackadas.Dados)
    Public Property GeraGraficoAnoStack As List(Of PAA_002Graficos_BarrasStackadas.Dados)
    Public Property GeraGraficoPublicoAlvoStack As List(Of PAA_002Graficos_BarrasStackadas.Dados)


End Class
