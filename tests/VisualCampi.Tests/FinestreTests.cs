/*
 * Each test starts from a new temporary folder made current, with SetupVC.ini pointing the data
 * path at its dati subfolder and the static Global path and language set to match. The dialogs are
 * filled through their named controls and saved with a button click through Finestre.Clicca. The
 * results are then checked in the INI files and in the static monitor.campi array. The board is
 * checked by drawing it into a bitmap and counting coloured pixels.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using VisualCampi;
using Xunit;

/// <summary>003's Windows Forms dialogs and board under Mono; the WPF main window does not run here.</summary>
public class FinestreTests
{
    static string Cartella()
    {
        string dir = Path.Combine(Path.GetTempPath(), "visualcampi-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        Environment.CurrentDirectory = dir;
        new IniFile("SetupVC.ini").Write("Path", "dati", "Generale");
        Global.path = "dati";
        Global.lingua = "ITALIANO";
        return dir;
    }

    [Fact]
    public void ImpostaCampiSalvaICampiELaTestataDelMonitorOCancellaLaSezione()
    {
        Cartella();
        var elvanix = new IniFile("dati\\SetUpVisuaElvanix.ini");
        elvanix.Write("CampiAbilitati", "2,3", "0");
        elvanix.Write("Monitor0", "Tribuna");
        // Section 1 is set only to show that saving monitor 0 leaves it unchanged.
        elvanix.Write("CampiAbilitati", "5", "1");

        var dialogo = new ImpostaCampi("0");
        dialogo.Show();
        Assert.True(Finestre.Controllo<CheckBox>(dialogo, "campo2").Checked && Finestre.Controllo<CheckBox>(dialogo, "campo3").Checked);
        Assert.False(Finestre.Controllo<CheckBox>(dialogo, "campo1").Checked);
        Assert.Equal("Tribuna", Finestre.Controllo<TextBox>(dialogo, "testatamonitor").Text);
        Assert.Equal("Impostazioni MONITOR PRINCIPALE", Finestre.Controllo<Label>(dialogo, "label1").Text);

        // Checking fields 1, 4 and 12 saves the list 1,4,12. The header is saved trimmed, and
        // monitor.campi[0] is updated in memory as well.
        for (int c = 1; c <= 16; c++) Finestre.Controllo<CheckBox>(dialogo, "campo" + c).Checked = c == 1 || c == 4 || c == 12;
        Finestre.Controllo<TextBox>(dialogo, "testatamonitor").Text = " Campo Nord ";
        var messaggi = Finestre.Clicca(dialogo, "button1");
        Assert.StartsWith("Per rendere effettive le modifiche", messaggi[0]);
        Assert.Equal("1,4,12", elvanix.Read("CampiAbilitati", "0"));
        Assert.Equal("Campo Nord", elvanix.Read("Monitor0"));
        Assert.Equal("1,4,12", monitor.campi[0]);
        Assert.False(dialogo.Visible);

        dialogo = new ImpostaCampi("0");
        dialogo.Show();
        // With nothing checked, the key is saved empty and monitor.campi[0] becomes N, while
        // monitor 1 keeps 5.
        for (int c = 1; c <= 16; c++) Finestre.Controllo<CheckBox>(dialogo, "campo" + c).Checked = false;
        Finestre.Clicca(dialogo, "button1");
        Assert.Equal("", elvanix.Read("CampiAbilitati", "0"));
        Assert.Equal("5", elvanix.Read("CampiAbilitati", "1"));
        Assert.Equal("N", monitor.campi[0]);
    }

    [Fact]
    public void ParametriSalvaAutostartETestataCheLeggiImpostazioniRileggeEAiutoSiApre()
    {
        Cartella();
        var dialogo = new parametri();
        dialogo.Show();
        Assert.False(Finestre.Controllo<CheckBox>(dialogo, "autostart").Checked);
        Finestre.Controllo<CheckBox>(dialogo, "autostart").Checked = true;
        Finestre.Controllo<TextBox>(dialogo, "testata").Text = "Gran Premio";
        Finestre.Clicca(dialogo, "button1");
        Assert.True(dialogo.IsDisposed);

        // It is reset first, so a true value afterwards shows that LeggiImpostazioni read back
        // what parametri saved.
        Global.autostart = false;
        new ImpostaCampi("0").LeggiImpostazioni();
        Assert.True(Global.autostart);
        Assert.Equal("Gran Premio", Global.testata);
        Assert.Equal("dati", Global.path);

        var aiuto = new help();
        aiuto.Show();
        Assert.Contains("Colore piattelli 1", Finestre.Controllo<Label>(aiuto, "testo").Text);
        Finestre.Clicca(aiuto, "button1");
        Assert.True(aiuto.IsDisposed);
    }

    [Fact]
    public void TabelloneColoraIPiattelliDeiSoliCampiDelMonitor()
    {
        Cartella();
        var ini = new IniFile("SetupVC.ini");
        ini.Write("ColorePiattelli1", "#FF00FF00", "Generale");
        ini.Write("ColorePiattelli0", "#FFFF0000", "Generale");
        // Monitor 0 shows fields 4 and 7. The readings are a header and a row for field 7, plus a
        // row for field 9, which is not on this monitor.
        monitor.campi[0] = "4,7";
        var lettura = new PiattelliClassNew[160];
        lettura[0] = new PiattelliClassNew { tipo = "T", campo = "7", gara = "15", specialita = "FO", batteria = "1", serie = "1" };
        lettura[1] = new PiattelliClassNew { tipo = "R", campo = "7", posizione = "1", pettorale = "101", tiratore = "ROSSI MARIO", piattelli = "1101", buoni = "3" };
        lettura[2] = new PiattelliClassNew { tipo = "R", campo = "9", posizione = "1", piattelli = "1111111111" };
        var gare = new GaraClass[100];
        gare[0] = new GaraClass { tipo = "G", gara = "15", descrizione1 = "Gran Premio" };

        var tabellone = new PiattelliWinForm(0);
        // The board fills the bounds of screen 0, the index it was built with.
        Assert.Equal(Screen.AllScreens[0].Bounds, tabellone.Bounds);
        var immagine = new Bitmap(tabellone.ClientSize.Width, tabellone.ClientSize.Height);
        using (var g = Graphics.FromImage(immagine)) tabellone.Disegna(g, lettura, gare);

        int metà = immagine.Width / 2;
        Assert.Equal(0, Conta(immagine, 0, metà, Color.Lime));
        // The right half holds field 7. With the row 1101, lime from ColorePiattelli1 is expected
        // to cover more than one and a half times the red from ColorePiattelli0, and some red must
        // show.
        Assert.True(Conta(immagine, metà, immagine.Width, Color.Lime) > 3 * Conta(immagine, metà, immagine.Width, Color.Red) / 2);
        Assert.True(Conta(immagine, metà, immagine.Width, Color.Red) > 0);
    }

    /// <summary>
    /// It samples every second column and row, about a quarter of the pixels, which is enough
    /// because the counts are only compared with each other or with zero. ToArgb is compared
    /// because Color equality also compares names, so Color.Lime never equals a pixel that is read
    /// back.
    /// </summary>
    static int Conta(Bitmap immagine, int da, int a, Color colore)
    {
        int n = 0;
        for (int x = da; x < a; x += 2)
            for (int y = 0; y < immagine.Height; y += 2)
                if (immagine.GetPixel(x, y).ToArgb() == colore.ToArgb()) n++;
        return n;
    }
}
