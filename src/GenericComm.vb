' Puts a serial port, a USB port object and a UDP socket behind one set of read, write and discard
' calls. Open, OpenUSB or Connect picks the transport by setting TipoComm, and each later read,
' write, discard or Close branches on it, throwing when none is chosen. Over UDP one datagram can
' hold more bytes than a read asks for, so the surplus waits in BufferTemp and is handed out first
' by the next ReadByte or ReadBytes. Set ReadTimeout before opening, because the serial and USB
' ports take its value only when they are opened.
Imports System.Net.Sockets
Imports System.Net

Public Class GenericComm
    Private Enum tipoporta
        tipoNONE = 0
        tipoRS = 1
        tipoUSB = 2
        tipoETH = 3
    End Enum
    Private Socket1 As UdpClient 'TCP / IP ethernet 
    Private Comm1 As IO.Ports.SerialPort 'RS232
    Private USB As UsbPort 'USB
    Private TipoComm As tipoporta
    ''' <summary>
    ''' Bytes received over UDP but not yet returned to a caller; ReadByte and ReadBytes fill and
    ''' drain it, and DiscardInBuffer empties it.
    ''' </summary>
    Dim BufferTemp As New Queue(Of Byte)
    ''' <summary>
    ''' Receive takes this endpoint by reference and overwrites it with the sender of each datagram
    ''' it returns.
    ''' </summary>
    Dim EP As IPEndPoint
    ''' <summary>
    ''' The optional StopBits 1 is StopBits.One, and Parity Nothing is the enum's zero value,
    ''' Parity.None.
    ''' </summary>
    Public Sub Open(ByVal PortName As String, ByVal BaudRate As Integer, Optional ByVal DataBits As Integer = 8, Optional ByVal StopBits As IO.Ports.StopBits = 1, Optional ByVal Parity As IO.Ports.Parity = Nothing)

        TipoComm = tipoporta.tipoRS
        Comm1 = New IO.Ports.SerialPort()
        Comm1.RtsEnable = True
        Comm1.PortName = PortName
        Comm1.BaudRate = BaudRate
        Comm1.DataBits = DataBits
        Comm1.StopBits = StopBits
        Comm1.Parity = Parity
        Comm1.ReadTimeout = _ReadTimeout
        Comm1.Open()
    End Sub
    Public Sub OpenUSB(ByVal SerialNumber As String, ByVal BaudRate As Integer, Optional ByVal DataBits As Integer = 8, Optional ByVal StopBits As IO.Ports.StopBits = 1, Optional ByVal Parity As IO.Ports.Parity = Nothing)
        TipoComm = tipoporta.tipoUSB
        USB = New UsbPort()
        USB.RtsEnable = True
        USB.BaudRate = BaudRate
        USB.DataBits = DataBits
        USB.StopBits = StopBits
        USB.Parity = Parity
        ' With ReadTimeout at 0 or below, the USB port keeps its own default timeout.
        If _ReadTimeout > 0 Then USB.ReadTimeout = _ReadTimeout
        USB.Open(SerialNumber)
    End Sub
    Public Sub Connect(ByVal IP As IPAddress, ByVal Port As Integer)
        TipoComm = tipoporta.tipoETH
        EP = New IPEndPoint(IP, Port)
        Socket1 = New UdpClient()
        ' Connecting a UdpClient sends nothing; it only fixes the default remote host, so Send
        ' needs no endpoint.
        Socket1.Connect(EP)
    End Sub
    Public Sub Close()
        Select Case TipoComm
            Case tipoporta.tipoRS
                Comm1.Close()
            Case tipoporta.tipoUSB
                USB.Close()
            Case tipoporta.tipoETH
                Socket1.Close()
            Case Else
                Throw New Exception("TipoComm not disponible exception")
        End Select
        ' Resetting the type makes later reads and writes throw until the port is opened again.
        TipoComm = tipoporta.tipoNONE
    End Sub

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Select Case TipoComm
                Case tipoporta.tipoRS
                    Return Comm1.IsOpen
                Case tipoporta.tipoUSB
                    Return USB.IsOpen
                Case tipoporta.tipoETH
                    ' UDP has no connection state, so this is True for as long as Connect was the
                    ' last open call.
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Private Property _ReadTimeout As Integer
    Public Property ReadTimeout() As Integer
        Get
            Return _ReadTimeout

        End Get
        Set(ByVal value As Integer)
            _ReadTimeout = value
        End Set
    End Property

    Public Function ReadByte() As Byte
        Dim Scadenza As Date
        Select Case TipoComm
            Case tipoporta.tipoRS
                Return Comm1.ReadByte
            Case tipoporta.tipoUSB
                Return USB.ReadByte
            Case tipoporta.tipoETH
                ' The UDP deadline is ten times ReadTimeout, so 500 gives 5 s. The loop polls
                ' without sleeping and checks the deadline only while the queue is empty.
                Scadenza = Now.AddMilliseconds(_ReadTimeout * 10)
                While True
                    If BufferTemp.Count <> 0 Then
                        Return BufferTemp.Dequeue
                    Else
                        If Now > Scadenza Then Throw New Exception("ReadByte TimeOut exception")
                    End If
                    If Socket1.Available Then
                        ' Receive returns one whole datagram; all of its bytes are queued, one is
                        ' returned, and the rest stay for later reads.
                        Dim ii() As Byte = Socket1.Receive(EP)
                        For Each i As Byte In ii
                            BufferTemp.Enqueue(i)
                        Next
                    End If
                End While
            Case Else
                Throw New Exception("TipoComm not disponible exception")
        End Select
    End Function

    Public Sub ReadBytes(ByVal Buffer() As Byte, ByVal Count As Integer)
        Select Case TipoComm
            Case tipoporta.tipoRS
                ' Read returns what has arrived so far and throws on timeout, so it is called
                ' until Count bytes are in.
                Dim Letti As Integer = 0
                While Letti < Count
                    Letti += Comm1.Read(Buffer, Letti, Count - Letti)
                End While
            Case tipoporta.tipoUSB
                USB.ReadBytes(Buffer, Count)
            Case tipoporta.tipoETH
                ' This path times out after ReadTimeout milliseconds, not ten times that as
                ' ReadByte does.
                Dim t0 As Double = DateAndTime.Timer
                Dim iPos As Integer = 0
                ' Queued bytes are taken one per pass before the socket is polled; a Count of 0
                ' returns at once.
                While iPos < Count
                    If BufferTemp.Count <> 0 Then
                        Buffer(iPos) = BufferTemp.Dequeue
                        iPos += 1
                    End If
                    ' Timer counts seconds since midnight, so Timer < t0 means midnight has
                    ' passed. ReadTimeout 500 times out 0.5 s after t0, or after midnight.
                    If IIf(DateAndTime.Timer < t0, DateAndTime.Timer > _ReadTimeout / 1000, DateAndTime.Timer > t0 + _ReadTimeout / 1000) Then
                        Throw New Exception("ReadByte TimeOut exception")
                    End If
                    If Socket1.Available Then
                        Dim ii() As Byte = Socket1.Receive(EP)
                        For Each i As Byte In ii
                            ' Bytes fill Buffer until Count is reached and the rest are queued.
                            ' For example, with Count 4, iPos 1 and a 5-byte datagram, three bytes
                            ' are copied and two are queued.
                            If iPos < Count Then
                                Buffer(iPos) = i
                                iPos += 1
                            Else
                                BufferTemp.Enqueue(i)
                            End If

                        Next
                    End If
                End While

            Case Else
                Throw New Exception("TipoComm not disponible exception")
        End Select

    End Sub
    ''' <summary>
    ''' Over UDP each call sends its own one-byte datagram.
    ''' </summary>
    Public Sub WriteByte(ByVal Dato As Byte)
        Dim ii(0) As Byte
        ii(0) = Dato
        Select Case TipoComm
            Case tipoporta.tipoRS
                Comm1.Write(ii, 0, 1)
            Case tipoporta.tipoUSB
                USB.Write(ii, 1)
            Case tipoporta.tipoETH
                Socket1.Send(ii, 1)
            Case Else
                Throw New Exception("TipoComm not disponible exception")
        End Select

    End Sub
    Public Sub WriteBytes(ByVal Buffer() As Byte, ByVal Bytes As Integer)
        Select Case TipoComm
            Case tipoporta.tipoRS
                Comm1.Write(Buffer, 0, Bytes)
            Case tipoporta.tipoUSB
                USB.Write(Buffer, Bytes)
            Case tipoporta.tipoETH
                ' The first Bytes bytes of Buffer go out as a single datagram.
                Socket1.Send(Buffer, Bytes)
            Case Else
                Throw New Exception("TipoComm not disponible exception")
        End Select
    End Sub
    Public Sub DiscardInBuffer()
        Select Case TipoComm
            Case tipoporta.tipoRS
                Comm1.DiscardInBuffer()
            Case tipoporta.tipoUSB
                USB.DiscardInBuffer()
            Case tipoporta.tipoETH
                ' Datagrams are read and dropped until none arrives for ReadTimeout milliseconds.
                ' Each arrival restarts that window, so steady traffic keeps the loop running.
                Dim Scadenza As Date = Now.AddMilliseconds(_ReadTimeout)
                While True
                    If Socket1.Available Then
                        Socket1.Receive(EP)
                        Scadenza = Now.AddMilliseconds(_ReadTimeout)
                    End If
                    If Now > Scadenza Then Exit While
                End While
                ' Bytes already queued by earlier reads are dropped as well, so the next read sees
                ' only new data.
                BufferTemp.Clear()
            Case Else
                Throw New Exception("TipoComm not disponible exception")
        End Select
    End Sub


End Class
