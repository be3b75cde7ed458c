/*
 * Locates the source root by walking up from the test binary's folder to PELVIFEN.sln, gives
 * unique temporary folders, and runs external programs with a two-minute limit.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace PELVIFEN.Tests
{
    /// <summary>
    /// The laid-out install folder (out/), fresh temporary folders, and programs run as a user runs them.
    /// </summary>
    public static class TestPaths
    {
        public static readonly string Root = FindRoot();
        public static readonly string Out = Path.Combine(Root, "out");

        private static string FindRoot()
        {
            DirectoryInfo folder = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            // If no ancestor holds PELVIFEN.sln, Parent becomes null and the loop throws.
            while (!File.Exists(Path.Combine(folder.FullName, "PELVIFEN.sln")))
                folder = folder.Parent;
            return folder.FullName;
        }

        public static string NewFolder()
        {
            // A GUID in format N, 32 hex digits, makes each folder name unique.
            string folder = Path.Combine(Path.GetTempPath(), "pelvifen-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }

        public static void Run(string program, string arguments)
        {
            using (Process process = Process.Start(new ProcessStartInfo(program, arguments) { UseShellExecute = false }))
            {
                // After two minutes the process is killed; any non-zero exit code then throws with
                // the command line.
                if (!process.WaitForExit(120000))
                    process.Kill();
                if (process.ExitCode != 0)
                    throw new Exception(program + " " + arguments + " exited with " + process.ExitCode);
            }
        }
    }
}
