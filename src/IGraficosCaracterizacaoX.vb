''' <summary>
''' The characterisation of several classes: the class-plan subreport and the standalone report.
''' </summary>
Public Interface IGraficosCaracterizacaoX
    Function GenerateRpt(anoLetivo As String, DT As String, escola As String, turma As String, titulo As String) As Telerik.Reporting.Report
    Function GenerateRptIsolado(anoLetivo As String, idRelatorio As String, turma As String) As Telerik.Reporting.Report
End Interface
