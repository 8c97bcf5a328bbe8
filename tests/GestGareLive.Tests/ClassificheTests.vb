''' <summary>The rankings pass (timerclassifiche, Button6), directly or through the competition lock.</summary>
Public Class ClassificheTests

    ''' <summary>
    ''' Counts only the rows of competition 15 that the tests check; the table name is pasted into
    ''' the SQL, so only the fixed names used here may be passed.
    ''' </summary>
    Private Shared Function Righe(tabella As String) As Long
        Return Convert.ToInt64(Esegui("SELECT COUNT(*) FROM " & tabella & " WHERE Gara = 15"))
    End Function

    Private Shared Sub Svuota()
        ' Empties every individual and team ranking table and the lock table in the impostazioni
        ' schema, so rows left by an earlier test cannot satisfy the counts; all the statements go
        ' through one Esegui call.
        Esegui("DELETE FROM classifichetestata; DELETE FROM classificheriga; DELETE FROM gruppiclassifiche; DELETE FROM gruppiclassificheriga; " &
               "DELETE FROM classifichetestatasquadra; DELETE FROM classificherigasquadra; DELETE FROM classificasquadraserie; DELETE FROM gruppiclassifichesquadra; " &
               "DELETE FROM impostazioni.lucchetti")
    End Sub

    ''' <summary>
    ''' After Avvia, only timerclassifiche, timerisrizioni and wd keep running, so the waits below
    ''' exercise the rankings pass without the other periodic jobs.
    ''' </summary>
    Private Shared Function Avvio() As GestGare_Live.principale
        Dim f = Avvia()
        f.timerfast.Enabled = False
        f.temporizzatore.Enabled = False
        f.timerprogrammaiscrizioni.Enabled = False
        Return f
    End Function

    <Fact>
    Public Sub ClassificheIndividualiESquadreSostituiteAdOgniPassaggioEIscrizioniMancantiCaricate()
        Prepara("E", "0")
        Svuota()
        Esegui("DELETE FROM iscrizioni")
        Dim f = Avvio()
        ' A 300 ms interval lets the pass run many times within the 20 s wait.
        f.timerclassifiche.Interval = 300
        ' Waits for both results: 3 team-series rows and the 5 registrations loaded again after
        ' iscrizioni was emptied.
        Attendi(20000, Function() Righe("classificasquadraserie") = 3 AndAlso Convert.ToInt64(Esegui("SELECT COUNT(*) FROM iscrizioni")) = 5)
        f.timerclassifiche.Enabled = False

        ' The header packs position, name, total, qualification total, Progressivo and
        ' Reiscrizione; ROSSI MARIO, in second place, totals 22.
        Assert.Equal("2|ROSSI MARIO|22|0|1|0", Esegui("SELECT CONCAT(Posizione, '|', Nome, '|', Totale, '|', Tot_Qualifica, '|', Progressivo, '|', Reiscrizione) FROM classifichetestata WHERE Gara = 15 AND Gruppo = 0 AND Posizione = 2"))
        ' His detail rows by Tipo: 1 holds the total 22, while 2 and 3 hold 3 and 5.
        Assert.Equal("1:1:22|2:1:3|3:1:5", Esegui("SELECT GROUP_CONCAT(CONCAT(Tipo, ':', Numero, ':', Valore) ORDER BY Tipo SEPARATOR '|') FROM classificheriga WHERE Gara = 15 AND Gruppo = 0 AND Posizione = 2"))
        Assert.Equal("CATEGORIA ECCELLENZA", Esegui("SELECT Descrizione FROM gruppiclassifiche WHERE Gara = 15 AND Gruppo = 1"))
        Assert.Equal("EC|SEN", Esegui("SELECT CONCAT(Categoria, '|', Qualifica) FROM gruppiclassificheriga WHERE Gara = 15 AND Gruppo = 1 AND Valore = 1"))
        Assert.Equal("TAV ESEMPIO|47", Esegui("SELECT CONCAT(Nome, '|', Totale) FROM classifichetestatasquadra WHERE Gara = 15 AND Gruppo = 300"))
        Assert.Equal(3L, Righe("classificherigasquadra"))
        Assert.Equal("1:1:47|2:1:5|3:1:7", Esegui("SELECT GROUP_CONCAT(CONCAT(Tipo, ':', Numero, ':', Valore) ORDER BY Tipo SEPARATOR '|') FROM classificasquadraserie WHERE Gara = 15"))
        Assert.Equal(5L, Convert.ToInt64(Esegui("SELECT COUNT(*) FROM iscrizioni")))
        ' The passes must leave no file in the csv folder under the startup path.
        Assert.Empty(Directory.GetFiles(Path.Combine(Application.StartupPath, "csv")))

        ' A manual pass through Button6 after many timer passes still gives 4, 1 and 3 rows, so
        ' every pass replaces the rows instead of adding to them.
        Clicca(f, "Button6")
        f.Dispose()

        Assert.Equal(4L, Righe("classifichetestata"))
        Assert.Equal(1L, Righe("classifichetestatasquadra"))
        Assert.Equal(3L, Righe("classificasquadraserie"))
    End Sub

    <Fact>
    Public Sub GaraChiusaSiCaricaUnaVoltaERiapertaAdOgniPassaggio()
        Prepara("E", "0")
        ' finegara.sql marks competition 15 as finished in the Access file.
        Accesso("C:\GestGare\GestGare.mdb", File.ReadAllText(Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/access/finegara.sql"))))
        Svuota()
        Dim f = Avvio()
        Assert.True(f.timerclassifiche.Enabled)

        Clicca(f, "Button6")
        Assert.Equal(4L, Righe("classifichetestata"))
        ' A finished competition is loaded once and then locked with Tipo 1 and the text "Gara
        ' terminata".
        Assert.Equal("1|Gara terminata", Esegui("SELECT CONCAT(Tipo, '|', Descrizione) FROM impostazioni.lucchetti WHERE CodiceSocieta = 'GG01' AND Gara = 15"))

        Esegui("DELETE FROM classifichetestata")
        Clicca(f, "Button6")
        ' With the lock in place, a further pass does not reload the deleted rows.
        Assert.Equal(0L, Righe("classifichetestata"))
        Assert.Equal(2L, Convert.ToInt64(Esegui("SELECT COUNT(*) FROM impostazioni.lucchetti")))

        ' A later row with Tipo '0' at 19:00 today marks the competition as reopened.
        Accesso("C:\GestGare\GestGare.mdb", "INSERT INTO PROGRAMMA_FINEGARA VALUES (strftime('%Y','now'), 15, '0', date('now') || ' 19:00:00', 'Gara riaperta')")
        Clicca(f, "Button6")
        Assert.Equal(4L, Righe("classifichetestata"))
        Esegui("DELETE FROM classifichetestata")
        Clicca(f, "Button6")
        f.Dispose()
        ' Once the competition is reopened, every pass reloads it, and the locks, sorted by
        ' DataOra, read 1 then 0.
        Assert.Equal(4L, Righe("classifichetestata"))
        Assert.Equal("1|0", Esegui("SELECT GROUP_CONCAT(Tipo ORDER BY DataOra SEPARATOR '|') FROM impostazioni.lucchetti WHERE Gara = 15"))
    End Sub

    <Fact>
    Public Sub NessunaGaraOggiNonToccaNullaENonLasciaFile()
        Prepara("E", "0")
        ' With the competition 9 to 10 days in the past, no competition falls on today.
        Accesso("C:\GestGare\GestGare.mdb", "UPDATE PROGRAMMA SET Data_Inizio = date('now', '-10 days'), Data_Fine = date('now', '-9 days')")
        Svuota()
        ' This marker row at position 9 must still be there after the pass, showing that nothing
        ' was deleted.
        Esegui("INSERT INTO classifichetestata (Anno, Gara, Gruppo, Posizione) VALUES (YEAR(NOW()), 15, 0, 9)")
        Dim f = Avvio()

        Clicca(f, "Button6")
        f.Dispose()

        Assert.Equal(1L, Righe("classifichetestata"))
        Assert.Equal(0L, Righe("classifichetestatasquadra"))
        Assert.Empty(Directory.GetFiles(Path.Combine(Application.StartupPath, "csv")))
    End Sub
End Class
