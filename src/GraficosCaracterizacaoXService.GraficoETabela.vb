' Holds the data for one chart and its matching table: a titled list of table rows (designation,
' value, percentage), a list of chart points tagged by series and field name, and four display
' flags, with no logic of its own.
Option Strict Off

Imports System.Data.SqlClient
Imports InovarDal
Imports InovarDal.Serialization
Imports InovarDotNet.Utils.RelatorioHtml
Imports InovarDotNet.Utils
Imports PlanoDeTurma.GraficosCaracterizacaoXService.GraficoETabela
Imports InovarMais.Reporting

Partial Public Class GraficosCaracterizacaoXService
    Public Class GraficoETabela

        Public Class ItemTabela
            Public Property Designacao As String
            Public Property Valor As Double
            Public Property Percentagem As Double
        End Class

        Public Class ItemGrafico
            Public Property SerieName As String
            Public Property FieldName As String
            Public Property Value As Double
        End Class

        ''' <summary>
        ''' Both lists start empty rather than Nothing, so callers can add rows and points straight
        ''' away.
        ''' </summary>
        Public Property DSTabela As New List(Of ItemTabela)
        Public Property DSGrafico As New List(Of ItemGrafico)
        Public Property Titulo As String
        Public Property EscondeColunaNumero As Boolean
        Public Property EscondeTituloPercentagem As Boolean
        Public Property Circular As Boolean
        Public Property Intervalo As Boolean

    End Class

End Class
