// Stand-in for the kiosk's PodMonitor service, the Windows service that watches and controls the
// kiosk's shell, touch, monitor, Internet Explorer, hardware disabler and update service. It hosts
// IPodMonitorWCF on 127.0.0.1 with a BasicHttpBinding, keeps the state each call sets and prints
// each call. Usage: PodMonitorService.exe [TEMPERATURE] [ADDRESS]
using System;
using System.Globalization;
using System.Linq;
using System.Net;
using System.ServiceModel;
using System.Threading;
using PodKiosk.PodMonitorWCF;

namespace PodMonitorServiceStub {
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class PodMonitorService : IPodMonitorWCF {
        public const string DefaultAddress = "http://127.0.0.1:8734/PodMonitor";

        public bool HardwareDisablerStopped, TouchDisabled, TabletMonitorOff, IEEnabled, UpdateServiceDisabled;
        public bool ShellCheckedIn, ShellIsLoaded, BrowserLoaded;
        public Guid CheckedKiosk;
        readonly float temperature;

        public PodMonitorService(float temperature) {
            this.temperature = temperature;
        }

        static bool Print(string call) {
            Console.WriteLine(call);
            return true;
        }

        public bool StopHardwareDisabler(bool StopDisabler) {
            HardwareDisablerStopped = StopDisabler;
            return Print("StopHardwareDisabler " + StopDisabler);
        }

        public bool ShellCheckIn() {
            ShellCheckedIn = true;
            return Print("ShellCheckIn");
        }

        public bool ShellDisableTouch(bool setDisabled) {
            TouchDisabled = setDisabled;
            return Print("ShellDisableTouch " + setDisabled);
        }

        public bool ShellLoaded() {
            ShellIsLoaded = true;
            return Print("ShellLoaded");
        }

        public bool ShellBrowserLoaded() {
            BrowserLoaded = true;
            return Print("ShellBrowserLoaded");
        }

        public bool TabletMonitorIsOff(bool flag) {
            TabletMonitorOff = flag;
            return Print("TabletMonitorIsOff " + flag);
        }

        public bool DisableUpdateService() {
            UpdateServiceDisabled = true;
            return Print("DisableUpdateService");
        }

        public void EnableIE() {
            Print("EnableIE");
            IEEnabled = true;
        }

        public void DisableIE() {
            Print("DisableIE");
            IEEnabled = false;
        }

        // True when every listed web site answers an HTTP request, whatever its status.
        public bool CheckNetworkStatus(Guid KioskGuid, string[] websites) {
            CheckedKiosk = KioskGuid;
            Print("CheckNetworkStatus " + KioskGuid + " " + string.Join(" ", websites));
            return websites.All(Answers);
        }

        static bool Answers(string website) {
            try {
                WebRequest request = WebRequest.Create(website);
                request.Timeout = 10000;
                request.GetResponse().Close();
                return true;
            }
            catch (WebException e) {
                return e.Response != null;
            }
        }

        public float GetTemperature() {
            Print("GetTemperature");
            return temperature;
        }

        public static ServiceHost Open(PodMonitorService service, string address) {
            ServiceHost host = new ServiceHost(service, new Uri(address));
            host.AddServiceEndpoint(typeof(IPodMonitorWCF), new BasicHttpBinding(), "");
            host.Open();
            return host;
        }

        static void Main(string[] args) {
            float temperature = args.Length > 0 ? float.Parse(args[0], CultureInfo.InvariantCulture) : 40.5f;
            string address = args.Length > 1 ? args[1] : DefaultAddress;
            Open(new PodMonitorService(temperature), address);
            Console.WriteLine("PodMonitor stand-in listening on " + address);
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
