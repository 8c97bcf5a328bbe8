/*
 * Tests DemoButtons' MySQL installer dialog, its race list and its INI file class, against a MySQL
 * server reached as root on localhost port 3306 and a new working folder for each test.
 * Finestre.Clicca presses a form's button and returns the texts of the message boxes that
 * appeared, and the assertions count and match those texts.
 */
using System;
using System.Data;
using System.IO;
using System.Windows.Forms;
using DemoButtons;
using Mono.Data.Sqlite;
using MySql.Data.MySqlClient;
using Xunit;

public class DialoghiTests
{
    /// <summary>
    /// Passphrase for AES_Encrypt and AES_Decrypt; the program has to encrypt premisetup.ini values
    /// with the same one, or the decrypted IP and port checks fail.
    /// </summary>
    const string Chiave = "<AES_PASSPHRASE>";

    /// <summary>
    /// Opens a fresh connection for each call; the batch of DROP statements in the first test also
    /// runs through it, and its result is ignored.
    /// </summary>
    static object Scalare(string sql)
    {
        using (var conn = new MySqlConnection("server=localhost;uid=root;port=3306"))
        {
            conn.Open();
            return new MySqlCommand(sql, conn).ExecuteScalar();
        }
    }

    /// <summary>
    /// The current directory is shared by the whole process, so tests that change it must not run
    /// at the same time; the GUID gives each call an empty folder.
    /// </summary>
    static string Cartella()
    {
        string dir = Path.Combine(Path.GetTempPath(), "demobuttons-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        Environment.CurrentDirectory = dir;
        return dir;
    }

    [Fact]
    public void InstallazioneCreaSchemaUtenteEImpostazioniPoiLiRitrova()
    {
        // Dropping the schema and user makes the installer create both, and deleting MySql_Zip
        // makes it download and unpack the archive again.
        Scalare("DROP DATABASE IF EXISTS gestpremi; DROP USER IF EXISTS 'gestgareroot'@'localhost'");
        string dir = Cartella();
        string zip = Path.Combine(Application.StartupPath, "MySql_Zip");
        if (Directory.Exists(zip)) Directory.Delete(zip, true);

        var messaggi = Finestre.Clicca(new DownloadMySQL(), "button1");

        // The joined texts appear in the failure message, so a wrong count shows which boxes came
        // up.
        Assert.True(messaggi.Count == 3, string.Join(" / ", messaggi));
        Assert.StartsWith("Errore Installazione Step 1", messaggi[0]);
        Assert.Equal("Procedura completata", messaggi[messaggi.Count - 1]);
        Assert.True(File.Exists(Path.Combine(zip, "mysql-8.0.28-winx64", "bin", "mysqld.exe")));
        Assert.Equal("gestpremi", Scalare("SELECT SCHEMA_NAME FROM INFORMATION_SCHEMA.SCHEMATA WHERE SCHEMA_NAME = 'gestpremi'"));
        Assert.Equal(1L, Convert.ToInt64(Scalare("SELECT COUNT(*) FROM mysql.user WHERE user = 'gestgareroot'")));
        var ini = new IniFile(Path.Combine(dir, "premisetup.ini"));
        Assert.Equal("localhost", DownloadMySQL.AES_Decrypt(ini.Read("IP", "Generale"), Chiave));
        Assert.Equal("3306", DownloadMySQL.AES_Decrypt(ini.Read("Porta", "Generale"), Chiave));

        // A second installation finds the files, the running service and the schema: no error beyond the two Windows steps.
        messaggi = Finestre.Clicca(new DownloadMySQL(), "button1");
        Assert.Equal(3, messaggi.Count);
        Assert.StartsWith("Errore Installazione Step 2", messaggi[1]);
        Assert.Equal("Procedura completata", messaggi[2]);

        // An archive missing on the server ends the installation at the download, with its error shown.
        string archivio = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../.run/ftp/FennotroLocale/PGM di Servizio (DA INSTALLARE SOTTO SUPERVISIONE IXBELIX)/mysql-8.0.28-winx64.zip"));
        // Renaming the archive in the local FTP folder makes the download fail; the finally block
        // restores it even if the click throws, so later runs still find it.
        File.Move(archivio, archivio + ".via");
        var finestra = new DownloadMySQL();
        try
        {
            messaggi = Finestre.Clicca(finestra, "button1");
        }
        finally
        {
            File.Move(archivio + ".via", archivio);
        }
        // When the download fails, no message box appears and the error goes to the messaggio
        // label.
        Assert.Empty(messaggi);
        Assert.StartsWith("Errore: ", Finestre.Controllo<Label>(finestra, "messaggio").Text);
    }

    [Fact]
    public void ElencoGareMostraLeGareNonAnnullateESelezionaAnnoEGara()
    {
        string dir = Cartella();
        var ini = new IniFile(Path.Combine(dir, "premisetup.ini"));
        ini.Write("GG", DownloadMySQL.AES_Encrypt("", Chiave), "Generale");
        using (var conn = new SqliteConnection("Data Source=" + Path.Combine(dir, "\\GestGare.mdb")))
        {
            conn.Open();
            var cmd = conn.CreateCommand();
            cmd.CommandText = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "demobuttons.sql"));
            cmd.ExecuteNonQuery();
        }

        var elenco = new ElencoGare();
        elenco.Show();
        var griglia = Finestre.Controllo<DataGridView>(elenco, "risultati");
        // The first two rows hold 2026 and the last holds 2025.
        Assert.Equal(3, griglia.Rows.Count);
        Assert.Equal("2026", griglia.Rows[0].Cells[0].Value.ToString());
        Assert.Equal(15, Convert.ToInt32(griglia.Rows[0].Cells[1].Value));
        Assert.IsType<DateTime>(griglia.Rows[0].Cells[4].Value);
        Assert.Equal("2025", griglia.Rows[2].Cells[0].Value.ToString());

        // With no row selected, the button returns nothing and the list stays open.
        griglia.ClearSelection();
        Finestre.Clicca(elenco, "button1");
        Assert.Null(elenco.ReturnValue1);
        Assert.True(elenco.Visible);

        // Selecting any cell of row 1 picks that race: its year and race number come back, and the
        // form is disposed.
        griglia.CurrentCell = griglia.Rows[1].Cells[2];
        Finestre.Clicca(elenco, "button1");
        Assert.Equal("2026", elenco.ReturnValue1);
        Assert.Equal("3", elenco.ReturnValue2);
        Assert.True(elenco.IsDisposed);
    }

    [Fact]
    public void IniFileSezionePredefinitaChiaveMancanteEDeleteSection()
    {
        string dir = Cartella();
        var ini = new IniFile(Path.Combine(dir, "prova.ini"));
        // A missing key reads as an empty string. A Write without a section goes to a default
        // section distinct from "0", and a second Write to the same key replaces its value.
        // DeleteSection clears only the named section.
        Assert.Equal("", ini.Read("Manca", "Generale"));
        ini.Write("Monitor0", "Tribuna");
        ini.Write("CampiAbilitati", "1,4", "0");
        ini.Write("CampiAbilitati", "2", "1");
        ini.Write("CampiAbilitati", "1,4,12", "0");
        Assert.Equal("Tribuna", ini.Read("Monitor0"));
        Assert.Equal("", ini.Read("Monitor0", "0"));
        Assert.Equal("1,4,12", ini.Read("CampiAbilitati", "0"));
        ini.DeleteSection("0");
        Assert.Equal("", ini.Read("CampiAbilitati", "0"));
        Assert.Equal("2", ini.Read("CampiAbilitati", "1"));
        Assert.Equal("Tribuna", ini.Read("Monitor0"));
    }
}
