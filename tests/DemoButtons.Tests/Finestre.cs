/*
 * A WinForms timer closes the modal message boxes that a button click opens, because the click
 * does not return until they are closed.
 */
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

/// <summary>Drives a form as a person would: shows it, clicks a button, and closes each message box, keeping its text.</summary>
static class Finestre
{
    public static T Controllo<T>(Form form, string nome) where T : Control
    {
        // The search also covers nested controls, and Single throws unless exactly one control has
        // that name.
        return (T)form.Controls.Find(nome, true).Single();
    }

    public static List<string> Clicca(Form form, string pulsante)
    {
        var messaggi = new List<string>();
        var timer = new Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                if (f.GetType().Name == "MessageBoxForm")
                {
                    // The text comes from a non-public field of the message box form, so this
                    // depends on that field's name.
                    messaggi.Add((string)f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f));
                    f.Close();
                }
        };
        timer.Start();
        if (!form.Visible) form.Show();
        Application.DoEvents();
        Controllo<Button>(form, pulsante).PerformClick();
        Application.DoEvents();
        timer.Stop();
        return messaggi;
    }
}
