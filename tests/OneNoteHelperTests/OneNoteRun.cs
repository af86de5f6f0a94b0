/*
 * Starts OneNoteHelper.exe under mono with the given arguments plus a -log file, waits for it to
 * end, and keeps the exit code and log text for the assertions. Each instance has its own temp
 * folder holding page.one.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace OneNoteHelperTests
{
    /// <summary>
    /// Starts OneNoteHelper.exe under Mono as the parent program does, in a fresh folder holding a
    /// page file, and hands back its exit code and log.
    /// </summary>
    class OneNoteRun
    {
        /// <summary>
        /// The GUID in the name gives each instance its own folder, so tests never see each other's
        /// targets or logs.
        /// </summary>
        public readonly string m_sFolder = Path.Combine(Path.GetTempPath(), "helpertests", Guid.NewGuid().ToString("N"));
        public readonly string m_sPage;
        public string m_sLog = "";
        public int m_nExitCode;

        public OneNoteRun()
        {
            Directory.CreateDirectory(m_sFolder);
            m_sPage = PathOf("page.one");
            File.WriteAllText(m_sPage, "Meeting notes");
        }

        public string PathOf(string sName)
        {
            return Path.Combine(m_sFolder, sName);
        }

        public void Run(params string[] saArgs)
        {
            // A new log name per call means m_sLog never holds text left over from an earlier run.
            string sLog = PathOf("log" + Guid.NewGuid().ToString("N") + ".htm");
            ProcessStartInfo oInfo = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OneNoteHelper.exe") + "\"");
            foreach (string sArg in saArgs)
            {
                oInfo.Arguments += " \"" + sArg + "\"";
            }
            oInfo.Arguments += " -log \"" + sLog + "\"";
            oInfo.UseShellExecute = false;
            oInfo.RedirectStandardOutput = true;
            // MONO_IOMAP=all makes Mono match file names case-insensitively and accept backslash
            // paths.
            oInfo.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (Process oProcess = Process.Start(oInfo))
            {
                // Stdout is drained before waiting, so a full pipe cannot stall the child while
                // the test waits for it to exit.
                oProcess.StandardOutput.ReadToEnd();
                oProcess.WaitForExit();
                m_nExitCode = oProcess.ExitCode;
            }
            // If the run wrote no log, m_sLog becomes empty rather than keeping the previous run's
            // text.
            m_sLog = File.Exists(sLog) ? File.ReadAllText(sLog) : "";
        }
    }
}
