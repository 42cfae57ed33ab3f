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

            new App().Run(new MainWindow());
        }
    }
}
