/*
 * Shared state and plain data holders for the application. Two static classes each hold 16-slot
 * arrays that any code can read and write without an instance. One class holds fixed-size byte
 * buffers. The other classes hold string or integer fields describing a record, with text fields
 * starting as empty rather than null.
 */
using System.Windows;

namespace VisualCampi
{
    public partial class App : Application
    {
    }
    /// <summary>
    /// Both arrays are allocated once with 16 slots, each null until some code assigns it.
    /// </summary>
    public static class monitor
    {
        public static string[] qualemonitor = new string[16];
        public static string[] campi = new string[16];
    }
    public static class GestionePiattelli
    {
        /// <summary>
        /// Integer slots start at zero and string slots at null, all 16 of each.
        /// </summary>
        public static int[] glocampo = new int[16];
        public static string[] glocampi = new string[16];

    }
    public class PiattelliClass
    {
        /// <summary>
        /// Each instance allocates its own zeroed buffers of 66, 1, 66, 29 and 2 bytes; the sizes
        /// are fixed here and never grow.
        /// </summary>
        public byte[] Inviato = new byte[66];
        public byte[] Separatore = new byte[1];
        public byte[] Ricevuto = new byte[66];
        public byte[] PiattelliPre = new byte[29];
        public byte[] Carrello = new byte[2];
    }
    public class classifichelettura
    {
        public int anno { get; set; }
        public int gruppo { get; set; }
        public string descrizione { get; set; }
        public int gara { get; set; }
    }
    public class PiattelliClassNew
    {
        /// <summary>
        /// Only this member is a property; WPF binding paths resolve properties, so the remaining
        /// fields can be used from code but not bound by name.
        /// </summary>
        public string tipo { get; set; }
        public string campo = "";
        public string gara = "";
        public string specialita = "";
        public string batteria = "";
        public string squadra = "";
        public string serie = "";
        public string posizione = "";
        public string pettorale = "";
        public string tiratore = "";
        public string categoriaqualifica = "";
        public string piattelli = "";
        public string buoni = "";
        public string precedente = "";
    }
    public class GaraClass
    {
        public string tipo { get; set; }
        public string gara = "";
        public string anno = "";
        public string specialita = "";
        public string inizio = "";
        public string fine = "";
        public string descrizione1 = "";
        public string descrizione2 = "";
        public string codicesocieta = "";
        public string tt1 = "";
        public string tt2 = "";
        public string tt3 = "";
    }
}
