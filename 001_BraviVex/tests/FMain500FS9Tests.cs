/*
 * Drives the main form end to end. Panel events go into a temp file named by MCHID_PANEL. The
 * form's commands arrive as text lines on a loopback listener named by FS9_SIM, and the tests
 * compare the 0x3110 values in those lines. The constructor sets both variables before any form
 * exists, so each test calls Start first and must Plug before feeding reads. Shared lists record
 * every message box text and every change of the GPS status label.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using BraviVex;
using Xunit;

// Each test runs FMain500FS9 on a thread of its own as the program runs it, with a panel file for
// the McHid stand-in and a TCP listener as FS9. Message boxes are answered by a timer on that thread.
public sealed class FMain500FS9Tests : IDisposable
{
    [DllImport("User32")]
    static extern uint RegisterWindowMessageA(string name);

    [DllImport("User32")]
    static extern bool PostMessageA(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam);

    const int Timeout = 10000;
    readonly string panel = Path.GetTempFileName();
    readonly TcpListener sim;
    readonly List<string> boxes = new List<string>();
    readonly List<string> gpsStatus = new List<string>();
    TcpClient simClient;
    StreamReader simLines;
    FMain500FS9 form;

    public FMain500FS9Tests()
    {
        // Binding port 0 gets a free loopback port, and the listener is remade on that endpoint so
        // tests can stop and restart it at the address the form was given.
        var free = new TcpListener(IPAddress.Loopback, 0);
        free.Start();
        sim = new TcpListener((IPEndPoint)free.LocalEndpoint);
        free.Stop();
        sim.Start();
        // FSUIPCConnection.Open reads this as host:port each time it connects.
        Environment.SetEnvironmentVariable("FS9_SIM", sim.LocalEndpoint.ToString());
        Environment.SetEnvironmentVariable("MCHID_PANEL", panel);
    }

    public void Dispose()
    {
        // The form belongs to the test's UI thread, so it is closed through BeginInvoke.
        if (form != null && !form.IsDisposed) form.BeginInvoke((Action)form.Close);
        simClient?.Close();
        sim.Stop();
        File.Delete(panel);
    }

    // Opens the window; each message box is answered by answer(its text), "OK" when answer is null.
    void Start(Func<string, string> answer = null)
    {
        var created = new ManualResetEvent(false);
        var ui = new Thread(() =>
        {
            // A WinForms timer on this thread keeps ticking while a modal box runs its own loop,
            // so boxes get answered without the test blocking.
            var timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += (s, e) => Answer(answer ?? (text => "OK"));
            timer.Start();
            form = new FMain500FS9();
            // Hooked before Application.Run so the first status text the form sets is captured
            // too.
            Status("LabelPRIVARAGps").TextChanged += (s, e) => gpsStatus.Add(((ToolStripItem)s).Text);
            form.HandleCreated += (s, e) => created.Set();
            Application.Run(form);
        });
        ui.SetApartmentState(ApartmentState.STA);
        ui.IsBackground = true;
        ui.Start();
        // Once the handle exists, Invoke and posted messages can reach the window.
        Assert.True(created.WaitOne(Timeout));
    }

    void Answer(Func<string, string> answer)
    {
        foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm" && !f.InvokeRequired).ToList())
        {
            // The box keeps its text in a private field, so it is read by reflection; First throws
            // if no button carries the answer.
            string text = (string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box);
            boxes.Add(text);
            string button = answer(text);
            box.Controls.OfType<Button>().First(b => b.Text == button).PerformClick();
        }
    }

    ToolStripItem Status(string name)
    {
        return form.Controls.OfType<StatusStrip>().Single().Items[name];
    }

    void WaitFor(Func<bool> done)
    {
        var clock = Stopwatch.StartNew();
        while (!done())
        {
            Assert.True(clock.ElapsedMilliseconds < Timeout, "timed out");
            Thread.Sleep(50);
        }
    }

    void Panel(params string[] lines)
    {
        File.AppendAllText(panel, string.Join("\n", lines) + "\n");
    }

    // Plugs the panel as handle 1 and seeds the knobs with its first report.
    void Plug(string firstReport = "0 0 0 0 0 0")
    {
        Panel("plug 1 d59 141");
        // Waits for the connected status so the first report reaches a plugged panel.
        WaitFor(() => Status("LabelPRIVARAGps").Text == "PRIVARA500 : connected");
        Panel("read 1 " + firstReport);
    }

    // The next commands FS9 receives at offset 0x3110.
    int[] Sent(int count)
    {
        if (simLines == null)
        {
            // The form's connection is accepted on the first call only; ReceiveTimeout makes
            // ReadLine fail rather than hang if fewer commands come.
            var accept = sim.AcceptTcpClientAsync();
            Assert.True(accept.Wait(Timeout));
            simClient = accept.Result;
            simClient.ReceiveTimeout = Timeout;
            simLines = new StreamReader(simClient.GetStream());
        }
        return Enumerable.Range(0, count)
            .Select(i => int.Parse(simLines.ReadLine().Split(' ').Last(o => o.StartsWith("0x3110=")).Substring(7)))
            .ToArray();
    }

    [Fact]
    public void Start_RetriesUntilFs9Listens_ThenShowsConnected()
    {
        sim.Stop();
        Start(text =>
        {
            // Restarting the listener before answering Retry means the second connect succeeds, so
            // exactly one box appears.
            sim.Start();
            return "Retry";
        });
        WaitFor(() => Status("LabelFSUIPC").Text == "FS9: connected");
        Assert.StartsWith("Please, check if Flight Simulator is running.", Assert.Single(boxes));
        Assert.Equal("USBFSUIPCTRC500 1.0", form.Text);
    }

    [Fact]
    public void Start_WithoutHidCache_SaysSo_AndGoesOnToFs9()
    {
        // A missing file makes the HID step fail while FS9 is still reached.
        Environment.SetEnvironmentVariable("MCHID_PANEL", panel + ".missing");
        Start();
        WaitFor(() => Status("LabelFSUIPC").Text == "FS9: connected");
        Assert.Equal(new[] { "McHid.dll not found" }, boxes);
    }

    [Fact]
    public void PanelPlugAndUnplug_OnlyThePanelCounts_AndSwitchesReadsOnAndOff()
    {
        Start();
        // Handle 5 carries a different vendor id and must change neither the status nor the
        // commands.
        Panel("plug 5 1234 141", "unplug 5");
        Plug();
        Panel("unplug 1");
        WaitFor(() => Status("LabelPRIVARAGps").Text == "BraviVex : not connected");
        // This report comes while unplugged and must send nothing; the only three commands follow
        // the second plug.
        Panel("read 1 0 2 0 0 0 0");
        Plug();
        Panel("read 1 0 1 0 0 0 0");
        Assert.Equal(new[] { 66616, 66622, 66608 }, Sent(3));
        Assert.Equal(new[] { "PRIVARA500 : connected", "BraviVex : not connected", "PRIVARA500 : connected" }, gpsStatus);
    }

    [Fact]
    public void Buttons_SendOncePerPress_AfterTheFirstReport_B4AndB8OnEveryReport()
    {
        Start();
        // The seed already has byte 1 at 1, yet the first read still yields 66616, while the
        // identical second read and the cleared third yield only 66622 and 66608.
        Plug("0 1 0 0 0 0");
        Panel("read 1 0 1 0 0 0 0", "read 1 0 1 0 0 0 0", "read 1 0 0 0 0 0 0", "read 1 0 ff f 1 0 0");
        Assert.Equal(new[] { 66616, 66622, 66608, 66622, 66608, 66622, 66608 }, Sent(7));
        // The last report sets eight bits in ff, four in f and one in 1, giving 13 values, one per
        // set bit.
        Assert.Equal(new[] { 66616, 66615, 66617, 66618, 66621, 66623, 66604, 66605, 66607, 66609, 66611, 66612, 66624 }, Sent(13));
    }

    [Fact]
    public void Knobs_StepUpOrDown_With255And0AsNeighbours()
    {
        Start();
        Plug("0 0 0 0 5 5");
        Panel("read 1 0 0 0 0 6 4", "read 1 0 0 0 0 0 ff", "read 1 0 0 0 0 ff 0", "read 1 0 0 0 0 0 ff");
        // Traced: 5 to 6 gives 66627 and 5 to 4 gives 66626; 6 to 0 and 4 to ff compare plainly
        // (66628, 66625); 0 to ff counts as down and ff to 0 as up.
        Assert.Equal(new[]
        {
            66622, 66608, 66627, 66626,
            66622, 66608, 66628, 66625,
            66622, 66608, 66628, 66625,
            66622, 66608, 66627, 66626
        }, Sent(16));
    }

    [Fact]
    public void LostSimulator_WarnsAndCloses()
    {
        Start();
        Plug();
        // Sent(0) only accepts the connection so it can be closed; the next report then fails to
        // send.
        Sent(0);
        simClient.Close();
        sim.Stop();
        Panel("read 1 0 1 0 0 0 0");
        WaitFor(() => form.IsDisposed);
        Assert.StartsWith("Connection with Flight Simulator lost !", boxes[0]);
    }

    [Fact]
    public void StopMessage_FromAnotherProgram_ClosesTheWindow()
    {
        Start();
        WaitFor(() => Status("LabelFSUIPC").Text == "FS9: connected");
        IntPtr window = (IntPtr)form.Invoke((Func<IntPtr>)(() => form.Handle));
        // RegisterWindowMessageA gives the same id for the same name in every process, so any
        // window that registered Stop_Message receives it.
        Assert.True(PostMessageA(window, RegisterWindowMessageA("Stop_Message"), IntPtr.Zero, IntPtr.Zero));
        WaitFor(() => form.IsDisposed);
    }

    // Run as a user runs it: Cancel on the Retry/Cancel box closes the window, and closing kills
    // every process named USBFSUIPCTRC500, this one too.
    [Fact]
    public void CancelAtStart_ClosesAndKillsTheProgramsProcess()
    {
        sim.Stop();
        Process program = Process.Start("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "USBFSUIPCTRC500.exe"));
        // xdotool waits for a window named exactly Cancel and clicks it; timeout stops the wait
        // after 10 seconds.
        Process.Start("timeout", "10 xdotool search --sync --name ^Cancel$ mousemove --window %1 5 5 click 1").WaitForExit();
        Assert.True(program.WaitForExit(Timeout));
        // 137 is 128 plus signal 9, the exit status of a process killed by SIGKILL.
        Assert.Equal(137, program.ExitCode);
    }
}
