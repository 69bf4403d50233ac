''' <summary>
''' Holds the listener's settings as public fields. OnStart overwrites each constructor default with
''' stored settings and then arguments, except Version, which is only reported in the start event
''' message.
''' </summary>
Public Class listenerProperties
  Public KeepLog As Boolean
  Public LogFile As String
  Public Broadcast As Boolean
  Public BroadcastPort As Integer
  Public BroadcastNet As String
  Public ComPort As Integer
  Public ToggleString As String
    Public Version As String

    Public Sub New()
    Me.Broadcast = True
    Me.BroadcastNet = "192.168.1.255"
        Me.BroadcastPort = 6697
        Me.ComPort = 1
        Me.KeepLog = True
        Me.LogFile = "C:\whozzcalling_listener.txt"
        Me.ToggleString = ""
        Me.Version = "1.1 build 1316"
    End Sub
End Class
