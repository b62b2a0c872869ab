/*
 * Checks for an installer in the updates folder beside the running executable and, if one is
 * there, stops the server and client processes, runs the installer silently into this program's
 * own directory, then restarts the server. Main makes its paths absolute from the executable's
 * location and calls TryUpdate. TryUpdate first makes sure it has administrator rights,
 * relaunching itself with the runas verb if it does not. Without /run, it copies itself to a
 * .temp.exe and starts that copy with /run, so the installer can overwrite the original executable
 * while the copy runs. Each message goes to the Application event log, a log file beside the
 * executable, and the console.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Security.Principal;
using System.Threading;
using System.Linq;
using System.ComponentModel;
using Microsoft.VisualBasic;

namespace cpupdater
{
    static class Module1
    {
        /// <summary>
        /// Event source name; LogMsg registers it under the Application log the first time it is
        /// missing.
        /// </summary>
        const string LOGSOURCE = "cp30c.updater";
        static EventLog Log;
        static string ThisProg;
        const string MSGPFX = "CirrusPrint Client ";
        static string LogFile;
        static StreamWriter LogWriter;
        /// <summary>
        /// Relative to the executable's folder; Main prefixes that folder, so this must be resolved
        /// before TryUpdate reads it.
        /// </summary>
        static string Installer = @"updates\cp30c.setup.exe";

        [STAThread]
        public static void Main()
        {
            ThisProg = Process.GetCurrentProcess().MainModule.FileName;
            Log = new EventLog("Application");
            Log.Source = LOGSOURCE;
            LogFile = Path.GetDirectoryName(ThisProg) + @"\cpupdater.log";
            Installer = Path.GetDirectoryName(ThisProg) + @"\" + Installer;

            try
            {
                // Only the first launch clears the log, so the /run copy appends to the same file;
                // a missing or locked file is ignored.
                if (!(ArgExists("run")))
                {
                    File.Delete(LogFile);
                }
            }
            catch (Exception ex)
            {
            }

            TryUpdate();

            // /pause keeps the console window open until a key is pressed.
            if (ArgExists("pause"))
            {
                Console.Write("Press a key ");
                Console.ReadKey();
            }
        }

        public static void TryUpdate()
        {
            // A non-elevated instance only starts an elevated copy of itself and returns, and that
            // copy repeats the whole flow. Failure is logged only when the relaunch could not be
            // started at all.
            if (!IsAdminUser())
            {
                if (!RunAsAdmin())
                {
                    LogMsg("Unable to run as adminstrator");
                }
                return;
            }

            if (!File.Exists(Installer))
            {
                LogMsg(MSGPFX + "update: no installer present");
                return;
            }

            if (ArgExists("run"))
            {
                LogMsg(MSGPFX + "Starting automatic update process");
                // The installer runs only after the server stopped and every client process ended.
                // The server is restarted whenever the stop succeeded, even if StopProgs or the
                // installer failed.
                if (StopServer())
                {
                    if (StopProgs())
                    {
                        RunInstaller();
                    }
                    LogMsg(MSGPFX + "Starting server back up");
                    Process.Start(Path.GetDirectoryName(ThisProg) + @"\cp30c.exe", "/start");
                }
            }
            else
            {
                // For example, C:\app\cpupdater.exe gives C:\app\cpupdater.temp.exe; any older
                // copy is deleted before the bytes are written.
                string updater = 
                    ThisProg.Replace(".exe", "") + ".temp.exe";
                if (File.Exists(updater))
                {
                    File.Delete(updater);
                }
                File.WriteAllBytes(updater, File.ReadAllBytes(ThisProg));
                // Starting at index 1 skips the program path. Arguments containing spaces are
                // re-quoted, and the leading /run makes the copy take the update branch.
                string args = "/run ";
                string arg = "";
                if (Environment.GetCommandLineArgs().Length > 0)
                {
                    for (int i = 1; i < Environment.GetCommandLineArgs().Length; ++i)
                    {
                        arg = Environment.GetCommandLineArgs()[i];
                        if (arg.Contains(" "))
                        {
                            arg = "\"" + arg + "\"";
                        }
                        args = args + arg + " ";
                    }
                }

                Process.Start(updater, args);
            }



        }


        public static void LogMsg(string msg)
        {
            try
            {

                // Registering a source needs administrator rights; the five-second sleep gives the
                // registration time before it is checked again. Each sink has its own catch, so a
                // logging failure never stops the update.
                if (!EventLog.SourceExists(LOGSOURCE))
                {
                    EventLog.CreateEventSource(LOGSOURCE, "Application");
                    Thread.Sleep(5000);
                }
                if (EventLog.SourceExists(LOGSOURCE))
                {
                    Log.WriteEntry(msg);
                }

            }
            catch (Exception ex)
            {
            }

            try
            {

                File.AppendAllText(LogFile, msg + "\r\n");

            }
            catch (Exception ex)
            {
            }

            Console.WriteLine(msg);
        }

        public static bool StopServer()
        {
            try
            {
                // Asks the server executable to stop itself and waits for that command to exit,
                // then polls for its http process to disappear.
                Process.Start(Path.GetDirectoryName(ThisProg) + @"\cp30c.exe", "/stop").WaitForExit();
            }
            catch (Exception ex)
            {
                LogMsg(MSGPFX + "Error stopping service " + ex.Message);
                return false;
            }
            var procs = Process.GetProcessesByName("cp30c.http");
            int count = 0;
            // Polls every 250 ms. On the 41st check count exceeds 40 after 40 sleeps, so the wait
            // is about ten seconds before giving up.
            while (procs.Length > 0)
            {
                procs = Process.GetProcessesByName("cp30c.http");
                if (procs.Length == 0)
                {
                    break;
                }
                count = count + 1;
                if (count > 40)
                {
                    break;
                }

                Thread.Sleep(250);
            }

            if (procs.Length == 0)
            {
                LogMsg(MSGPFX + "service process stopped");
                return true;
            }
            else
            {
                LogMsg(MSGPFX + "service process did not stop");
                return false;
            }

        }

        public static bool StopProgs()
        {
            // Client processes are killed outright. The first one that cannot be killed aborts
            // with false, leaving any earlier ones already ended.
            var procs = Process.GetProcessesByName("cpprint");
            for (int i = 0; i < procs.Length; i++)
            {
                var proc = procs[i];
                try
                {
                    proc.Kill();
                    proc.WaitForExit();
                    LogMsg(MSGPFX + "killed cpprint.exe " + proc.Id);
                }
                catch (Exception ex)
                {
                    LogMsg(MSGPFX + "unable to kill cpprint.exe " + proc.Id);
                    return false;
                }

            }

            // Remaining cp30c instances get one second to close through their main window before
            // being killed.
            procs = Process.GetProcessesByName("cp30c");
            for (int i = 0; i < procs.Length; i++)
            {
                var proc = procs[i];
                try
                {
                    proc.CloseMainWindow();
                    Thread.Sleep(1000);
                    if (!proc.HasExited)
                    {
                        proc.Kill();
                        proc.WaitForExit();
                    }
                    LogMsg(MSGPFX + "closed or killed cp30c.exe " + proc.Id);
                }
                catch (Exception ex)
                {
                    LogMsg(MSGPFX + "unable to kill cp30c.exe " + proc.Id);
                    return false;
                }

            }

            return true;


        }

        public static bool RunInstaller()
        {
            try
            {
                // /dir points at this executable's own folder, so the installer replaces the files
                // in place. The exit code is only logged; true means the installer started and
                // finished.
                Process proc = Process.Start(Installer,
                    "/SILENT /NORESTART /SUPPRESSMSGBOXES /SP " + @"/dir=""" + 
                    Path.GetDirectoryName(ThisProg) + @"""");
                proc.WaitForExit();
                LogMsg(MSGPFX + "ran installer process, exit code=" + proc.ExitCode);
            }
            catch (Exception ex)
            {
                LogMsg(MSGPFX + "error running installer process " + ex.Message);
                return false;
            }

            return true;
        }

        // tests for argument in program run command line. Case insensitive.
        // argname may be with or without leading - or /
        internal static bool ArgExists(string argname)
        {
            // Strips one leading - or / and lowercases, then compares whole arguments.
            // ArgExists("/Run") matches "-RUN" or "/run", but not "run" or "/run=1".
            if (Strings.InStr("-/", Strings.Left(argname, 1)) > 0)
                argname = Strings.Mid(argname, 2);
            argname = Strings.LCase(argname);
            string[] cmdlineArgs = System.Environment.GetCommandLineArgs();
            foreach (string cmdarg in cmdlineArgs)
                if (Strings.LCase(cmdarg) == "-" + argname)
                    return true;
                else if (Strings.LCase(cmdarg) == "/" + argname)
                    return true;
            return false;
        }

        // returns arg value in string, or "" if empty or not present
        // argname may be with or without leading - or /
        internal static string ArgValue(string argname)
        {
            // Returns the argument after the matching flag. The loop stops one short of the end,
            // so a flag given as the last argument yields "". For example, "/dir x" gives "x".
            if (System.Environment.GetCommandLineArgs().Length < 2)
            {
                return "";
            }

            if (Strings.InStr("-/", Strings.Left(argname, 1)) > 0)
                argname = Strings.Mid(argname, 2);
            argname = Strings.LCase(argname);
            string[] cmdlineArgs = System.Environment.GetCommandLineArgs();
            for (int i = 0; i < cmdlineArgs.Length - 1; i++)
            {
                string arg = cmdlineArgs[i];
                if (Strings.LCase(arg) == "-" + argname | Strings.LCase(arg) == "/" + argname)
                {
                    return cmdlineArgs[i + 1];
                }
            }

            return "";
        }


        // tests for administrator, true if administrator
        internal static bool IsAdminUser()
        {
            bool bIsUserAdmin = false;
            WindowsIdentity identity = WindowsIdentity.GetCurrent();
            WindowsPrincipal principal = new WindowsPrincipal(identity);


            // Administrator means membership in the built-in Administrators role, or a token owner
            // that is the domain or enterprise admins group.
            if (principal.IsInRole(WindowsBuiltInRole.Administrator))
            {
                bIsUserAdmin = true;
            }
            else if (identity.Owner.IsWellKnown(WellKnownSidType.AccountDomainAdminsSid))
            {
                bIsUserAdmin = true;
            }
            else if (identity.Owner.IsWellKnown(WellKnownSidType.AccountEnterpriseAdminsSid))
            {
                bIsUserAdmin = true;
            }

            return bIsUserAdmin;
        }

        // runs app as administrator
        public static bool RunAsAdmin()
        {
            // Relaunches this same executable with the original arguments, re-quoted as in
            // TryUpdate. UseShellExecute is needed for the runas verb, and true means only that
            // the process started, not that it finished.
            ProcessStartInfo proc = new ProcessStartInfo(ThisProg);
            string arg = "";
            proc.UseShellExecute = true;

            // Add any command line arguments.
            if (System.Environment.GetCommandLineArgs().Length > 0)
            {
                for (int i = 1; i < System.Environment.GetCommandLineArgs().Length; ++i)
                {
                    arg = System.Environment.GetCommandLineArgs()[i];
                    if (arg.Contains(" "))
                        arg = @"""" + arg + @"""";
                    
                    proc.Arguments += arg + " ";
                }
            }


            proc.Verb = "runas";
            try
            {
                Process.Start(proc);
                return true;
            }
            catch (Exception ex)
            {
                return false;
            }

        }

    }
}
