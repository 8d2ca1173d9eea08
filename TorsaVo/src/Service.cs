using System;
using System.Diagnostics;

namespace TorsaVo {
    /// <summary>
    /// Installs and starts, and stops and removes, a Windows service through the system's service
    /// control (sc).
    /// </summary>
    internal static class Service {
        /// <summary>
        /// Creates the service (an existing one is kept) and starts it; throws with "Unable to start
        /// this service" when it does not start.
        /// </summary>
        public static bool InstallService(string serviceName, string displayName, string description, string file) {
            Sc("create " + serviceName + " binPath= \"" + file + "\" DisplayName= \"" + displayName + "\" start= auto", out _);
            Sc("description " + serviceName + " \"" + description + "\"", out _);
            if (Sc("start " + serviceName, out string output) != 0) {
                throw new Exception("Unable to start this service.\r\n" + output);
            }
            return true;
        }

        /// <summary>
        /// Stops the service if it runs, and removes it.
        /// </summary>
        public static void UninstallService(string serviceName) {
            Sc("stop " + serviceName, out _);
            Sc("delete " + serviceName, out _);
        }

        internal static int Sc(string arguments, out string output) {
            var psi = new ProcessStartInfo("sc", arguments) {
                UseShellExecute = false,
                CreateNoWindow = true,
                RedirectStandardOutput = true
            };
            using (Process p = Process.Start(psi)) {
                output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return p.ExitCode;
            }
        }
    }
}
