Namespace Global.Sifc

    ''' <summary>
    ''' The teaching type of a student.
    ''' </summary>
    Public Enum EnsinosBasicos
        REGULAR
        PROFISSIONAL
    End Enum

End Namespace
