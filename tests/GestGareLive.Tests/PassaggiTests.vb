Imports GestGare_Live

''' <summary>The results pass (temporizzatore), the programme-and-entries pass (timerprogrammaiscrizioni,
''' Button3), the society register (Button4) and the update check (Button5).</summary>
Public Class PassaggiTests

    <Fact>
    Public Sub PassaggioRisultatiSerieLettereBarrageIssfStatoERecupero()
        Prepara("E", "0")
        Esegui("DELETE FROM risultatitestata; DELETE FROM risultatiriga")
        Accesso("C:\GestGare\GestGare.mdb", "UPDATE BATTERIE SET flag_stato = 2 WHERE Serie = 'I'")
        Dim f = Avvia()
        f.timerfast.Enabled = False
        f.temporizzatore.Interval = 300
        Dim serie = Function(s As String, p As Integer) Convert.ToString(Esegui("SELECT CONCAT(TRIM(r.Piattelli), '|', r.TotaleBuoni, '|', r.FlagStato) FROM risultatiriga r JOIN risultatitestata t ON t.Progressivo = r.Progressivo WHERE t.Serie = '" & s & "' AND r.ProgressivoIscr = " & p))
        Attendi(20000, Function() serie("I", 2) = "1010|2|2" AndAlso serie("W", 1) <> "")

        Assert.Equal("1111111111|10|2", serie("I", 1))
        Assert.Equal("1010|2|2", serie("I", 2))
        Assert.Equal("111|3|1", serie("A", 1))
        Assert.Equal("1111011111|9|1", serie("W", 1))
        ' A finished squad's row that lost its targets gets them back from the Access results (the competition's
        ' online programme, which the programme pass uploads, says it is today's).
        Clicca(f, "Button3")
        Esegui("UPDATE risultatiriga r JOIN risultatitestata t ON t.Progressivo = r.Progressivo SET r.Piattelli = '', r.FlagStato = 2 WHERE t.Gara = 16 AND r.ProgressivoIscr = 4")
        Accesso("C:\GestGare\GestGare.mdb", "UPDATE BATTERIE SET flag_stato = 2 WHERE Gara = 16")
        Attendi(20000, Function() serie("1", 4) <> "|0|2")
        f.Dispose()
        Assert.Equal("11101010111111|11|2", serie("1", 4))
    End Sub

    <Fact>
    Public Sub SenzaRisultati2IlPassaggioSaltaLeSerieIssfSenzaErrori()
        Prepara("E", "0")
        Esegui("DELETE FROM risultatitestata; DELETE FROM risultatiriga")
        Accesso("C:\GestGare\GestGare.mdb", "DROP TABLE RISULTATI2")
        Dim f = Avvia()
        f.timerfast.Enabled = False
        f.temporizzatore.Interval = 300
        Attendi(20000, Function() Convert.ToInt64(Esegui("SELECT COUNT(*) FROM risultatiriga r JOIN risultatitestata t ON t.Progressivo = r.Progressivo WHERE t.Serie = 'I' AND r.FlagStato = 1")) = 2)
        Attendi(1000)
        f.Dispose()

        Assert.Equal(0L, Convert.ToInt64(Esegui("SELECT COUNT(*) FROM risultatiriga r JOIN risultatitestata t ON t.Progressivo = r.Progressivo WHERE t.Serie = 'W' AND TRIM(r.Piattelli) <> ''")))
        Assert.Empty(f.elaborazioni.Items.Cast(Of ListViewItem)().Where(Function(r) r.SubItems(3).Text.StartsWith("ERROR")))
    End Sub

    <Fact>
    Public Sub ProgrammaEIscrizioniConButton3()
        Prepara("E", "0")
        Esegui("DELETE FROM programma; DELETE FROM righecampo; DELETE FROM gruppiclassifiche; DELETE FROM iscrizioni; " &
               "DELETE FROM impostazioni.programmaglobale; DELETE FROM impostazioni.visualizzaorari")
        Dim f = Avvia()
        f.timerfast.Enabled = False

        Clicca(f, "Button3")
        f.Dispose()

        Assert.Equal("Gran Premio Live|FOSSA OLIMPICA|09.00|5", Esegui("SELECT CONCAT(Denominazione1, '|', DescrizioneSpecialita, '|', Orario1, '|', SerieMax) FROM programma WHERE Gara = 15"))
        Assert.Equal("1", Esegui("SELECT ValoreCampo FROM righecampo WHERE Gara = 16 AND Campo = 2"))
        Assert.Equal("EV15", Esegui("SELECT EventCode FROM impostazioni.programmaglobale WHERE CodiceSocieta = 'GG01' AND Gara = 15"))
        Assert.Equal("GENERALE INDIVIDUALE", Esegui("SELECT Descrizione FROM gruppiclassifiche WHERE Gara = 15 AND Gruppo = 0"))
        Assert.Equal("S|N", Esegui("SELECT GROUP_CONCAT(Visualizza ORDER BY gara SEPARATOR '|') FROM impostazioni.visualizzaorari WHERE codice = 'GG01'"))
        Assert.Equal("VERDI ANNA|1900-01-01", Esegui("SELECT CONCAT(CognomeNome, '|', DataNascita) FROM iscrizioni WHERE Gara = 15 AND ProgressivoIscr = 3"))
        Assert.Equal(5L, Convert.ToInt64(Esegui("SELECT COUNT(*) FROM iscrizioni")))
    End Sub

    <Fact>
    Public Sub AnagraficaSocietaConButton4EDoppioneSegnalato()
        Prepara("E", "0")
        Esegui("DELETE FROM impostazioni.societa")
        Dim f = Avvia()
        f.timerfast.Enabled = False
        f.Button4.Enabled = True

        Assert.Empty(Clicca(f, "Button4"))
        Assert.Equal("TAV Lago|Desenzano", Esegui("SELECT CONCAT(Denominazione, '|', Localita) FROM impostazioni.societa WHERE Codice = 'GG02'"))
        Assert.Contains("Duplicate entry 'GG01'", Clicca(f, "Button4").Single())
        f.Dispose()
        Assert.Equal(3L, Convert.ToInt64(Esegui("SELECT COUNT(*) FROM impostazioni.societa")))
    End Sub

    <Fact>
    Public Sub ControlloAggiornamentiConButton5ChiedeSoloSeCeUnaVersioneNuova()
        Prepara("E", "0")
        File.WriteAllLines("C:\gestgare\gglive_impostazioni.dat", {generale.AES_Encrypt("5", "<AES_KEY>"), generale.AES_Encrypt("01/12/2026", "<AES_KEY>")})
        Esegui("DELETE FROM impostazioni.aggiornamentitestata; INSERT INTO impostazioni.aggiornamentitestata VALUES (4, 'precedente')")
        Dim f = Avvia()
        f.timerfast.Enabled = False
        f.Button5.Enabled = True

        Assert.Empty(Clicca(f, "Button5"))
        Assert.Equal("GestGare Live Update Results - Versione 5 del 01/12/2026", f.versione.Text)
        Esegui("INSERT INTO impostazioni.aggiornamentitestata VALUES (6, 'nuova')")
        Assert.StartsWith("E' disponibile una nuova versione", Clicca(f, "Button5").Single())
        f.Dispose()
    End Sub
End Class
