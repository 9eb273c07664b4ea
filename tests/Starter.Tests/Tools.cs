using System;
using System.Diagnostics;
using System.IO;
using System.Linq;

namespace Starter.Tests
{
    static class Tools
    {
        public static string NewFolder()
        {
            var dir = Path.Combine(Path.GetTempPath(), "starter-tests", Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        public static string Built(string name)
        {
            return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name);
        }

        /// <summary>
        /// Copies the test output (the programs and their libraries) into a new folder.
        /// </summary>
        public static string CopyPrograms()
        {
            var dir = NewFolder();
            foreach (var file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory))
                File.Copy(file, Path.Combine(dir, Path.GetFileName(file)));
            return dir;
        }

        /// <summary>
        /// Runs a program of the test output under Mono, pressing Return on its message boxes
        /// until it ends. Returns how many presses it took.
        /// </summary>
        public static int RunGui(string exe, string workingDirectory, params string[] args)
        {
            var info = new ProcessStartInfo("mono", "\"" + exe + "\" " + string.Join(" ", args.Select(a => "\"" + a + "\"")))
            {
                UseShellExecute = false,
                WorkingDirectory = workingDirectory
            };
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (var process = Process.Start(info))
            {
                var presses = PressReturnUntil(() => process.WaitForExit(1000));
                if (!process.HasExited)
                {
                    process.Kill();
                    throw new TimeoutException(exe + " did not end");
                }
                return presses;
            }
        }

        /// <summary>
        /// Presses Return once a second, from the fourth second on, until waitASecond tells that
        /// the work has ended or two minutes have passed. Returns how many presses it took.
        /// </summary>
        public static int PressReturnUntil(Func<bool> waitASecond)
        {
            var presses = 0;
            for (var i = 0; i < 120 && !waitASecond(); i++)
            {
                if (i < 3) continue;
                Process.Start(new ProcessStartInfo("xdotool", "key Return") { UseShellExecute = false }).WaitForExit();
                presses++;
            }
            return presses;
        }
    }
}
