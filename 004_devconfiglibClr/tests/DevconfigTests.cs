/*
 * Tests for the static devconfig API, which holds at most one session: open a port, get and set
 * numbered settings, then commit, revert, refresh or cancel. The constructor writes two port files
 * into a temporary folder, each line a setting ID and its value as the asserts read them, points
 * DEVCONFIG_PORTS_DIR at the folder and cancels any open session. Dispose cancels again and
 * deletes the folder. Every call returns an integer code that is compared with
 * devconfig.returntype.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;
using devconfiglibClr;
using Xunit;

public class DevconfigTests : IDisposable
{
    /// <summary>
    /// The API returns plain ints, so the enum is cast once here.
    /// </summary>
    const int Success = (int)devconfig.returntype.success;
    readonly string ports = Directory.CreateTempSubdirectory().FullName;

    // The stand-in reads DEVCONFIG_PORTS_DIR from the native environment, which
    // Environment.SetEnvironmentVariable does not change on Linux.
    [DllImport("libc")]
    static extern int setenv(string name, string value, int overwrite);

    public DevconfigTests()
    {
        File.WriteAllText(Path.Combine(ports, "ttyS0"), "1 CR1000X\n2 Station <A&B>\n");
        File.WriteAllText(Path.Combine(ports, "ttyUSB1"), "1 CR300\n");
        setenv("DEVCONFIG_PORTS_DIR", ports, 1);
        // The session state is static and outlives each test instance, so a session left open by
        // an earlier test would make open return session_already_open.
        devconfig.cancel();
    }

    public void Dispose()
    {
        devconfig.cancel();
        Directory.Delete(ports, true);
    }

    [Fact]
    public void CommittedSettingIsThereInLaterSession()
    {
        Assert.Equal(Success, devconfig.open("ttyS0", 115200));
        Assert.Equal("CR1000X", devconfig.getsetting(1).value);
        Assert.Equal(Success, devconfig.setsetting(1, "CR6"));
        Assert.Equal("CR6", devconfig.getsetting(1).value);
        Assert.Equal(Success, devconfig.commit());
        // After commit, a new open succeeds, so commit ends the session, and the new session reads
        // the committed "CR6" back.
        Assert.Equal(Success, devconfig.open("ttyS0", 9600, 4));
        Assert.Equal(new devconfig.result { returncode = Success, value = "CR6" }, devconfig.getsetting(1));
        Assert.Equal("Station <A&B>", devconfig.getsetting(2).value);
    }

    [Fact]
    public void RevertAndCancelDropChanges()
    {
        devconfig.open("ttyS0", 115200);
        devconfig.setsetting(1, "CR6");
        Assert.Equal(Success, devconfig.revert());
        Assert.Equal(new devconfig.result { returncode = Success, value = "CR1000X" }, devconfig.getsetting(1));
        devconfig.setsetting(1, "CR6");
        Assert.Equal(Success, devconfig.cancel());
        Assert.Equal((int)devconfig.returntype.session_not_open, devconfig.getsetting(1).returncode);
        devconfig.open("ttyS0", 115200);
        Assert.Equal("CR1000X", devconfig.getsetting(1).value);
    }

    [Fact]
    public void RefreshRereadsTheDevice()
    {
        devconfig.open("ttyUSB1", 115200);
        // The file changes under an open session, but getsetting keeps the value read at open
        // until refresh reads the port again.
        File.WriteAllText(Path.Combine(ports, "ttyUSB1"), "1 CR350\n");
        Assert.Equal("CR300", devconfig.getsetting(1).value);
        Assert.Equal(Success, devconfig.refresh());
        Assert.Equal("CR350", devconfig.getsetting(1).value);
    }

    [Fact]
    public void SummaryAndPortListComeThroughTheBuffer()
    {
        // Each port name is followed by a newline. With no session open, the summary is empty.
        Assert.Equal("ttyS0\nttyUSB1\n", devconfig.listandgetserialports());
        Assert.Equal("", devconfig.makeandgetXMLsummary());
        devconfig.open("ttyS0", 115200);
        devconfig.setsetting(1, "CR6");
        // The summary must be well-formed XML, so the < and & in the second value are escaped. The
        // element values follow the setting order and include the uncommitted "CR6".
        XElement summary = XElement.Parse(devconfig.makeandgetXMLsummary());
        Assert.Equal(new[] { "CR6", "Station <A&B>" }, summary.Elements().Select(e => e.Value));
    }

    [Fact]
    public void ErrorsComeBackAsReturnCodes()
    {
        Assert.Equal((int)devconfig.returntype.cannot_open_port, devconfig.open("ttyS9", 115200));
        Assert.Equal((int)devconfig.returntype.session_not_open, devconfig.setsetting(1, "x"));
        Assert.Equal((int)devconfig.returntype.session_not_open, devconfig.commit());
        Assert.Equal(Success, devconfig.open("ttyS0", 115200));
        // A second open while a session is live is refused, even for another port.
        Assert.Equal((int)devconfig.returntype.session_already_open, devconfig.open("ttyUSB1", 115200, 2));
        // An unknown ID gives an empty value together with the error code.
        Assert.Equal(new devconfig.result { returncode = (int)devconfig.returntype.invalid_setting_id, value = "" }, devconfig.getsetting(99));
        Assert.Equal((int)devconfig.returntype.invalid_setting_id, devconfig.setsetting(99, "x"));
    }
}
