Imports GestGare_Live

''' <summary>The results pass (temporizzatore), the programme-and-entries pass (timerprogrammaiscrizioni,
''' Button3), the society register (Button4) and the update check (Button5).</summary>
Public Class PassaggiTests

    <Fact>
    Public Sub PassaggioRisultatiSerieLettereBarrageIssfStatoERecupero()
        Prepara("E", "0")
        ' Emptying both live tables first means every row checked below was written by this run's
        ' passes.
        Esegui("DELETE FROM risultatitestata; DELETE FROM risultatiriga")
        Accesso("C:\GestGare\GestGare.mdb", "UPDATE BATTERIE SET flag_stato = 2 WHERE Serie = 'I'")
        ' A squad of series S, with positions from PosizioneS, one shooter not scored yet; the barrage on
        ' the competition's second day, where the day's position and bib count.
        Accesso("C:\GestGare\GestGare.mdb", "INSERT INTO BATTERIE (Anno, Gara, Giorno, Campo, Batteria, Squadra, Serie, Orario, BatteriaInternet, MatPom, GruppoFinaleISSF, flag_stato, Flag_Risultati, Flag_Nomi, Progressivo1, Progressivo2, Reiscrizione1, Reiscrizione2, Serie1, Serie2) " &
                "VALUES (strftime('%Y','now'), 15, '1', 1, 5, 5, 'S', '13.00', '5', 'P', '', 1, 1, 1, 1, 2, '0', '0', 'S', 'S'); " &
                "UPDATE RISULTATI SET SerieS_1 = '11011', BuoniS = 4, ZeriS = 1, PosizioneS = 2 WHERE Gara = 15 AND Progressivo = 1; " &
                "UPDATE RISULTATI SET BuoniS = NULL, ZeriS = NULL, PosizioneS = 1 WHERE Gara = 15 AND Progressivo = 2; " &
                "UPDATE PROGRAMMA SET Data_Fine = date('now', '+1 day') WHERE Gara = 15; UPDATE BATTERIE SET Giorno = '2' WHERE Serie = 'A'; " &
                "UPDATE ISCRIZIONI SET N_Posizione2 = 4, Pettorale2 = 111 WHERE Gara = 15 AND Progressivo = 1")
        Dim f = Avvia()
        ' With timerfast stopped, temporizzatore is the only pass writing results, so the rows
        ' checked come from it alone.
        f.timerfast.Enabled = False
        ' A 300 ms interval lets many results passes run inside the 20-second wait.
        f.temporizzatore.Interval = 300
        ' serie joins the trimmed targets, good total and FlagStato of one entry in one series
        ' with '|'; a row not written yet reads as an empty string, which the wait below treats as
        ' not done.
        Dim serie = Function(s As String, p As Integer) Convert.ToString(Esegui("SELECT CONCAT(TRIM(r.Piattelli), '|', r.TotaleBuoni, '|', r.FlagStato) FROM risultatiriga r JOIN risultatitestata t ON t.Progressivo = r.Progressivo WHERE t.Serie = '" & s & "' AND r.ProgressivoIscr = " & p))
        ' posto gives the position and bib stored on the row, so the checks can tell day-2 values
        ' from the entry's usual ones.
        Dim posto = Function(s As String, p As Integer) Convert.ToString(Esegui("SELECT CONCAT(r.Posizione, '|', r.Pettorale) FROM risultatiriga r JOIN risultatitestata t ON t.Progressivo = r.Progressivo WHERE t.Serie = '" & s & "' AND r.ProgressivoIscr = " & p))
        Attendi(20000, Function() serie("I", 2) = "1010|2|2" AndAlso serie("W", 1) <> "" AndAlso serie("S", 2) <> "")

        Assert.Equal("1111111111|10|2", serie("I", 1))
        Assert.Equal("1010|2|2", serie("I", 2))
        Assert.Equal("11011|4|1", serie("S", 1))
        ' Position 2 comes from PosizioneS set above, although entry 1 is listed first in the
        ' squad.
        Assert.Equal("2|101", posto("S", 1))
        ' An entry not scored yet still gets a row: empty targets, total 0, state 1.
        Assert.Equal("|0|1", serie("S", 2))
        Assert.Equal("1|102", posto("S", 2))
        Assert.Equal("111|3|1", serie("A", 1))
        ' On the competition's second day N_Posizione2 and Pettorale2 apply, giving 4 and 111.
        Assert.Equal("4|111", posto("A", 1))
        Assert.Equal("1111011111|9|1", serie("W", 1))
        ' A finished squad's row that lost its targets gets them back from the Access results (the competition's
        ' online programme, which the programme pass uploads, says it is today's).
        Clicca(f, "Button3")
        ' Empty targets with FlagStato 2 on entry 4 of competition 16 stand for a finished row
        ' that lost its data; Access is marked finished too so the pass treats the squad as done.
        Esegui("UPDATE risultatiriga r JOIN risultatitestata t ON t.Progressivo = r.Progressivo SET r.Piattelli = '', r.FlagStato = 2 WHERE t.Gara = 16 AND r.ProgressivoIscr = 4")
        Accesso("C:\GestGare\GestGare.mdb", "UPDATE BATTERIE SET flag_stato = 2 WHERE Gara = 16")
        ' "|0|2" is exactly the blanked state, so any other value means the pass rewrote the row.
        Attendi(20000, Function() serie("1", 4) <> "|0|2")
        f.Dispose()
        ' The fourteen targets restored from Access hold three zeros, hence 11 good.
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
        ' An extra second lets further passes run, so an error on the ISSF series would reach the
        ' log.
        Attendi(1000)
        f.Dispose()

        Assert.Equal(0L, Convert.ToInt64(Esegui("SELECT COUNT(*) FROM risultatiriga r JOIN risultatitestata t ON t.Progressivo = r.Progressivo WHERE t.Serie = 'W' AND TRIM(r.Piattelli) <> ''")))
        ' elaborazioni is the form's log; its fourth column holds the outcome text of each step.
        Assert.Empty(f.elaborazioni.Items.Cast(Of ListViewItem)().Where(Function(r) r.SubItems(3).Text.StartsWith("ERROR")))
    End Sub

    <Fact>
    Public Sub ProgrammaEIscrizioniConButton3()
        Prepara("E", "0")
        ' Clearing the target tables makes every assertion show only what Button3 wrote.
        Esegui("DELETE FROM programma; DELETE FROM righecampo; DELETE FROM gruppiclassifiche; DELETE FROM iscrizioni; " &
               "DELETE FROM impostazioni.programmaglobale; DELETE FROM impostazioni.visualizzaorari")
        ' Competition 16 starts tomorrow: in the window of the programme, not among today's events.
        Accesso("C:\GestGare\GestGare.mdb", "UPDATE PROGRAMMA SET Data_Inizio = date('now', '+1 day'), Data_Fine = date('now', '+1 day') WHERE Gara = 16")
        Dim f = Avvia()
        f.timerfast.Enabled = False

        ' The tables are read right after the click, with no wait.
        Clicca(f, "Button3")
        f.Dispose()

        Assert.Equal("Gran Premio Live|FOSSA OLIMPICA|09.00|5", Esegui("SELECT CONCAT(Denominazione1, '|', DescrizioneSpecialita, '|', Orario1, '|', SerieMax) FROM programma WHERE Gara = 15"))
        ' Competition 16, starting tomorrow, still gets its field rows but, as the count below
        ' shows, no ranking groups.
        Assert.Equal("1", Esegui("SELECT ValoreCampo FROM righecampo WHERE Gara = 16 AND Campo = 2"))
        Assert.Equal("EV15", Esegui("SELECT EventCode FROM impostazioni.programmaglobale WHERE CodiceSocieta = 'GG01' AND Gara = 15"))
        Assert.Equal("GENERALE INDIVIDUALE", Esegui("SELECT Descrizione FROM gruppiclassifiche WHERE Gara = 15 AND Gruppo = 0"))
        Assert.Equal(0L, Convert.ToInt64(Esegui("SELECT COUNT(*) FROM gruppiclassifiche WHERE Gara = 16")))
        ' Ordered by gara, the first flag belongs to competition 15 and the second to 16.
        Assert.Equal("S|N", Esegui("SELECT GROUP_CONCAT(Visualizza ORDER BY gara SEPARATOR '|') FROM impostazioni.visualizzaorari WHERE codice = 'GG01'"))
        Assert.Equal("VERDI ANNA|1900-01-01", Esegui("SELECT CONCAT(CognomeNome, '|', DataNascita) FROM iscrizioni WHERE Gara = 15 AND ProgressivoIscr = 3"))
        ' Five entries in all, over both competitions.
        Assert.Equal(5L, Convert.ToInt64(Esegui("SELECT COUNT(*) FROM iscrizioni")))
    End Sub

    <Fact>
    Public Sub AnagraficaSocietaConButton4EDoppioneSegnalato()
        Prepara("E", "0")
        Esegui("DELETE FROM impostazioni.societa")
        Dim f = Avvia()
        f.timerfast.Enabled = False
        ' The button is enabled here so that Clicca can press it.
        f.Button4.Enabled = True

        ' Clicca returns the messages the click raised; the first import into the empty register
        ' raises none.
        Assert.Empty(Clicca(f, "Button4"))
        Assert.Equal("TAV Lago|Desenzano", Esegui("SELECT CONCAT(Denominazione, '|', Localita) FROM impostazioni.societa WHERE Codice = 'GG02'"))
        ' Importing again hits the existing key GG01 and yields a single duplicate-entry message,
        ' while the count below stays at three.
        Assert.Contains("Duplicate entry 'GG01'", Clicca(f, "Button4").Single())
        f.Dispose()
        Assert.Equal(3L, Convert.ToInt64(Esegui("SELECT COUNT(*) FROM impostazioni.societa")))
    End Sub

    <Fact>
    Public Sub ControlloAggiornamentiConButton5ChiedeSoloSeCeUnaVersioneNuova()
        Prepara("E", "0")
        ' The settings file holds two encrypted lines, version 5 and its date, which end up in the
        ' versione label.
        File.WriteAllLines("C:\gestgare\gglive_impostazioni.dat", {generale.AES_Encrypt("5", "<AES_KEY>"), generale.AES_Encrypt("1° dicembre 2026", "<AES_KEY>")})
        ' The server's highest update, 4, is older than the local 5, so the first click must not
        ' offer anything.
        Esegui("DELETE FROM impostazioni.aggiornamentitestata; INSERT INTO impostazioni.aggiornamentitestata VALUES (4, 'precedente')")
        Dim f = Avvia()
        f.timerfast.Enabled = False
        f.Button5.Enabled = True

        Assert.Empty(Clicca(f, "Button5"))
        Assert.Equal("GestGare Live Update Results - Versione 5 del 1° dicembre 2026", f.versione.Text)
        ' Adding update 6 makes the server newer, so the second click returns exactly one message
        ' offering it.
        Esegui("INSERT INTO impostazioni.aggiornamentitestata VALUES (6, 'nuova')")
        Assert.StartsWith("E' disponibile una nuova versione", Clicca(f, "Button5").Single())
        f.Dispose()
    End Sub
End Class
