using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using TELDEDOR.HostTools.Common.TesterInterface;
using Xunit;

// Drives the interface over a pseudo-terminal pair whose master the test holds; Mono's SerialPort
// opens the slave only with stubs/serial/libptyshim.so preloaded (see README).
public class LeTesterInterfaceTests : IDisposable
{
    [DllImport("libc")] static extern int posix_openpt(int flags);
    [DllImport("libc")] static extern int grantpt(int fd);
    [DllImport("libc")] static extern int unlockpt(int fd);
    [DllImport("libc")] static extern IntPtr ptsname(int fd);
    [DllImport("libc")] static extern IntPtr read(int fd, byte[] buf, IntPtr count);
    [DllImport("libc")] static extern IntPtr write(int fd, byte[] buf, IntPtr count);
    [DllImport("libc")] static extern int close(int fd);

    class Dut : ILeDut
    {
        public readonly List<string> Calls = new List<string>();
        public override bool Reset() { Calls.Add("Reset"); return true; }
        public override string ReadBdAddr() => "";
        public override bool Lert(byte aChannel) { Calls.Add("Lert " + aChannel); return true; }
        public override bool Lett(byte aChannel, byte aLength, byte aPayloadType) => true;
        public override bool Leert(byte aChannel, byte aPhy, byte aModIndex) => true;
        public override bool Leett(byte aChannel, byte aLength, byte aPayloadType, byte aPhy) => true;
        public override bool Lete(bool aRxRunning, ref ushort aNumPackets) => true;
        public ulong Features;
        public override bool Lerlsf(ref ulong aFeatures) { aFeatures = Features; return true; }
    }

    readonly int master = posix_openpt(0x902); // O_RDWR | O_NOCTTY | O_NONBLOCK
    readonly Dut dut = new Dut();
    readonly ConcurrentQueue<string> log = new ConcurrentQueue<string>();
    LeTesterInterface tif;
    int boxes;
    volatile bool done;

    public LeTesterInterfaceTests()
    {
        Assert.True(master >= 0 && grantpt(master) == 0 && unlockpt(master) == 0);
        // Answers each modal prompt (the comms-error MessageBox, shown on the worker thread) with No.
        new Thread(() =>
        {
            while (!done)
            {
                Thread.Sleep(50);
                try
                {
                    foreach (var f in Application.OpenForms.Cast<Form>().ToArray())
                        if (f.Visible) { boxes++; f.Invoke((Action)(() => { f.DialogResult = DialogResult.No; f.Close(); })); }
                }
                catch (Exception) { }
            }
        }) { IsBackground = true }.Start();
    }

    public void Dispose()
    {
        tif?.Close();
        done = true;
        close(master);
    }

    void Open(bool hci)
    {
        LeTesterInterface.ReportDelegate r = m => log.Enqueue(m);
        LeTesterInterface.TifEventDelegate e = ev => log.Enqueue(ev.ToString());
        // Out of xunit's context, which would hold the test until the worker's async operation ends (at Close).
        SynchronizationContext.SetSynchronizationContext(null);
        tif = hci ? new LeTesterInterfaceHci(r, e, dut) : (LeTesterInterface)new LeTesterInterfaceTwoWire(r, e, dut);
        tif.Open(Marshal.PtrToStringAnsi(ptsname(master)), 115200);
        Assert.True(tif.Connected, string.Join("\n", log));
    }

    void Send(params byte[] b) => Assert.Equal(b.Length, (int)write(master, b, (IntPtr)b.Length));

    // Everything the interface sends until 200 ms after its last byte, or "" if nothing comes within wait ms.
    string Recv(int wait = 3000)
    {
        var got = new List<byte>();
        var buf = new byte[64];
        for (var end = DateTime.Now.AddMilliseconds(wait); DateTime.Now < end; Thread.Sleep(20))
        {
            int n = (int)read(master, buf, (IntPtr)buf.Length);
            if (n > 0) { got.AddRange(buf.Take(n)); end = DateTime.Now.AddMilliseconds(200); }
        }
        return string.Join(" ", got.Select(x => x.ToString("X2")));
    }

    void CommsErrorReported(string aDescription)
    {
        for (int i = 0; i < 100 && !log.Contains("TESTER COMMUNICATIONS DISABLED"); i++) Thread.Sleep(50);
        Assert.Equal(new[] { aDescription, "TEST_STOP", "TESTER COMMUNICATIONS DISABLED" }, log.Skip(log.Count - 3));
        Assert.Equal(1, boxes);
        Send(0x01, 0x03, 0x0C, 0x00);
        Assert.Equal("", Recv(400));
        Assert.Empty(dut.Calls);
    }

    [Fact]
    public void HciPartialCommandWaitsForItsParameters()
    {
        Open(true);
        Send(0x01, 0x1D);
        Assert.Equal("", Recv(400));
        Send(0x20, 0x01);
        Assert.Equal("", Recv(400));
        Send(0x05);
        Assert.Equal("04 0E 04 01 1D 20 00", Recv());
        Assert.Equal(new[] { "Lert 5" }, dut.Calls);
    }

    [Fact]
    public void HciBytesNotStartingWith01AreACommsError()
    {
        Open(true);
        Send(0x04, 0x03, 0x0C, 0x00);
        CommsErrorReported("Unexpected data received from tester");
    }

    // A controller command other than reset and write scan enable is answered as unknown and is a
    // comms error; opening the same interface again clears the error, and commands are answered.
    [Fact]
    public void HciUnknownControllerCommandIsAnsweredAndReopenAnswersAgain()
    {
        Open(true);
        Send(0x01, 0x01, 0x0C, 0x08, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0x3F, 0x20);
        Assert.Equal("04 0E 04 01 01 0C 01", Recv());
        CommsErrorReported("Unknown command received from tester");
        tif.Open(Marshal.PtrToStringAnsi(ptsname(master)), 115200);
        Send(0x01, 0x03, 0x0C, 0x00);
        Assert.Equal("04 0E 04 01 03 0C 00", Recv());
        Assert.Equal(new[] { "Reset" }, dut.Calls);
    }

    // LE feature bits 5 (data length extension), 8 (2M PHY) and 9 (stable modulation index) are
    // reported on answer bits 1, 2 and 3.
    [Fact]
    public void TwoWireGetFeaturesReportsEachFeatureOnItsOwnBit()
    {
        Open(false);
        dut.Features = 0x0200;
        Send(0x04, 0x00);
        Assert.Equal("00 08", Recv());
        dut.Features = 0x0120;
        Send(0x04, 0x00);
        Assert.Equal("00 06", Recv());
    }

    [Fact]
    public void TwoWireMoreThanTwoBytesAreAFramingError()
    {
        Open(false);
        Send(0x00, 0x00, 0x00);
        CommsErrorReported("Too many bytes received from tester");
    }
}
