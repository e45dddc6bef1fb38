''' <summary>
''' Die Hilfsfunktionen von modDatabase, die das Programm selbst nicht aufruft.
''' </summary>
Public Class modDatabaseTests
    <Fact>
    Sub GetOption_ohne_Eintrag_gibt_Leertext()
        Using f = Starten(AccessKonfig(AccessOrdner()))
            Assert.Equal("", GetOption("sysGibtEsNicht"))
        End Using
    End Sub

    <Fact>
    Sub URLDecode_endet_bei_Prozentzeichen_am_Ende()
        Dim t = Threading.Tasks.Task.Run(Function() URLDecode("a%41%"))
        Assert.True(t.Wait(5000))
        Assert.StartsWith("aA", t.Result)
    End Sub
End Class
