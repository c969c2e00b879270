Namespace Global.InovarMais.Core.[Shared]

    ''' <summary>
    ''' The school's databases. Each one is reached through its own setting (see SQL).
    ''' </summary>
    Public Enum BdItem
        Inovar_Mais_Dev__Admin
        Inovar_Mais_Dev__Base
        Inovar_Mais_DEV
        Inovar_Mais_DevServer__Base_MEDIAS
        Caraterizacao
        Profissional
        BO2
        SIGE
        Inovar
        Alunos
        CORE
        DADOS
        INOVAR_GCE
        INOVAR_PROFISSIONAL
    End Enum

    ''' <summary>
    ''' The application a class belongs to.
    ''' </summary>
    Public Enum AppItem
        Regular
        Profissional
        BO2
        caracterizacao
        EB
        Inovar
    End Enum

End Namespace
