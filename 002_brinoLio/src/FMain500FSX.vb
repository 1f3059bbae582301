' Connects a USB HID GPS control panel to Flight Simulator X through SimConnect, turning its
' buttons and knobs into GPS sim events. Device notifications arrive as window messages, which
' DefWndProc turns into the OnGauge events. The read handler passes each report to ProcessEntry
' once a SimConnect session exists. ProcessEntry sends client events that Init_Fsx mapped to sim
' event names. Init_Fsx runs when the form is first shown and keeps retrying until the sim
' answers. Later SimConnect traffic reaches the form as WM_USER_SIMCONNECT and is dispatched by
' ReceiveMessage.
Imports Microsoft.FlightSimulator.SimConnect

Public Class FMain500FSX

#Region " VARIABLES "

  ''' <summary>
  ''' Client event IDs start at 1 and rise by one. Each is mapped to a sim event name in Init_Fsx,
  ''' and ProcessEntry sends it with the same number, so the mapping and the transmit calls must use
  ''' the same member.
  ''' </summary>
  Public Enum GPSEvents
    ZOOM_OUT = 1
    ZOOM_IN
    DIRECT
    MENU
    CLEARUP
    CLEARDN
    ENTER
    NEARST
    OBS
    MSGUP
    MSGDN
    FLP
    TERRAIN
    PROC
    CURSOR
    GROUP_UP
    GROUP_DN
    PAGE_UP
    PAGE_DN
    CLEAR
    MSG
  End Enum
  ''' <summary>
  ''' Passed in the group-ID argument together with GROUPID_IS_PRIORITY, so SimConnect reads the
  ''' number as a priority rather than as a group. Only HIGHEST is sent.
  ''' </summary>
  Public Enum PriorityGroup
    SIMCONNECT_GROUP_PRIORITY_HIGHEST = 1
    SIMCONNECT_GROUP_PRIORITY_STANDARD = 1900000000
  End Enum
  ''' <summary>
  ''' The message number is registered by name, so any process that registers "Stop_Message" gets
  ''' the same number and can post it to ask this form to close.
  ''' </summary>
  Dim WM_STOP_APPLICATION = RegisterWindowMessage("Stop_Message")
  Public Event OnGaugePlugged(ByVal DeviceHandle As Integer)
  Public Event OnGaugeUnPlugged(ByVal DeviceHandle As Integer)
  Public Event OnGaugeChange(ByVal DeviceHandle As Integer)
  Public Event OnGaugeRead(ByVal DeviceHandle As Integer)
  Dim zrBuffer(5) As Byte
  ''' <summary>
  ''' One flag per button, true while that button is held. A press therefore sends its event once,
  ''' and the flag clears again on release.
  ''' </summary>
  Private S1Locked As Boolean = False
  Private S2Locked As Boolean = False
  Private S3Locked As Boolean = False
  Private S4Locked As Boolean = False
  Private S5Locked As Boolean = False
  Private S6Locked As Boolean = False
  Private S7Locked As Boolean = False
  Private S8Locked As Boolean = False
  Private S9Locked As Boolean = False
  Private S10Locked As Boolean = False
  Private S11Locked As Boolean = False
  Private S12Locked As Boolean = False
  Private S13Locked As Boolean = False
  ''' <summary>
  ''' zrGroup and zrPage hold the last raw counter byte of each knob. ProcessEntry compares every
  ''' new report against them to decide whether the knob stepped up or down.
  ''' </summary>
  Private zrGroup As Byte
  Private zrPage As Byte
  ''' <summary>
  ''' True until the first report after plugging in, which only seeds zrGroup and zrPage. It is set
  ''' again on unplug.
  ''' </summary>
  Private FirstConnexion As Boolean = True
  Private Fsx_SimConnect As SimConnect

  ''' <summary>
  ''' WM_USER (&amp;H400) plus 2. SimConnect posts this message to the form's handle when data is
  ''' waiting, and DefWndProc answers it by calling ReceiveMessage.
  ''' </summary>
  Const WM_USER_SIMCONNECT As Integer = &H400 + 2

#End Region

#Region " INITIALISATION "

  Public Sub New()
    InitializeComponent()
  End Sub

#End Region

#Region " GESTION PRIVARA GPS500 "
  Private Sub FMain500FSX_OnGaugePlugged(ByVal DeviceHandle As Integer) Handles Me.OnGaugePlugged
    ' The same vendor and product pair is checked in the plugged, read and unplugged handlers, so
    ' other HID devices are ignored.
    If (HIDInterface.hidGetVendorID(DeviceHandle) = &HD59 And HIDInterface.hidGetProductID(DeviceHandle) = &H141) Then
      LabelPRIVARAGps.Text = "PRIVARA500 : connected"
      HIDInterface.hidSetReadNotify(DeviceHandle, True)
    End If
  End Sub
  ''' <summary>
  ''' Entry has six bytes and hidRead fills them starting at Entry(0). The first report only records
  ''' the knob counters, so their starting positions are never sent as turns.
  ''' </summary>
  Private Sub FMain500FSX_OnGaugeRead(ByVal DeviceHandle As Integer) Handles Me.OnGaugeRead
    Dim Entry(5) As Byte
    If (HIDInterface.hidGetVendorID(DeviceHandle) = &HD59 And HIDInterface.hidGetProductID(DeviceHandle) = &H141) Then
      HIDInterface.hidRead(DeviceHandle, Entry(0))
      If (FirstConnexion = False) Then
        ' Reports that arrive before SimConnect opens, as during the retry box, are not sent.
        If (Not Fsx_SimConnect Is Nothing) Then ProcessEntry(Entry)
      Else
        FirstConnexion = False
        zrGroup = Entry(5)
        zrPage = Entry(4)
      End If
    End If
  End Sub
  Private Sub FMain500FSX_OnGaugeUnPlugged(ByVal DeviceHandle As Integer) Handles Me.OnGaugeUnPlugged
    If (HIDInterface.hidGetVendorID(DeviceHandle) = &HD59 And HIDInterface.hidGetProductID(DeviceHandle) = &H141) Then
      LabelPRIVARAGps.Text = "BraviVex : not connected"
      HIDInterface.hidSetReadNotify(DeviceHandle, False)
      ' The first report after plugging in again seeds the knob counters anew.
      FirstConnexion = True
    End If
  End Sub

  ''' <summary>
  ''' Byte 1 carries eight button bits, byte 2 carries four, byte 3 carries one, and bytes 4 and 5
  ''' are the page and group knob counters. Byte 0 is not examined here. Fsx_SimConnect must already
  ''' be set, which the read handler checks.
  ''' </summary>
  Sub ProcessEntry(ByVal Buffer() As Byte)

    ' Each plain button sends its event on the press edge only. Holding it does nothing more, and
    ' releasing it just clears its lock.
    If (Buffer(1) And &H1) Then
      If (S1Locked = False) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.ZOOM_OUT, 0, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        S1Locked = True
      End If
    Else
      S1Locked = False
    End If

    If (Buffer(1) And &H2) Then
      If (S2Locked = False) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.ZOOM_IN, 0, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        S2Locked = True
      End If
    Else
      S2Locked = False
    End If

    If (Buffer(1) And &H4) Then
      If (S3Locked = False) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.DIRECT, 0, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        S3Locked = True
      End If
    Else
      S3Locked = False
    End If

    If (Buffer(1) And &H8) Then
      If (S4Locked = False) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.MENU, 0, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        S4Locked = True
      End If
    Else
      S4Locked = False
    End If

    ' CLEAR sends CLEARDN with data 1 on press and CLEARUP on release. The sim therefore sees how
    ' long the button is held, not just a single tap.
    If (Buffer(1) And &H10) Then
      If (S5Locked = False) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.CLEARDN, 1, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        S5Locked = True
      End If
    Else
      If (S5Locked = True) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.CLEARUP, 0, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        S5Locked = False
      End If
    End If

    If (Buffer(1) And &H20) Then
      If (S6Locked = False) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.ENTER, 0, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        S6Locked = True
      End If
    Else
      S6Locked = False
    End If

    If (Buffer(1) And &H40) Then
      If (S7Locked = False) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.NEARST, 0, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        S7Locked = True
      End If
    Else
      S7Locked = False
    End If


    If (Buffer(1) And &H80) Then
      If (S8Locked = False) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.OBS, 0, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        S8Locked = True
      End If
    Else
      S8Locked = False
    End If


    ' MSG follows the same press and release pattern as CLEAR, using MSGDN and MSGUP.
    If (Buffer(2) And &H1) Then
      If (S9Locked = False) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.MSGDN, 1, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        S9Locked = True
      End If
    Else
      If (S9Locked = True) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.MSGUP, 0, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        S9Locked = False
      End If
    End If


    If (Buffer(2) And &H2) Then
      If (S10Locked = False) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.FLP, 0, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        S10Locked = True
      End If
    Else
      S10Locked = False
    End If


    If (Buffer(2) And &H4) Then
      If (S11Locked = False) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.TERRAIN, 0, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        S11Locked = True
      End If
    Else
      S11Locked = False
    End If


    If (Buffer(2) And &H8) Then
      If (S12Locked = False) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.PROC, 0, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        S12Locked = True
      End If
    Else
      S12Locked = False
    End If


    If (Buffer(3) And &H1) Then
      If (S13Locked = False) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.CURSOR, 0, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        S13Locked = True
      End If
    Else
      S13Locked = False
    End If


    ' The counter is a byte that wraps around. For example, old 4 and new 5 gives PAGE_UP, old 255
    ' and new 0 gives PAGE_UP, and old 0 and new 255 gives PAGE_DN. A change of several counts in
    ' one report still sends a single event.
    If (Buffer(4) <> zrPage) Then
      If (Buffer(4) > zrPage And Not (Buffer(4) = 255 And zrPage = 0)) Or (Buffer(4) = 0 And zrPage = 255) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.PAGE_UP, 0, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
      ElseIf (Buffer(4) < zrPage) Or (Buffer(4) = 255 And zrPage = 0) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.PAGE_DN, 0, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
      End If
      zrPage = Buffer(4)
    End If

    ' The group knob uses the same step and wrap rule as the page knob, sending GROUP_UP or
    ' GROUP_DN.
    If (Buffer(5) <> zrGroup) Then
      If (Buffer(5) > zrGroup And Not (Buffer(5) = 255 And zrGroup = 0)) Or (Buffer(5) = 0 And zrGroup = 255) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.GROUP_UP, 0, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
      ElseIf (Buffer(5) < zrGroup) Or (Buffer(5) = 255 And zrGroup = 0) Then
        Fsx_SimConnect.TransmitClientEvent(0, GPSEvents.GROUP_DN, 0, PriorityGroup.SIMCONNECT_GROUP_PRIORITY_HIGHEST, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
      End If
      zrGroup = Buffer(5)
    End If
  End Sub
#End Region

#Region " GESTION FORM "

  Private Sub FMain500FSX_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    ' The form's window handle is passed to hidConnect. If the call returns False, only a message
    ' box is shown and the form goes on loading.
    If (HIDInterface.hidConnect(CInt(Me.Handle)) = False) Then
      MsgBox("McHid.dll not found", MsgBoxStyle.Critical)
    End If
  End Sub

  ''' <summary>
  ''' This routes three kinds of messages. SimConnect's user message goes to ReceiveMessage, the HID
  ''' message goes to the OnGauge events, and the registered stop message closes the form.
  ''' Everything else goes to the base class.
  ''' </summary>
  Protected Overrides Sub DefWndProc(ByRef m As System.Windows.Forms.Message)
    Select Case m.Msg
      Case WM_USER_SIMCONNECT
        If (Not Fsx_SimConnect Is Nothing) Then
          Fsx_SimConnect.ReceiveMessage()
        End If
      ' WParam gives the notification kind (1 plugged, 2 unplugged, 3 change, 4 read) and LParam
      ' carries the device handle. None of these cases passes the message to the base class.
      Case Is = &H80C8  'WindowMessageHID
        Select Case CInt(m.WParam)
          Case Is = &H1
            RaiseEvent OnGaugePlugged(CInt(m.LParam))
          Case Is = &H3
            RaiseEvent OnGaugeChange(CInt(m.LParam))
          Case Is = &H2
            RaiseEvent OnGaugeUnPlugged(CInt(m.LParam))
          Case Is = &H4
            RaiseEvent OnGaugeRead(CInt(m.LParam))
        End Select
      ' A select case with a variable works here because the registered number is only known at
      ' run time.
      Case WM_STOP_APPLICATION
        Me.Close()
        MyBase.DefWndProc(m)
      Case Else
        MyBase.DefWndProc(m)
    End Select
  End Sub

  ''' <summary>
  ''' On closing, every running process whose name is exactly "USBFSXTRC500" is ended.
  ''' </summary>
  Private Sub FMain500FSX_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    Dim zrProcess() As Process
    Dim zrI As Integer = 0

    zrProcess = System.Diagnostics.Process.GetProcesses()
    For zrI = 0 To zrProcess.Length - 1
      If zrProcess(zrI).ProcessName = "USBFSXTRC500" Then
        zrProcess(zrI).Kill()
      End If
    Next zrI
  End Sub

#End Region

#Region " GESTION FSX "
  ''' <summary>
  ''' Each failed constructor call shows the retry box. Cancel closes the form and returns before
  ''' any handlers or mappings are set up.
  ''' </summary>
  Sub Init_Fsx()
    ' Retries until SimConnect opens or the user cancels. DoEvents keeps the window responsive
    ' between attempts.
    While Fsx_SimConnect Is Nothing
      Try
        Fsx_SimConnect = New SimConnect("PRIVARA500", Me.Handle, WM_USER_SIMCONNECT, Nothing, 0)
      Catch ex As Exception
        If MsgBox("Flight Simulator X not found!" + vbLf + vbLf & "Please, start the sim and click on Retry to go on," + vbLf + vbLf + "or click on Cancel to close GPS500FSX.", MsgBoxStyle.RetryCancel + MsgBoxStyle.Exclamation) = MsgBoxResult.Cancel Then
          Me.Close()
          Exit Sub
        End If
        Application.DoEvents()
        Continue While
      End Try
    End While
    ' The form is minimised only after a connection succeeds.
    Me.WindowState = FormWindowState.Minimized

#Region " Initialisation des Event FSX "
    Try

      ' ReceiveMessage runs only when the form handles WM_USER_SIMCONNECT, which cannot happen
      ' until this routine returns to the message loop. The handlers are therefore in place before
      ' the open reply is dispatched.
      AddHandler Fsx_SimConnect.OnRecvOpen, New SimConnect.RecvOpenEventHandler(AddressOf fsx_onReceiveOpen)
      AddHandler Fsx_SimConnect.OnRecvQuit, New SimConnect.RecvQuitEventHandler(AddressOf fsx_onReceiveQuit)
      AddHandler Fsx_SimConnect.OnRecvException, New SimConnect.RecvExceptionEventHandler(AddressOf fsx_onReceiveException)

      ' Any exception during registration or mapping is swallowed, so later mappings are skipped
      ' silently if an earlier call throws.
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.CLEARUP, "GPS_CLEAR_BUTTON_UP")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.CLEARDN, "GPS_CLEAR_BUTTON_DOWN")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.CURSOR, "GPS_CURSOR_BUTTON")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.DIRECT, "GPS_DIRECTTO_BUTTON")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.ENTER, "GPS_ENTER_BUTTON")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.FLP, "GPS_FLIGHTPLAN_BUTTON")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.GROUP_DN, "GPS_GROUP_KNOB_DEC")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.GROUP_UP, "GPS_GROUP_KNOB_INC")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.MENU, "GPS_MENU_BUTTON")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.MSGUP, "GPS_MSG_BUTTON_UP")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.MSGDN, "GPS_MSG_BUTTON_DOWN")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.NEARST, "GPS_NEAREST_BUTTON")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.OBS, "GPS_OBS_BUTTON")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.PAGE_DN, "GPS_PAGE_KNOB_DEC")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.PAGE_UP, "GPS_PAGE_KNOB_INC")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.PROC, "GPS_PROCEDURE_BUTTON")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.TERRAIN, "GPS_TERRAIN_BUTTON")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.ZOOM_IN, "GPS_ZOOMIN_BUTTON")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.ZOOM_OUT, "GPS_ZOOMOUT_BUTTON")

      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.CLEAR, "GPS_CLEAR_BUTTON")
      Fsx_SimConnect.MapClientEventToSimEvent(GPSEvents.MSG, "GPS_MSG_BUTTON")

    Catch ex As Exception
    End Try
#End Region

  End Sub

#End Region

#Region " EVENT FSX "


  Private Sub fsx_onReceiveOpen(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_OPEN)
    ' This runs when SimConnect confirms that the session is open.
    LabelFSX.Text = "FSX: Connected"
  End Sub

  ''' <summary>
  ''' When the sim quits, this closes the form, which also runs the FormClosing process cleanup.
  ''' </summary>
  Private Sub fsx_onReceiveQuit(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV)
    'Quit the application
    Me.Close()
  End Sub

  ''' <summary>
  ''' dwException is the SimConnect exception code, shown as a number.
  ''' </summary>
  Private Sub fsx_onReceiveException(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_EXCEPTION)
    MsgBox("Exception : " + data.dwException.ToString, MsgBoxStyle.Exclamation, "Attention")
  End Sub

  ''' <summary>
  ''' The connection loop starts only after the form is on screen, because Init_Fsx can block in its
  ''' retry box.
  ''' </summary>
  Private Sub FMain500FSX_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
    Init_Fsx()
  End Sub


#End Region

#Region " EVENTS ET FONCTIONS "

  ''' <summary>
  ''' This uses the ANSI entry point and returns the message number as a UInteger.
  ''' </summary>
  Public Declare Function RegisterWindowmessage Lib "User32" Alias "RegisterWindowMessageA" (ByVal Msg As String) As UInteger

#End Region

End Class
