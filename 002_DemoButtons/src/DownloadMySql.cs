/*
 * Sets up a local MySQL server from one button click and saves the connection settings for the
 * rest of the program. The click handler runs every step in order on the UI thread: it downloads a
 * zip over FTP with TLS, extracts it, runs mysqld to prepare the data folder and register the
 * service, starts the service, creates the gestpremi schema, a user and its grants when the schema
 * is absent, and writes Base64 AES-encrypted settings to premisetup.ini. ExecuteCommand runs the
 * mysqld steps as hidden processes, and AES_Encrypt makes the values that ElencoGare reads back
 * with the same passphrase.
 */
using MySql.Data.MySqlClient;
using System;
using System.Data;
using System.Windows.Forms;
using System.IO.Compression;
using System.Diagnostics;
using System.Security.Cryptography;
using System.Text;
using System.IO;
using System.Net;
using System.ServiceProcess;

namespace DemoButtons
{
    public partial class DownloadMySQL : Form
    {
        public DownloadMySQL()
        {
            InitializeComponent();
        }

        private void button1_Click(object sender, EventArgs e)
        {
            string Urlfile = "ftp://downloads.example/FennotroLocale/PGM di Servizio (DA INSTALLARE SOTTO SUPERVISIONE IXBELIX)/mysql-8.0.28-winx64.zip";
            // The yyyyMMdd_HHmmss timestamp gives a new zip name each second, so a repeated run
            // does not overwrite an earlier download.
            string DestinationFilePath = Application.StartupPath + "/mysql_" + DateTime.Now.ToString("yyyyMMdd_HHmmss") + ".zip";
            messaggio.Text = "Download MySQL in corso, attendere prego...";
            // DoEvents lets the label repaint before the next blocking step, because all the work
            // runs on the UI thread.
            Application.DoEvents();
            using (WebClient wc = new WebClientTls())
            {
                wc.Credentials = new NetworkCredential("administrator", "<FTP_PASSWORD>");
                try
                {
                    messaggio.Text = "Sto scaricando MySQl. Non chiudere il programma...";
                    Application.DoEvents();
                    // DownloadFile blocks until the whole file is written. Only a WebException is
                    // handled here, and it ends the setup before anything is extracted.
                    wc.DownloadFile(new Uri(Urlfile), DestinationFilePath);
                }
                catch (WebException ex)
                {
                    messaggio.Text = "Errore: " + ex.Message;
                    Application.DoEvents();
                    return;
                }
                messaggio.Text = "Download terminato. Decomprimo il file, attendere prego...";
                Application.DoEvents();
                string newPath = Application.StartupPath + "/MySql_Zip";

                // A folder left by an earlier installation already holds the files.
                if (!Directory.Exists(newPath))
                {
                    Directory.CreateDirectory(newPath);
                    // The folder was created empty just above, so the extraction cannot collide
                    // with existing files.
                    ZipFile.ExtractToDirectory(DestinationFilePath, newPath);
                }
                messaggio.Text = "File Decompresso, inizio installazione. Attendere prego";
                Application.DoEvents();

                // Each mysqld step has its own catch, so a failure only shows a message and the
                // following steps still run.
                try
                {
                    // --initialize-insecure creates the data folder with a root account that has
                    // no password. The empty-password connection string further down relies on
                    // this.
                    ExecuteCommand(Application.StartupPath + "\\MySql_Zip\\mysql-8.0.28-winx64\\bin\\mysqld.exe ", "--initialize-insecure --port=3306");
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Errore Installazione Step 1 " + ex.Message);
                }
                try
                {
                    // --install registers mysqld as a Windows service under the default name
                    // MySQL, which the service code below looks up.
                    ExecuteCommand(Application.StartupPath + "\\MySql_Zip\\mysql-8.0.28-winx64\\bin\\mysqld.exe ", "--install");

                }
                catch (Exception ex2)
                {
                    MessageBox.Show("Errore Installazione Step 2 " + ex2.Message);
                }
                try
                {
                    // A service already started (by an earlier installation or by sc) is not started again.
                    ServiceController sc = new ServiceController();
                    sc.MachineName = Environment.MachineName;
                    sc.ServiceName = "MySQL";
                    if (sc.Status == ServiceControllerStatus.Stopped)
                        sc.Start();
                    ServiceController controller = new ServiceController
                        {ServiceName = "MySQL"};
                    if (controller.Status == ServiceControllerStatus.Stopped)
                        controller.Start();
                    
                    // WaitForStatus throws a timeout exception if the service is not Running
                    // within 10 seconds. That exception lands in the catch below, as a missing
                    // service does.
                    controller.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(10));
                }
                catch (Exception ex3)
                {
                    MessageBox.Show("Errore avvio servizio MySQL " + ex3.Message);
                }

                // INZIO SCRIPT MYSQL

                string connStr = "server=localhost;uid=root;port=3306;UseCompression=True;";
                // Connects as root with no password, which matches the account made by
                // --initialize-insecure.
                MySqlConnection conn1 = new MySqlConnection(connStr);
                try
                {

                    conn1.Open();
                    string queryschema = "SELECT SCHEMA_NAME FROM INFORMATION_SCHEMA.SCHEMATA WHERE SCHEMA_NAME = 'gestpremi'";
                    MySqlDataAdapter daschema = new MySqlDataAdapter();

                    daschema.SelectCommand = new MySqlCommand(queryschema, conn1);
                    DataTable schema = new DataTable();
                    daschema.Fill(schema);
                    // Zero rows means the gestpremi schema is missing. When it already exists, the
                    // script, the user and the grant are all skipped, so a rerun does not repeat
                    // them.
                    if (schema.Rows.Count == 0)
                    {
                        //Il database non esiste, lo creiamo
                        var script = File.ReadAllText(Application.StartupPath + "/scriptgestpremi.sql");

                        var s = new MySqlScript(conn1);

                        s.Query = script;
                        // Statements in scriptgestpremi.sql must be separated by $$ rather than by
                        // semicolons.
                        s.Delimiter = "$$"; 
                        s.Execute();

                        string queryutente = "CREATE USER 'gestgareroot'@'localhost' IDENTIFIED BY '<MYSQL_USER_PASSWORD>';";
                        // If CREATE USER throws, for example because the user exists, the GRANT is
                        // skipped and the catch below shows the message.
                        eseguiquery(queryutente, conn1);

                        queryutente = "GRANT ALL PRIVILEGES ON *.* TO 'gestgareroot'@'localhost'";
                        eseguiquery(queryutente, conn1);

                    }

                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }
                // Close runs after success and after failure alike; on a connection that never
                // opened it does nothing.
                conn1.Close();
                IniFile iniFile = new IniFile("premisetup.ini");

                // Each value uses the passphrase that ElencoGare_Load uses to decrypt it. Inputs
                // under 16 bytes, such as "3306" or "", pad to one 16-byte block and give a
                // 24-character Base64 string.
                string ip = AES_Encrypt("localhost", "<AES_PASSPHRASE>");
                string utente = AES_Encrypt("root", "<AES_PASSPHRASE>");
                string password = AES_Encrypt("", "<AES_PASSPHRASE>");
                string porta = AES_Encrypt("3306", "<AES_PASSPHRASE>");
                string gg = AES_Encrypt("", "<AES_PASSPHRASE>");
                string tributo = AES_Encrypt("", "<AES_PASSPHRASE>");

                // All six keys go in section Generale, where ElencoGare_Load reads IP, Utente,
                // Password, Porta and GG.
                iniFile.Write("IP", ip, "Generale");
                iniFile.Write("Utente", utente, "Generale");
                iniFile.Write("Password", password, "Generale");
                iniFile.Write("Porta", porta, "Generale");
                iniFile.Write("GG", gg, "Generale");
                iniFile.Write("Tributo", tributo, "Generale");

                MessageBox.Show("Procedura completata");
                // Hide keeps the form object alive instead of closing it.
                Hide();
            }
                
        }
        /// <summary>
        /// Hashes the passphrase with MD5 to build a 32-byte key, encrypts the ASCII bytes of input
        /// in ECB mode with the default PKCS7 padding, and returns Base64. Characters outside ASCII
        /// become '?' before encryption. Any exception returns "".
        /// </summary>
        public static string AES_Encrypt(string input, string pass)
        {
            RijndaelManaged aes = new RijndaelManaged();
            MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();
            string result = "";
            try
            {
                byte[] tmp = new byte[32];
                byte[] key = md5.ComputeHash(Encoding.ASCII.GetBytes(pass));
                Array.Copy(key, 0, tmp, 0, 16);
                // The 16-byte hash fills bytes 0-15, then is copied again starting at byte 15.
                // Bytes 15-30 end up holding hash bytes 0-15, with byte 15 overwritten by hash
                // byte 0, and byte 31 stays zero.
                Array.Copy(key, 0, tmp, 15, 16);
                aes.Key = tmp;
                aes.Mode = CipherMode.ECB;
                ICryptoTransform transform = aes.CreateEncryptor();
                byte[] stringBytes = Encoding.ASCII.GetBytes(input);
                result = Convert.ToBase64String(transform.TransformFinalBlock(stringBytes, 0, stringBytes.Length));
                return result;
            }
            catch (Exception)
            {
                return "";
            }

        }

        /// <summary>
        /// The inverse of AES_Encrypt, using the same key layout. Invalid Base64, or data that does
        /// not decrypt to valid padding, ends in the catch and returns "".
        /// </summary>
        public static string AES_Decrypt(string input, string pass)
        {
            RijndaelManaged aes = new RijndaelManaged();
            MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();
            string result = "";
            try
            {
                byte[] tmp = new byte[32];
                byte[] key = md5.ComputeHash(Encoding.ASCII.GetBytes(pass));
                Array.Copy(key, 0, tmp, 0, 16);
                Array.Copy(key, 0, tmp, 15, 16);
                aes.Key = tmp;
                aes.Mode = CipherMode.ECB;
                ICryptoTransform transform = aes.CreateDecryptor();
                byte[] stringBytes = Convert.FromBase64String(input);
                result = Encoding.ASCII.GetString(transform.TransformFinalBlock(stringBytes, 0, stringBytes.Length));
                return result;
            }
            catch
            {
                return "";
            }

        }
        /// <summary>
        /// Runs one statement on the already open connection. Errors go up to the caller's catch.
        /// </summary>
        private void eseguiquery(string sql, MySqlConnection conn1)
        {
            MySqlCommand cmd = new MySqlCommand(sql, conn1);
            cmd.ExecuteNonQuery();
        }
        /// <summary>
        /// Runs an executable with arguments in a hidden window, waits for it to end and logs its
        /// output, errors and exit code to the console.
        /// </summary>
        static void ExecuteCommand(string command, string parametri)
        {
            int ExitCode;
            ProcessStartInfo ProcessInfo;
            Process process;

            // UseShellExecute must be false, or the stream redirection below is not allowed.
            ProcessInfo = new ProcessStartInfo(command, parametri);
            ProcessInfo.CreateNoWindow = true;
            ProcessInfo.UseShellExecute = false;
            // *** Redirect the output ***
            ProcessInfo.RedirectStandardError = true;
            ProcessInfo.RedirectStandardOutput = true;

            process = Process.Start(ProcessInfo);

            // *** Read the streams ***
            // Both are read while the process runs, so that neither pipe fills up and stops it.
            var errore = process.StandardError.ReadToEndAsync();
            string output = process.StandardOutput.ReadToEnd();
            string error = errore.Result;
            process.WaitForExit();

            // The exit code is only logged. A non-zero code throws nothing, so the caller's catch
            // blocks see only failures to start the process.
            ExitCode = process.ExitCode;

            Console.WriteLine("output>>" + (String.IsNullOrEmpty(output) ? "(none)" : output));
            Console.WriteLine("error>>" + (String.IsNullOrEmpty(error) ? "(none)" : error));
            // The second argument fills no placeholder in the format string, so only the exit code
            // line is printed.
            Console.WriteLine("ExitCode: " + ExitCode.ToString(), "ExecuteCommand");
            process.Close();
        }

        // WebClient that asks the FTP server for TLS (AUTH TLS) before the login.
        class WebClientTls : WebClient
        {
            protected override WebRequest GetWebRequest(Uri address)
            {
                // Only ftp addresses work here. For any other scheme the base method returns a
                // different request type and the cast throws.
                FtpWebRequest request = (FtpWebRequest)base.GetWebRequest(address);
                request.EnableSsl = true;
                return request;
            }
        }

    }
}
