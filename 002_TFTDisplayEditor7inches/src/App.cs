using System;
using System.Windows;

namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    /// The program's start: the application with its main window. A project file given on the
    /// command line (a double-clicked .ssd) is opened once the window has started.
    /// </summary>
    public class App : Application
    {
        [STAThread]
        public static void Main(string[] args)
        {
            if (args.Length > 0)
                Global.AppStartupProjectClickedName = args[0];

            // The editor keeps a floor preview window that may never be shown: the program ends
            // with the main window, not with the last window
            new App() { ShutdownMode = ShutdownMode.OnMainWindowClose }.Run(new MainWindow());
        }
    }
}
