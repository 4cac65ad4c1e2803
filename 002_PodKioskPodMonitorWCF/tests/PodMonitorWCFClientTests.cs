/*
 * Tests PodMonitorWCFClient end to end. For each test, a new PodMonitorService with temperature
 * 37.25 is hosted on loopback, and a client is pointed at it. Dispose closes the client first,
 * then the host. Tests read the service object's fields directly after each call; this works
 * because the host serves this same instance.
 */
using System;
using System.ServiceModel;
using PodKiosk.PodMonitorWCF;
using PodMonitorServiceStub;
using Xunit;

// Each call goes through PodMonitorWCFClient to the PodMonitor stand-in hosted on loopback.
public class PodMonitorWCFClientTests : IDisposable {
    const string Address = "http://127.0.0.1:8744/PodMonitor";
    readonly PodMonitorService service = new PodMonitorService(37.25f);
    readonly ServiceHost host;
    readonly PodMonitorWCFClient client = new PodMonitorWCFClient(new BasicHttpBinding(), new EndpointAddress(Address));

    public PodMonitorWCFClientTests() {
        host = PodMonitorService.Open(service, Address);
    }

    public void Dispose() {
        client.Close();
        host.Close();
    }

    [Fact]
    public void FlagsReachTheServiceBothWays() {
        Assert.True(client.StopHardwareDisabler(true));
        Assert.True(client.ShellDisableTouch(true));
        Assert.True(client.TabletMonitorIsOff(true));
        // Each flag argument arrives unchanged in the matching service field.
        Assert.Equal(new[] { true, true, true }, new[] { service.HardwareDisablerStopped, service.TouchDisabled, service.TabletMonitorOff });
        Assert.True(client.StopHardwareDisabler(false));
        Assert.True(client.ShellDisableTouch(false));
        Assert.True(client.TabletMonitorIsOff(false));
        Assert.Equal(new[] { false, false, false }, new[] { service.HardwareDisablerStopped, service.TouchDisabled, service.TabletMonitorOff });
    }

    [Fact]
    public void CallsWithoutArgumentsAreCarriedOut() {
        Assert.True(client.ShellCheckIn());
        Assert.True(client.ShellLoaded());
        Assert.True(client.ShellBrowserLoaded());
        Assert.True(client.DisableUpdateService());
        Assert.Equal(new[] { true, true, true, true }, new[] { service.ShellCheckedIn, service.ShellIsLoaded, service.BrowserLoaded, service.UpdateServiceDisabled });
        client.EnableIE();
        Assert.True(service.IEEnabled);
        client.DisableIE();
        // EnableIE and DisableIE only change IEEnabled, so the second call undoes the first.
        Assert.False(service.IEEnabled);
        // The float set in the field initializer comes back unchanged.
        Assert.Equal(37.25f, client.GetTemperature());
    }

    [Fact]
    public void CheckNetworkStatusPassesTheKioskAndWebSites() {
        Guid kiosk = Guid.NewGuid();
        Assert.True(client.CheckNetworkStatus(kiosk, new[] { Address }));
        Assert.Equal(kiosk, service.CheckedKiosk);
        // Port 9 on loopback gives no HTTP answer, so the check of every site fails.
        Assert.False(client.CheckNetworkStatus(kiosk, new[] { Address, "http://127.0.0.1:9/" }));
    }
}
