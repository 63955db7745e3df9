/*
 * Starts the Windows Forms application by creating the main form, giving it a minimum size and a
 * caption built from the entry assembly's title and version, then running the message loop on it.
 * MainForm is a static field so that SetFormTitle can reach the form, which means it must be
 * assigned before SetFormTitle is called.
 */
using System;
using System.Reflection;
using System.Drawing;
using System.Windows.Forms;

namespace DrateRa
{
    static class Program
    {
        public static RalveZo.Form1 MainForm;
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            // This has to run before any window is created, so it stays ahead of the form
            // construction below.
            Application.SetCompatibleTextRenderingDefault(false);

            MainForm = new RalveZo.Form1();
            MainForm.MinimumSize = new System.Drawing.Size(735, 540);    // Added 04/02/2019 Fixed in Version 1.20

            SetFormTitle();
            Application.Run(MainForm);

        }


        private static void SetFormTitle()
        {
            // Changed 04/02/2019 Fixed in Version 1.20. Converted window title to method in Program.cs
            Assembly assembly = Assembly.GetEntryAssembly();
            var titleAttribute = (AssemblyTitleAttribute)GetAttribute(assembly, typeof(AssemblyTitleAttribute));
            // The caption name falls back from the title attribute to the assembly's simple name,
            // then to a fixed string when there is no entry assembly.
            String titleName = titleAttribute?.Title ?? assembly?.GetName().Name ?? "TorbeRel Cloud Bridge Application";

            var assemblyVersion = assembly?.GetName().Version;
            MainForm.Text = string.Format("{0} v{1}", titleName, assemblyVersion);
        }


        private static Attribute GetAttribute(Assembly assembly, Type attributeType)
        {
            // Only attributes declared directly on the assembly are read; the first match is
            // returned, or null when none exist.
            var attributes = assembly.GetCustomAttributes(attributeType, inherit: false);

            if (attributes.Length == 0)
                return null;

            return (Attribute)attributes[0];
        }
    }
}
