/*
 * Lists rows of the programma table from an Access (Jet) database and lets the user pick one. On
 * load it decrypts the connection settings that DownloadMySQL wrote to premisetup.ini, opens
 * GestGare.mdb in the folder stored under key GG, and binds the result to the grid. The Seleziona
 * button copies the first two columns of the selected row into ReturnValue1 and ReturnValue2 and
 * then closes the form.
 */
using System;
using System.Windows.Forms;
using System.Data.OleDb;
using System.Data;
using System.Security.Cryptography;
using System.Text;


namespace DemoButtons
{
    public partial class ElencoGare : Form
    {
        public ElencoGare()
        {
            InitializeComponent();
        }

        private void ElencoGare_Load(object sender, EventArgs e)
        {
            IniFile iniFile = new IniFile("premisetup.ini");
            // Each value is decrypted with the passphrase that DownloadMySQL.AES_Encrypt used. A
            // value that fails to decrypt comes back as "".
            string ip = AES_Decrypt(iniFile.Read("IP", "Generale"), "<AES_PASSPHRASE>");
            string utente = AES_Decrypt(iniFile.Read("Utente", "Generale"), "<AES_PASSPHRASE>");
            string password = AES_Decrypt(iniFile.Read("Password", "Generale"), "<AES_PASSPHRASE>");
            string porta = AES_Decrypt(iniFile.Read("Porta", "Generale"), "<AES_PASSPHRASE>");
            // savepath is the folder holding GestGare.mdb. If GG holds an encrypted empty string,
            // as the setup form writes, the data source becomes \GestGare.mdb.
            string savepath = AES_Decrypt(iniFile.Read("GG", "Generale"), "<AES_PASSPHRASE>");
            // Anno and Gara come out as columns 0 and 1, which button1_Click reads. The bracketed
            // aliases are the Jet syntax for names with spaces. Only rows with Annullata = 0
            // appear, ordered newest Anno first and then by Gara descending.
            string sql = "select Anno, Gara, Denominazione1 as [Descrizione], Specialita,Data_Inizio as [Data izio],Data_Fine as [Data Fine] from programma where Annullata = 0 order by Anno DESC, Gara DESC";
            string conn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + savepath + "\\GestGare.mdb";
            OleDbConnection connection;
            DataSet dst;
            OleDbDataAdapter da;
            
            connection = new OleDbConnection(conn);
            dst = new DataSet();
            da = new OleDbDataAdapter();
            OleDbCommand cmd = new OleDbCommand();
            cmd.Connection = connection;
            cmd.CommandType = CommandType.Text;
            cmd.CommandText = sql;
            da.SelectCommand = cmd;
            // Fill opens the closed connection itself and closes it again when it is done.
            da.Fill(dst, "tabella");
            risultati.DataSource = dst.Tables[0];
        }
        /// <summary>
        /// Identical to DownloadMySQL.AES_Encrypt, key layout included, so values made by either
        /// form decrypt with either AES_Decrypt.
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
        /// The key must be derived exactly as AES_Encrypt derives it. Otherwise every setting read
        /// at load comes back as "".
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
        /// Runs before each row is painted and sets every column to size itself to the content of
        /// all its cells.
        /// </summary>
        private void risultati_RowPrePaint(object sender, DataGridViewRowPrePaintEventArgs e)
        {
            for (int i = 0; i <= risultati.Columns.Count - 1; i++)
            {
                risultati.Columns[i].AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells;
            }
        }

        private void risultati_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
        }
        /// <summary>
        /// Set by button1_Click to Anno and Gara of the chosen row. They stay readable on the form
        /// object after Close.
        /// </summary>
        public string ReturnValue1 { get; set; }
        public string ReturnValue2 { get; set; }
        private void button1_Click(object sender, EventArgs e)
        {
            // This counts selected cells, not rows. With nothing selected nothing happens and the
            // form stays open.
            int selectedRowcount = risultati.GetCellCount(DataGridViewElementStates.Selected);
            if (selectedRowcount > 0)
            {
                // Because of the break, only the first selected cell counts: its row supplies both
                // values even when several cells are selected.
                for (int i = 0; i < selectedRowcount; i++)
                {
                    // A DBNull cell becomes "" through ToString.
                    ReturnValue1 = risultati.Rows[risultati.SelectedCells[i].RowIndex].Cells[0].Value.ToString().Trim();
                    ReturnValue2 = risultati.Rows[risultati.SelectedCells[i].RowIndex].Cells[1].Value.ToString().Trim();
                    Close();
                    break;
                }
            }
        }
    }
}
