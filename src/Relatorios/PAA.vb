Imports Telerik.Reporting

Namespace Global.Relatorios.PAA.Classes

    ''' <summary>
    ''' The header of the activity-plan pages.
    ''' </summary>
    Public Class Construtor
        ''' <summary>
        ''' Read-only and set only by the constructor, so a header is fixed once built and one
        ''' instance can serve every page of a book.
        ''' </summary>
        Public ReadOnly Property AnoLetivo As String
        Public ReadOnly Property NomeDaTurma As String
        Public ReadOnly Property DiretorTurma As String
        Public ReadOnly Property NomeDaEscola As String

        ''' <summary>
        ''' All four arguments are strings taken by position, so swapping two of them still compiles
        ''' and goes unnoticed.
        ''' </summary>
        Public Sub New(anoLetivo As String, nomeDaTurma As String, diretorTurma As String, nomeDaEscola As String)
            Me.AnoLetivo = anoLetivo
            Me.NomeDaTurma = nomeDaTurma
            Me.DiretorTurma = diretorTurma
            Me.NomeDaEscola = nomeDaEscola
        End Sub
    End Class

    ''' <summary>
    ''' A page of the activity-plan book: its header, and whether the header is shown. Its formula
    ''' is its DataSource.
    ''' </summary>
    Public MustInherit Class RelatorioPAA
        Inherits Report

        ''' <summary>
        ''' The flag and the header are independent: Cabecalho is kept even when ComCabecalho is
        ''' False.
        ''' </summary>
        Public ReadOnly Property ComCabecalho As Boolean
        Public ReadOnly Property Cabecalho As Construtor

        ''' <summary>
        ''' Protected, so a page is only built through a subclass, which passes both values straight
        ''' up.
        ''' </summary>
        Protected Sub New(comCabecalho As Boolean, cabecalho As Construtor)
            Me.ComCabecalho = comCabecalho
            Me.Cabecalho = cabecalho
        End Sub
    End Class

    ''' <summary>
    ''' A page whose formula is set with SetFormula.
    ''' </summary>
    Public MustInherit Class RelatorioPAA(Of TFormula)
        Inherits RelatorioPAA

        ''' <summary>
        ''' The type parameter ties each page to its own formula class, so SetFormula only takes
        ''' that type, where the inherited DataSource would take any object.
        ''' </summary>
        Protected Sub New(comCabecalho As Boolean, cabecalho As Construtor)
            MyBase.New(comCabecalho, cabecalho)
        End Sub

        ''' <summary>
        ''' Replaces any formula set before.
        ''' </summary>
        Public Sub SetFormula(formula As TFormula)
            DataSource = formula
        End Sub
    End Class

End Namespace

Namespace Global.Relatorios.PAA

    ''' <summary>
    ''' One table of activities. In class-plan mode the page carries the plan's title.
    ''' </summary>
    Public Class PAA_002Tabela
        Inherits Classes.RelatorioPAA

        ''' <summary>
        ''' Settable on their own, so the mode can be on with no title; AtivarModoPlanoTurma sets
        ''' both, and the tests expect only the first table page of a book to have it.
        ''' </summary>
        Public Property ModoPlanoTurma As Boolean
        Public Property TituloPlanoTurma As String

        Public Sub New(comCabecalho As Boolean, cabecalho As Classes.Construtor)
            MyBase.New(comCabecalho, cabecalho)
        End Sub

        Public Sub AtivarModoPlanoTurma(titulo As String)
            ModoPlanoTurma = True
            TituloPlanoTurma = titulo
        End Sub

        ''' <summary>
        ''' This page derives from the non-generic base, so it has no SetFormula and takes its
        ''' Formula here instead.
        ''' </summary>
        Public Sub setToReport(formula As Formula)
            DataSource = formula
        End Sub

        Public Class Formula
            ''' <summary>
            ''' The table's rows, each one column to text.
            ''' </summary>
            Public Property Tabela As List(Of Dictionary(Of String, String))
        End Class
    End Class

    ''' <summary>
    ''' The pages from here on use the generic base, so their formulas go in through SetFormula.
    ''' </summary>
    Public Class PAA_002Global
        Inherits Classes.RelatorioPAA(Of PAA_002Global.Formula)

        Public Sub New(comCabecalho As Boolean, cabecalho As Classes.Construtor)
            MyBase.New(comCabecalho, cabecalho)
        End Sub

        Public Class Formula
        End Class
    End Class

    Public Class PAA_002TabelaEstatistica
        Inherits Classes.RelatorioPAA(Of PAA_002TabelaEstatistica.formula)

        Public Sub New(comCabecalho As Boolean, cabecalho As Classes.Construtor)
            MyBase.New(comCabecalho, cabecalho)
        End Sub

        Public Class formula
        End Class
    End Class

    Public Class PAA_002Graficos
        Inherits Classes.RelatorioPAA(Of PAA_002Graficos.formula)

        Public Sub New(comCabecalho As Boolean, cabecalho As Classes.Construtor)
            MyBase.New(comCabecalho, cabecalho)
        End Sub

        Public Class formula
        End Class
    End Class

    Public Class PAA_002Graficos_BarrasStackadas
        Inherits Classes.RelatorioPAA(Of PAA_002Graficos_BarrasStackadas.formula)

        Public Sub New(comCabecalho As Boolean, cabecalho As Classes.Construtor)
            MyBase.New(comCabecalho, cabecalho)
        End Sub

        ''' <summary>
        ''' The tests expect four pages of this kind per book, told apart by SubTitulo, the first
        ''' titled "Distribuição ao longo do tempo".
        ''' </summary>
        Public Class formula
            Public Property graficoBarrasStackadas As List(Of Dados)
            Public Property SubTitulo As String
            Public Property Titulo As String
        End Class

        Public Class Dados
        End Class
    End Class

End Namespace
