''' <summary>
''' Inclusive range checks: each overload returns True when the value is at least min and at most
''' max, so IsBetween(5, 5, 10) is True.
''' </summary>
Public Module Extensions
    Public Function IsBetween(doubleVal As Double, min As Double, max As Double) As Boolean
        If doubleVal >= min AndAlso doubleVal <= max Then : Return True : Else : Return False : End If
    End Function
    Public Function IsBetween(int As Integer, min As Double, max As Double) As Boolean
        If int >= min AndAlso int <= max Then : Return True : Else : Return False : End If
    End Function
End Module
