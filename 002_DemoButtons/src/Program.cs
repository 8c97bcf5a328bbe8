using System;
using System.Windows.Forms;

namespace DemoButtons
{
    /// <summary>
    /// Example: the two dialogs as another program uses them.
    /// </summary>
    static class Program
    {
        [STAThread]
        static void Main()
        {
            new DownloadMySQL().ShowDialog();
            ElencoGare elenco = new ElencoGare();
            elenco.ShowDialog();
            Console.WriteLine("Gara selezionata: Anno " + elenco.ReturnValue1 + ", Gara " + elenco.ReturnValue2);
        }
    }
}
