/*
 * The main configuration window of a multi-monitor display program. At startup it loads general
 * settings from SetupVC.ini, then loads which fields each screen shows from SetUpVisuaElvanix.ini
 * into monitor.campi. When autostart is set, it opens one PiattelliWinForm per configured screen,
 * and it lists every screen in the risultati grid. Two one-second DispatcherTimers re-read text
 * logs from the Global.elvanix folder into the public static arrays lettura and letturagara. The
 * button handlers write back to the two INI files and then reload them, so Global fields,
 * monitor.campi and the grid stay in step with the files on disk.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.Security.Principal;
using System.ServiceProcess;
using System.Text;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Forms;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;

namespace VisualCampi
{
    /// <summary>
    /// Logica di interazione per MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        /// <summary>
        /// The INI section for salvaimpostazioni: it must be neither null nor "" for a save to
        /// happen, and it is reset to "" after each successful save.
        /// </summary>
        public String monitorselezionato;
        /// <summary>
        /// True only when the current Windows token is in the built-in Administrators role. Under
        /// UAC, a non-elevated process of an admin account reports false, which is what triggers
        /// the relaunch in the constructor.
        /// </summary>
        public static bool IsAdministrator()
        {
            var identity = WindowsIdentity.GetCurrent();
            var principal = new WindowsPrincipal(identity);
            return principal.IsInRole(WindowsBuiltInRole.Administrator);
        }

        public string path;
        public string[] stati = new string[30];
        /// <summary>
        /// Static, so it lives for the whole process. The constructor creates it with a one-second
        /// interval to refresh lettura.
        /// </summary>
        public static DispatcherTimer dispatcherTimer;
        /// <summary>
        /// Static and one-second like dispatcherTimer, but it drives leggidatigara to refresh
        /// letturagara.
        /// </summary>
        public static DispatcherTimer TimeDatiGara;
        /// <summary>
        /// Filled only by leggipiattelli, one entry per fixed-length binary record, starting at
        /// index 0 on each call.
        /// </summary>
        public static PiattelliClass[] block = new PiattelliClass[160];
        /// <summary>
        /// Slots are reused on every leggipiattellinew call: each one is created once, then has its
        /// text fields reset to "" before the log is parsed again.
        /// </summary>
        public static PiattelliClassNew[] lettura = new PiattelliClassNew[160];
        /// <summary>
        /// Refilled by leggidatigara from LogHSTCPServiceGara.txt. Slots are created on first use
        /// and reset to "" on every successful read.
        /// </summary>
        public static GaraClass[] letturagara = new GaraClass[100];
        public static classifichelettura[] classifichelette = new classifichelettura[100];

        public MainWindow()
        {
            InitializeComponent();
            // Without administrator rights the app relaunches itself through the "runas" verb,
            // which prompts for elevation, and then shuts this instance down. The "restart"
            // argument is passed to the new process. Shutdown does not stop the constructor here,
            // so the rest of the constructor still runs in this instance. When the user declines
            // the prompt, Start throws and this instance goes on without elevation.
            if (!IsAdministrator())
            {
                // Full path of the running executable, so the elevated copy started through
                // "runas" is this same program.
                var exeName = System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName;
                System.Diagnostics.ProcessStartInfo startInfo = new System.Diagnostics.ProcessStartInfo(exeName);
                startInfo.Verb = "runas";
                startInfo.Arguments = "restart";
                try
                {
                    System.Diagnostics.Process.Start(startInfo);
                    System.Windows.Application.Current.Shutdown();
                }
                catch (System.ComponentModel.Win32Exception)
                {
                }
            }
            // An exception in here only shows a message box. Execution then carries on, so
            // leggidatigara and both timers still start.
            try
            {
                // Order matters. LeggiImpostazioni sets Global.path, and LeggiFileINI needs it to
                // find SetUpVisuaElvanix.ini. LeggiFileINI must fill monitor.campi before the
                // autostart loop reads it.
                LeggiImpostazioni();
                LeggiFileINI();
                Console.WriteLine(System.Windows.Forms.Screen.AllScreens.Length);
                if (Global.autostart)
                {
                    // Covers all 16 slots of monitor.campi. LeggiFileINI has put "N" in every slot
                    // with no setting or with no matching screen, so forms open only for
                    // configured screens that exist. Example: with two screens and settings for
                    // sections 0 and 3, slot 3 becomes "N" because 3 > 2 - 1, and only form 0
                    // opens.
                    for (int i = 0; i <= 15; i++)
                    {
                        if (monitor.campi[i] != "N")
                        {
                            PiattelliWinForm frm = new PiattelliWinForm(i);
                            frm.Show();
                        }
                    }
                    // Minimising leaves the display forms in front and this settings window out of
                    // the way.
                    this.WindowState = WindowState.Minimized;
                }
                LeggiMonitor();
                if (Global.lingua == "ENGLISH")
                {
                    // The button shows the language it will switch to. cambialingua depends on
                    // this, because it tests whether Content equals "English".
                    cambiolingua.Content = "Italiano";
                }
                impostalabellingua(Global.lingua);
            }
            catch (Exception er)
            {
                System.Windows.Forms.MessageBox.Show(er.Message);
            }
            // One immediate read, so letturagara is filled before the first TimeDatiGara tick one
            // second later.
            leggidatigara();
            // DispatcherTimer ticks run on the UI thread, so each file read below blocks the
            // window for as long as it takes.
            dispatcherTimer = new DispatcherTimer();
            dispatcherTimer.Tick += dispatcherTimer_Tick;
            dispatcherTimer.Interval = new TimeSpan(0, 0, 1);
            dispatcherTimer.Start();

            TimeDatiGara = new DispatcherTimer();
            TimeDatiGara.Tick += dispatcherDatiGara_Tick;
            TimeDatiGara.Interval = new TimeSpan(0, 0, 1);
            TimeDatiGara.Start();
        }

        /// <summary>
        /// Binds an empty table to classificheselezionate, and a table filled from
        /// LogHSTCPServiceClassifiche.txt to elencoclassifiche. Lines are split on '|' into records
        /// and records on '{'. Only records starting with "C" become rows. Example:
        /// "C{12{3{7{Finale" gives Anno 7, Gara 12, Gruppo 3, Descrizione "Finale".
        /// </summary>
        private void popolaclassifiche()
        {
            DataTable dt = new DataTable();
            dt.Columns.Add("Anno");
            dt.Columns.Add("Gara");
            dt.Columns.Add("Gruppo");
            dt.Columns.Add("Descrizione");

            DataTable dt1 = new DataTable();
            dt1.Columns.Add("Anno");
            dt1.Columns.Add("Gara");
            dt1.Columns.Add("Gruppo");
            dt1.Columns.Add("Descrizione");

            // Binding before the rows are added still works, because the grid follows the table's
            // DefaultView, which reports each added row.
            elencoclassifiche.SetBinding(ItemsControl.ItemsSourceProperty, new System.Windows.Data.Binding { Source = dt });
            classificheselezionate.SetBinding(ItemsControl.ItemsSourceProperty, new System.Windows.Data.Binding { Source = dt1 });
            // Without the file, the list stays bound to the empty table.
            if (System.IO.File.Exists(Global.elvanix + "\\LogHSTCPServiceClassifiche.txt"))
            {
                String[] righe = System.IO.File.ReadAllLines(Global.elvanix + "\\LogHSTCPServiceClassifiche.txt");
                for (int i = 0; i < righe.Length; i++)
                {
                    String[] str = righe[i].Split('|');
                    for (int j = 0; j < str.Length; j++)
                    {

                        String[] dati = str[j].Split('{');
                        if (dati[0] == "C")
                        {
                            DataRow dr = dt.NewRow();
                            // Convert.ToInt32 throws on a non-numeric field, and nothing in this
                            // method catches it.
                            dr[0] = Convert.ToInt32(dati[3]);
                            dr[1] = Convert.ToInt32(dati[1]);
                            dr[2] = Convert.ToInt32(dati[2]);
                            dr[3] = dati[4];
                            dt.Rows.Add(dr);
                        }

                    }
                }
            }
        }
        /// <summary>
        /// Makes sure the Windows service named HSTCPService exists and is running. If it is
        /// absent, it is registered with sc.exe to start automatically from the program folder, and
        /// netsh adds an inbound firewall rule for HSTCPService.exe. In both branches the service
        /// is then started unless it is already running or starting.
        /// </summary>
        private void HSTCPIPService()
        {
            bool serv = false;
            // ServiceName is matched exactly, so the search is case-sensitive.
            ServiceController[] services = ServiceController.GetServices();
            foreach (var service in services)
            {
                if (service.ServiceName == "HSTCPService")
                {
                    serv = true;
                    break;
                }

            }
            if (!serv)
            {
                ProcessStartInfo startInfo = new ProcessStartInfo();
                startInfo.FileName = "sc.exe ";
                // With UseShellExecute false, the Verb "runas" has no effect: sc and netsh inherit
                // this process's rights, which the constructor tries to raise to administrator.
                startInfo.UseShellExecute = false;
                startInfo.RedirectStandardError = true;
                startInfo.RedirectStandardOutput = true;
                startInfo.Arguments = "create HSTCPService binPath=\"" + System.Windows.Forms.Application.StartupPath + "\\HSTCPService.exe\" start= auto";
                startInfo.Verb = "runas";
                startInfo.CreateNoWindow = false;
                // Process.Start returns without waiting, so sc may still be running when the
                // status checks below happen.
                System.Diagnostics.Process.Start(startInfo);

                ProcessStartInfo startInfo2 = new ProcessStartInfo();
                startInfo2.FileName = "netsh ";
                startInfo2.UseShellExecute = false;
                startInfo2.RedirectStandardError = true;
                startInfo2.RedirectStandardOutput = true;
                startInfo2.Verb = "runas";
                startInfo2.Arguments = "advfirewall firewall add rule name=\"HSTCPRule\" dir=in program=\"" + System.Windows.Forms.Application.StartupPath + "\\HSTCPService.exe\" profile=any action=allow";
                System.Diagnostics.Process.Start(startInfo2);

                ServiceController controller = new ServiceController();
                controller.ServiceName = "HSTCPService";

                // Status is read once from the service manager. Start throws
                // InvalidOperationException if the service cannot be started, and this method does
                // not catch it.
                if (controller.Status != ServiceControllerStatus.Running && controller.Status != ServiceControllerStatus.StartPending)
                {
                    controller.Start();
                }
            }
            else
            {
                ServiceController controller = new ServiceController();
                controller.ServiceName = "HSTCPService";

                if (controller.Status != ServiceControllerStatus.Running && controller.Status != ServiceControllerStatus.StartPending)
                {
                    controller.Start();
                }

            }
         
        }
        /// <summary>
        /// Runs every second on the UI thread and rebuilds lettura from LogHSTCPService.txt.
        /// </summary>
        void dispatcherTimer_Tick(object sender, EventArgs e)
        {
          
            leggipiattellinew();
        }
        /// <summary>
        /// Runs every second on the UI thread and rebuilds letturagara from
        /// LogHSTCPServiceGara.txt.
        /// </summary>
        void dispatcherDatiGara_Tick(object sender, EventArgs e)
        {
            leggidatigara();
        }
        /// <summary>
        /// Any value other than exactly "ENGLISH" gives the Italian labels. LeggiMonitor is called
        /// at the end, but its headers follow Global.lingua, not this argument.
        /// </summary>
        void impostalabellingua(String lingua)
        {
            if (lingua == "ENGLISH")
            {
                pulsanteimpostazioni.Content = "SETTINGS";
                tabconfigurazione.Header = "Configuration";
                doppioclick.Content = "Double click to change the settings";
            }
            else
            {
                pulsanteimpostazioni.Content = "Impostazioni";
                tabconfigurazione.Header = "Configurazione";
                doppioclick.Content = "Doppio click per cambiare impostazioni";
            }
            LeggiMonitor();
        }
        /// <summary>
        /// Builds one grid row per screen, in Screen.AllScreens order, so the ID column is the same
        /// index used as the INI section and as the monitor.campi slot. Headers are Italian only
        /// when Global.lingua is exactly "ITALIANO"; any other value, "" included, gives English.
        /// </summary>
        void LeggiMonitor()
        {
            try
            {
                DataTable dt = new DataTable();
                if (Global.lingua == "ITALIANO")
                {
                    dt.Columns.Add("ID");
                    dt.Columns.Add("Tipo Monitor");
                    dt.Columns.Add("Risoluzione");
                    dt.Columns.Add("Configurazione");
                    dt.Columns.Add("Campi Abilitati");
                }
                else
                {
                    dt.Columns.Add("ID");
                    dt.Columns.Add("Monitor type");
                    dt.Columns.Add("Display resolution");
                    dt.Columns.Add("Setting");
                    dt.Columns.Add("Ranges Enabled");
                }
                for (int i = 0; i < System.Windows.Forms.Screen.AllScreens.Length; i++)
                {
                    String nomemonitor;
                    if (Global.lingua == "ITALIANO")
                    {
                        if (System.Windows.Forms.Screen.AllScreens[i].Primary)
                        {
                            nomemonitor = "MONITOR PRINCIPALE";
                        }
                        else
                        {
                            nomemonitor = "MONITOR SECONDARIO";
                        }
                    }
                    else
                    {
                        if (System.Windows.Forms.Screen.AllScreens[i].Primary)
                        {
                            nomemonitor = "Main Monitor";
                        }
                        else
                        {
                            nomemonitor = "Secondary Monitor";
                        }
                    }
                    String risoluzione;
                    String Width = "Lunghezza";
                    String heigh = "Altezza";
                    if (Global.lingua == "ENGLISH")
                    {
                        Width = "Width";
                        heigh = "Height";
                    }

                    // Example: a 1920x1080 screen in English mode gives "Width: 1920 , Height:
                    // 1080".
                    risoluzione = Width + ": " + System.Windows.Forms.Screen.AllScreens[i].Bounds.Width.ToString().Trim() + " , " + heigh + ": " + System.Windows.Forms.Screen.AllScreens[i].Bounds.Height.ToString().Trim();

                    DataRow dr = dt.NewRow();
                    dr[0] = i.ToString().Trim();
                    dr[1] = nomemonitor;
                    dr[2] = risoluzione;
                    // The file and section used here are the same ones LeggiFileINI reads, so the
                    // grid and monitor.campi agree as long as both run after each change.
                    IniFile ini = new IniFile(Global.path + "\\SetUpVisuaElvanix.ini");
                    String campi = ini.Read("CampiAbilitati", i.ToString().Trim());
                    String[] elenco = campi.Split(',');
                    // String.Split always returns at least one element, so the test really depends
                    // on campi. Example: "1,3,5" gives "Impostato" and "1 3 5 ", with a trailing
                    // space.
                    if (campi != "" && elenco.Length > 0)
                    {
                        dr[3] = "Impostato";
                        for (int j = 0; j < elenco.Length; j++)
                        {
                            // dr[4] starts as DBNull, and object + string concatenation treats it
                            // as "", so the first pass adds just the first field number.
                            dr[4] = dr[4] + elenco[j] + " ";
                        }
                    }
                    else
                    {
                        dr[3] = "Non Impostato";
                        dr[4] = "";
                    }

                    dt.Rows.Add(dr);

                }
                // A new binding replaces the previous table, so each call shows a fresh snapshot
                // of the screens.
                risultati.SetBinding(ItemsControl.ItemsSourceProperty, new System.Windows.Data.Binding { Source = dt });
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message);
            }

        }
        /// <summary>
        /// Copies the general settings into Global and into the form controls. The first exception,
        /// such as an invalid colour string, skips every setting after it and only shows a message.
        /// Empty font sizes for the three field groups get the defaults 22, 18 and 12, which are
        /// written back to the file.
        /// </summary>
        public void LeggiImpostazioni()
        {
            try
            {
                IniFile ini = new IniFile("SetupVC.ini");
                Global.path = ini.Read("Path", "Generale");
                Global.elvanix = ini.Read("Elvanix", "Generale");
                Global.lingua = ini.Read("Lingua", "Generale");
                bool autost;
                // TryParse accepts only "True" or "False" in any casing. Anything else, including
                // a missing key, leaves autostart false.
                bool.TryParse(ini.Read("Autostart", "Generale"), out autost);
                Global.autostart = autost;
                Global.testata = ini.Read("Testata", "Generale");
                intestazionecampo.Text = ini.Read("IntestazioneCampo", "Generale");
                intestazionegara.Text = ini.Read("IntestazioneGara", "Generale");
                if (ini.Read("ColoreCampo", "Generale") != "")
                {
                    // ConvertFromString accepts colour names and "#AARRGGBB" text. The second form
                    // is what salvagrafica writes, so a saved colour always reads back.
                    colorecampo.SelectedColor = (System.Windows.Media.Color)System.Windows.Media.ColorConverter.ConvertFromString(ini.Read("ColoreCampo", "Generale"));
                }
                if (ini.Read("ColoreGara", "Generale") != "")
                {

                    coloregara.SelectedColor = (System.Windows.Media.Color)System.Windows.Media.ColorConverter.ConvertFromString(ini.Read("ColoreGara", "Generale"));
                }
                if (ini.Read("ColoreTabellone", "Generale") != "")
                {
                    coloretabellone.SelectedColor = (System.Windows.Media.Color)System.Windows.Media.ColorConverter.ConvertFromString(ini.Read("ColoreTabellone", "Generale"));
                }
                if (ini.Read("ColorePiattelli1", "Generale") != "")
                {
                    colorepiattelli1.SelectedColor = (System.Windows.Media.Color)System.Windows.Media.ColorConverter.ConvertFromString(ini.Read("ColorePiattelli1", "Generale"));
                }
                if (ini.Read("ColorePiattelli0", "Generale") != "")
                {
                    colorepiattelli0.SelectedColor = (System.Windows.Media.Color)System.Windows.Media.ColorConverter.ConvertFromString(ini.Read("ColorePiattelli0", "Generale"));
                }
                // FontSizeCampo and FontSizeGara have no default and stay empty when absent.
                fontcampo.Text = ini.Read("FontSizeCampo", "Generale");
                fontgara.Text = ini.Read("FontSizeGara", "Generale");
                font13.Text = ini.Read("FontSize13", "Generale");
                font49.Text = ini.Read("FontSize49", "Generale");
                font1016.Text = ini.Read("FontSize1016", "Generale");
                if (font13.Text == "")
                {
                    font13.Text = "22";
                    ini.Write("FontSize13", font13.Text, "Generale");
                }
                if (font49.Text == "")
                {
                    font49.Text = "18";
                    ini.Write("FontSize49", font49.Text, "Generale");
                }
                if (font1016.Text == "")
                {
                    font1016.Text = "12";
                    ini.Write("FontSize1016", font1016.Text, "Generale");
                }
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message);
            }
        }
        /// <summary>
        /// Fills all 16 slots of monitor.campi from SetUpVisuaElvanix.ini, with sections "0" to
        /// "15". A slot keeps its comma list only when the section has one and a screen with that
        /// index exists; otherwise it becomes "N".
        /// </summary>
        private void LeggiFileINI()
        {
            IniFile ini = new IniFile(Global.path + "\\SetUpVisuaElvanix.ini");
            for (int i = 0; i <= 15; i++)
            {
                String campi = ini.Read("CampiAbilitati", i.ToString().Trim());
                if (campi != "")
                {
                    // Example: with one screen, only i = 0 passes this test, because
                    // AllScreens.Length - 1 is 0.
                    if (i <= System.Windows.Forms.Screen.AllScreens.Length - 1)
                    {
                        monitor.campi[i] = campi;
                    }
                    else
                    {
                        monitor.campi[i] = "N";

                    }
                }
                else
                {
                    monitor.campi[i] = "N";
                }

            }
        }

        /// <summary>
        /// Reads LogHSTCPServiceGara.txt. Lines are split on '|' and records on '-', and every
        /// record that starts with "G" fills all twelve fields of the slot whose index equals the
        /// line number. Every exception is swallowed, so a missing folder or file just leaves the
        /// previous data in place.
        /// </summary>
        private void leggidatigara()
        {
            try
            {
                // The file is read before anything is reset, so a failed read leaves letturagara
                // exactly as the last successful call left it.
                String[] righe = System.IO.File.ReadAllLines(Global.elvanix + "\\LogHSTCPServiceGara.txt");
                for (int k = 0; k < 100; k++)
                {
                    if (letturagara[k] == null)
                    {
                        letturagara[k] = new GaraClass();
                    }
                    letturagara[k].tipo = "";
                    letturagara[k].gara = "";
                    letturagara[k].anno = "";
                    letturagara[k].specialita = "";
                    letturagara[k].inizio = "";
                    letturagara[k].fine = "";
                    letturagara[k].descrizione1 = "";
                    letturagara[k].descrizione2 = "";
                    letturagara[k].codicesocieta = "";
                    letturagara[k].tt1 = "";
                    letturagara[k].tt2 = "";
                    letturagara[k].tt3 = "";
                }
                for (int i = 0; i < righe.Length; i++)
                {
                    String[] str = righe[i].Split('|');
                    for (int j = 0; j < str.Length; j++)
                    {

                        String[] dati = str[j].Split('-');
                        // A record needs at least twelve '-' fields. If it has fewer, the indexing
                        // throws and parsing stops, leaving the slots already filled. A '-' inside
                        // a value shifts every later field.
                        if (dati[0] == "G")
                        {
                            letturagara[i].tipo = dati[0];
                            letturagara[i].gara = dati[1];
                            letturagara[i].anno = dati[2];
                            letturagara[i].specialita = dati[3];
                            letturagara[i].inizio = dati[4];
                            letturagara[i].fine = dati[5];
                            letturagara[i].descrizione1 = dati[6];
                            letturagara[i].descrizione2 = dati[7];
                            letturagara[i].codicesocieta = dati[8];
                            letturagara[i].tt1 = dati[9];
                            letturagara[i].tt2 = dati[10];
                            letturagara[i].tt3 = dati[11];
                        }


                    }

                }

            }
            catch (Exception ex)
            {


            }
        }
        /// <summary>
        /// Rebuilds lettura from LogHSTCPService.txt. Each line is split on '|' into records and
        /// each record on '{'. A record's slot is its position within its line, and a later line
        /// writes into the same slots again. Exceptions are swallowed, so the arrays keep whatever
        /// was filled before the failure.
        /// </summary>
        private void leggipiattellinew()
        {
            // With no data folder configured, nothing is read and lettura keeps its last contents.
            if (Global.elvanix=="")
            {
                return;
            }
            try
            {
                // As in leggidatigara, the read comes before the reset, so a missing file leaves
                // the last values untouched.
                String[] righe = System.IO.File.ReadAllLines(Global.elvanix + "\\LogHSTCPService.txt");
                for (int k = 0; k < 160; k++)
                {
                    if (lettura[k] == null)
                    {
                        lettura[k] = new PiattelliClassNew();
                    }
                    lettura[k].squadra = "";
                    lettura[k].campo = "";
                    lettura[k].gara = "";
                    lettura[k].specialita = "";
                    lettura[k].batteria = "";
                    lettura[k].squadra = "";
                    lettura[k].serie = "";
                    lettura[k].posizione = "";
                    lettura[k].pettorale = "";
                    lettura[k].tiratore = "";
                    lettura[k].categoriaqualifica = "";
                    lettura[k].piattelli = "";
                    lettura[k].buoni = "";
                    lettura[k].precedente = "";
                }
                for (int i = 0; i < righe.Length; i++)
                {
                    String[] str = righe[i].Split('|');
                    for (int j = 0; j < str.Length; j++)
                    {

                        String[] dati = str[j].Split('{');
                        switch (dati[0].Trim())
                        {
                            // "T" records carry the header values: fields 1 to 6 are field, race,
                            // speciality, battery, squad and series.
                            case "T":
                                lettura[j].tipo = dati[0].Trim();
                                lettura[j].campo = dati[1].Trim();
                                lettura[j].gara = dati[2].Trim();
                                lettura[j].specialita = dati[3].Trim();
                                lettura[j].batteria = dati[4].Trim();
                                lettura[j].squadra = dati[5].Trim();
                                lettura[j].serie = dati[6].Trim();
                                break;
                            // "R" records carry the shooter values. Field 2 is skipped, and
                            // piattelli (field 7) is the only value kept untrimmed. Example:
                            // "R{3{0{2{105{NAME{CAT{11010{3{21" gives campo "3", posizione "2",
                            // pettorale "105", piattelli "11010", buoni "3", precedente "21".
                            case "R":
                                lettura[j].tipo = dati[0].Trim();
                                lettura[j].campo = dati[1].Trim();
                                lettura[j].posizione = dati[3].Trim();
                                lettura[j].pettorale = dati[4].Trim();
                                lettura[j].tiratore = dati[5].Trim();
                                lettura[j].categoriaqualifica = dati[6].Trim();
                                lettura[j].piattelli = dati[7];
                                lettura[j].buoni = dati[8].Trim();
                                lettura[j].precedente = dati[9].Trim();
                                break;


                        }

                    }

                }

            }
            catch (Exception ex)
            {
                

            }

        }  
        
        /// <summary>
        /// Reads elvanix.txt as fixed-length binary records, taking the byte arrays of
        /// PiattelliClass in declaration order until the stream ends. FileShare.Read lets the
        /// writer's readers keep the file open meanwhile. A file with more than 160 records
        /// overruns block.
        /// </summary>
        private void leggipiattelli()
        {
            if (Global.elvanix=="")
            {
                return;
            }
            // The encoding matters only to PeekChar, which decodes one character ahead to test for
            // the end of the stream; ReadByte ignores it.
            System.Text.Encoding encoding1 = Encoding.UTF8;
            int iter = 0;
            try
            {
                using (var stream = System.IO.File.Open(Global.elvanix + "\\elvanix.txt", System.IO.FileMode.Open, System.IO.FileAccess.Read,
                                                        System.IO.FileShare.Read))
                {
                    using (var reader = new System.IO.BinaryReader(stream, encoding1))
                    {
                        // PeekChar returns -1 at the end of the stream without advancing. A file
                        // that ends partway through a record makes ReadByte throw, which lands in
                        // the catch.
                        while (reader.PeekChar() != -1)
                        {
                            block[iter] = new PiattelliClass();
                            for (int i = 0; i < block[iter].Inviato.Length; i++)
                            {
                                block[iter].Inviato[i] = reader.ReadByte();
                            }
                            for (int i = 0; i < block[iter].Separatore.Length; i++)
                            {
                                block[iter].Separatore[i] = reader.ReadByte();
                            }
                            for (int i = 0; i < block[iter].Ricevuto.Length; i++)
                            {
                                block[iter].Ricevuto[i] = reader.ReadByte();
                            }
                            for (int i = 0; i < block[iter].PiattelliPre.Length; i++)
                            {
                                block[iter].PiattelliPre[i] = reader.ReadByte();
                            }
                            for (int i = 0; i < block[iter].Carrello.Length; i++)
                            {
                                block[iter].Carrello[i] = reader.ReadByte();
                            }
                            // block is not cleared first, so a shorter file leaves entries from an
                            // earlier, longer read in the slots past iter.
                            iter++;
                        }
                    }

                    stream.Close();
                }

            }
            catch (Exception ex)
            {
                // The failure is only logged to the console. The 100 ms sleep runs on the calling
                // thread, and records read before the error stay in block.
                System.Console.WriteLine("Errore di lettura " + DateTime.Now.ToString("MM\\/dd\\/yyyy h\\:mm:ss tt"));
                Thread.Sleep(100);

            }

        }
        /// <summary>
        /// Same rule as the autostart loop in the constructor: one new PiattelliWinForm per slot of
        /// monitor.campi that is not "N". Each click opens a new set, and the local array holds no
        /// reference once the method returns.
        /// </summary>
        private void avvia(object sender, RoutedEventArgs e)
        {
            PiattelliWinForm[] form = new PiattelliWinForm[16];

            for (int i = 0; i <= 15; i++)
            {
                if (monitor.campi[i] != "N")
                {
                    form[i] = new PiattelliWinForm(i);
                    form[i].Show();

                }
            }
        }

        private void ListView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

        }

        /// <summary>
        /// SelectedPath stays "" when the dialog is cancelled, so nothing is written then. Both
        /// reloads still run, and LeggiImpostazioni reads Path back from the file just written.
        /// </summary>
        private void sceglipercorso(object sender, RoutedEventArgs e)
        {
            using (var fbd = new System.Windows.Forms.FolderBrowserDialog())
            {
                fbd.ShowDialog();
                if (fbd.SelectedPath != "")
                {
                    IniFile ini = new IniFile("SetupVC.ini");
                    ini.Write("Path", fbd.SelectedPath, "Generale");
                    Global.path = fbd.SelectedPath;

                }
                LeggiImpostazioni();
                LeggiFileINI();
               

            }
        }

        /// <summary>
        /// Acts only when exactly one row is selected. Column 0 holds the screen index as text, and
        /// that index is handed to ImpostaCampi. The grid is rebuilt after the modal dialog closes,
        /// so any change to the INI shows up at once.
        /// </summary>
        private void risultati_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            var grid = sender as System.Windows.Controls.DataGrid;
            if (grid != null && grid.SelectedItems != null && grid.SelectedItems.Count == 1)
            {
                var row = grid.SelectedItem as System.Data.DataRowView;
                if (row != null)
                {
                    System.Data.DataRow datarow = row.Row;
                    String ms = datarow.ItemArray[0].ToString().Trim();
                    ImpostaCampi cmp = new ImpostaCampi(ms);
                    cmp.ShowDialog();
                    LeggiMonitor();
                }
            }
        }

        private void risultati_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

        }

        /// <summary>
        /// Builds the comma list of checked boxes campo1 to campo16 and stores it as CampiAbilitati
        /// under the selected monitor's section. Example: with campo2 and campo5 checked, campi
        /// becomes "2,5," and "2,5" is written. With none checked, the whole section is deleted, so
        /// the screen reads as "N" and "Non Impostato".
        /// </summary>
        private void salvaimpostazioni(object sender, RoutedEventArgs e)
        {
            String campi = "";
            if (monitorselezionato != "" && monitorselezionato != null)
            {
                for (int i = 0; i <= 15; i++)
                {
                    // FindName resolves the checkbox by its XAML name, so the boxes must be named
                    // campo1 to campo16 for the cast and IsChecked to work.
                    System.Windows.Controls.CheckBox ch = (System.Windows.Controls.CheckBox)this.FindName("campo" + (i + 1).ToString().Trim());
                    if (ch.IsChecked == true)
                    {
                        campi += ((i + 1).ToString() + ",");
                    }
                }
                IniFile ini = new IniFile(Global.path + "\\SetUpVisuaElvanix.ini");
                if (campi != "")
                {
                    ini.Write("CampiAbilitati", campi.Substring(0, campi.Length - 1), monitorselezionato);
                }
                else
                {
                    ini.DeleteSection(monitorselezionato);
                }
                // Both files are reloaded so that monitor.campi reflects the new list at once.
                // Display forms that are already open are not changed, hence the restart prompt.
                LeggiImpostazioni();
                LeggiFileINI();
                monitorselezionato = "";
                for (int i = 0; i <= 15; i++)
                {
                    System.Windows.Controls.CheckBox ch = (System.Windows.Controls.CheckBox)this.FindName("campo" + (i + 1).ToString().Trim());
                    ch.IsChecked = false;
                }
                var res = System.Windows.Forms.MessageBox.Show("Per rendere effettive le modifiche è necessario riavviare il programma. Vuoi procedere al riavvio?", "ATTENZIONE", System.Windows.Forms.MessageBoxButtons.YesNo);
                if (res == System.Windows.Forms.DialogResult.Yes)
                {
                    // Application.Restart starts a new instance, and Environment.Exit ends this
                    // one straight away, without running the normal WPF shutdown.
                    System.Windows.Forms.Application.Restart();
                    System.Environment.Exit(0);
                }

            }
            else
            {
                System.Windows.Forms.MessageBox.Show("Selezionare il monitor desiderato");
            }
            LeggiMonitor();
        }

        private void Button_Click_2(object sender, RoutedEventArgs e)
        {

        }

        /// <summary>
        /// Global.elvanix is set directly, so the next timer tick already reads the logs from the
        /// new folder without a settings reload.
        /// </summary>
        private void sceglipercorsodati(object sender, RoutedEventArgs e)
        {
            using (var fbd = new System.Windows.Forms.FolderBrowserDialog())
            {
                fbd.ShowDialog();
                if (fbd.SelectedPath != "")
                {
                    IniFile ini = new IniFile("SetupVC.ini");
                    ini.Write("Elvanix", fbd.SelectedPath, "Generale");
                    Global.elvanix = fbd.SelectedPath;

                }

            }
        }

        /// <summary>
        /// The dialog is modal. Reloading both files afterwards makes Global, the form fields and
        /// monitor.campi match SetupVC.ini and SetUpVisuaElvanix.ini as they now are on disk.
        /// </summary>
        private void apriimpostazioni(object sender, RoutedEventArgs e)
        {
            parametri s = new parametri();
            s.ShowDialog();
            LeggiImpostazioni();
            LeggiFileINI();
        }

        private void cambialingua(object sender, RoutedEventArgs e)
        {
            // Any button text other than exactly "English" counts as the Italian branch.
            if ("English".Equals(cambiolingua.Content))
            {
                cambiolingua.Content = "Italiano";
                IniFile ini = new IniFile("SetupVC.ini");
                ini.Write("Lingua", "ENGLISH", "Generale");
                impostalabellingua("ENGLISH");
                // impostalabellingua has already rebuilt the grid with the old Global.lingua. This
                // reload updates Global.lingua from the value just written, and the LeggiMonitor
                // call after the branch then redraws the grid headers in the new language.
                LeggiImpostazioni();
            }
            else
            {

                cambiolingua.Content = "English";
                IniFile ini = new IniFile("SetupVC.ini");
                ini.Write("Lingua", "ITALIANO", "Generale");
                impostalabellingua("ITALIANO");
                LeggiImpostazioni();
            }
            LeggiMonitor();
        }

        /// <summary>
        /// Checks only the three field-group font sizes, which must be non-empty whole numbers;
        /// FontSizeCampo and FontSizeGara are saved as typed. Each colour is stored as
        /// Color.ToString, for example "#FFFF0000" for opaque red, which LeggiImpostazioni turns
        /// back into a colour.
        /// </summary>
        private void salvagrafica(object sender, RoutedEventArgs e)
        {
            if (font13.Text == "" || font49.Text == "" || font1016.Text == "")
            {
                System.Windows.Forms.MessageBox.Show("Dimensione font x visualizzazione campi ha un formato non corretto. Esempio: 24");
            }

            else
            {

                bool text13;
                int numb13;
                text13 = int.TryParse(font13.Text, out numb13);
                bool text49;
                int numb49;
                text49 = int.TryParse(font49.Text, out numb49);
                bool text1016;
                int numb1016;
                text1016 = int.TryParse(font1016.Text, out numb1016);
                if (!text13 || !text49 || !text1016)
                {
                    System.Windows.Forms.MessageBox.Show("Dimensione font x visualizzazione campi ha un formato non corretto. Esempio: 24");
                }
                else
                {
                    IniFile ini = new IniFile("SetupVC.ini");
                    ini.Write("IntestazioneGara", intestazionegara.Text, "Generale");
                    ini.Write("IntestazioneCampo", intestazionecampo.Text, "Generale");
                    // SelectedColor is nullable, and .Value throws if a picker has no colour.
                    // Every picker therefore needs a colour before saving, and nothing here
                    // catches the exception.
                    ini.Write("ColoreCampo", colorecampo.SelectedColor.Value.ToString(), "Generale");
                    ini.Write("ColoreTabellone", coloretabellone.SelectedColor.Value.ToString(), "Generale");
                    ini.Write("ColorePiattelli1", colorepiattelli1.SelectedColor.Value.ToString(), "Generale");
                    ini.Write("ColorePiattelli0", colorepiattelli0.SelectedColor.Value.ToString(), "Generale");
                    ini.Write("ColoreGara", coloregara.SelectedColor.Value.ToString(), "Generale");
                    ini.Write("FontSizeCampo", fontcampo.Text, "Generale");
                    ini.Write("FontSizeGara", fontgara.Text, "Generale");
                    ini.Write("FontSize13", font13.Text, "Generale");
                    ini.Write("FontSize49", font49.Text, "Generale");
                    ini.Write("FontSize1016", font1016.Text, "Generale");
                    System.Windows.Forms.MessageBox.Show("Salvataggio completato");

                }
            }
        }

        private void Button_Click_6(object sender, RoutedEventArgs e)
        {
        }

        private void Button_Click_7(object sender, RoutedEventArgs e)
        {
        }

        private void Button_Click_8(object sender, RoutedEventArgs e)
        {
        }

        private void Button_Click_9(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Opens the help window modally; this window waits until it is closed.
        /// </summary>
        private void apriaiuto(object sender, RoutedEventArgs e)
        {
            help aiuto = new help();
            aiuto.ShowDialog();

        }


    }
}
