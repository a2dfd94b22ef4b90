/*
 * The constructor starts socat with two raw, no-echo pty links in a fresh temporary folder, waits
 * for them, and opens the far link as a stream, which plays the device. Dispose closes the port
 * and the stream, kills socat and deletes the folder. Send writes from the far end and then polls
 * the wrapper until data shows up, and Receive reads the far end with a time limit. xUnit builds a
 * new instance, and so a new socat pair, for every test.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Ports;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

// Each test gets a socat pty pair: BrimeRex opens one side, the test plays the device on the other.
public class BrimeRexTests : IDisposable
{
    readonly string folder = Directory.CreateTempSubdirectory().FullName;
    readonly Process socat;
    readonly FileStream far;
    readonly BrimeRex.BrimeRex port = new BrimeRex.BrimeRex();
    string Near => Path.Combine(folder, "near");

    public BrimeRexTests()
    {
        socat = Process.Start("socat", $"pty,raw,echo=0,link={Near} pty,raw,echo=0,link={folder}/far");
        // Waits up to 100 × 20 ms = 2 s for socat to create the far link; if it never appears, the
        // FileStream open below throws.
        for (int i = 0; i < 100 && !File.Exists(folder + "/far"); i++)
            Thread.Sleep(20);
        Thread.Sleep(50);
        // A buffer size of 1 turns off FileStream buffering, so each write goes straight to the
        // pty.
        far = new FileStream(folder + "/far", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1);
    }

    public void Dispose()
    {
        port.Close();
        far.Dispose();
        socat.Kill();
        socat.WaitForExit();
        Directory.Delete(folder, true);
    }

    bool Open() => port.Open(Near, 19200, 8, Parity.None, StopBits.One);

    void Send(string text)
    {
        far.Write(Encoding.UTF8.GetBytes(text));
        far.Flush();
        // Polls for up to about a second until the wrapper sees data, then waits another 50 ms so
        // that the later bytes of a longer text have arrived too.
        for (int i = 0; i < 100 && !port.DataAvailable(); i++)
            Thread.Sleep(10);
        Thread.Sleep(50);
    }

    string Receive(int count)
    {
        byte[] buffer = new byte[count];
        int got = 0;
        while (got < count)
        {
            // A read can return fewer bytes than asked, so the loop repeats. The 2-second wait
            // fails the test instead of hanging when nothing comes.
            Task<int> read = far.ReadAsync(buffer, got, count - got);
            Assert.True(read.Wait(2000), "nothing arrived at the far end");
            got += read.Result;
        }
        return Encoding.UTF8.GetString(buffer);
    }

    [Fact]
    public void OpensReopensAndCloses()
    {
        Assert.True(port.Open(Near, 19200, 7, Parity.Even, StopBits.One));
        Assert.True(port.IsOpen());
        Assert.Equal(19200, port.CurrentBaud());
        Assert.True(port.ReOpenWithCurrentSettings(10));
        Assert.True(port.IsOpen());
        Assert.True(port.Close());
        Assert.False(port.IsOpen());
        Assert.False(port.Open(folder + "/none", 9600, 8, Parity.None, StopBits.One));
        Assert.False(port.IsOpen());
    }

    [Fact]
    public void WritesReachTheFarEnd()
    {
        // Each write before Open must return false rather than throw.
        Assert.False(port.Write("x"));
        Assert.False(port.WriteByte(1));
        Assert.False(port.WriteBytes(new byte[] { 1 }));
        Open();
        Assert.True(port.Write("héllo"));
        // Six bytes, because é takes two bytes in UTF-8, so Write is expected to send UTF-8.
        Assert.Equal("héllo", Receive(6));
        Assert.True(port.WriteByte((byte)'A'));
        Assert.True(port.WriteBytes(new byte[] { (byte)'B', (byte)'C' }));
        Assert.Equal("ABC", Receive(3));
        Assert.False(port.WriteBytes(null));
    }

    [Fact]
    public void ReadsWhatTheFarEndSends()
    {
        Open();
        Assert.False(port.DataAvailable());
        Assert.Empty(port.ReadBytes());
        Send("Zok");
        Assert.True(port.DataAvailable());
        Assert.Equal('Z', port.ReadByte());
        Assert.Equal("ok", Encoding.ASCII.GetString(port.ReadBytes()));
        Send("télé");
        Assert.Equal("télé", port.Read());
        Send("dropped");
        // Flush must throw away the received bytes, so nothing is left to read.
        port.Flush();
        Assert.False(port.DataAvailable());
        port.Close();
        Assert.Equal("", port.Read());
        Assert.Null(port.ReadBytes());
        // After Close, Read gives "" and ReadByte gives -1 rather than throwing.
        Assert.Equal(-1, port.ReadByte());
    }

    [Fact]
    public void DataReceivedNamesTheWrapper()
    {
        object sender = null;
        using ManualResetEventSlim raised = new ManualResetEventSlim();
        // The handler may run on a serial-port thread, so it signals an event that the test waits
        // on. The sender must be the wrapper itself, not the SerialPort inside it.
        port.DataReceived += (s, e) => { sender = s; raised.Set(); };
        Open();
        Send("ping");
        Assert.True(raised.Wait(2000));
        Assert.Same(port, sender);
    }
}
