''' <summary>
''' Sends one UTF-8 encoded string as a single datagram to a parsed IP address and port.
''' </summary>
Public Class UDPb
    Public Delegate Sub MessageFailure()
    Public Delegate Sub MessageSuccess()
    Public Event MessageFailed As MessageFailure
    Public Event MessageSent As MessageSuccess
    'these are the properties
    'We need to be able to get
    Public Property NetIPAddress As String
    Public Property Port As Integer
    Public Property BroadcastMessage As String
    'This is the client that will do the
    'work for us, broadcasts included
    Dim myClient As New Net.Sockets.UdpClient With {.EnableBroadcast = True}

    Dim _Info() As Byte
    Public Sub New(ByVal IP_Address As String, ByVal PortNumber As Integer, ByVal Msg As String)
        NetIPAddress = IP_Address
        Port = PortNumber
        BroadcastMessage = Msg
    End Sub
    ''' <summary>
    ''' Leaves BroadcastMessage as Nothing; set it before SendMessage.
    ''' </summary>
    Public Sub New(ByVal IP_Address As String, ByVal PortNumber As Integer)
        NetIPAddress = IP_Address
        Port = PortNumber
        'there is no message assingned        
    End Sub

    ''' <summary>
    ''' Only a SocketException becomes MessageFailed. A bad address from IPAddress.Parse, or a
    ''' message of Nothing, throws to the caller.
    ''' </summary>
    Sub SendMessage()
        'encode the string
        _Info = System.Text.Encoding.UTF8.GetBytes(Me.BroadcastMessage)

        Dim epServer As New Net.IPEndPoint(Net.IPAddress.Parse(Me.NetIPAddress), Me.Port)

        'try to send the message
        Try
            'tell the client to send the message
            'and tell it where to send it

            myClient.Send(_Info, _Info.Length, epServer)
            RaiseEvent MessageSent()
        Catch ex As Net.Sockets.SocketException
            RaiseEvent MessageFailed()
        End Try
        Finalize()
    End Sub

End Class
