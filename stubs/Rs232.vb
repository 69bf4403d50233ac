''' <summary>
''' Stand-in for the serial-line class: a small working replacement with only the members that
''' Service1 calls. It opens "COM" &amp; Port in the working directory as a file (here a link to a
''' pseudo-terminal made by socat, whose other end plays the Caller ID device), reads it on a
''' background thread and raises CommEvent for each chunk read. The line settings are kept only;
''' a pseudo-terminal takes none.
''' </summary>
Public Class Rs232
    Public Event CommEvent(ByVal source As Rs232, ByVal Mask As EventMasks)

    Enum EventMasks
        RxChar = 1
    End Enum
    Enum DataStopBit
        StopBit_1 = 1
    End Enum
    Enum DataParity
        Parity_None = 0
    End Enum

    Public Property Port As Integer
    Public Property BaudRate As Integer
    Public Property DataBit As Integer
    Public Property StopBit As DataStopBit
    Public Property Parity As DataParity
    Public Property Timeout As Integer
    Public Property Dtr As Boolean
    Public Property Rts As Boolean
    ''' <summary>
    ''' The bytes received since the last CommEvent.
    ''' </summary>
    Public ReadOnly Property InputStream As Byte()

    ' One stream reads and another writes, so written bytes are never handed back as received.
    Dim inPort As System.IO.FileStream
    Dim outPort As System.IO.FileStream

    ReadOnly Property IsOpen() As Boolean
        Get
            Return outPort IsNot Nothing
        End Get
    End Property

    Sub Open()
        Dim sName As String = "COM" & Port
        inPort = New System.IO.FileStream(sName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite, 1)
        outPort = New System.IO.FileStream(sName, IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.ReadWrite, 1)
    End Sub

    Sub Close()
        inPort.Close()
        outPort.Close()
        outPort = Nothing
    End Sub

    Sub EnableEvents()
        Dim reader As New System.Threading.Thread(AddressOf ReadPort)
        reader.IsBackground = True
        reader.Start(inPort)
    End Sub

    Sub Write(ByVal sData As String)
        Dim bData() As Byte = System.Text.Encoding.ASCII.GetBytes(sData)
        outPort.Write(bData, 0, bData.Length)
        outPort.Flush()
    End Sub

    ' Ends when the port is closed or the device end goes away, and raises nothing once closed.
    Private Sub ReadPort(ByVal oPort As Object)
        Dim stream As System.IO.FileStream = oPort
        Dim bBuf(1023) As Byte
        Dim iRead As Integer

        Do
            Try
                iRead = stream.Read(bBuf, 0, bBuf.Length)
            Catch ex As Exception
                iRead = 0
            End Try
            If iRead <= 0 OrElse Not stream.CanRead Then Exit Do
            _InputStream = New Byte(iRead - 1) {}
            System.Array.Copy(bBuf, _InputStream, iRead)
            RaiseEvent CommEvent(Me, EventMasks.RxChar)
        Loop
    End Sub
End Class
