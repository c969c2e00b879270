Imports System.Runtime.CompilerServices

Namespace Global.InovarMais.Core.Extensions

    Public Module Listas
        ''' <summary>
        ''' The values separated by commas, as an IN clause takes them.
        ''' </summary>
        <Extension>
        Public Function ToCsv(valores As List(Of Integer)) As String
            Return String.Join(", ", valores)
        End Function
    End Module

End Namespace

Namespace Global.InovarMais.Core.Extensions.Data

    Public Module DataRows
        ''' <summary>
        ''' The column's value converted to the type of valorPorOmissao; valorPorOmissao when the
        ''' column is missing or DBNull.
        ''' </summary>
        <Extension>
        Public Function [Try](Of T)(linha As DataRow, coluna As String, valorPorOmissao As T) As T
            If Not linha.Table.Columns.Contains(coluna) OrElse linha.IsNull(coluna) Then Return valorPorOmissao
            Return CType(Convert.ChangeType(linha(coluna), GetType(T)), T)
        End Function
    End Module

    Public Module DataTables
        ''' <summary>
        ''' The column's distinct values.
        ''' </summary>
        <Extension>
        Public Function Distinct(tabela As DataTable, coluna As String) As List(Of Integer)
            Return tabela.Rows.Cast(Of DataRow)().Select(Function(l) l.Try(coluna, 0)).Distinct().ToList()
        End Function

        ''' <summary>
        ''' One T per row, each property set from the column of the same name, whatever its case.
        ''' DBNull leaves the property's default.
        ''' </summary>
        <Extension>
        Public Function ToTypedList(Of T As New)(tabela As DataTable) As List(Of T)
            Dim lista As New List(Of T)
            For Each linha As DataRow In tabela.Rows
                Dim item As New T
                For Each p In GetType(T).GetProperties()
                    If Not p.CanWrite OrElse Not tabela.Columns.Contains(p.Name) OrElse linha.IsNull(p.Name) Then Continue For
                    Dim tipo = If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)
                    p.SetValue(item, Convert.ChangeType(linha(p.Name), tipo))
                Next
                lista.Add(item)
            Next
            Return lista
        End Function
    End Module

End Namespace

Namespace Global.InovarMais.Core.Extensions.Collections

    Public Module Dicionarios
        ''' <summary>
        ''' The value of chave, or valorPorOmissao when the key is missing.
        ''' </summary>
        <Extension>
        Public Function [Try](Of TChave, TValor)(dicionario As Dictionary(Of TChave, TValor), chave As TChave, Optional valorPorOmissao As TValor = Nothing) As TValor
            Dim valor As TValor
            If dicionario.TryGetValue(chave, valor) Then Return valor
            Return valorPorOmissao
        End Function
    End Module

End Namespace
