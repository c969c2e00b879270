Imports InovarMais.Core
Imports InovarMais.Core.Extensions.Data

Namespace Global.InovarDal.DALENSINOBASICO

    ''' <summary>
    ''' A class of the regular school, loaded from M_Turma by its id.
    ''' </summary>
    Public Class Turma
        Public Property AnoLectivo As Integer
        Public Property Fk_Ano As Integer

        Public Sub New(id As Integer)
            Me.New(id, BdItem.Inovar)
        End Sub

        Protected Sub New(id As Integer, bd As BdItem)
            Dim linha = SQL.Q(bd, "select AnoLectivo, Fk_Ano from M_Turma where PK_Turma = $1", id).Rows(0)
            AnoLectivo = linha.Try("AnoLectivo", 0)
            Fk_Ano = linha.Try("Fk_Ano", 0)
        End Sub
    End Class

End Namespace

Namespace Global.InovarProfissionalDAL.DAL

    ''' <summary>
    ''' A class of the vocational school, loaded from M_Turma by its id.
    ''' </summary>
    Public Class Turma
        Inherits InovarDal.DALENSINOBASICO.Turma

        Public Sub New(id As Integer)
            MyBase.New(id, BdItem.BO2)
        End Sub
    End Class

End Namespace
