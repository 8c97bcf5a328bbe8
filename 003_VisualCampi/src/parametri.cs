/*
 * On Load the checkbox and text box are filled from SetupVC.ini [Generale], and the save button
 * writes both back and closes. Both build a new IniFile from the relative name, so the file
 * resolves against the current directory at that moment.
 */
using System;
using System.Windows.Forms;

namespace VisualCampi
{
    /// <summary>
    /// Settings of the "Impostazioni" button: Autostart (the boards open when the program starts) and
    /// Testata, in SetupVC.ini [Generale], where LeggiImpostazioni reads them.
    /// </summary>
    public partial class parametri : Form
    {
        public parametri()
        {
            InitializeComponent();
            if (Global.lingua == "ENGLISH")
            {
                Text = "Settings";
                autostart.Text = "Open the boards at start";
                label1.Text = "Heading";
                button1.Text = "SAVE";
            }
        }

        private void parametri_Load(object sender, EventArgs e)
        {
            IniFile inifile = new IniFile("SetupVC.ini");
            bool avvio = false;
            // A missing or non-boolean value leaves the box unchecked; Save writes "True" or
            // "False", which TryParse reads back.
            bool.TryParse(inifile.Read("Autostart", "Generale"), out avvio);
            autostart.Checked = avvio;
            testata.Text = inifile.Read("Testata", "Generale");
        }

        private void button1_Click(object sender, EventArgs e)
        {
            IniFile inifile = new IniFile("SetupVC.ini");
            inifile.Write("Autostart", autostart.Checked.ToString(), "Generale");
            // Each Write rereads and rewrites the file, so the two keys are saved one after the
            // other, and the heading is stored trimmed.
            inifile.Write("Testata", testata.Text.Trim(), "Generale");
            this.Close();
        }
    }
}
