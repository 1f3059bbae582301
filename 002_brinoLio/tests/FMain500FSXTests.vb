' Each test runs FMain500FSX on a thread of its own as the program runs it, with a panel file for
' the McHid stand-in and a TCP listener as FSX. Message boxes are answered by a timer on that thread.
Public NotInheritable Class FMain500FSXTests
  Implements IDisposable

  Private Declare Function RegisterWindowMessageA Lib "User32" (ByVal Name As String) As UInteger
  Private Declare Function PostMessageA Lib "User32" (ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean

  Private Const Timeout As Integer = 10000
  ''' <summary>
  ''' A fresh temporary path per test instance, so panel lines from one test never reach another.
  ''' </summary>
  Private ReadOnly PanelFile As String = Path.GetTempFileName()
  Private ReadOnly Sim As TcpListener
  Private ReadOnly Boxes As New List(Of String)
  Private ReadOnly GpsStatus As New List(Of String)
  Private SimClient As TcpClient
  Private SimLines As StreamReader
  Private Form As FMain500FSX
  Private UI As Thread

  Public Sub New()
    ' Binding to port 0 lets the system pick a free loopback port; the second listener reuses that
    ' endpoint, so FSX_SIM names a port that can be stopped and started again within a test.
    Dim Free As New TcpListener(IPAddress.Loopback, 0)
    Free.Start()
    Sim = New TcpListener(CType(Free.LocalEndpoint, IPEndPoint))
    Free.Stop()
    Sim.Start()
    Environment.SetEnvironmentVariable("FSX_SIM", Sim.LocalEndpoint.ToString())
    Environment.SetEnvironmentVariable("MCHID_PANEL", PanelFile)
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' The form belongs to the UI thread, so Close is queued there with BeginInvoke rather than
    ' called from the test thread.
    If Form IsNot Nothing AndAlso Not Form.IsDisposed Then Form.BeginInvoke(New Action(AddressOf Form.Close))
    If SimClient IsNot Nothing Then SimClient.Close()
    Sim.Stop()
    File.Delete(PanelFile)
  End Sub

  ' Opens the window; each message box is answered with the button that Answer gives for its text.
  Private Sub Start(ByVal Answer As Func(Of String, String))
    ' Set from HandleCreated, so Start returns only once the window has a handle that messages can
    ' be posted to.
    Dim Created As New ManualResetEvent(False)
    UI = New Thread(
      Sub()
        ' A Windows Forms timer ticks on the thread running the message loop, and a modal message
        ' box keeps pumping that loop, so boxes get answered while they block the form's code.
        Dim Timer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler Timer.Tick, Sub(s, e) AnswerBoxes(Answer)
        Timer.Start()
        Form = New FMain500FSX()
        ' Every text the GPS label takes is recorded in order, so a test can check the whole
        ' sequence of plug states and not just the last one.
        AddHandler Status("LabelPRIVARAGps").TextChanged, Sub(s, e) GpsStatus.Add(CType(s, ToolStripItem).Text)
        AddHandler Form.HandleCreated, Sub(s, e) Created.Set()
        Application.Run(Form)
      End Sub)
    ' Windows Forms needs a single-threaded apartment on the thread that owns the form.
    UI.SetApartmentState(ApartmentState.STA)
    ' As a background thread, a window that never closes cannot keep the test process alive.
    UI.IsBackground = True
    UI.Start()
    Assert.True(Created.WaitOne(Timeout))
  End Sub

  ' Opens the window with FSX listening, and waits for its open.
  Private Sub StartConnected()
    Start(Function(Text) "OK")
    WaitFor(Function() Status("LabelFSX").Text = "FSX: Connected")
  End Sub

  Private Sub AnswerBoxes(ByVal Answer As Func(Of String, String))
    ' Only message box forms created on this thread are taken, and ToList copies them first
    ' because clicking a button closes the box and changes OpenForms during the loop.
    For Each Box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso Not f.InvokeRequired).ToList()
      ' The box text is read from a private field of the message box form in use, since that form
      ' exposes no public text property.
      Dim Text As String = Box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Box)
      Boxes.Add(Text)
      Dim Button As String = Answer(Text)
      ' First throws when no button has the requested caption, so a wrong answer fails the test
      ' instead of leaving the box open.
      Box.Controls.OfType(Of Button)().First(Function(b) b.Text = Button).PerformClick()
    Next
  End Sub

  Private Function Status(ByVal Name As String) As ToolStripItem
    Return Form.Controls.OfType(Of StatusStrip)().Single().Items(Name)
  End Function

  Private Sub WaitFor(ByVal Done As Func(Of Boolean))
    Dim Clock As Stopwatch = Stopwatch.StartNew()
    ' Polls every 50 ms and fails the test once Timeout, 10 seconds, has passed.
    While Not Done()
      Assert.True(Clock.ElapsedMilliseconds < Timeout, "timed out")
      Thread.Sleep(50)
    End While
  End Sub

  Private Sub Panel(ByVal ParamArray Lines() As String)
    ' Each line ends in a line feed, so several lines in one call arrive as separate panel events.
    File.AppendAllText(PanelFile, String.Join(vbLf, Lines) & vbLf)
  End Sub

  ' Plugs the panel as handle 1 and seeds the knobs with its first report.
  Private Sub Plug(Optional ByVal FirstReport As String = "0 0 0 0 0 0")
    Panel("plug 1 d59 141")
    ' Waits for the connected status before the first read, so the read arrives while reads are
    ' switched on.
    WaitFor(Function() Status("LabelPRIVARAGps").Text = "PRIVARA500 : connected")
    Panel("read 1 " & FirstReport)
  End Sub

  ' The next lines FSX receives.
  Private Function Sent(ByVal Count As Integer) As String()
    ' The form's connection sits in the listener's backlog until the first call accepts it; later
    ' calls reuse the same reader.
    If SimLines Is Nothing Then
      Dim Accept = Sim.AcceptTcpClientAsync()
      Assert.True(Accept.Wait(Timeout))
      SimClient = Accept.Result
      ' With ReceiveTimeout set, a line that never arrives makes ReadLine fail after Timeout
      ' instead of hanging the test.
      SimClient.ReceiveTimeout = Timeout
      SimLines = New StreamReader(SimClient.GetStream())
    End If
    Return Enumerable.Range(0, Count).Select(Function(i) SimLines.ReadLine()).ToArray()
  End Function

  Private Sub Say(ByVal Line As String)
    ' Sent(0) reads nothing but makes sure the connection has been accepted before writing to it.
    Sent(0)
    Dim Data() As Byte = Text.Encoding.ASCII.GetBytes(Line & vbLf)
    SimClient.GetStream().Write(Data, 0, Data.Length)
  End Sub

  <Fact>
  Public Sub Start_WithoutHidCache_SaysSo_RetriesUntilFsxListens_ThenShowsConnected()
    ' With no listener the first connection attempt fails, which brings up the FSX box.
    Sim.Stop()
    Environment.SetEnvironmentVariable("MCHID_PANEL", PanelFile & ".missing")
    Start(Function(Text)
            If Text.StartsWith("Flight Simulator X not found!") Then Sim.Start() : Return "Retry"
            Return "OK"
          End Function)
    WaitFor(Function() Status("LabelFSX").Text = "FSX: Connected")
    ' One box for the missing panel file and one for the failed FSX connection, which Retry then
    ' resolves.
    Assert.Equal(2, Boxes.Count)
    Assert.Equal("McHid.dll not found", Boxes(0))
    Assert.Equal("USBFSXTRC500 1.0", Form.Text)
  End Sub

  <Fact>
  Public Sub PanelPlugAndUnplug_OnlyThePanelCounts_AndSwitchesReadsOnAndOff()
    StartConnected()
    ' A device with other IDs comes and goes on handle 5, and GpsStatus shows it changed nothing.
    Panel("plug 5 1234 141", "unplug 5")
    Plug()
    Panel("unplug 1")
    WaitFor(Function() Status("LabelPRIVARAGps").Text = "BraviVex : not connected")
    ' This read arrives while unplugged and sends nothing, which is why Sent(1) returns the
    ' zoom-out from the next read.
    Panel("read 1 0 2 0 0 0 0")
    Plug()
    Panel("read 1 0 1 0 0 0 0")
    Assert.Equal({"GPS_ZOOMOUT_BUTTON 0"}, Sent(1))
    Assert.Equal({"PRIVARA500 : connected", "BraviVex : not connected", "PRIVARA500 : connected"}, GpsStatus)
  End Sub

  <Fact>
  Public Sub Buttons_SendOncePerPress_AfterTheFirstReport_ClearAndMsgDownThenUp()
    StartConnected()
    Plug("0 1 0 0 0 0")
    ' Expected lines: one for the repeated 1, thirteen for the bits in ff, f and 1, and two
    ' release lines when clear and msg go back to 0.
    Panel("read 1 0 1 0 0 0 0", "read 1 0 1 0 0 0 0", "read 1 0 0 0 0 0 0", "read 1 0 ff f 1 0 0", "read 1 0 0 0 0 0 0")
    Assert.Equal({
      "GPS_ZOOMOUT_BUTTON 0",
      "GPS_ZOOMOUT_BUTTON 0", "GPS_ZOOMIN_BUTTON 0", "GPS_DIRECTTO_BUTTON 0", "GPS_MENU_BUTTON 0",
      "GPS_CLEAR_BUTTON_DOWN 1", "GPS_ENTER_BUTTON 0", "GPS_NEAREST_BUTTON 0", "GPS_OBS_BUTTON 0",
      "GPS_MSG_BUTTON_DOWN 1", "GPS_FLIGHTPLAN_BUTTON 0", "GPS_TERRAIN_BUTTON 0", "GPS_PROCEDURE_BUTTON 0",
      "GPS_CURSOR_BUTTON 0",
      "GPS_CLEAR_BUTTON_UP 0", "GPS_MSG_BUTTON_UP 0"}, Sent(16))
  End Sub

  <Fact>
  Public Sub Knobs_StepUpOrDown_With255And0AsNeighbours()
    StartConnected()
    Plug("0 0 0 0 5 5")
    ' The third read shows the wrap: page going from 0 to ff is a decrement and group going from
    ' ff to 0 is an increment.
    Panel("read 1 0 0 0 0 6 4", "read 1 0 0 0 0 0 ff", "read 1 0 0 0 0 ff 0", "read 1 0 0 0 0 0 ff")
    Assert.Equal({
      "GPS_PAGE_KNOB_INC 0", "GPS_GROUP_KNOB_DEC 0",
      "GPS_PAGE_KNOB_DEC 0", "GPS_GROUP_KNOB_INC 0",
      "GPS_PAGE_KNOB_DEC 0", "GPS_GROUP_KNOB_INC 0",
      "GPS_PAGE_KNOB_INC 0", "GPS_GROUP_KNOB_DEC 0"}, Sent(8))
  End Sub

  <Fact>
  Public Sub SimulatorQuits_TheWindowCloses()
    StartConnected()
    Say("quit")
    WaitFor(Function() Form.IsDisposed)
  End Sub

  <Fact>
  Public Sub SimulatorException_ShowsItsNumber()
    StartConnected()
    Say("exception 7")
    WaitFor(Function() Boxes.Count = 1)
    Assert.Equal("Exception : 7", Boxes(0))
  End Sub

  <Fact>
  Public Sub StopMessage_FromAnotherProgram_ClosesTheWindow()
    StartConnected()
    ' The handle is read on the UI thread through Invoke, since the form belongs to that thread.
    Dim Window As IntPtr = Form.Invoke(New Func(Of IntPtr)(Function() Form.Handle))
    ' RegisterWindowMessageA returns the same message number for the same name, so this matches
    ' the number the form registered.
    Assert.True(PostMessageA(Window, RegisterWindowMessageA("Stop_Message"), IntPtr.Zero, IntPtr.Zero))
    WaitFor(Function() Form.IsDisposed)
  End Sub

  <Fact>
  Public Sub PanelPressedBeforeFsxListens_IsDropped_AndStartGoesOn()
    Sim.Stop()
    Panel("plug 1 d59 141", "read 1 0 0 0 0 0 0", "read 1 0 1 0 0 0 0", "unplug 1")
    Start(Function(Text)
            ' Retry is answered until the panel lines have been handled, shown by the
            ' not-connected status, and only then does FSX start listening.
            If Status("LabelPRIVARAGps").Text = "BraviVex : not connected" Then Sim.Start()
            Return "Retry"
          End Function)
    WaitFor(Function() Status("LabelFSX").Text = "FSX: Connected")
  End Sub

  ' In this test's process no process is named USBFSXTRC500, so Cancel only closes the window.
  <Fact>
  Public Sub CancelAtStart_ClosesTheWindowOnce_WhenNoProcessIsKilled()
    Sim.Stop()
    Start(Function(Text) "Cancel")
    ' The UI thread ends when Application.Run returns, which happens only after the window has
    ' closed.
    Assert.True(UI.Join(Timeout))
    Assert.Equal(1, Boxes.Count)
  End Sub

  ' Run as a user runs it: Cancel on the Retry/Cancel box closes the window, and closing kills
  ' every process named USBFSXTRC500, this one too.
  <Fact>
  Public Sub CancelAtStart_ClosesAndKillsTheProgramsProcess()
    Sim.Stop()
    Dim Program As Process = Process.Start("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "USBFSXTRC500.exe"))
    ' xdotool waits for a window named Cancel and clicks it, and timeout stops the search after
    ' ten seconds.
    Process.Start("timeout", "10 xdotool search --sync --name ^Cancel$ mousemove --window %1 5 5 click 1").WaitForExit()
    Assert.True(Program.WaitForExit(Timeout))
    ' 137 is 128 plus 9, the exit code of a process ended by signal 9.
    Assert.Equal(137, Program.ExitCode)
  End Sub

End Class
