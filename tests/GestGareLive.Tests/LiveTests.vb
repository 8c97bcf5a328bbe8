''' <summary>The one-second pass (timerfast) from each source of live scores to risultatiriga.</summary>
Public Class LiveTests

    Private Shared Function Riga(progressivoiscr As Integer) As String
        Return Convert.ToString(Esegui("SELECT CONCAT(Piattelli, '|', TotaleBuoni, '|', TotalePiattelli) FROM risultatiriga WHERE ProgressivoIscr = " & progressivoiscr))
    End Function

    Private Shared Sub Passa(f As GestGare_Live.principale, finche As Func(Of Boolean))
        Attendi(20000, finche)
        f.timerfast.Enabled = False
        f.Dispose()
    End Sub

    ''' <summary>Headers and rows of today's squads, as the scoreboard pass leaves them, with no targets.</summary>
    Private Shared Sub Squadre()
        Esegui("DELETE FROM risultatitestata; DELETE FROM risultatiriga; " &
               "INSERT INTO risultatitestata (Anno, Gara, DataG, Giorno, Campo, Batteria, Serie, Progressivo) VALUES (YEAR(NOW()), 15, CURDATE(), '1', 1, 1, '1', 1), (YEAR(NOW()), 16, CURDATE(), '1', 2, 1, '1', 2); " &
               "INSERT INTO risultatiriga (Progressivo, ProgressivoIscr, Reiscrizione, Posizione, FlagStato) VALUES (1, 1, '0', 1, 1), (1, 2, '0', 2, 1), (2, 5, '0', 2, 1)")
    End Sub

    <Fact>
    Public Sub TabelloneElfipaAggiornaIPiattelliDeiCampiAbilitati()
        Prepara("F")
        Esegui("DELETE FROM risultatitestata; DELETE FROM risultatiriga")
        ' A squad on field 3, which ACQBOX disables, with targets in the file for it.
        Accesso("C:\GestGare\GestGare.mdb", "INSERT INTO BATTERIE (Anno, Gara, Giorno, Campo, Batteria, Squadra, Serie, Orario, flag_stato, Flag_Risultati, Flag_Nomi, Progressivo1, Reiscrizione1) VALUES (strftime('%Y','now'), 15, '1', 3, 1, 2, '1', '11.00', 1, 1, 1, 3, '0')")

        Passa(Avvia(), Function() Riga(1) = "1101111011               |8|10" AndAlso Riga(5).StartsWith("110 "))

        Assert.Equal("1101111011               |8|10", Riga(1))
        Assert.Equal("1111111111111111111111111|25|25", Riga(2))
        ' DT pairs A B C D A B A: first targets 1 1 0 0 1 1 1, second 1 0 1 0 1 0 1.
        Assert.Equal("110                      110                      |4|6", Riga(5))
        Assert.Equal("", Esegui("SELECT TRIM(Piattelli) FROM risultatiriga r JOIN risultatitestata t ON t.Progressivo = r.Progressivo WHERE t.Campo = 3"))
    End Sub

    <Fact>
    Public Sub SquadraFinitaNonSiSovrascriveDalTabellone()
        Prepara("F")
        Esegui("DELETE FROM risultatitestata; DELETE FROM risultatiriga")
        ' One shooter of the finished squad has no score.
        Accesso("C:\GestGare\GestGare.mdb", "UPDATE BATTERIE SET flag_stato = 2 WHERE Gara = 15; UPDATE RISULTATI SET Buoni1 = NULL WHERE Gara = 15 AND Progressivo = 3")

        Passa(Avvia(), Function() Riga(1) <> "" AndAlso Riga(5).StartsWith("110 "))

        ' The squad's own results stay, not the file's 1101111011.
        Assert.Equal("1111011111111101111111110|22|25", Riga(1))
        Assert.Equal(2L, Convert.ToInt64(Esegui("SELECT FlagStato FROM risultatiriga WHERE ProgressivoIscr = 1")))
    End Sub

    <Fact>
    Public Sub ElettronicoDaAccessoELeggeIlDatabaseC()
        Prepara("E", "0")
        Squadre()
        Accesso("C:\GestGare\EP0001C.mdb", "UPDATE RISULTATI SET Piattelli = '0110' WHERE Pettorale = 101")
        Dim testo = File.ReadAllText("C:\GestGare\SetUpGG.dat").Replace(vbCrLf & "0" & vbCrLf & "C:", vbCrLf & "1" & vbCrLf & "C:")
        File.WriteAllText("C:\GestGare\SetUpGG.dat", testo)

        Passa(Avvia(), Function() Riga(1).StartsWith("0110") AndAlso Riga(5).StartsWith("1101"))

        Assert.Equal("0110                     |2|4", Riga(1))
        Assert.Equal("0011                     |2|4", Riga(2))
        Assert.Equal("1101                                              |3|4", Riga(5))
    End Sub

    <Fact>
    Public Sub ServerCheRifiutaLaConnessioneNonFermaIlPassaggio()
        Prepara("E", "0")
        ' A licence whose database the server does not hold.
        File.WriteAllText("C:\GestGare\SetUpGG.dat", File.ReadAllText("C:\GestGare\SetUpGG.dat").Replace("GG01", "GG99"))
        Dim f = Avvia()
        Attendi(10000, Function() f.elaborazioni.Items.Cast(Of ListViewItem)().Any(Function(r) r.Text = "EP0001"))
        Attendi(1500)
        Dim attivo = f.timerfast.Enabled
        f.timerfast.Enabled = False
        f.Dispose()

        Assert.True(attivo)
    End Sub

    <Fact>
    Public Sub ElettronicoDaMySqlLocale()
        Prepara("E", "1")
        Squadre()
        ' Different targets in the Access files: the MySQL mode must not read them.
        Accesso("C:\GestGare\EP0001.mdb", "UPDATE RISULTATI SET Piattelli = '0000'")

        Passa(Avvia(), Function() Riga(1).StartsWith("111110111101") AndAlso Riga(5).StartsWith("1101"))

        Assert.Equal("111110111101             |10|12", Riga(1))
        Assert.Equal("1101                                              |3|4", Riga(5))
    End Sub
End Class
