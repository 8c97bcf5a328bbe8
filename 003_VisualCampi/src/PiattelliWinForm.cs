/*
 * The constructor reads every setting once, so saved changes reach only a board opened afterwards.
 * The designer's one-second timer only invalidates the form, and each Paint hands the arrays
 * MainWindow holds at that moment to Disegna. Disegna splits the client area into a near-square
 * grid and calls DisegnaCampo for each field, which scans all of lettura again, so the work grows
 * with fields times records.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace VisualCampi
{
    /// <summary>
    /// Board of one monitor: placed on that screen, it shows each field listed for the monitor in
    /// monitor.campi (e.g. "1,4,12") with its heading, its race and six shooters (bib, name, category,
    /// the 25 targets coloured by hit and miss, previous result and total). Every second it redraws from
    /// MainWindow.lettura and MainWindow.letturagara, which MainWindow rereads every second. Colours,
    /// headings and font sizes come from SetupVC.ini, the monitor's heading from SetUpVisuaElvanix.ini.
    /// </summary>
    public partial class PiattelliWinForm : Form
    {
        private readonly string[] campi;
        private readonly string testatamonitor;
        private readonly string intestazionecampo, intestazionegara;
        private readonly Color colorecampo, coloregara, coloretabellone, colorepiattelli1, colorepiattelli0;
        private readonly float fontcampo, fontgara, fonttiratori;

        public PiattelliWinForm(int monitor)
        {
            InitializeComponent();
            // The same monitor index picks the field list here and the screen at the end of the
            // constructor; entries are trimmed only when drawn.
            campi = VisualCampi.monitor.campi[monitor].Split(',');
            // With no section, IniFile reads key "Monitor" plus the index from the section named
            // after the running assembly.
            testatamonitor = new IniFile(Global.path + "\\SetUpVisuaElvanix.ini").Read("Monitor" + monitor);
            IniFile ini = new IniFile("SetupVC.ini");
            intestazionecampo = ini.Read("IntestazioneCampo", "Generale");
            intestazionegara = ini.Read("IntestazioneGara", "Generale");
            colorecampo = Colore(ini.Read("ColoreCampo", "Generale"), Color.Blue);
            coloregara = Colore(ini.Read("ColoreGara", "Generale"), Color.DarkBlue);
            coloretabellone = Colore(ini.Read("ColoreTabellone", "Generale"), Color.Black);
            colorepiattelli1 = Colore(ini.Read("ColorePiattelli1", "Generale"), Color.Lime);
            colorepiattelli0 = Colore(ini.Read("ColorePiattelli0", "Generale"), Color.Red);
            fontcampo = Dimensione(ini.Read("FontSizeCampo", "Generale"), 24);
            fontgara = Dimensione(ini.Read("FontSizeGara", "Generale"), 18);
            // The rows' font key goes by field count: 1 to 3, 4 to 9, then 10 and more; e.g. 5
            // fields read FontSize49 with default 18.
            string chiave = campi.Length <= 3 ? "FontSize13" : campi.Length <= 9 ? "FontSize49" : "FontSize1016";
            fonttiratori = Dimensione(ini.Read(chiave, "Generale"), campi.Length <= 3 ? 22 : campi.Length <= 9 ? 18 : 12);
            // Setting Bounds after InitializeComponent replaces the designer's 1024x768, and the
            // Manual start position keeps it on that screen.
            Bounds = Screen.AllScreens[monitor].Bounds;
        }

        /// <summary>Colours are saved as WPF writes them, "#AARRGGBB".</summary>
        private static Color Colore(string testo, Color predefinito)
        {
            // Base 16 reads all eight digits as a two's-complement int, so "#FF00FF00" gives an
            // opaque lime; any other length or a missing "#" gives the default.
            if (testo.StartsWith("#") && testo.Length == 9)
                return Color.FromArgb(Convert.ToInt32(testo.Substring(1), 16));
            return predefinito;
        }

        private static float Dimensione(string testo, float predefinita)
        {
            float valore;
            // Empty, non-numeric, zero or negative text gives the default; parsing follows the
            // current culture.
            return float.TryParse(testo, out valore) && valore > 0 ? valore : predefinita;
        }

        private void aggiorna_Tick(object sender, EventArgs e)
        {
            Invalidate();
        }

        private void PiattelliWinForm_Paint(object sender, PaintEventArgs e)
        {
            Disegna(e.Graphics, MainWindow.lettura, MainWindow.letturagara);
        }

        /// <summary>
        /// Draws the monitor's heading, then one panel a field in a grid: the field bar, the race bar
        /// (from the field's "T" record and the race of letturagara with that number) and the "R"
        /// records of the field by position 1 to 6.
        /// </summary>
        internal void Disegna(Graphics g, PiattelliClassNew[] lettura, GaraClass[] gare)
        {
            g.Clear(coloretabellone);
            // With no monitor heading alto stays 0 and the grid takes the full height.
            float alto = 0;
            using (Font f = new Font(FontFamily.GenericSansSerif, fontcampo, FontStyle.Bold))
            {
                if (!string.IsNullOrEmpty(testatamonitor))
                {
                    g.DrawString(testatamonitor, f, Brushes.White, 0, 0);
                    alto = f.GetHeight(g);
                }
            }
            // Example: 5 fields give ceil(sqrt 5) = 3 columns and ceil(5/3) = 2 rows; 10 fields
            // give 4 columns and 3 rows.
            int colonne = (int)Math.Ceiling(Math.Sqrt(campi.Length));
            int righe = (int)Math.Ceiling(campi.Length / (double)colonne);
            float larghezza = ClientSize.Width / (float)colonne;
            float altezza = (ClientSize.Height - alto) / righe;
            for (int c = 0; c < campi.Length; c++)
            {
                // Panels are placed row by row: index c goes to column c % colonne and row c /
                // colonne.
                RectangleF area = new RectangleF(c % colonne * larghezza, alto + c / colonne * altezza, larghezza, altezza);
                DisegnaCampo(g, area, campi[c].Trim(), lettura, gare);
            }
        }

        private void DisegnaCampo(Graphics g, RectangleF area, string campo, PiattelliClassNew[] lettura, GaraClass[] gare)
        {
            PiattelliClassNew testata = null;
            PiattelliClassNew[] tiratori = new PiattelliClassNew[6];
            foreach (PiattelliClassNew riga in lettura)
            {
                // The field number is compared exactly and case-sensitively with the trimmed entry
                // from monitor.campi.
                if (riga == null || riga.campo != campo) continue;
                int posizione;
                // A later "T" record replaces an earlier one, and a later "R" with the same
                // position replaces its shooter; other positions are ignored.
                if (riga.tipo == "T") testata = riga;
                else if (riga.tipo == "R" && int.TryParse(riga.posizione, out posizione) && posizione >= 1 && posizione <= 6) tiratori[posizione - 1] = riga;
            }
            string gara = "";
            if (testata != null)
            {
                gara = intestazionegara + " " + testata.gara;
                foreach (GaraClass dati in gare)
                    if (dati != null && dati.gara != "" && dati.gara == testata.gara) gara += " " + dati.descrizione1;
                gara += " - " + testata.specialita + " - Batteria " + testata.batteria + " - Serie " + testata.serie;
            }
            using (Font fc = new Font(FontFamily.GenericSansSerif, fontcampo, FontStyle.Bold))
            using (Font fg = new Font(FontFamily.GenericSansSerif, fontgara, FontStyle.Bold))
            using (Font ft = new Font(FontFamily.GenericSansSerif, fonttiratori, FontStyle.Bold))
            using (SolidBrush sfondocampo = new SolidBrush(colorecampo))
            using (SolidBrush sfondogara = new SolidBrush(coloregara))
            using (SolidBrush buono = new SolidBrush(colorepiattelli1))
            using (SolidBrush zero = new SolidBrush(colorepiattelli0))
            {
                float y = area.Y;
                float h = fc.GetHeight(g);
                g.FillRectangle(sfondocampo, area.X, y, area.Width, h);
                g.DrawString(intestazionecampo + " " + campo, fc, Brushes.White, area.X, y);
                y += h;
                h = fg.GetHeight(g);
                g.FillRectangle(sfondogara, area.X, y, area.Width, h);
                g.DrawString(gara, fg, Brushes.White, area.X, y);
                y += h;
                // Whatever height remains below the two bars is split into six equal rows of at
                // least one pixel.
                float riga = Math.Max((area.Bottom - y) / 6, 1);
                float testo = area.Width * 0.4f;
                // The width after the 40% text column is split into 29 slots: 25 targets, two for
                // the previous result, two for the total; e.g. width 1000 gives 600/29 ≈ 20.7
                // each.
                float piattello = (area.Width - testo) / 29;
                for (int p = 0; p < 6; p++)
                {
                    PiattelliClassNew t = tiratori[p];
                    if (t == null) continue;
                    float top = y + p * riga;
                    g.DrawString(t.pettorale + " " + t.tiratore + " " + t.categoriaqualifica, ft, Brushes.White, new RectangleF(area.X, top, testo, riga));
                    for (int n = 0; n < 25 && n < t.piattelli.Length; n++)
                    {
                        // Characters other than '1' and '0' leave that target's slot empty.
                        SolidBrush colore = t.piattelli[n] == '1' ? buono : t.piattelli[n] == '0' ? zero : null;
                        if (colore != null) g.FillRectangle(colore, area.X + testo + n * piattello + 1, top + 1, piattello - 2, riga - 2);
                    }
                    g.DrawString(t.precedente, ft, Brushes.White, area.X + testo + 25 * piattello, top);
                    g.DrawString(t.buoni, ft, Brushes.Yellow, area.X + testo + 27 * piattello, top);
                }
            }
        }
    }
}
