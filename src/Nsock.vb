''' <summary>
''' Receives UDP datagrams on a background thread and raises DataArrival for each one. Sending goes
''' through a new UDPb per message.
''' </summary>
Public Class Nsock
    ' Created for improved use of VB UDPClient method
    ' ideally it should simulate VB6 UDP or TCP controls as provided there
    Public Event DataArrival(ByVal sData As String, ByVal bData() As Byte, ByVal sRemoteHost As String, ByVal nRemotePort As Integer)

    Enum SocketStates
        NotBound
        Bound
    End Enum
    Dim MySocket As New System.Net.Sockets.UdpClient

    Dim iLocalPort As Integer = 0

    ReadOnly Property State() As SocketStates
        Get
            State = MyState
        End Get
    End Property

    Property LocalPort()
        Get
            LocalPort = iLocalPort
        End Get
        Set(ByVal Value)
            iLocalPort = Value
        End Set
    End Property

    ''' <summary>
    ''' MyState starts as NotBound, so the first Bind starts the thread.
    ''' </summary>
    Dim MyState As SocketStates
    Dim bcast As UDPb
    Function SendText(ByVal sValue As String, ByVal sRemoteHost As String, ByVal nRemotePort As Integer)
        bcast = New UDPb(sRemoteHost, nRemotePort, sValue)
        bcast.SendMessage()
    End Function
    ''' <summary>
    ''' A Thread object starts only once. This one is created with the Nsock and started by the
    ''' first Bind.
    ''' </summary>
    Dim MyThread As New System.Threading.Thread(AddressOf GetData)

    ''' <summary>
    ''' A nonzero argument replaces LocalPort and 0 keeps the current one. Set the port before the
    ''' first Bind, because GetData opens its socket on iLocalPort when the thread starts.
    ''' </summary>
    Function Bind(Optional ByVal nLocalPort As Integer = 0)
        If nLocalPort <> 0 Then
            iLocalPort = nLocalPort
        End If
        If MyState = SocketStates.NotBound Then
            MyState = SocketStates.Bound
            MyThread.Start()
        End If
    End Function
    Function StopSocket()
        If MyState = SocketStates.Bound Then
            MyState = SocketStates.NotBound
            SendText("", "127.0.0.1", iLocalPort)

        End If
    End Function
    ''' <summary>
    ''' Opens its own UdpClient, separate from the MySocket field, and closes it when the loop ends
    ''' or the thread is aborted. The state is tested only after each Receive returns.
    ''' DataArrival handlers run on this thread.
    ''' </summary>
    Private Sub GetData()
        Using MySocket As New System.Net.Sockets.UdpClient(iLocalPort)


            Dim ReceivedData As Byte()

            Dim sData As String

            Dim RemoteEP As New System.Net.IPEndPoint(System.Net.IPAddress.Any, 0)

            While MyState = SocketStates.Bound

                ReceivedData = MySocket.Receive(RemoteEP)

                sData = System.Text.Encoding.ASCII.GetString(ReceivedData)

                RaiseEvent DataArrival(sData, ReceivedData, RemoteEP.Address.ToString, RemoteEP.Port)

            End While
        End Using

    End Sub

    Sub close()
        MyThread.Abort()
        StopSocket()
    End Sub

End Class
