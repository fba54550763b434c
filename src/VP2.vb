''' <summary>
''' Drives a VP2 device on top of VP2protocol, keeping in memory copies of its configuration areas
''' and the memory layout needed to find them. Connect opens the port, ReadConfiguration learns the
''' layout into setup and reads the setup images, default job and name, and GetConfiguration turns
''' those bytes into a CConfig. WriteConfiguration goes the other way: it patches the held images
''' from a CConfig and writes them back to RAM and flash. So the images must have been read before
''' any write. Writing proceeds only when the last EnableChanges call, made through AllowChanges or
''' PreventChanges, returned True.
''' </summary>
Public Class VP2
    Inherits VP2protocol

#Region "Property & Fields"
    ''' <summary>
    ''' Number of decimals in stored force values; the scale factor is 10^value, so with 0 a stored
    ''' 12 means 12.0, and with 1 a stored 123 would mean 12.3.
    ''' </summary>
    Private _forceDecimals As Byte = 0
    Private _quoteDecimals As Byte = 2
    Private _forceUnit As enumUnit = enumUnit.um_decanewton
    Private _quoteUnit As enumUnit = enumUnit.um_millimeters
    ''' <summary>
    ''' Holds the result of the last EnableChanges call and gates WriteConfiguration.
    ''' </summary>
    Private confProtected As Boolean = False
    Private flashInfo As New FlashData()
    ''' <summary>
    ''' Addresses and sizes learnt by ReadOrganizzazioneMemoria, used by every image read and write
    ''' below.
    ''' </summary>
    Private setup As New DeviceInfo()
    Private configuration As CConfig
    ''' <summary>
    ''' The images are raw device bytes; WriteConfiguration edits them in place and writes each
    ''' image back whole.
    ''' </summary>
    Private imgConfiguration() As Byte
    Private imgConfigurationExt() As Byte
    Private imgDefaultJob() As Byte
    Private deviceName As String

#End Region
#Region "Public Methods"

    ''' <summary>
    ''' Each step runs only if the one before succeeded, and a failure in GetConfiguration turns
    ''' into False rather than an exception.
    ''' </summary>
    Public Overloads Function Connect(Porta As String) As Boolean
        Dim result As Boolean
        result = MyBase.Connect(Porta)
        If (result) Then result = ReadConfiguration()
        If (result) Then
            Try
                configuration = GetConfiguration()
            Catch e As Exception
                result = False
            End Try
        End If
        Return result
    End Function


    ''' <summary>
    ''' Legge le impostazioni della macchina e carica i file immagine
    ''' </summary>
    ''' <returns>True se ok False in caso di errore</returns>
    ''' <remarks></remarks>
    Public Overloads Function ReadConfiguration() As Boolean
        Dim Result As Boolean

        ' The flag is reset before reading, so a change made by the device during the reads sets
        ' it again and the whole read is repeated; the loop ends once a pass finishes with the
        ' flag still clear, or on any failure.
        Do
            Result = ResetNewConfigFlag()
            If Result Then Result = ReadOrganizzazioneMemoria()
            If Result Then
                Try
                    imgConfiguration = ReadConfigMemory(setup.AddressSetup, setup.DimSetup)
                    imgConfigurationExt = ReadConfigMemory(setup.AddressSetupExt, setup.DimSetupExt)
                    ' ReadDefaultJobMemory ignores its Buffer argument and returns a fresh 4-byte
                    ' array.
                    imgDefaultJob = ReadDefaultJobMemory(setup.AddressDefaultJob, 4, imgDefaultJob)
                    deviceName = ReadName()
                    If Not ReadNewConfigFlag() Then Exit Do
                Catch e As Exception
                    Result = False
                End Try
            End If
            If Not Result Then Exit Do
        Loop
        Return Result
    End Function

    Public Function GetConfiguration() As CConfig
        Dim Config As New CConfig(Me)

        ' Re-reads the images first if the device has flagged a change since the last read.
        If ReadNewConfigFlag() Then
            If Not ReadConfiguration() Then Throw New Exception("GetConfiguration error")
        End If

        Config.InstrumentName = deviceName
        ' The first two bytes are the force value, low byte first, divided by 10^_forceDecimals.
        Config.DefaultFZero = ConvByteForza(imgDefaultJob(0), imgDefaultJob(1))
        ' uso System.BitConverter 
        Config.Rejected2mask = System.BitConverter.ToUInt32(imgConfiguration, 24)

        Return Config
    End Function

    Public Function WriteConfiguration(Config As CConfig) As Boolean
        ' Starts from confProtected, so nothing is written unless the last EnableChanges call
        ' returned True.
        Dim result As Boolean = confProtected
        If (result) Then
            Try
                ' CUShort throws for scaled values outside 0..65535, such as a negative force, and
                ' that is reported as False.
                ConvForzaToBytes(Config.DefaultFZero, imgDefaultJob, 0)
            Catch ex As Exception
                result = False
            End Try
        End If
        If (result) Then
            Dim b As Byte()
            ' Mirrors the read in GetConfiguration: the mask goes back into bytes 24..27 in
            ' BitConverter byte order.
            b = BitConverter.GetBytes(Config.Rejected2mask)
            imgConfiguration(24) = b(0)
            imgConfiguration(25) = b(1)
            imgConfiguration(26) = b(2)
            imgConfiguration(27) = b(3)
        End If
        If (result) Then
            Try
                ' Steps run in order and stop at the first exception, so areas written before a
                ' failing step keep their new contents while the result is False.
                WriteConfigMemory(setup.AddressSetup, setup.DimSetup, imgConfiguration)
                WriteConfigMemory(setup.AddressSetupExt, setup.DimSetupExt, imgConfigurationExt)
                WriteDefaultJobMemory(setup.AddressDefaultJob, 4, imgDefaultJob)
                WriteName(Config.InstrumentName)
                UpdateDeviceConfig()
            Catch ex As Exception
                result = False
            End Try
        End If
        Return result
    End Function
    ''' <summary>
    ''' Determina l'organizzazione della memoria
    ''' </summary>
    ''' <returns>True se OK, false in caso di errore</returns>
    ''' <remarks></remarks>
    Private Function ReadOrganizzazioneMemoria() As Boolean
        Dim Buffer(-1) As Byte
        Dim Result As Boolean = True
        ' Defaults are set again on every call so values from an earlier device do not carry over;
        ' the reply below may overwrite them.
        setup.ConCurvaMem = False
        setup.TempoX = False
        setup.DimSetupExt = 0
        setup.PeriodoTimer = 50
        setup.MultPeriodo = 10
        setup.BytePerPunto = 5
        setup.MaxNumInput = 8
        setup.MaxNumOutput = 8
        ' Protocol 35 puts setup at 48; otherwise Estensioni 25 or above gives 62 plus an
        ' extension area at 1792, and lower gives 64.
        If Protocollo <> 35 Then
            If Estensioni >= 25 Then
                setup.AddressSetup = 62
                setup.AddressSetupExt = 1792
            Else
                setup.AddressSetup = 64
            End If
        Else
            setup.AddressSetup = 48
        End If
        setup.AddressContatoriRAM = 578
        setup.AddressLavoriRAM = 288
        setup.AddressMisure = 259
        ' Above 11 the jobs, default job and name sit in the high flash layout.
        If Estensioni > 11 Then
            setup.AddressLavoriFLASH = 57344
            setup.AddressDefaultJob = 19456
            setup.AddressName = 20480
        Else
            setup.AddressLavoriFLASH = 18688
            setup.AddressDefaultJob = 18560
            setup.AddressName = 18672
        End If
        If Result Then
            Try
                Buffer = ReadMemoryStructure()
            Catch ex As Exception
                Result = False
            End Try
            ' Only replies of 2, 3, 8, 9, 10, 11 or 13 bytes are accepted; any other length, 12
            ' for example, fails.
            If Result Then Result = (Buffer.Length = 2) Or (Buffer.Length = 3) Or (Buffer.Length = 8) Or (Buffer.Length = 9) Or (Buffer.Length = 10) Or (Buffer.Length = 11) Or (Buffer.Length = 13)
            If Result Then
                setup.MaxLavori = Buffer(0)
                setup.MaxCheckPoint = Buffer(1)
                ' The low three bits of byte 2 give the CPU type, which later picks the flash
                ' erase size; without byte 2 the type is 1.
                If Estensioni >= 12 And Buffer.Length > 2 Then
                    setup.tipoCPU = Buffer(2) And &H7
                    If Protocollo >= 26 Then
                        If Estensioni >= 15 Then
                            ' Bit 3 marks curve memory and bit 5 marks TempoX; below Estensioni 15
                            ' but from 14, curve memory is assumed.
                            If (Buffer(2) And &H8) <> 0 Then setup.ConCurvaMem = True
                            If (Buffer(2) And &H20) <> 0 Then setup.TempoX = True
                        ElseIf Estensioni >= 14 Then
                            setup.ConCurvaMem = True
                        End If
                    End If
                Else
                    setup.tipoCPU = 1
                End If
                ' Older firmware uses a fixed 125 x 1 timer, though a long enough reply still
                ' overrides it below.
                If Estensioni < 21 Then
                    setup.PeriodoTimer = 125
                    setup.MultPeriodo = 1
                End If
                ' Replies of 8 or more bytes give the sizes explicitly, skipping byte 3; input and
                ' output counts come only from 13-byte replies.
                If Buffer.Length > 7 Then
                    setup.DimSetup = Buffer(4)
                    setup.DimLavoro = Buffer(5)
                    setup.DimMisure = Buffer(6)
                    setup.DimCounters = Buffer(7)
                    If Buffer.Length > 8 Then setup.DimSetupExt = Buffer(8)
                    If Buffer.Length > 9 Then setup.PeriodoTimer = Buffer(9)
                    If Buffer.Length > 10 Then setup.MultPeriodo = Buffer(10)
                    If Buffer.Length > 12 Then setup.MaxNumInput = Buffer(11)
                    If Buffer.Length > 12 Then setup.MaxNumOutput = Buffer(12)
                Else 'Vecchie versioni
                    If Protocollo >= 32 Then
                        ' Derived job size, e.g. MaxCheckPoint 4 gives 38 + 28 + 5 = 71 bytes.
                        setup.DimLavoro = 38 + 7 * setup.MaxCheckPoint + 5
                    Else
                        If Estensioni < 5 Then
                            setup.DimLavoro = 38 + 6 * setup.MaxCheckPoint + 4
                        Else
                            setup.DimLavoro = 38 + 6 * setup.MaxCheckPoint + 4 + 1
                        End If
                    End If
                    ' With MaxCheckPoint 4 the counters take 30 + 80 = 110 bytes.
                    setup.DimCounters = 30 + 20 * setup.MaxCheckPoint
                    If Estensioni < 11 Then
                        setup.DimMisure = 9 + 2 * setup.MaxCheckPoint
                    Else
                        setup.DimMisure = 11 + 2 * setup.MaxCheckPoint
                    End If
                End If
            End If
        End If

        Return Result
    End Function

    Private Function TrasformaConfigurazione(Buffer() As Byte) As Boolean
        Dim Result As Boolean = True

        Return Result
    End Function

    Public ReadOnly Property ForceUnit() As enumUnit
        Get
            Return _forceUnit
        End Get
    End Property

    Public ReadOnly Property QuoteUnit() As enumUnit
        Get
            Return _quoteUnit
        End Get
    End Property

#End Region
#Region "Private Methods"
    ''' <summary>
    ''' The scaled value is rounded by CUShort (to even on .5) and stored as two bytes at startIndex
    ''' in BitConverter order.
    ''' </summary>
    Private Sub ConvForzaToBytes(Value As Single, ByRef Buffer() As Byte, startIndex As UInteger)
        Dim b() As Byte = BitConverter.GetBytes(CUShort(Value * (10 ^ _forceDecimals)))
        Buffer(startIndex) = b(0)
        Buffer(startIndex + 1) = b(1)
    End Sub
    Private Function ConvByteForza(ByteL As Byte, ByteH As Byte) As Single
        Dim ar(1) As Byte
        ar(0) = ByteL
        ar(1) = ByteH
        ' Example with 0 decimals: bytes &H34, &H12 give 4660, returned as 4660.0.
        Return BitConverter.ToUInt16(ar, 0) / (10 ^ _forceDecimals)
    End Function


    ''' <summary>
    ''' Returns an empty string for any unit other than the two listed.
    ''' </summary>
    Public Shared Function textunit(unit As enumUnit) As String
        If unit = enumUnit.um_decanewton Then
            Return "daN"
        ElseIf unit = enumUnit.um_millimeters Then

            Return "mm"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' confProtected takes whatever EnableChanges returns, and WriteConfiguration acts on that
    ''' value whichever method set it.
    ''' </summary>
    Public Function PreventChanges() As Boolean
        confProtected = EnableChanges(False)
        Return confProtected
    End Function

    Public Function AllowChanges() As Boolean
        confProtected = EnableChanges(True)
        Return confProtected
    End Function

#End Region

    Public Enum enumUnit
        um_decanewton = 0
        um_millimeters
    End Enum

#Region "FlashHandler"
#Region "Private Member"
    Private Class FlashData
        Public Aperta As Boolean = False
        Public Chiusa As Boolean = False
        Public BaseBanchi As UInt32
        Public Indirizzo As UInt32
        Public Dimensione As UInt32
        Public Banchi As UInt32
        Public Buffer() As Byte
        Public Cambiato() As Boolean

#End Region


        Public Sub New()
            Aperta = False
            Chiusa = False
        End Sub
    End Class

    ''' <summary>
    ''' A detached snapshot: the units are copied from the device at construction, and edits to the
    ''' fields reach the device only through WriteConfiguration.
    ''' </summary>
    Public Class CConfig
        Private _forceUnit As enumUnit = enumUnit.um_decanewton
        Private _quoteUnit As enumUnit = enumUnit.um_millimeters

        Public InstrumentName As String = "UNKNOW"
        Public DefaultFZero As Single
        Public Rejected2mask As UInt32

        Public Sub New(DeviceInfo As VP2)

            _forceUnit = DeviceInfo.ForceUnit
            _quoteUnit = DeviceInfo.QuoteUnit

        End Sub

        Public ReadOnly Property ForceUnit() As enumUnit
            Get
                Return _forceUnit
            End Get
        End Property

        Public ReadOnly Property QuoteUnit() As enumUnit
            Get
                Return _quoteUnit
            End Get
        End Property
    End Class

    Private Class DeviceInfo
        Public tipoCPU As Byte
        Public ConCurvaMem As Boolean
        Public MaxLavori As Byte
        Public MaxCheckPoint As Byte
        Public MaxNumInput As Byte
        Public MaxNumOutput As Byte
        Public TempoX As Boolean 'Se true la x slitta col comando sleep
        Public AddressContatoriRAM As UInt16
        Public AddressLavoriRAM As UInt16
        Public AddressMisure As UInt16
        Public AddressLavoriFLASH As UInt32
        Public AddressSetup As UInt32
        Public AddressSetupExt As UInt32
        Public AddressDefaultJob As UInt32
        Public AddressName As UInt32
        Public DimSetup As UInt16
        Public DimSetupExt As UInt16
        Public DimDefaultJob As UInt16
        Public DimLavoro As UInt16
        Public DimMisure As UInt16
        Public DimCounters As UInt16
        Public BytePerPunto As Byte
        Public PeriodoTimer As Byte
        Public MultPeriodo As Byte

        Public Sub New()

        End Sub
    End Class
#End Region

#Region "BASIC FUNCTION"

#Region "File System Pointer Read/Write"
    ''' <summary>
    ''' Erase granularity in bytes, chosen by the CPU type from the memory structure reply.
    ''' </summary>
    Private ReadOnly Property FlashEraseSize() As UShort
        Get
            If setup.tipoCPU > 1 Then
                Return 1024
            Else
                Return 64
            End If
        End Get
    End Property

    Private ReadOnly Property FlashWriteSize() As UShort
        Get
            Return 64
        End Get
    End Property

    Private Function WriteFlashBytes(Address As UInt32, NumBytes As UInt16, ByRef Buffer() As Byte) As Boolean
        Dim i As UInt32
        Dim NumToWrite As UInt16
        Dim result As Boolean

        ' The sizes are powers of two, so masking with size - 1 tests alignment; an unaligned
        ' address returns False without erasing, e.g. 19456 is aligned to both 64 and 1024.
        Dim RestoDivErase As UInt32 = FlashEraseSize - 1
        result = ((Address And RestoDivErase) = 0)

        i = Address

        NumToWrite = NumBytes
        ' controllo overflow aree flash da cancellare
        While result
            ' Whole banks are erased, not just NumBytes: 4 bytes still erase one full bank, and
            ' 1500 bytes with 1024-byte banks erase two.
            result = EraseFlashBank(i, FlashEraseSize)
            If NumToWrite <= FlashEraseSize Then Exit While
            i = i + FlashEraseSize
            NumToWrite = NumToWrite - FlashEraseSize

        End While


        i = Address
        NumToWrite = NumBytes
        ' Writes in 64-byte chunks taken from Buffer at offset i - Address, e.g. 100 bytes go as
        ' 64 then 36.
        While result
            If NumToWrite > FlashWriteSize Then
                result = WriteFlashBuffer(i, FlashWriteSize, Buffer, i - Address, FlashWriteSize)
            Else
                result = WriteFlashBuffer(i, NumToWrite, Buffer, i - Address, FlashWriteSize)
            End If
            If NumToWrite <= FlashWriteSize Then Exit While
            i = i + FlashWriteSize
            NumToWrite = NumToWrite - FlashWriteSize
        End While
        Return result
    End Function

    Private Sub WriteConfigMemory(address As UInt32, numBytes As UInt32, buffer() As Byte)
        ' RAM addresses and sizes are narrowed to 16 bits; values above 65535 make CUShort throw.
        If Not WriteRamBytes(CUShort(address), CUShort(numBytes), buffer) Then Throw New Exception("WriteConfigMemory error")
    End Sub
    Private Sub WriteDefaultJobMemory(address As UInt32, numBytes As UInt32, buffer() As Byte)
        If Not WriteFlashBytes(address, CUShort(numBytes), buffer) Then Throw New Exception("WriteConfigMemory error")
    End Sub

    Private Function ReadName() As String
        Dim Buffer(15) As Byte
        Dim Result As String = ""
        If Not ReadFlashBytes1(setup.AddressName, 16, Buffer) Then Throw New Exception("ReadName error")

        ' The name is stored with a length prefix: byte 0 holds the count, and the characters
        ' follow. A count above 15, as in erased flash, reads the 15 characters there are.
        For i As Byte = 1 To Math.Min(Buffer(0), 15)
            Result = Result & Chr(Buffer(i))
        Next
        Return Result
    End Function

    Private Sub WriteName(Name As String)
        Dim n As String = Trim(Name)
        Dim Buffer(15) As Byte

        ' Names are trimmed, cut to 15 characters and right-trimmed again, then stored as a length
        ' byte and the characters; "PRESS A" writes 8 bytes.
        If n.Length > 15 Then n = RTrim(n.Substring(0, 15))
        Buffer(0) = Len(n)
        For i As Byte = 1 To Buffer(0)
            ' Mid returns the rest of the string from position i and Asc takes its first
            ' character.
            Buffer(i) = Asc(Mid(n, i))
        Next
        If Not WriteFlashBytes(setup.AddressName, Buffer(0) + 1, Buffer) Then Throw New Exception("WriteName error")
    End Sub

    'Esegue le letture dal dispositivo dei vari settaggi solo se memorizzati altrimenti li crea
    Private Function ReadConfigMemory(Address As UInt32, NumBytes As UInt32) As Byte()
        ' The array has exactly NumBytes elements, the size ReadRamBytes is asked to fill.
        Dim buffer(NumBytes - 1) As Byte
        If Not ReadRamBytes(CUShort(Address), CUShort(NumBytes), buffer) Then Throw New Exception("ReadConfigMemory error")
        Return buffer
    End Function

    Private Function ReadDefaultJobMemory(ByVal Address As UInt32, ByVal NumBytes As UInt32, ByVal Buffer() As Byte) As Byte()
        Dim Img(CInt(NumBytes) - 1) As Byte
        If Not ReadFlashBytes1(Address, CUShort(NumBytes), Img) Then Throw New Exception("ReadDefaultJobMemory error")

        Return Img

    End Function
#End Region

    Public Function ReadCounter(ByRef Total As UInt32) As Boolean
        Dim b(3) As Byte
        Total = 0
        Dim result As Boolean
        ' The counter is 3 bytes at RAM address 989; clearing the fourth byte makes it a 24-bit
        ' value, e.g. bytes 01 00 01 read as 65537.
        result = ReadRamBytes(989, 3, b)
        If result Then
            b(3) = 0
            Total = BitConverter.ToUInt32(b, 0)
        End If
        Return result
    End Function

    Public Function WriteCounter(ByRef Total As UInt32) As Boolean
        ' The whole counter write is delegated to WriteTotalCounter.
        Return WriteTotalCounter(Total)
    End Function
#End Region

End Class
