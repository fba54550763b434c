Imports FTD2XX_NET

''' <summary>
''' The instruments' USB interface: an FTDI chip opened by its serial number through FTDI's D2XX
''' .NET API, offering GenericComm the members it uses on a SerialPort.
''' </summary>
Public Class UsbPort
    ''' <summary>
    ''' Serial numbers of the interfaces found by the last successful Scan.
    ''' </summary>
    Public Shared Devices As New List(Of String)

    Private Dispositivo As New FTDI
    Public RtsEnable As Boolean
    Public BaudRate As Integer = 9600
    Public DataBits As Integer = 8
    Public StopBits As IO.Ports.StopBits = IO.Ports.StopBits.One
    Public Parity As IO.Ports.Parity = IO.Ports.Parity.None
    ''' <summary>
    ''' Milliseconds, applied by Open. It stays finite, since VP2updater.SvuotaBuffer reads until a
    ''' read fails.
    ''' </summary>
    Public ReadTimeout As Integer = 500

    Private Sub Controlla(ByVal Stato As FTDI.FT_STATUS)
        If Stato <> FTDI.FT_STATUS.FT_OK Then Throw New IO.IOException("USB error " & Stato.ToString)
    End Sub

    Public Sub Open(ByVal SerialNumber As String)
        Controlla(Dispositivo.OpenBySerialNumber(SerialNumber))
        Controlla(Dispositivo.SetBaudRate(BaudRate))
        ' Parity values are the same in both APIs; stop bits are not.
        Controlla(Dispositivo.SetDataCharacteristics(DataBits, If(StopBits = IO.Ports.StopBits.Two, FTDI.FT_STOP_BITS.FT_STOP_BITS_2, FTDI.FT_STOP_BITS.FT_STOP_BITS_1), Parity))
        Controlla(Dispositivo.SetTimeouts(ReadTimeout, ReadTimeout))
        Controlla(Dispositivo.SetRTS(RtsEnable))
    End Sub

    Public Sub Close()
        Controlla(Dispositivo.Close())
    End Sub

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return Dispositivo.IsOpen
        End Get
    End Property

    Public Function ReadByte() As Byte
        Dim Buffer(0) As Byte
        ReadBytes(Buffer, 1)
        Return Buffer(0)
    End Function

    ''' <summary>
    ''' Like SerialPort, throws a TimeoutException when Count bytes do not arrive within ReadTimeout.
    ''' </summary>
    Public Sub ReadBytes(ByVal Buffer() As Byte, ByVal Count As Integer)
        Dim Letti As UInteger
        Controlla(Dispositivo.Read(Buffer, Count, Letti))
        If Letti < Count Then Throw New TimeoutException("USB read timeout")
    End Sub

    Public Sub Write(ByVal Buffer() As Byte, ByVal Count As Integer)
        Dim Scritti As UInteger
        Controlla(Dispositivo.Write(Buffer, Count, Scritti))
    End Sub

    Public Sub DiscardInBuffer()
        Controlla(Dispositivo.Purge(FTDI.FT_PURGE.FT_PURGE_RX))
    End Sub

    ''' <summary>
    ''' Fills Devices with the serial numbers of the connected interfaces.
    ''' </summary>
    Public Function Scan() As Boolean
        Dim Numero As UInteger
        If Dispositivo.GetNumberOfDevices(Numero) <> FTDI.FT_STATUS.FT_OK Then Return False
        Dim Elenco(Numero - 1) As FTDI.FT_DEVICE_INFO_NODE
        If Dispositivo.GetDeviceList(Elenco) <> FTDI.FT_STATUS.FT_OK Then Return False
        Devices = Elenco.Where(Function(d) d IsNot Nothing).Select(Function(d) d.SerialNumber).ToList()
        Return True
    End Function

    ''' <summary>
    ''' Programs NewSerialNumber into the EEPROM of the interface with SerialNumber.
    ''' </summary>
    Public Function WriteSerialNumber(ByVal SerialNumber As String, ByVal NewSerialNumber As String) As Boolean
        Dim Eeprom As New FTDI.FT232R_EEPROM_STRUCTURE
        Dim Ok As Boolean = Dispositivo.OpenBySerialNumber(SerialNumber) = FTDI.FT_STATUS.FT_OK
        If Ok Then Ok = Dispositivo.ReadFT232REEPROM(Eeprom) = FTDI.FT_STATUS.FT_OK
        If Ok Then
            Eeprom.SerialNumber = NewSerialNumber
            Ok = Dispositivo.WriteFT232REEPROM(Eeprom) = FTDI.FT_STATUS.FT_OK
        End If
        If Dispositivo.IsOpen Then Dispositivo.Close()
        Return Ok
    End Function

End Class
