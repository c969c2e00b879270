' Deserializes a JSON payload into ObjPAA with ServiceStack.Text and builds a Telerik ReportBook
' from it, one page per report. Table pages for the moments come first, taken from the momentos
' list or, if that list is null or empty, from the momento1 to momento3 fields, followed by the
' whole-year table. Only the first table page added receives the supplied title. If no table page
' was added, the empty book is returned; otherwise global, statistics, chart and four stacked-bar
' pages follow in a fixed order. Each helper builds one report around the shared Construtor and
' hands it its data.
Imports Telerik.Reporting
Imports ServiceStack.Text
Imports Telerik.Reporting.Processing
Imports MilaLia.Reporting

Public Class BuildPAA

    Public Shared Function GetRPT(jsonPAA As String, AnoLetivo As String, NomeDaTurma As String, DiretorTurma As String, NomeDaEscola As String, Titulo As String) As ReportBook

        ' One Construtor instance is passed to every page, so all pages share the same year,
        ' class, director and school values.
        Dim dadosContrutor As New Relatorios.PAA.Classes.Construtor(AnoLetivo, NomeDaTurma, DiretorTurma, NomeDaEscola)
        ' Any section of the result may be Nothing, so each table section below is checked for
        ' null and for an empty Tabela before a page is added.
        Dim objDados As ObjPAA = jsonPAA.FromJson(Of ObjPAA)()

        Dim report As New ReportBook

        Dim sTitulo As String = Titulo

        ' A non-empty momentos list takes precedence, and momento1 to momento3 are then ignored,
        ' even if every entry in the list has an empty table.
        If objDados.momentos IsNot Nothing AndAlso objDados.momentos.Any Then
            For Each dt In objDados.momentos
                If dt IsNot Nothing AndAlso dt.Tabela IsNot Nothing AndAlso dt.Tabela.Any Then
                    report.AddPage(GeraMomento(dt, dadosContrutor, sTitulo))
                    ' Clearing the title limits class-plan mode to the first page; with three
                    ' filled moments, only the first gets Titulo, and the rest, along with the
                    ' whole-year page, get an empty string.
                    sTitulo = ""
                End If
            Next
        Else
            If objDados.momento1 IsNot Nothing AndAlso objDados.momento1.Tabela IsNot Nothing AndAlso objDados.momento1.Tabela.Any Then
                report.AddPage(GeraMomento(objDados.momento1, dadosContrutor, sTitulo))
                sTitulo = ""
            End If

            If objDados.momento2 IsNot Nothing AndAlso objDados.momento2.Tabela IsNot Nothing AndAlso objDados.momento2.Tabela.Any Then
                report.AddPage(GeraMomento(objDados.momento2, dadosContrutor, sTitulo))
                sTitulo = ""
            End If

            If objDados.momento3 IsNot Nothing AndAlso objDados.momento3.Tabela IsNot Nothing AndAlso objDados.momento3.Tabela.Any Then
                report.AddPage(GeraMomento(objDados.momento3, dadosContrutor, sTitulo))
                sTitulo = ""
            End If
        End If

        If objDados.aoLongoDoAno IsNot Nothing AndAlso objDados.aoLongoDoAno.Tabela IsNot Nothing AndAlso objDados.aoLongoDoAno.Tabela.Any Then
            ' The whole-year page receives Titulo only when no moment page was added before it.
            report.AddPage(GeraMomento(objDados.aoLongoDoAno, dadosContrutor, sTitulo))
        End If

        ' Without any table page, the global and chart pages are skipped and the caller gets a
        ' book with no reports.
        If report.Reports.Any = False Then : Return report : End If

        'Global
        report.AddPage(GeraVisaoGlobal(objDados.VisaoGlobal, dadosContrutor))

        'Gráficos Global/Tabela
        report.AddPage(GeraGraficosTabela(objDados.GeraGraficosTabela, dadosContrutor))

        'Gráficos Global/Cáculo
        report.AddPage(GeraGraficos(objDados.GeraGraficos, dadosContrutor))

        'Categoria Modalidade
        report.AddPage(GeraGraficoBarrasStackadas(objDados.GeraGraficoCategoriaModalidadeStack, "Categoria/Modalidade", "Distribuição ao longo do tempo", dadosContrutor))

        'Estrutura Área
        report.AddPage(GeraGraficoBarrasStackadas(objDados.GeraGraficoEstruturaAreaStack, "Estrutura/Área", "", dadosContrutor))

        'Ano escolaridade
        report.AddPage(GeraGraficoBarrasStackadas(objDados.GeraGraficoAnoStack, "Ano de escolaridade", "", dadosContrutor))

        'Público-alvo
        report.AddPage(GeraGraficoBarrasStackadas(objDados.GeraGraficoPublicoAlvoStack, "Público-alvo", "", dadosContrutor))


        Return report
    End Function

    Private Shared Function GeraMomento(dt As Relatorios.PAA.PAA_002Tabela.Formula, dados As Relatorios.PAA.Classes.Construtor, titulo As String) As Relatorios.PAA.PAA_002Tabela
        Dim r As Relatorios.PAA.PAA_002Tabela = New Relatorios.PAA.PAA_002Tabela(True, dados)
        ' Both Nothing and an empty title skip AtivarModoPlanoTurma, so the page is built in its
        ' normal mode.
        If String.IsNullOrEmpty(titulo) = False Then : r.AtivarModoPlanoTurma(titulo) : End If
        r.setToReport(dt)
        Return r
    End Function
    Private Shared Function GeraVisaoGlobal(dt As Relatorios.PAA.PAA_002Global.Formula, dados As Relatorios.PAA.Classes.Construtor) As Relatorios.PAA.PAA_002Global
        Dim r As Relatorios.PAA.PAA_002Global = New Relatorios.PAA.PAA_002Global(True, dados)
        r.SetFormula(dt)
        Return r
    End Function
    ''' <summary>
    ''' The legenda argument becomes the formula's SubTitulo and titulo becomes its Titulo; every
    ''' call above passes the category name as legenda, and only the first passes a non-empty
    ''' titulo.
    ''' </summary>
    Private Shared Function GeraGraficoBarrasStackadas(lDataSource As List(Of Relatorios.PAA.PAA_002Graficos_BarrasStackadas.Dados), legenda As String, titulo As String, dados As Relatorios.PAA.Classes.Construtor) As Relatorios.PAA.PAA_002Graficos_BarrasStackadas
        Dim r As New Relatorios.PAA.PAA_002Graficos_BarrasStackadas(True, dados)
        Dim f As New Relatorios.PAA.PAA_002Graficos_BarrasStackadas.formula
        f.graficoBarrasStackadas = lDataSource
        f.SubTitulo = legenda
        f.Titulo = titulo
        r.SetFormula(f)
        Return r
    End Function
    Private Shared Function GeraGraficos(dt As Relatorios.PAA.PAA_002Graficos.formula, dados As Relatorios.PAA.Classes.Construtor) As Relatorios.PAA.PAA_002Graficos
        Dim r As Relatorios.PAA.PAA_002Graficos = New Relatorios.PAA.PAA_002Graficos(True, dados)
        r.SetFormula(dt)
        Return r
    End Function
    Private Shared Function GeraGraficosTabela(dt As Relatorios.PAA.PAA_002TabelaEstatistica.formula, dados As Relatorios.PAA.Classes.Construtor) As Relatorios.PAA.PAA_002TabelaEstatistica
        Dim r As Relatorios.PAA.PAA_002TabelaEstatistica = New Relatorios.PAA.PAA_002TabelaEstatistica(True, dados)
        r.SetFormula(dt)
        Return r
    End Function
End Class
