''' <summary>
''' Reads lines from the serial device and sends each one by UDP, and can append it to a log file.
''' Settings are loaded in OnStart and written back in OnStop.
''' </summary>
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase
    Public WithEvents serialConn As Rs232
    Public WithEvents udpConn As Nsock
    Public lProps As listenerProperties
    ''' <summary>
    ''' Holds the bytes received since the last line feed. It lives across CommEvent calls because
    ''' one line can arrive in several chunks.
    ''' </summary>
    Public BufStr As String = ""
    Public oLogFile As System.IO.TextWriter
    Public objEventLog As New System.Diagnostics.EventLog

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Me.ServiceName = "Service1"
    End Sub

#End Region

    ''' <summary>
    ''' The order matters. Registry values are read first, then start-up switches override them,
    ''' then the event log entry reports the merged result.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim icC As Integer
        Dim mEventMsg As String

        lProps = New listenerProperties

        ' When a key is absent, these defaults replace the listenerProperties ones. For example
        ' BroadcastPort becomes 6699, not 6697.
        lProps.Broadcast = GetSetting("WhozzCalling Listener Service", "settings", "Broadcast", True)
        lProps.BroadcastNet = GetSetting("WhozzCalling Listener Service", "settings", "BroadcastNet", "255.255.255.255")
        lProps.BroadcastPort = GetSetting("WhozzCalling Listener Service", "settings", "BroadcastPort", "6699")
        lProps.ComPort = GetSetting("WhozzCalling Listener Service", "settings", "ComPort", 1)
        lProps.KeepLog = GetSetting("WhozzCalling Listener Service", "settings", "KeepLog", False)
        lProps.LogFile = GetSetting("WhozzCalling Listener Service", "settings", "LogFile", App_Path() & "whozzcalling_listener.txt")
        lProps.ToggleString = GetSetting("WhozzCalling Listener Service", "settings", "ToggleString", "")

        ' OnStop saves lProps, so a switch such as -p 3 stays in effect on later starts.
        parseArgs(args)
        Try
            ' Creating an event source needs administrative rights. Any failure in this block is
            ' swallowed, so logging problems do not stop start-up.
            If Not System.Diagnostics.EventLog.SourceExists("WhozzCallingService") Then
                System.Diagnostics.EventLog.CreateEventSource( _
                    "WhozzCallingService", "WhozzCalling Log")
            End If
            mEventMsg = "***WhozzCalling LIstener Service Started***" & vbCrLf & "Version " & Me.lProps.Version & vbCrLf & "Logging: " & Me.lProps.KeepLog & vbCrLf & "LogFile: " & Me.lProps.LogFile & vbCrLf & "Broadcast: " & Me.lProps.Broadcast & vbCrLf & "Broadcast: " & Me.lProps.BroadcastNet & ":" & Me.lProps.BroadcastPort & vbCrLf & "Com Port: " & Me.lProps.ComPort & vbCrLf & "ToggleString: " & Me.lProps.ToggleString & vbCrLf

            objEventLog.Source = "WhozzCallingService"
            objEventLog.WriteEntry(mEventMsg)
        Catch ex As Exception
        End Try

        If lProps.KeepLog Then
            ' AppendText creates the file if it is missing. The writer stays open until OnStop.
            oLogFile = System.IO.File.AppendText(lProps.LogFile)
            oLogFile.WriteLine("Logfile started: " & Now.ToString)
        End If

        ' Made before the port opens, because a line can arrive as soon as events are enabled.
        ' Bind is never called here, so no receive thread starts and udpConn is used only to send.
        udpConn = New Nsock

        serialConn = New Rs232

        ' A port that cannot be opened is only reported to the event log, and start-up continues.
        Try
            With serialConn
                .Port = lProps.ComPort
                .BaudRate = 9600
                .DataBit = 8
                .StopBit = Rs232.DataStopBit.StopBit_1
                .Parity = Rs232.DataParity.Parity_None
                .Timeout = 1000
            End With

            If serialConn.IsOpen Then serialConn.Close()

            serialConn.Open()
            serialConn.Dtr = True
            serialConn.Rts = True

            serialConn.EnableEvents()
        Catch ex As Exception
            Try
                If Not System.Diagnostics.EventLog.SourceExists("WhozzCallingService") Then
                    System.Diagnostics.EventLog.CreateEventSource( _
                        "WhozzCallingService", "WhozzCalling Log")
                End If

                objEventLog.Source = "WhozzCallingService"
                objEventLog.WriteEntry("ERROR: Could not initialize COM port")
            Catch e As Exception
            End Try
        End Try

        ' Sent one character at a time with 50 ms between them, so a 4-character string takes
        ' about 200 ms. Nothing is sent when the port did not open.
        If lProps.ToggleString.Length > 0 AndAlso serialConn.IsOpen Then
            For icC = 0 To lProps.ToggleString.Length - 1
                serialConn.Write(lProps.ToggleString.Substring(icC, 1))
                System.Threading.Thread.Sleep(50)
            Next
        End If
    End Sub

    Protected Overrides Sub OnStop()
        If serialConn.IsOpen Then
            serialConn.Close()
        End If

        ' oLogFile is Nothing when logging is off, and the Try absorbs that.
        Try
            oLogFile.Close()
        Catch ex As Exception

        End Try

        SaveSetting("WhozzCalling Listener Service", "settings", "KeepLog", lProps.KeepLog)
        SaveSetting("WhozzCalling Listener Service", "settings", "LogFile", lProps.LogFile)
        SaveSetting("WhozzCalling Listener Service", "settings", "Broadcast", lProps.Broadcast)
        SaveSetting("WhozzCalling Listener Service", "settings", "BroadcastNet", lProps.BroadcastNet)
        SaveSetting("WhozzCalling Listener Service", "settings", "BroadcastPort", lProps.BroadcastPort)
        SaveSetting("WhozzCalling Listener Service", "settings", "ComPort", lProps.ComPort)
        SaveSetting("WhozzCalling Listener Service", "settings", "ToggleString", lProps.ToggleString)
    End Sub

    ''' <summary>
    ''' A switch that takes a value reads the next argument. That value is not skipped, so it is
    ''' also tested as a switch. A switch placed last that needs a value reads past the array and
    ''' throws. Later switches win, so "-l f.txt -x" keeps LogFile f.txt but turns logging off.
    ''' </summary>
    Sub parseArgs(ByVal args() As String)
        Dim ilen As Integer = args.Length
        Dim a As Integer
        Dim cmds As String

        For a = 0 To ilen - 1
            cmds = args(a)

            Select Case cmds
                Case "-p"
                    lProps.ComPort = args(a + 1)

                Case "-l"
                    lProps.KeepLog = True
                    lProps.LogFile = args(a + 1)

                Case "-b"
                    lProps.BroadcastPort = args(a + 1)

                Case "-k"
                    lProps.BroadcastNet = args(a + 1)

                Case "-n"
                    lProps.Broadcast = False

                Case "-t"
                    lProps.ToggleString = args(a + 1)

                Case "-x"
                    lProps.KeepLog = False

            End Select
        Next
    End Sub

    Function App_Path() As String
        'Return the folder where the program runs
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

    Private Sub serialConn_CommEvent(ByVal source As Rs232, ByVal Mask As Rs232.EventMasks) Handles serialConn.CommEvent
        Dim bBuf() As Byte
        Dim icc As Integer

        ' Only masks with RxChar set are handled.
        If (Mask And Rs232.EventMasks.RxChar) > 0 Then
            bBuf = source.InputStream

            For icc = 0 To bBuf.Length - 1
                ' ToString("X") has no padding, so "A" matches only byte 10 (LF) and "D" only byte
                ' 13 (CR). The bytes 41 42 0D 0A in hex send "AB", and the CR is dropped.
                If bBuf(icc).ToString("X").Equals("A") Then
                    ' A bare CR LF sends an empty datagram.
                    If lProps.Broadcast Then
                        udpConn.SendText(BufStr, lProps.BroadcastNet, lProps.BroadcastPort)
                    End If
                    If lProps.KeepLog Then
                        oLogFile.WriteLine(BufStr)
                    End If
                    BufStr = ""
                ElseIf bBuf(icc).ToString("X").Equals("D") Then
                Else
                    BufStr = BufStr & Chr(bBuf(icc))
                End If
            Next
        End If
    End Sub
End Class
