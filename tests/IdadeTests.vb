''' <summary>
''' Checks that IsBetween accepts both bounds and rejects values past them and NaN, and that
''' CalculaIdade takes a year off until the birthday arrives; someone born on 29 February reaches
''' the new age on 1 March in a non-leap year, not on 28 February.
''' </summary>
Public Class IdadeTests

    <Fact>
    Public Sub IsBetween_IncludesBothBoundsAndRejectsNaN()
        Assert.True(IsBetween(5.0, 5, 10))
        Assert.True(IsBetween(10, 5, 10))
        Assert.False(IsBetween(10.5, 5, 10))
        Assert.False(IsBetween(Double.NaN, 5, 10))
    End Sub

    <Fact>
    Public Sub CalculaIdade_TakesAYearOffWhileTheBirthdayIsAhead()
        Assert.Equal(13, GraficosCaracterizacaoXService.CalculaIdade(#9/15/2010#, #9/14/2024#))
        Assert.Equal(14, GraficosCaracterizacaoXService.CalculaIdade(#9/15/2010#, #9/15/2024#))
        Assert.Equal(14, GraficosCaracterizacaoXService.CalculaIdade(#2/29/2008#, #2/28/2023#))
        Assert.Equal(15, GraficosCaracterizacaoXService.CalculaIdade(#2/29/2008#, #3/1/2023#))
    End Sub

End Class
