Imports System.Diagnostics

''' <summary>The shooting-order PDF that the scoreboard pass makes, uploads over FTP and records.</summary>
Public Class OrdineTiroTests

    <Fact>
    Public Sub PdfDellOrdineDiTiroCaricatoERegistrato()
        Prepara("F")
        Esegui("DELETE FROM impostazioni.storicopdfodt")
        Dim nome As String = "GG01-" & Now.Year & "-15-1.pdf"
        Dim caricato As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../.run/ftp/liveresults/odt", nome))
        File.Delete(caricato)
        ' Six fields on day 1: the sixth, on the second block of the page, has its own series.
        Accesso("C:\GestGare\GestGare.mdb", "INSERT INTO BATTERIE (Anno, Gara, Giorno, Campo, Batteria, Squadra, Serie, Orario) SELECT strftime('%Y','now'), 15, '1', c, 1, c, '1', '09.00' FROM (SELECT 2 AS c UNION SELECT 3 UNION SELECT 4 UNION SELECT 5 UNION SELECT 6); " &
                "UPDATE BATTERIE SET Progressivo1 = 3, Reiscrizione1 = '0', Serie1 = '2' WHERE Gara = 15 AND Campo = 6")
        Dim f = Avvia()
        Attendi(20000, Function() Esegui("SELECT Pdf FROM impostazioni.storicopdfodt WHERE CodiceSocieta = 'GG01' AND Gara = 15 AND Giorno = 1") IsNot Nothing)
        f.timerfast.Enabled = False
        f.Dispose()

        Assert.Equal(nome, Esegui("SELECT Pdf FROM impostazioni.storicopdfodt WHERE CodiceSocieta = 'GG01' AND Gara = 15 AND Giorno = 1"))
        Dim p = Process.Start(New ProcessStartInfo("pdftotext", """" & caricato & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim testo As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Assert.Contains("Tiro a Volo Esempio - Gran Premio Live", testo)
        Assert.Contains("Orario: 09.00, Serie: 1", testo)
        Assert.Contains("Orario: 09.00, Serie: 2", testo)
        ' Five fields to a block: the names of the first block wrap, the sixth field's has the block's width.
        Assert.Contains("BIANCHI", testo)
        Assert.Contains("VERDI ANNA", testo)
        Assert.Contains("1-SEN", testo)
    End Sub
End Class
