' Stand-in for Telerik Reporting, a commercial report renderer that can't be had here. It holds
' only what the library calls: a report with its data source and a book of reports. Nothing
' renders.
Namespace Global.Telerik.Reporting

    Public Class Report
        Public Property DataSource As Object
    End Class

    Public Class ReportBook
        Public ReadOnly Property Reports As New List(Of Report)
    End Class

End Namespace
