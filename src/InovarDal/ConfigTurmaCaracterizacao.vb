Namespace Global.InovarDal.DataStructRegular

    ''' <summary>
    ''' A class's characterisation setting: its questionnaire, or Nothing for the default one.
    ''' </summary>
    Public Class ConfigTurmaCaracterizacao
        Public Property Questionario As String
    End Class

End Namespace
