Imports System.Text

Public Class AvvioTests

    <Fact>
    Public Sub AvvioPreparaIlServerEAvviaITimerStopEWatchdog()
        Prepara()
        ' Removing the two columns and the seed rows first means the asserts below pass only if
        ' the form's Load adds the columns back to programma and iscrizioni and refills cartucce,
        ' fucili and tiposerie.
        Esegui("ALTER TABLE programma DROP COLUMN IF EXISTS DoppiettoPC; ALTER TABLE iscrizioni DROP COLUMN IF EXISTS IDShootingData; " &
               "DELETE FROM cartucce; DELETE FROM fucili; DELETE FROM tiposerie")

        Dim f = Avvia()

        Assert.Equal("DoppiettoPC", Esegui("SELECT COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = 'gg01' AND TABLE_NAME = 'programma' AND COLUMN_NAME = 'DoppiettoPC'"))
        Assert.Equal("IDShootingData", Esegui("SELECT COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = 'gg01' AND TABLE_NAME = 'iscrizioni' AND COLUMN_NAME = 'IDShootingData'"))
        Assert.Equal("Cartuccia 28 g", Esegui("SELECT Descrizione FROM cartucce WHERE Codice = 'C2'"))
        Assert.Equal(2L, Convert.ToInt64(Esegui("SELECT COUNT(*) FROM fucili")))
        Assert.Equal(3L, Convert.ToInt64(Esegui("SELECT COUNT(*) FROM tiposerie")))
        Assert.EndsWith("DataBase: C:\GestGare\GestGare.mdb", f.versione.Text)
        Assert.False(f.ShowInTaskbar)
        ' Right after Load, the second byte of the watchdog file must already hold the character
        ' '1'.
        Assert.Equal(Asc("1"), CInt(File.ReadAllBytes("C:\GestGare\watchdog.txt")(1)))
        Assert.True(f.timerfast.Enabled And f.temporizzatore.Enabled And f.timerclassifiche.Enabled And f.timerprogrammaiscrizioni.Enabled And f.timerisrizioni.Enabled And f.wd.Enabled)

        ' The heartbeat sets the second byte of the file it reads again every 2.5 s.
        File.WriteAllText("C:\GestGare\watchdog.txt", "00")
        Attendi(10000, Function() File.ReadAllText("C:\GestGare\watchdog.txt") = "01")
        Assert.Equal("01", File.ReadAllText("C:\GestGare\watchdog.txt"))

        ' Button2 must stop the five working timers; the watchdog timer wd is left out of this
        ' check.
        Clicca(f, "Button2")
        Assert.False(f.timerfast.Enabled Or f.temporizzatore.Enabled Or f.timerclassifiche.Enabled Or f.timerprogrammaiscrizioni.Enabled Or f.timerisrizioni.Enabled)

        ' Button1 closes the application: the tray icon is hidden and the form is gone from
        ' Application.OpenForms.
        Clicca(f, "Button1")
        Assert.False(f.NotifyIcon1.Visible)
        Assert.Empty(Application.OpenForms.Cast(Of Form)().Where(Function(x) x Is f))
    End Sub

    <Fact>
    Public Sub SetUpIncompletoSiSegnalaNelLogELAvvioProsegue()
        Prepara()
        ' The file has only a flag and a path, so reading it gives the "incomplete" error, but
        ' startup still goes on.
        File.WriteAllText("C:\GestGare\SetUpGG.dat", "S C:\GestGare\GestGare.mdb")
        Dim log As String = Path.Combine(Application.StartupPath, "LogErrori.txt")
        File.Delete(log)
        Dim f = Avvia()

        Dim riga = f.elaborazioni.Items.Cast(Of ListViewItem)().First(Function(r) r.Text = "SetUp")
        Assert.Equal("ERROR - SetUpGG.dat incompleto", riga.SubItems(3).Text)
        ' The log line repeats the list row: the step name, the time shown in SubItems(1), the
        ' operation and the same error text, joined by semicolons.
        Assert.Contains("SetUp;" & riga.SubItems(1).Text & ";Lettura SetUpGG.dat;ERROR - SetUpGG.dat incompleto", File.ReadAllText(log))
        Assert.StartsWith("Versione: ", f.versione.Text)
        Assert.True(f.timerfast.Enabled)
        ' timerfast is stopped before Dispose so it gets no more ticks once the form is gone.
        f.timerfast.Enabled = False
        f.Dispose()
    End Sub
End Class
