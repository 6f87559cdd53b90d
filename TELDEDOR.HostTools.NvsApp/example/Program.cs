/*
 * Shows NvsOptionsDialog modally, then prints its DialogResult and the value of each of its own
 * public properties.
 */
using System;
using System.Reflection;
using System.Windows.Forms;
using TELDEDOR.HostTools.NvsApp;

static class Program
{
    [STAThread]
    static void Main()
    {
        using (var dialog = new NvsOptionsDialog())
        {
            Console.WriteLine("DialogResult = " + dialog.ShowDialog());
            // DeclaredOnly skips the properties inherited from Form and Control.
            foreach (var p in typeof(NvsOptionsDialog).GetProperties(BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly))
                Console.WriteLine(p.Name + " = " + p.GetValue(dialog));
        }
    }
}
