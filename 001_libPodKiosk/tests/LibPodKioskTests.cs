using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using libPodKiosk;
using log4net;
using log4net.Appender;
using Xunit;

// Config and DisableHardware use c:\install\ paths: file names in the working folder under Mono,
// and /install/DisableDevice.exe for the tool that Process.Start finds (see the README).
public class LibPodKioskTests {
    const string ConfigIni = "c:\\install\\config.ini";
    const string DeviceList = "C:\\install\\DisableDevices.txt";

    public LibPodKioskTests() {
        Directory.CreateDirectory("/install");
        File.Copy("DisableDevice.exe", "/install/DisableDevice.exe", true);
        // The copy must be executable before Process.Start can launch it.
        Process.Start("chmod", "+x /install/DisableDevice.exe").WaitForExit();
        File.Copy("DisableDevice.exe", "C:\\install\\DisableDevice.exe", true);
        // Removing the log means each test reads only the calls it made itself.
        File.Delete("DisableDevice.log");
        // Without a device list StopHardware runs nothing, which WithNoDeviceListNothingRuns
        // depends on.
        File.Delete(DeviceList);
    }

    /// <summary>
    /// Writes the given lines as config.ini and loads them, so each call fully replaces the file.
    /// </summary>
    static Config Load(params string[] lines) {
        Config config = Config.ConfigFile;
        File.WriteAllLines(ConfigIni, lines);
        config.LoadConfig();
        return config;
    }

    [Fact]
    public void FirstRunWritesTheDefaultsAndTheNextLoadReusesTheId() {
        Config config = Config.ConfigFile;
        File.Delete(ConfigIni);
        config.LoadConfig();
        Guid id = config.KioskGUID;
        Assert.NotEqual(Guid.Empty, id);
        Assert.Equal(3, config.RebootTime);
        Assert.Equal("http://deposits.example/webserver/lockdownkiosk.aspx?KioskID=" + id, config.Url);
        // The first run writes four lines in this order: base URL, the new GUID, the reboot time 3
        // and 1000.
        Assert.Equal(new[] { "http://deposits.example/webserver/lockdownkiosk.aspx", id.ToString(), "3", "1000" }, File.ReadAllLines(ConfigIni));

        // The second load reads the file just written, so the GUID is kept rather than made again.
        config.LoadConfig();
        Assert.Equal(id, config.KioskGUID);
        Assert.Equal("http://deposits.example/webserver/lockdownkiosk.aspx?KioskID=" + id, config.Url);
    }

    [Fact]
    public void LinesAreReadInTheOrderOfConfigFormat() {
        // The focus settings keep their values unless the file has more than four lines.
        Config config = Load("http://kiosk/page.aspx", "Kiosk-7", "5", "1000");
        Assert.Equal(5, config.RebootTime);
        Assert.Equal("http://kiosk/page.aspx?KioskID=Kiosk-7", config.Url);
        // "Kiosk-7" is not a GUID, so KioskGUID stays empty while the URL still carries the raw
        // text.
        Assert.Equal(Guid.Empty, config.KioskGUID);
        Assert.False(config.FocusOverride);
        Assert.Equal(0, config.FocusStart + config.FocusMax + config.FocusStep);

        // A focus line that the file lacks keeps its value.
        config = Load("http://kiosk/page.aspx", "Kiosk-7", "5", "1000", "True", "10");
        Assert.True(config.FocusOverride);
        Assert.Equal(new[] { 10, 0, 0 }, new[] { config.FocusStart, config.FocusMax, config.FocusStep });

        Guid id = Guid.NewGuid();
        config = Load("http://kiosk/page.aspx", id.ToString(), "4", "1000", "True", "10", "90", "5");
        Assert.Equal(id, config.KioskGUID);
        Assert.True(config.FocusOverride);
        Assert.Equal(new[] { 10, 90, 5 }, new[] { config.FocusStart, config.FocusMax, config.FocusStep });
    }

    [Fact]
    public void StopHardwareRunsTheToolOncePerListedDevice() {
        File.WriteAllLines(DeviceList, new[] { "USB\\VID_1", "HID\\VID_2|Touch \"Digitizer\"|ROOT" });
        DisableHardware.StopHardware(true);
        DisableHardware.StopHardware(false);
        // StopHardware(true) passes False to the tool and StopHardware(false) passes True. Each
        // pipe-separated field becomes its own argument, with its quotes kept.
        Assert.Equal(new[] {
            "[False] [USB\\VID_1]", "[False] [HID\\VID_2] [Touch \"Digitizer\"] [ROOT]",
            "[True] [USB\\VID_1]", "[True] [HID\\VID_2] [Touch \"Digitizer\"] [ROOT]" }, File.ReadAllLines("DisableDevice.log"));
    }

    [Fact]
    public void ANonZeroExitCodeIsLoggedAsAnError() {
        // Single requires exactly one MemoryAppender in the log4net configuration.
        MemoryAppender memory = LogManager.GetRepository().GetAppenders().OfType<MemoryAppender>().Single();
        // In place of the stand-in, a tool that exits with 1.
        File.WriteAllText("/install/DisableDevice.exe", "#!/bin/sh\nexit 1\n");
        File.WriteAllLines(DeviceList, new[] { "c" });
        // Clearing the appender limits the comparison to this call's events.
        memory.Clear();
        DisableHardware.StopHardware(true);
        string[] messages = memory.GetEvents().Select(e => e.Level + " " + e.RenderedMessage).ToArray();
        // The error names the tool path, the flag and the device in quotes.
        Assert.Equal(new[] {
            "INFO Stop Hardware",
            "ERROR Disable Device has exited with an error. For more details check the event log. C:\\install\\DisableDevice.exe False \"c\"" }, messages);
    }

    [Fact]
    public void WithNoDeviceListNothingRuns() {
        DisableHardware.StopHardware(true);
        Assert.False(File.Exists("DisableDevice.log"));
    }
}
