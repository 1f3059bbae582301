' Stand-in for managed SimConnect, with FSX behind it. The simulator is any TCP listener at the
' setting FSX_SIM (host:port, default 127.0.0.1:5010). TransmitClientEvent sends it one line, the
' mapped sim event's name and the data, like "GPS_ZOOMOUT_BUTTON 0". From it, a line "quit" or its
' closing waits as a quit, and a line "exception N" as an exception. Whatever waits is announced by
' posting UserEventWin32 to the window, whose ReceiveMessage call raises it on the window's thread.
Namespace Microsoft.FlightSimulator.SimConnect

  Public Enum SIMCONNECT_EVENT_FLAG As UInteger
    GROUPID_IS_PRIORITY = &H10
  End Enum

  Public Class SIMCONNECT_RECV
  End Class

  Public Class SIMCONNECT_RECV_OPEN
    Inherits SIMCONNECT_RECV
  End Class

  Public Class SIMCONNECT_RECV_EXCEPTION
    Inherits SIMCONNECT_RECV
    Public dwException As UInteger
  End Class

  Public Class SimConnect

    Public Delegate Sub RecvOpenEventHandler(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_OPEN)
    Public Delegate Sub RecvQuitEventHandler(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV)
    Public Delegate Sub RecvExceptionEventHandler(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_EXCEPTION)

    Public Event OnRecvOpen As RecvOpenEventHandler
    Public Event OnRecvQuit As RecvQuitEventHandler
    Public Event OnRecvException As RecvExceptionEventHandler

    Private Declare Function PostMessageA Lib "User32" (ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean

    Private ReadOnly Simulator As TcpClient
    Private ReadOnly Window As IntPtr
    Private ReadOnly UserEvent As UInteger
    Private ReadOnly Waiting As New Queue(Of SIMCONNECT_RECV)
    Private ReadOnly SimEvents As New Dictionary(Of [Enum], String)

    Public Sub New(ByVal szName As String, ByVal hWnd As IntPtr, ByVal UserEventWin32 As UInteger, ByVal hEventHandle As WaitHandle, ByVal ConfigIndex As UInteger)
      Dim Sim() As String = If(Environment.GetEnvironmentVariable("FSX_SIM"), "127.0.0.1:5010").Split(":"c)
      Simulator = New TcpClient(Sim(0), Integer.Parse(Sim(1)))
      Window = hWnd
      UserEvent = UserEventWin32
      Post(New SIMCONNECT_RECV_OPEN())
      Dim Reader As New Thread(AddressOf Listen)
      Reader.IsBackground = True
      Reader.Start()
    End Sub

    Private Sub Post(ByVal data As SIMCONNECT_RECV)
      SyncLock Waiting
        Waiting.Enqueue(data)
      End SyncLock
      PostMessageA(Window, UserEvent, IntPtr.Zero, IntPtr.Zero)
    End Sub

    Private Sub Listen()
      Dim Lines As New StreamReader(Simulator.GetStream())
      Dim Line As String
      Try
        Line = Lines.ReadLine()
        While Line IsNot Nothing AndAlso Line.Trim() <> "quit"
          If Line.StartsWith("exception ") Then
            Post(New SIMCONNECT_RECV_EXCEPTION With {.dwException = UInteger.Parse(Line.Substring(10).Trim())})
          End If
          Line = Lines.ReadLine()
        End While
      Catch ex As IOException
      End Try
      Post(New SIMCONNECT_RECV())
    End Sub

    Public Sub ReceiveMessage()
      Dim data As SIMCONNECT_RECV
      Do
        SyncLock Waiting
          If Waiting.Count = 0 Then Exit Do
          data = Waiting.Dequeue()
        End SyncLock
        If TypeOf data Is SIMCONNECT_RECV_OPEN Then
          RaiseEvent OnRecvOpen(Me, data)
        ElseIf TypeOf data Is SIMCONNECT_RECV_EXCEPTION Then
          RaiseEvent OnRecvException(Me, data)
        Else
          RaiseEvent OnRecvQuit(Me, data)
        End If
      Loop
    End Sub

    Public Sub MapClientEventToSimEvent(ByVal EventID As [Enum], ByVal EventName As String)
      SimEvents(EventID) = EventName
    End Sub

    Public Sub TransmitClientEvent(ByVal ObjectID As UInteger, ByVal EventID As [Enum], ByVal dwData As UInteger, ByVal GroupID As [Enum], ByVal Flags As SIMCONNECT_EVENT_FLAG)
      Dim Line() As Byte = Text.Encoding.ASCII.GetBytes(SimEvents(EventID) & " " & dwData & vbLf)
      Simulator.GetStream().Write(Line, 0, Line.Length)
    End Sub

  End Class

End Namespace
