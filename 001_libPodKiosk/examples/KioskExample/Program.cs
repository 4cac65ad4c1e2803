// Loads the kiosk config (a first run, then again) and turns the listed devices off and on
// through libPodKiosk, with the DisableDevice.exe stand-in (stubs/DisableDevice).
using System;
using System.Diagnostics;
using System.IO;
using libPodKiosk;

static class Program {
    static void Main() {
        // Mono finds C:\install\DisableDevice.exe as /install/DisableDevice.exe, then runs it as
        // "mono C:\install\DisableDevice.exe", a file name in the working folder, as are the
        // other c:\install\ paths. The stand-in logs its calls beside that copy.
        Directory.CreateDirectory("/install");
        File.Copy("DisableDevice.exe", "/install/DisableDevice.exe", true);
        Process.Start("chmod", "+x /install/DisableDevice.exe").WaitForExit();
        File.Copy("DisableDevice.exe", "C:\\install\\DisableDevice.exe", true);
        File.Delete("DisableDevice.log");
        File.Delete("c:\\install\\config.ini");

        Config config = Config.ConfigFile;
        Print("First run", config);
        config.LoadConfig();
        Print("Loaded again", config);

        File.WriteAllLines("C:\\install\\DisableDevices.txt", new[] {
            "USB\\VID_0EEF&PID_0001",
            "HID\\VID_0EEF&PID_0001&MI_00|Touch \"Digitizer\"|ROOT\\HID" });
        DisableHardware.StopHardware(true);
        DisableHardware.StopHardware(false);
        Console.WriteLine("DisableDevice.exe was called with:");
        Console.Write(File.ReadAllText("DisableDevice.log"));
    }

    static void Print(string title, Config config) {
        Console.WriteLine(title + ": RebootTime " + config.RebootTime + ", Url " + config.Url + ", KioskGUID " + config.KioskGUID
            + ", Focus " + config.FocusOverride + " " + config.FocusStart + " " + config.FocusMax + " " + config.FocusStep);
    }
}
