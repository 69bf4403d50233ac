' The tests share the settings store and the ports, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs Service1 as the service host does (OnStart, OnStop), with socat playing the Caller ID device
''' and a UdpClient listening on 127.0.0.1. Every test starts and ends with no saved settings.
''' </summary>
Public Class ServiceTests
    Implements IDisposable

    ''' <summary>
    ''' Holds the socat process, and is set only once StartDevice has run, so Dispose kills it and
    ''' removes the COM link only in tests that linked a device.
    ''' </summary>
    Dim device As Process
    Dim comLink As String
    ''' <summary>
    ''' GetTempFileName creates an empty file at this path; StartDevice deletes it so that socat can
    ''' put its link there.
    ''' </summary>
    Dim devicePath As String = IO.Path.GetTempFileName()
    Dim logPath As String = IO.Path.GetTempFileName()

    Public Sub New()
        ' xUnit builds a new instance for each test, so clearing here gives every test an empty
        ' settings store.
        ClearSettings()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If device IsNot Nothing Then
            device.Kill()
            IO.File.Delete(comLink)
        End If
        IO.File.Delete(devicePath)
        IO.File.Delete(logPath)
        ClearSettings()
    End Sub

    Shared Sub ClearSettings()
        Try
            ' DeleteSetting raises ArgumentException when the section does not exist, so clearing
            ' an already empty store is ignored.
            DeleteSetting("WhozzCalling Listener Service")
        Catch ex As ArgumentException
        End Try
    End Sub

    ' Links COM<port> in the working directory to a pseudo-terminal whose other end is devicePath.
    Sub StartDevice(ByVal port As Integer)
        comLink = "COM" & port
        ' Both paths are removed first because the wait loop below treats their existence as the
        ' sign that socat is ready.
        IO.File.Delete(devicePath)
        IO.File.Delete(comLink)
        device = Process.Start("socat", "pty,raw,echo=0,link=" & comLink & " pty,raw,echo=0,link=" & devicePath)
        ' AndAlso binds tighter than OrElse, so the loop stops once both links exist or once socat
        ' has exited, and never spins on a dead process.
        Do Until IO.File.Exists(devicePath) AndAlso IO.File.Exists(comLink) OrElse device.HasExited
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    Sub Type(ByVal line As String)
        Using s As New IO.FileStream(devicePath, IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.Read)
            Dim b() As Byte = Text.Encoding.ASCII.GetBytes(line)
            s.Write(b, 0, b.Length)
        End Using
        ' The pause gives the service's reader thread time to take in and relay the bytes before
        ' the test goes on.
        Threading.Thread.Sleep(300)
    End Sub

    Shared Function Start(ByVal ParamArray args() As String) As Service1
        Start = New Service1
        ' OnStart takes a single String() parameter, so the argument array is wrapped as the one
        ' element of the Invoke array.
        Host(Start, "OnStart", {args})
    End Function

    Shared Sub Host(ByVal svc As Service1, ByVal name As String, Optional ByVal args() As Object = Nothing)
        ' OnStart and OnStop are not public, hence the NonPublic and Instance lookup.
        GetType(Service1).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(svc, args)
    End Sub

    Shared Function Listener(ByVal port As Integer) As Net.Sockets.UdpClient
        Listener = New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, port))
        ' With a 3000 ms timeout, Receive throws a SocketException instead of blocking forever,
        ' and BroadcastOffOnlyLogs relies on that.
        Listener.Client.ReceiveTimeout = 3000
    End Function

    Shared Function Receive(ByVal udp As Net.Sockets.UdpClient) As String
        Return Text.Encoding.ASCII.GetString(udp.Receive(Nothing))
    End Function

    <Fact>
    Sub StartRelaysEachLineByUdpAndToTheLog()
        StartDevice(7)
        ' The UDP port is above 32767.
        Using udp = Listener(61701)
            ' Start runs on another task because OnStart does not return until the test, acting as
            ' the device, has answered the toggle string.
            Dim starting = Task.Run(Function() Start("-p", "7", "-k", "127.0.0.1", "-b", "61701", "-l", logPath, "-t", "ATZ"))
            Using s As New IO.FileStream(devicePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Write)
                Dim toggle(2) As Byte
                ' Reading one byte with a time limit proves that the toggle string has begun to
                ' arrive.
                Assert.True(Task.Run(Function() s.Read(toggle, 0, 1)).Wait(3000))
                ' The device answers while the rest of the toggle string is still being sent.
                Type("OK" & vbCrLf)
                Assert.True(Task.Run(Function() s.Read(toggle, 1, 1) + s.Read(toggle, 2, 1)).Wait(3000))
                Assert.Equal("ATZ", Text.Encoding.ASCII.GetString(toggle))
            End Using
            Assert.True(starting.Wait(3000))
            Dim svc = starting.Result

            ' The bare CRLF is relayed as an empty line, and "NMBR 555" plus "1234" arrive in two
            ' chunks but come out as the single line "NMBR 5551234".
            Type(vbCrLf)
            Type("NMBR 555")
            Type("1234" & vbCrLf & "NAME JOHN" & vbCrLf)
            ' The device's "OK" reply is relayed like any other line, so it is the first datagram.
            Assert.Equal("OK", Receive(udp))
            Assert.Equal("", Receive(udp))
            Assert.Equal("NMBR 5551234", Receive(udp))
            Assert.Equal("NAME JOHN", Receive(udp))
            Host(svc, "OnStop")
        End Using
        Dim lines = IO.File.ReadAllLines(logPath)
        ' The log opens with a header line, followed by the same four lines that were sent by UDP.
        Assert.StartsWith("Logfile started: ", lines(0))
        Assert.Equal({"OK", "", "NMBR 5551234", "NAME JOHN"}, lines.Skip(1))
    End Sub

    <Fact>
    Sub BroadcastOffOnlyLogs()
        StartDevice(8)
        Using udp = Listener(16702)
            ' -n turns broadcasting off, so the listener gets nothing and Receive throws once its
            ' 3000 ms timeout passes.
            Dim svc = Start("-n", "-p", "8", "-k", "127.0.0.1", "-b", "16702", "-l", logPath)
            Type("NMBR 5551234" & vbCrLf)
            Host(svc, "OnStop")
            Assert.Throws(Of Net.Sockets.SocketException)(Function() Receive(udp))
        End Using
        Assert.Equal("NMBR 5551234", IO.File.ReadAllLines(logPath).Last())
    End Sub

    <Fact>
    Sub StartGoesOnWithoutThePortAndStopSavesTheSwitches()
        ' No device is linked as COM9, yet the toggle string is set.
        Host(Start("-p", "9", "-k", "127.0.0.1", "-b", "16703", "-l", logPath, "-t", "Z"), "OnStop")
        ' With no switches, OnStart falls back on the settings that the first OnStop saved.
        Dim svc = Start()
        Host(svc, "OnStop")
        With svc.lProps
            Assert.Equal({"9", "127.0.0.1", "16703", "True", logPath, "Z"}, {CStr(.ComPort), .BroadcastNet, CStr(.BroadcastPort), CStr(.KeepLog), .LogFile, .ToggleString})
        End With
    End Sub

    <Fact>
    Sub LaterSwitchesWin()
        Dim svc As New Service1
        svc.lProps = New listenerProperties
        ' -l sets the log file and turns logging on, -x later turns it off again, and -n turns
        ' broadcasting off.
        svc.parseArgs({"-l", "f.txt", "-x", "-n", "-p", "4"})
        Assert.Equal("f.txt", svc.lProps.LogFile)
        Assert.False(svc.lProps.KeepLog)
        Assert.False(svc.lProps.Broadcast)
        Assert.Equal(4, svc.lProps.ComPort)
    End Sub

    <Fact>
    Sub InstallerRunsBothWays()
        For Each phase In {"OnAfterInstall", "OnAfterUninstall"}
            ' The /u switch makes installutil uninstall, and the output must name the installer
            ' phase that ran.
            Dim info As New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe " & If(phase = "OnAfterUninstall", "/u ", "") & "WCListenerD.exe")
            ' The working directory is the folder of the service assembly, so the bare exe name
            ' resolves there.
            info.WorkingDirectory = IO.Path.GetDirectoryName(GetType(Service1).Assembly.Location)
            info.UseShellExecute = False
            info.RedirectStandardOutput = True
            Using p = Process.Start(info)
                Dim output = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                Assert.Equal(0, p.ExitCode)
                Assert.Contains(phase, output)
            End Using
        Next
    End Sub

    <Fact>
    Sub NsockReceivesUntilStopped()
        Dim received As New Concurrent.ConcurrentQueue(Of String)
        Dim receiver As New Nsock
        AddHandler receiver.DataArrival, Sub(sData, bData, sHost, nPort) received.Enqueue(sData)
        receiver.Bind(17001)
        ' The pause lets the receiver start listening before anything is sent.
        Threading.Thread.Sleep(300)
        Dim sender As New Nsock
        sender.SendText("one", "127.0.0.1", 17001)
        sender.SendText("two", "127.0.0.1", 17001)
        Threading.Thread.Sleep(500)
        Assert.Equal({"one", "two"}, received.ToArray())
        receiver.StopSocket()
        Assert.Equal(Nsock.SocketStates.NotBound, receiver.State)
    End Sub

    <Fact>
    Sub UdpbReportsSentAndFailed()
        Dim outcome As String = ""
        Using udp = Listener(16704)
            Dim sender As New UDPb("127.0.0.1", 16704, "NMBR 5551234")
            AddHandler sender.MessageSent, Sub() outcome &= "sent "
            AddHandler sender.MessageFailed, Sub() outcome &= "failed "
            sender.SendMessage()
            Assert.Equal("NMBR 5551234", Receive(udp))
            ' Broadcast is enabled, so the default address 255.255.255.255 is not refused.
            Dim client As Net.Sockets.UdpClient = GetType(UDPb).GetField("myClient", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(sender)
            Assert.True(client.EnableBroadcast)
            ' 70000 bytes is more than one IPv4 UDP datagram can carry, so this send fails and
            ' MessageFailed is raised.
            sender.BroadcastMessage = New String("x"c, 70000)
            sender.SendMessage()
        End Using
        ' One success followed by one failure gives exactly "sent failed ".
        Assert.Equal("sent failed ", outcome)
    End Sub
End Class
