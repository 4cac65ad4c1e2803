// Calls every operation of the PodMonitor service through PodMonitorWCFClient; start the
// stand-in (stubs/PodMonitorService) first, as the README says.
using System;
using System.ServiceModel;
using PodKiosk.PodMonitorWCF;

static class Program {
    static void Main(string[] args) {
        string address = args.Length > 0 ? args[0] : "http://127.0.0.1:8734/PodMonitor";
        PodMonitorWCFClient client = new PodMonitorWCFClient(new BasicHttpBinding(), new EndpointAddress(address));
        Console.WriteLine("StopHardwareDisabler(true): " + client.StopHardwareDisabler(true));
        Console.WriteLine("ShellCheckIn: " + client.ShellCheckIn());
        Console.WriteLine("ShellDisableTouch(true): " + client.ShellDisableTouch(true));
        Console.WriteLine("ShellLoaded: " + client.ShellLoaded());
        Console.WriteLine("ShellBrowserLoaded: " + client.ShellBrowserLoaded());
        Console.WriteLine("TabletMonitorIsOff(false): " + client.TabletMonitorIsOff(false));
        Console.WriteLine("DisableUpdateService: " + client.DisableUpdateService());
        // EnableIE and DisableIE return nothing, so only completion is printed.
        client.EnableIE();
        Console.WriteLine("EnableIE: done");
        client.DisableIE();
        Console.WriteLine("DisableIE: done");
        Guid kiosk = Guid.NewGuid();
        Console.WriteLine("CheckNetworkStatus(" + address + "): " + client.CheckNetworkStatus(kiosk, new[] { address }));
        Console.WriteLine("CheckNetworkStatus(" + address + ", http://127.0.0.1:9/): " + client.CheckNetworkStatus(kiosk, new[] { address, "http://127.0.0.1:9/" }));
        Console.WriteLine("GetTemperature: " + client.GetTemperature());
        client.Close();
    }
}
