// Host example: the workplace launcher with Revit's part, on the Revit stand-in (stubs/RevitAPI).
// It writes the package path to Project\TempProject\edu.ini of the system folder, loads the exam
// add-in UIClass.RibbonAddClass from UIClass.dll as Revit loads an add-in, starts it, raises
// ApplicationInitialized, then does what Revit does for its user, one typed command a line, while
// the WinForms message loop runs so that the exam clock ticks and dialogs show.
// Usage: WorkPlace <package path>
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Reflection;
using System.Threading;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using EduAPI;
using EduAPI.Net;

[assembly: AssemblyVersion("1.0.0.0")]
[assembly: AssemblyFileVersion("1.0.0.0")]

namespace WorkPlace
{
    static class Program
    {
        /// <summary>
        /// Printed once at startup and again for any word that is not a command.
        /// </summary>
        const string Help = "commands: open <file> | save | saveas <file> | import <file> | link <file> | run <assembly> <class> | close | quit";
        /// <summary>
        /// Both fields are set once in Main before the loop and shared with Run.
        /// </summary>
        static Application app;
        static UIApplication uiApp;

        /// <summary>
        /// WinForms needs a single-threaded apartment on the thread that pumps its messages and
        /// shows its dialogs.
        /// </summary>
        [STAThread]
        static int Main(string[] args)
        {
            if (args.Length == 0)
            {
                Console.WriteLine("usage: WorkPlace <package path>");
                return 1;
            }
            // Written before the add-in starts, with the full path, so the value holds whatever
            // folder the add-in later works from.
            TextLoader.CreateByPath(EduModule.SystemPath + @"Project\TempProject\edu.ini").SetParam("ProjectPath", Path.GetFullPath(args[0]));
            app = new Application();
            uiApp = new UIApplication(app);
            var uiControlled = new UIControlledApplication(app, new AddInId(new Guid("6A1F3C2E-5B7D-4E8A-9C0B-1D2E3F405162")));
            // As Revit does with an add-in manifest: the assembly path and the full class name.
            string dll = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UIClass.dll");
            // CreateInstance gives null for a class it cannot find, and then OnStartup throws; a
            // class that is not an IExternalApplication fails at the cast.
            var addIn = (IExternalApplication)Assembly.LoadFrom(dll).CreateInstance("UIClass.RibbonAddClass");
            addIn.OnStartup(uiControlled);
            // Raised only after OnStartup, so handlers the add-in registered there receive it.
            app.RaiseApplicationInitialized();
            Console.WriteLine("Revit " + app.VersionNumber + " (stand-in), system folder: " + EduModule.SystemPath);
            // With no active document this prints "model: " and nothing after it.
            Console.WriteLine("model: " + uiApp.ActiveUIDocument?.Document.PathName);
            Console.WriteLine(Help);

            // Console.ReadLine blocks, so input is read on another thread while this one keeps
            // pumping messages; the queue passes lines between the two threads.
            var lines = new ConcurrentQueue<string>();
            new Thread(() =>
            {
                string l;
                while ((l = Console.ReadLine()) != null) lines.Enqueue(l);
                // End of input queues "quit", so the loop ends even when stdin closes.
                lines.Enqueue("quit");
            }) { IsBackground = true }.Start();
            while (true)
            {
                // Each pass handles pending window messages, so timers tick and dialogs respond
                // between commands.
                System.Windows.Forms.Application.DoEvents();
                ExternalEvent.ExecutePending(uiApp);
                if (!lines.TryDequeue(out var line))
                {
                    // With nothing queued, the loop waits 20 ms so it does not spin at full CPU.
                    Thread.Sleep(20);
                    continue;
                }
                line = line.Trim();
                if (line == "quit") break;
                // A failing command only prints its exception type and message, and the loop goes
                // on.
                try { Run(line); }
                catch (Exception ex) { Console.WriteLine(ex.GetType().Name + ": " + ex.Message); }
            }
            addIn.OnShutdown(uiControlled);
            Console.WriteLine("shut down");
            return 0;
        }

        static void Run(string line)
        {
            // Splits at the first space only: "saveas My Model.rvt" gives "saveas" and "My
            // Model.rvt", so paths may contain spaces.
            string[] words = line.Split(new[] { ' ' }, 2);
            string arg = words.Length > 1 ? words[1].Trim() : "";
            // A relative path is taken from the current folder; an absolute one is passed as typed.
            string path = arg == "" || Path.IsPathRooted(arg) ? arg : Path.GetFullPath(arg);
            // Null when no document is active; save, saveas, import, link and close then throw,
            // and Main reports it.
            Document doc = uiApp.ActiveUIDocument?.Document;
            switch (words[0])
            {
                case "open":
                    Console.WriteLine("opened " + uiApp.OpenAndActivateDocument(ModelPathUtils.ConvertUserVisiblePathToModelPath(path), new OpenOptions(), false).Document.PathName);
                    break;
                case "save":
                    doc.Save();
                    Console.WriteLine("saved " + doc.PathName);
                    break;
                case "saveas":
                    doc.SaveAs(path);
                    Console.WriteLine("saved as " + doc.PathName);
                    break;
                case "import":
                    // The format is the extension without its dot, for example "dwg" for
                    // "plan.dwg"; a false result means a handler cancelled the import.
                    bool go = app.RaiseFileImporting(doc, path, Path.GetExtension(path).TrimStart('.'));
                    Console.WriteLine("import of " + path + (go ? " goes ahead" : " was cancelled"));
                    break;
                case "link":
                    RevitLinkInstance link;
                    using (var t = new Transaction(doc, "Link"))
                    {
                        t.Start();
                        var type = RevitLinkType.Create(doc, ModelPathUtils.ConvertUserVisiblePathToModelPath(path), new RevitLinkOptions(false));
                        link = RevitLinkInstance.Create(doc, type.ElementId);
                        t.Commit();
                    }
                    // Checked after the commit, so a link removed while the transaction was
                    // committed is reported.
                    Console.WriteLine(doc.GetElement(link.Id) != null ? "linked" : "the link was removed");
                    break;
                case "run":
                    // Takes the assembly file, resolved against the program folder, then the full
                    // class name; with no class name, parts[1] throws.
                    string[] parts = arg.Split(new[] { ' ' }, 2);
                    string assembly = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, parts[0]);
                    var command = (IExternalCommand)Assembly.LoadFrom(assembly).CreateInstance(parts[1].Trim());
                    string message = "";
                    Console.WriteLine(parts[1].Trim() + ": " + command.Execute(new ExternalCommandData(uiApp), ref message, new ElementSet()) + " " + message);
                    break;
                case "close":
                    // False closes the document without saving it.
                    doc.Close(false);
                    Console.WriteLine("closed");
                    break;
                default:
                    Console.WriteLine(Help);
                    break;
            }
        }
    }
}
