''' <summary>
''' Checks the weight on the novypoz page. Vaha starts a scale speaking CAS or Continous with a
''' given value, and Spust selects the matching protocol index. A zero weight, and a COM6 file
''' deleted with port index 5, must give error texts.
''' </summary>
Public Class ScaleTests
    Inherits SeFormularem

    <Fact>
    Sub CasWeightIsShownAndKept()
        Vaha("CAS", "12.5")
        Spust(1)
        Dim odpoved As String = Posli("action=novypoz")
        Assert.Contains("<h2>Váha: 12.5</h2>", odpoved)
        Assert.Contains("name='vaha' value='12.5'", odpoved)
    End Sub

    <Fact>
    Sub ContinousWeightIsShown()
        Vaha("Continous", "7.25")
        Spust(0)
        Assert.Contains("<h2>Váha: 7.25</h2>", Posli("action=novypoz"))
    End Sub

    <Fact>
    Sub ZeroWeightIsAnError()
        Vaha("CAS", "0")
        Spust(1)
        Assert.Contains("Chyba, váha je 0", Posli("action=novypoz"))
    End Sub

    <Fact>
    Sub NoScaleCannotBeRead()
        IO.File.Delete("COM6")
        Spust(1, 5)
        Assert.Contains("Chyba, nelze přečíst váhu", Ziskej("/?action=novypoz"))
    End Sub
End Class
