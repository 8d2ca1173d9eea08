// Stand-in for System.ServiceProcess.ServiceController, whose Status Mono does not implement: it
// reads a service's state from the service control (sc, stubs/sc here) with `sc query NAME`. Only
// what the manager calls of it.
using System;
using System.ServiceProcess;
using System.Text.RegularExpressions;

namespace TorsaVo {
    public class ServiceController : IDisposable {
        private readonly string _serviceName;

        public ServiceController(string name) {
            _serviceName = name;
        }

        /// <summary>
        /// The state sc reports ("STATE : 4  RUNNING"); throws, as Windows does, for a service that
        /// is not installed.
        /// </summary>
        public ServiceControllerStatus Status {
            get {
                if (Service.Sc("query " + _serviceName, out string output) != 0) {
                    throw new InvalidOperationException("Service " + _serviceName + " was not found on computer '.'.");
                }
                return (ServiceControllerStatus)int.Parse(Regex.Match(output, @"STATE\s*:\s*(\d+)").Groups[1].Value);
            }
        }

        public void Dispose() {
        }
    }
}
