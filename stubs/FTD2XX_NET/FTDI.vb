' STAND-IN for FTDI's D2XX .NET wrapper (FTD2XX_NET.dll, class FTD2XX_NET.FTDI), which no package
' registry serves, and for the FTDI driver and chips, which are not on this machine. It holds only
' the members UsbPort calls. The interfaces it lists are the lines "serial-number UDP-port" of the
' file FTD2XX_NET.devices beside the program; an open interface carries its bytes over UDP to that
' port on 127.0.0.1, where the instrument stand-in (stubs/VP2StandIn) answers as the instrument's
' USB side. A serial number written to an interface's EEPROM replaces its line in that file.
' On Windows FTDI's own FTD2XX_NET.dll takes the place of this one.
Imports System.Net
Imports System.Net.Sockets

Public Class FTDI

    Public Enum FT_STATUS
        FT_OK = 0
        FT_INVALID_HANDLE
        FT_DEVICE_NOT_FOUND
        FT_DEVICE_NOT_OPENED
        FT_IO_ERROR
    End Enum

    Public Class FT_STOP_BITS
        Public Const FT_STOP_BITS_1 As Byte = 0
        Public Const FT_STOP_BITS_2 As Byte = 2
    End Class

    Public Class FT_PURGE
        Public Const FT_PURGE_RX As Byte = 1
    End Class

    Public Class FT_DEVICE_INFO_NODE
        Public SerialNumber As String
    End Class

    Public Class FT232R_EEPROM_STRUCTURE
        Public SerialNumber As String
    End Class

    Private Socket As UdpClient
    Private Seriale As String
    Private TimeoutLettura As UInteger
    Private Ricevuti As New Queue(Of Byte)

    Private Shared ReadOnly Property FileInterfacce As String
        Get
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FTD2XX_NET.devices")
        End Get
    End Property

    ''' <summary>
    ''' One entry per interface: serial number and the instrument stand-in's UDP port.
    ''' </summary>
    Private Shared Function Interfacce() As List(Of String())
        If Not IO.File.Exists(FileInterfacce) Then Return New List(Of String())
        Return IO.File.ReadAllLines(FileInterfacce).Select(Function(r) r.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).Where(Function(c) c.Length = 2).ToList()
    End Function

    Public Function GetNumberOfDevices(ByRef devcount As UInteger) As FT_STATUS
        devcount = Interfacce().Count
        Return FT_STATUS.FT_OK
    End Function

    Public Function GetDeviceList(ByVal devicelist() As FT_DEVICE_INFO_NODE) As FT_STATUS
        Dim Elenco = Interfacce()
        For i As Integer = 0 To Math.Min(Elenco.Count, devicelist.Length) - 1
            devicelist(i) = New FT_DEVICE_INFO_NODE With {.SerialNumber = Elenco(i)(0)}
        Next
        Return FT_STATUS.FT_OK
    End Function

    Public Function OpenBySerialNumber(ByVal serialnumber As String) As FT_STATUS
        Dim Voce = Interfacce().FirstOrDefault(Function(c) c(0) = serialnumber)
        If Voce Is Nothing Then Return FT_STATUS.FT_DEVICE_NOT_FOUND
        Socket = New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        Socket.Connect(IPAddress.Loopback, CInt(Voce(1)))
        Seriale = serialnumber
        Ricevuti.Clear()
        Return FT_STATUS.FT_OK
    End Function

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return Socket IsNot Nothing
        End Get
    End Property

    Public Function Close() As FT_STATUS
        If Socket Is Nothing Then Return FT_STATUS.FT_DEVICE_NOT_OPENED
        Socket.Close()
        Socket = Nothing
        Return FT_STATUS.FT_OK
    End Function

    Private ReadOnly Property Stato As FT_STATUS
        Get
            Return If(IsOpen, FT_STATUS.FT_OK, FT_STATUS.FT_DEVICE_NOT_OPENED)
        End Get
    End Property

    Public Function SetBaudRate(ByVal BaudRate As UInteger) As FT_STATUS
        Return Stato
    End Function

    Public Function SetDataCharacteristics(ByVal DataBits As Byte, ByVal StopBits As Byte, ByVal Parity As Byte) As FT_STATUS
        Return Stato
    End Function

    Public Function SetRTS(ByVal Enable As Boolean) As FT_STATUS
        Return Stato
    End Function

    ''' <summary>
    ''' A read waits at most ReadTimeout milliseconds for its bytes; 0 waits for ever, as on the chip.
    ''' </summary>
    Public Function SetTimeouts(ByVal ReadTimeout As UInteger, ByVal WriteTimeout As UInteger) As FT_STATUS
        TimeoutLettura = ReadTimeout
        Return Stato
    End Function

    Public Function Write(ByVal dataBuffer() As Byte, ByVal numBytesToWrite As Integer, ByRef numBytesWritten As UInteger) As FT_STATUS
        If Not IsOpen Then Return FT_STATUS.FT_DEVICE_NOT_OPENED
        numBytesWritten = Socket.Send(dataBuffer, numBytesToWrite)
        Return FT_STATUS.FT_OK
    End Function

    ''' <summary>
    ''' Returns FT_OK with fewer bytes than asked for when the timeout runs out.
    ''' </summary>
    Public Function Read(ByVal dataBuffer() As Byte, ByVal numBytesToRead As UInteger, ByRef numBytesRead As UInteger) As FT_STATUS
        If Not IsOpen Then Return FT_STATUS.FT_DEVICE_NOT_OPENED
        Dim Scadenza As Date = Now.AddMilliseconds(TimeoutLettura)
        numBytesRead = 0
        While numBytesRead < numBytesToRead
            If Ricevuti.Count > 0 Then
                dataBuffer(numBytesRead) = Ricevuti.Dequeue()
                numBytesRead += 1
            Else
                Dim Resto As Double = (Scadenza - Now).TotalMilliseconds
                If TimeoutLettura > 0 And Resto <= 0 Then Exit While
                Socket.Client.ReceiveTimeout = If(TimeoutLettura > 0, Math.Max(1, CInt(Resto)), 0)
                Try
                    Dim Da As IPEndPoint = Nothing
                    For Each b As Byte In Socket.Receive(Da)
                        Ricevuti.Enqueue(b)
                    Next
                Catch ex As SocketException
                    Exit While
                End Try
            End If
        End While
        Return FT_STATUS.FT_OK
    End Function

    Public Function Purge(ByVal purgemask As UInteger) As FT_STATUS
        If Not IsOpen Then Return FT_STATUS.FT_DEVICE_NOT_OPENED
        If (purgemask And FT_PURGE.FT_PURGE_RX) <> 0 Then
            Ricevuti.Clear()
            While Socket.Available > 0
                Dim Da As IPEndPoint = Nothing
                Socket.Receive(Da)
            End While
        End If
        Return FT_STATUS.FT_OK
    End Function

    Public Function ReadFT232REEPROM(ByVal ee232r As FT232R_EEPROM_STRUCTURE) As FT_STATUS
        If Not IsOpen Then Return FT_STATUS.FT_DEVICE_NOT_OPENED
        ee232r.SerialNumber = Seriale
        Return FT_STATUS.FT_OK
    End Function

    Public Function WriteFT232REEPROM(ByVal ee232r As FT232R_EEPROM_STRUCTURE) As FT_STATUS
        If Not IsOpen Then Return FT_STATUS.FT_DEVICE_NOT_OPENED
        Dim Righe = Interfacce().Select(Function(c) If(c(0) = Seriale, ee232r.SerialNumber, c(0)) & " " & c(1))
        IO.File.WriteAllLines(FileInterfacce, Righe)
        Seriale = ee232r.SerialNumber
        Return FT_STATUS.FT_OK
    End Function

End Class
