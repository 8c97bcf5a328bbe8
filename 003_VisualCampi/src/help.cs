/*
 * The designer sets the Italian title, button and text; when Global.lingua is "ENGLISH", the
 * constructor replaces all three with English ones, and the button only closes the window.
 */
using System;
using System.Windows.Forms;

namespace VisualCampi
{
    /// <summary>
    /// Help of the Grafica tab: what each setting changes on the boards.
    /// </summary>
    public partial class help : Form
    {
        public help()
        {
            InitializeComponent();
            // The comparison is exact and case-sensitive, so "English" keeps the Italian texts; it
            // has to follow InitializeComponent, which would otherwise overwrite them.
            if (Global.lingua == "ENGLISH")
            {
                Text = "Help";
                button1.Text = "CLOSE";
                testo.Text = "Field heading / Race heading: text before the field number and before the race on each board." + Environment.NewLine +
                    "Field, race and board colour: background of the field bar, of the race bar and of the shooters." + Environment.NewLine +
                    "Targets 1 and targets 0 colour: a hit target and a missed target." + Environment.NewLine +
                    "Field and race font size: the two bars. Fields 1-3, 4-9, 10-16 font size: the shooters' rows, by how many fields a monitor shows; whole numbers, e.g. 24." + Environment.NewLine +
                    "Save writes the settings; the boards use them when they open.";
            }
        }

        private void button1_Click(object sender, EventArgs e)
        {
            this.Close();
        }
    }
}
