Imports InovarMais.Core
Imports InovarMais.Core.Extensions.Data

Namespace Global.InovarDal.DALMISI

    ''' <summary>
    ''' A lookup table of the shared database, read in SubSonic's style:
    ''' New XCollection().Where(X.Columns.Pk..., Comparison.In, ids).Load().
    ''' </summary>
    Public MustInherit Class ColecaoMisi(Of T As New)
        ''' <summary>
        ''' Table name set once by each subclass constructor; Load concatenates it straight into the
        ''' query text.
        ''' </summary>
        Private ReadOnly tabela As String
        ''' <summary>
        ''' Filled by Where and read by Load, so Where must run first on each collection.
        ''' </summary>
        Private coluna As String
        Private ids As Integer()

        Protected Sub New(tabela As String)
            Me.tabela = tabela
        End Sub

        ''' <summary>
        ''' Keeps the rows whose column is one of ids; SubSonic's In is the one comparison asked for.
        ''' </summary>
        Public Function Where(coluna As String, comparacao As SubSonic.Comparison, ids As IEnumerable(Of Integer)) As ColecaoMisi(Of T)
            Me.coluna = coluna
            ' Copied to an array so later changes to the caller's sequence do not alter the query;
            ' the comparacao argument is not read.
            Me.ids = ids.ToArray()
            ' Returning the same instance allows chaining into Load; a second Where replaces the
            ' earlier filter.
            Return Me
        End Function

        Public Function Load() As List(Of T)
            ' The ids go as one array parameter and = any matches the column against each element,
            ' so an empty list returns no rows; each row becomes a new T.
            Return SQL.Q(BdItem.SIGE, "select * from " & tabela & " where " & coluna & " = any($1)", ids).ToTypedList(Of T)()
        End Function
    End Class

    Public Class Nacionalidade_Misi
        Public Property Pk_NacionalidadeMISI As Integer
        Public Property Designacao As String
        Public Class Columns
            ''' <summary>
            ''' Passed to Where as the column name, which is inserted into the query text unquoted.
            ''' </summary>
            Public Const Pk_NacionalidadeMISI As String = "Pk_NacionalidadeMISI"
        End Class
    End Class

    Public Class Nacionalidade_MisiCollection
        Inherits ColecaoMisi(Of Nacionalidade_Misi)
        Public Sub New()
            ' The table name handed to the base is the one Load queries.
            MyBase.New("Nacionalidade_Misi")
        End Sub
    End Class

    Public Class FormacaoAcademica_Misi
        Public Property Pk_FormacaoAcademicaMISI As Integer
        Public Property Designacao As String
        Public Class Columns
            Public Const Pk_FormacaoAcademicaMISI As String = "Pk_FormacaoAcademicaMISI"
        End Class
    End Class

    Public Class FormacaoAcademica_MisiCollection
        Inherits ColecaoMisi(Of FormacaoAcademica_Misi)
        Public Sub New()
            MyBase.New("FormacaoAcademica_Misi")
        End Sub
    End Class

    Public Class SituacaoEmprego_Misi
        Public Property Pk_SituacaoEmpregoMISI As Integer
        Public Property Designacao As String
        Public Class Columns
            Public Const Pk_SituacaoEmpregoMISI As String = "Pk_SituacaoEmpregoMISI"
        End Class
    End Class

    Public Class SituacaoEmprego_MisiCollection
        Inherits ColecaoMisi(Of SituacaoEmprego_Misi)
        Public Sub New()
            MyBase.New("SituacaoEmprego_Misi")
        End Sub
    End Class

    Public Class Parentesco_Misi
        Public Property Id As Integer
        Public Property Designacao As String
        Public Class Columns
            ''' <summary>
            ''' This table's key column is Id, not a Pk_ name like the others.
            ''' </summary>
            Public Const Id As String = "Id"
        End Class
    End Class

    Public Class Parentesco_MisiCollection
        Inherits ColecaoMisi(Of Parentesco_Misi)
        Public Sub New()
            MyBase.New("Parentesco_Misi")
        End Sub
    End Class

    Public Class NomeAnoEscolar
        Public Property Pk_NomeAnoEscolar As Integer
        Public Property Nome As String
        Public Class Columns
            ''' <summary>
            ''' Rows map to Nome rather than Designacao, so readers of this table use a different
            ''' field.
            ''' </summary>
            Public Const Pk_NomeAnoEscolar As String = "Pk_NomeAnoEscolar"
        End Class
    End Class

    Public Class NomeAnoEscolarCollection
        Inherits ColecaoMisi(Of NomeAnoEscolar)
        Public Sub New()
            ' As in the other collections, the class name doubles as the table name.
            MyBase.New("NomeAnoEscolar")
        End Sub
    End Class

End Namespace
