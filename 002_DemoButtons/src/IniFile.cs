/*
 * Every call rereads the whole file into a list of lines, finds the section header and then the
 * key inside it without regard to case, and any change rewrites the whole file in the system's
 * default encoding. A section runs from its header to the next line that starts with "[", with
 * trailing blank lines left outside it, so new keys land after its last non-blank line. Nothing is
 * cached between calls.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text;

/// <summary>
/// Settings file of [Section] headers and key=value lines, read and written in managed code.
/// Without a section the program's own name is the section. 002 and 003 compile this same file.
/// </summary>
public class IniFile
{
    readonly string path;
    readonly string programma = Assembly.GetExecutingAssembly().GetName().Name;

    public IniFile(string IniPath = null)
    {
        // A relative name is resolved against the current directory once, here, so later directory
        // changes do not move the file.
        path = new FileInfo(IniPath ?? programma + ".ini").FullName;
    }

    public string Read(string Key, string Section = null)
    {
        List<string> righe = Righe();
        int riga = TrovaChiave(righe, Section ?? programma, Key);
        // A missing section or key gives "" rather than null; the value is everything after the
        // first '=', untrimmed, so "a = 5" reads as " 5".
        return riga < 0 ? "" : righe[riga].Substring(righe[riga].IndexOf('=') + 1);
    }

    public void Write(string Key, string Value, string Section = null)
    {
        List<string> righe = Righe();
        string sezione = Section ?? programma;
        int riga = TrovaChiave(righe, sezione, Key);
        if (riga >= 0)
            righe[riga] = Key + "=" + Value;
        else
        {
            int inizio = TrovaSezione(righe, sezione);
            if (inizio < 0)
            {
                righe.Add("[" + sezione + "]");
                righe.Add(Key + "=" + Value);
            }
            else
                righe.Insert(FineSezione(righe, inizio), Key + "=" + Value);
        }
        File.WriteAllLines(path, righe, Encoding.Default);
    }

    public void DeleteSection(string Section = null)
    {
        List<string> righe = Righe();
        int inizio = TrovaSezione(righe, Section ?? programma);
        if (inizio < 0) return;
        righe.RemoveRange(inizio, FineSezione(righe, inizio) - inizio);
        File.WriteAllLines(path, righe, Encoding.Default);
    }

    List<string> Righe()
    {
        return File.Exists(path) ? new List<string>(File.ReadAllLines(path, Encoding.Default)) : new List<string>();
    }

    static int TrovaSezione(List<string> righe, string sezione)
    {
        return righe.FindIndex(r => r.Trim().Equals("[" + sezione + "]", StringComparison.OrdinalIgnoreCase));
    }

    static int FineSezione(List<string> righe, int inizio)
    {
        // Example: for ["[A]","x=1","","[B]"] with inizio 0, the first loop stops at 3 on "[B]"
        // and the second steps back to 2, so a new key goes right after x=1.
        int fine = inizio + 1;
        while (fine < righe.Count && !righe[fine].TrimStart().StartsWith("[")) fine++;
        while (fine > inizio + 1 && righe[fine - 1].Trim() == "") fine--;
        return fine;
    }

    static int TrovaChiave(List<string> righe, string sezione, string chiave)
    {
        int inizio = TrovaSezione(righe, sezione);
        if (inizio < 0) return -1;
        for (int i = inizio + 1; i < FineSezione(righe, inizio); i++)
        {
            int uguale = righe[i].IndexOf('=');
            // uguale > 0 skips lines with no '=' and lines that begin with one.
            if (uguale > 0 && righe[i].Substring(0, uguale).Trim().Equals(chiave, StringComparison.OrdinalIgnoreCase))
                return i;
        }
        return -1;
    }
}
