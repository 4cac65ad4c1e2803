/*
 * Stops or restarts two named digitizer services, then disables or re-enables devices listed in a
 * text file by running an external program once per line. StopHardware drives both steps with one
 * flag. When stop is true it stops running services and passes False to the program, and when it
 * is false it starts stopped services and passes True. A static constructor configures log4net and
 * creates the shared logger before any member runs. Errors are logged per service and per device
 * run, and any exception outside those handlers ends that step.
 */
using System;
using log4net;
using System.Reflection;

namespace libPodKiosk {
    /// <summary>
    /// Provides a method to start and stop hardware
    /// </summary>
    public static class DisableHardware {
        public static ILog _log;

        static DisableHardware() {
            log4net.Config.XmlConfigurator.Configure();
            _log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        }

        // Stop or start the digitizer services, disable or enable the listed devices
        public static void StopHardware(bool stop) {
            _log.Info("Stop Hardware");
            StopServices(stop);
            // Services are handled before devices, and the flag is negated because the device
            // program takes an enable value rather than a stop value.
            ChangeHardwareStatus(!stop);
        }

        private static void StopServices(bool stop) {
            System.ServiceProcess.ServiceController service = null;
            try {
                System.ServiceProcess.ServiceController[] services = System.ServiceProcess.ServiceController.GetServices();
                for(int i = 0; i < services.Length; i++) {
                    service = null;
                    // Names must match exactly; a new controller is opened by name for each match,
                    // and every other service is skipped.
                    if(services[i].ServiceName == "PQMTDigitizer" || services[i].ServiceName == "MTDigitizer") {
                        service = new System.ServiceProcess.ServiceController(services[i].ServiceName);
                    }
                    if(service != null) {
                        // A service that fails to change is logged, and the loop goes on to the other.
                        try {
                            if(stop) {
                                // Only a Running service is stopped and only a Stopped one is
                                // started, so services in pending or paused states are left
                                // unchanged.
                                if(service.Status == System.ServiceProcess.ServiceControllerStatus.Running) {
                                    service.Stop();
                                    _log.Info("Stopped " + services[i].ServiceName);
                                }
                            }
                            if(!stop) {
                                if(service.Status == System.ServiceProcess.ServiceControllerStatus.Stopped) {
                                    service.Start();
                                    _log.Info("Started " + services[i].ServiceName);
                                }
                            }
                        }
                        catch(Exception e) {
                            _log.Error("Could not change " + services[i].ServiceName + ": " + e.Message);
                        }
                    }
                }
            }
            catch {
            }
        }

        private static string EscapeArgument(string value) {
            // Only double quotes are escaped with a backslash, so a token can sit inside a quoted
            // argument: a"b becomes a\"b.
            return value.Replace("\"", "\\\"");
        }

        private static void ChangeHardwareStatus(bool enable) {
            try {
                // Devices can have different status codes and each has a different
                // meaning. Exit codes specific to disabledevice can be found here:
                // http://msdn.microsoft.com/en-us/library/ms681382%28VS.85%29.aspx
                // The ones I have cared about so far have been: 0 (cool), 259 (enabled),
                // 267 (not present), no callback at all otherwise.
                int exitCode;
                string filePath = @"C:\install\DisableDevices.txt";
                char[] delimiter = { '|' };
                string[] tokens;

                // One start-info object is reused for every line, and its Arguments are
                // overwritten before each run.
                System.Diagnostics.ProcessStartInfo startInfo = new System.Diagnostics.ProcessStartInfo();

                // With no list file, no device is touched and nothing is logged.
                if(System.IO.File.Exists(filePath)) {
                    string[] lines = System.IO.File.ReadAllLines(filePath);
                    foreach(string line in lines) {
                        tokens = line.Split(delimiter);
                        // A line is accepted only with one or three fields; an empty line splits
                        // into one empty field and is still run.
                        if(tokens.Length == 1 || tokens.Length == 3) {
                            string argumentsPattern = string.Empty;

                            if(tokens.Length == 3) {
                                // bool.ToString yields True or False, so enable=true with fields
                                // x|y|z gives: True "x" "y" "z".
                                argumentsPattern = enable.ToString() + " \"" + EscapeArgument(tokens[0]) + "\" \"" + EscapeArgument(tokens[1]) + "\" \"" + EscapeArgument(tokens[2]) + "\"";
                            }
                            if(tokens.Length == 1) {
                                argumentsPattern = enable.ToString() + " \"" + EscapeArgument(tokens[0]) + "\"";
                            }

                            startInfo.Arguments = argumentsPattern;
                            startInfo.FileName = "C:\\install\\DisableDevice.exe";
                            startInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
                            startInfo.CreateNoWindow = false;

                            using(System.Diagnostics.Process process = System.Diagnostics.Process.Start(startInfo)) {
                                // Waiting for each run to exit makes devices change one at a time
                                // in file order.
                                process.WaitForExit();
                                exitCode = process.ExitCode;
                                // Only exit code 0 is logged as success; any other code is logged
                                // as an error.
                                if(exitCode == 0) {
                                    _log.Info("Disable Device ran successfully: " + startInfo.FileName + " " + startInfo.Arguments);
                                }
                                else {
                                    _log.Error("Disable Device has exited with an error. For more details check the event log. " + startInfo.FileName + " " + startInfo.Arguments);
                                }
                            }
                        }
                        else {
                            _log.Error("Wrong number of arguments for DisableDevice.exe: " + startInfo.FileName + " " + startInfo.Arguments);
                        }
                    }
                }
            }
            catch(Exception e) {
                // An exception here, such as an unreadable file or a program that cannot start,
                // ends processing of the remaining lines.
                _log.Error("Error disabling devices: " + e.Message + "\n" + e.StackTrace);
            }
        }
    }
}
