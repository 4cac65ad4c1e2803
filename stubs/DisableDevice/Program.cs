// Stand-in for C:\install\DisableDevice.exe, the Windows tool that enables or disables a device.
// It prints each call's arguments, appends them to DisableDevice.log beside it and exits 0; it
// exits 1 when the arguments are not a True/False flag followed by one or three device strings.
using System;
using System.IO;

static class Program {
    static int Main(string[] args) {
        bool flag;
        bool valid = (args.Length == 2 || args.Length == 4) && bool.TryParse(args[0], out flag);
        string call = (valid ? "" : "refused: ") + string.Join(" ", Array.ConvertAll(args, a => "[" + a + "]"));
        Console.WriteLine("DisableDevice " + call);
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DisableDevice.log"), call + Environment.NewLine);
        return valid ? 0 : 1;
    }
}
