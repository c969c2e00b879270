Imports System.Runtime.CompilerServices
Imports Telerik.Reporting

Namespace Global.InovarMais.Reporting

    Public Module ReportBookExtensions
        ''' <summary>
        ''' Appends the report to the book, as its last page.
        ''' </summary>
        <Extension>
        Public Sub AddPage(livro As ReportBook, relatorio As Report)
            livro.Reports.Add(relatorio)
        End Sub
    End Module

End Namespace
