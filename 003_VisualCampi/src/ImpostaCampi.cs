/*
 * Lets the user choose which of 16 numbered fields are enabled for one screen, and a header text
 * for it, kept in an INI file under Global.path. The constructor labels the form by whether that
 * screen is primary and keeps its index. Load checks the boxes from the stored comma list. Save
 * writes the list back or removes the screen's section, reloads the global settings and field
 * table, then offers a restart.
 */
using System;
using System.Windows.Forms;

namespace VisualCampi
{
    public partial class ImpostaCampi : Form
    {
        /// <summary>
        /// Screen index as a string; it names the INI section and the Monitor key, and it is
        /// cleared after saving.
        /// </summary>
        private string monitorselezionato;
        public ImpostaCampi(string campo)
        {
            InitializeComponent();
            string monitor="";
            if (Global.lingua == "ITALIANO")
            {
                // The string is parsed as an index into Screen.AllScreens, so it must be the
                // number of a connected screen.
                if (Screen.AllScreens[Convert.ToInt32(campo)].Primary == true)
                {
                    monitor = "MONITOR PRINCIPALE";
                }
                else
                {
                    monitor = "MONITOR SECONDARIO";
                }
                label1.Text = "Impostazioni " + monitor;    
                button1.Text = "SALVA";
                
            }
            else
            {
                if (Screen.AllScreens[Convert.ToInt32(campo)].Primary == true)
                {
                    monitor = "MAIN MONITOR";
                }
                else
                {
                    monitor = "SECONDARY MONITOR";
                }
                label1.Text = monitor + " SETTINGS";
                button1.Text = "SAVE";
            }
            monitorselezionato = campo;
        }
        private void ImpostaCampi_Load(object sender, EventArgs e)
        {
      
            IniFile inifile = new IniFile(Global.path + "\\SetUpVisuaElvanix.ini");
            string campodefinitivo = inifile.Read("CampiAbilitati", monitorselezionato);
            testatamonitor.Text = inifile.Read("Monitor" + monitorselezionato);

            // Enabled fields are stored as a comma list of checkbox numbers, e.g. "1,4,12" checks
            // casella, campo4 and campo12.
            string[] campiabilitatimonitor = campodefinitivo.Split(',');


            // Unchecks every box and sets its text to its number, replacing whatever text the
            // designer gave it.
            for (int c = 0; c < 16; c++)
            {
                CheckBox casella = (CheckBox)this.Controls["campo" + (c + 1).ToString().Trim()];

                casella.Checked = false;
                casella.Text = (c + 1).ToString().Trim();
            }

           // An empty stored value is skipped, so no box is checked. A number with no matching
           // control, such as 17, finds null and is ignored.
           for (int c = 0; c < campiabilitatimonitor.Length && campodefinitivo!=""; c++)
            {
                CheckBox casella = this.Controls["campo" + campiabilitatimonitor[c].Trim()] as CheckBox;

                if (casella != null)
                {
                    casella.Checked = true;
                }

            }
 
        }

        private void button1_Click(object sender, EventArgs e)
        {
            string campodefinitivo = "";
            // Builds the list in box order with a trailing comma: boxes 2 and 5 give "2,5,", and
            // "2,5" is written.
            for (int c = 0; c < 16; c++)
            {
                CheckBox casella = (CheckBox)this.Controls["campo" + (c + 1).ToString().Trim()];
                if (casella.Checked)
                {
                    campodefinitivo += (c + 1).ToString() + ",";
                }
            }
            IniFile inifile = new IniFile(Global.path + "\\SetUpVisuaElvanix.ini");
            if (campodefinitivo != "")
            {
               
                inifile.Write("CampiAbilitati", campodefinitivo.Substring(0,campodefinitivo.Length-1),monitorselezionato);
                inifile.Write("Monitor" + monitorselezionato,testatamonitor.Text.Trim());
            }
            else
            {
                // With no box checked, the whole section for this screen is removed instead of an
                // empty list being stored.
                inifile.DeleteSection(monitorselezionato); 
            }
            // Global settings are reloaded first because LeggiFileINI builds the INI path from
            // Global.path.
            LeggiImpostazioni();
            LeggiFileINI();
            monitorselezionato = "";

            DialogResult risultato=MessageBox.Show("Per rendere effettive le modifiche è necessario riavviare il programma. Vuoi procedere al riavvio?","ATTENZIONE",MessageBoxButtons.YesNo);

            if (risultato == DialogResult.Yes)
            {
                // Environment.Exit then ends this process at once.
                System.Windows.Forms.Application.Restart();
                Environment.Exit(0);
            }

            this.Hide();
        }
        /// <summary>
        /// Copies path, Elvanix, autostart and header from the Generale section of SetupVC.ini into
        /// Global; an autostart value that does not parse stays false.
        /// </summary>
        public void LeggiImpostazioni()
        {
            IniFile inifile = new IniFile("SetupVC.ini");
            //Leggo path dal del file di setup in INI
            Global.path = inifile.Read("Path", "Generale");
            Global.elvanix = inifile.Read("Elvanix", "Generale");
            bool  autostart = false;
            bool.TryParse(inifile.Read("Autostart", "Generale"), out autostart);
            Global.autostart = autostart;
            Global.testata = inifile.Read("Testata", "Generale");
        }
        private void LeggiFileINI()
        {
            IniFile inifile = new IniFile(Global.path + "\\SetUpVisuaElvanix.ini");
            for (int t = 0; t < 16; t++)
            {
                // Sections are numbered 0 to 15. An index with no stored list, or with no
                // connected screen, gets "N".
                string dtcampi = inifile.Read("CampiAbilitati", t.ToString().Trim());
                if (dtcampi != "")
                {
                    if (t > (Screen.AllScreens.Length - 1))
                    {
                        monitor.campi[t] = "N";
                    }
                    else
                    {
                        monitor.campi[t] = dtcampi;
                    }
                }
                else
                {
                    monitor.campi[t] = "N";
                }

            }
        }
        
        
       
    }
}
