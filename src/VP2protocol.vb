''' <summary>
''' Gestione protocollo
''' </summary>
Public Class VP2protocol

    ''' <summary>
    ''' Each request method puts one of these codes in buffTX(1), right after the length byte in
    ''' buffTX(0), and any parameters follow from buffTX(2).
    ''' </summary>
    Const cmd01 As Byte = &H01 'Leggi Versione Protocollo
    Const cmd04 As Byte = &H4 'Scrivi Memoria Ram
    Const cmd05 As Byte = &H5 'Legge Memoria Ram
    Const cmd07 As Byte = &H7 'Leggi Memoria Ram Array
    Const cmd09 As Byte = &H9 '<config flag>
    Const cmd10 As Byte = &HA 'Authorizzazione modifiche=Porta Seriale
    Const cmd13 As Byte = &HD 'Legge 1 Byte Memoria FLASH
    Const cmd14 As Byte = &HE 'Erase FLASH Block (16 Bytes)
    Const cmd15 As Byte = &HF 'Scrive 1 Byte su FLASH
    Const cmd16 As Byte = &H10 'Scrive FLASH Block (16 Bytes)
    Const cmd19 As Byte = &H13 'Scrive il Memory Structure
    Const cmd22 As Byte = &H16 'Leggi Status Flags
    Const cmd24 As Byte = &H18 'Aggiorna parametri causati da variazione CFG
    Const cmd32 As Byte = &H20 'Scrive il PacketSize
    Const cmd39 As Byte = &H27 'Scrive il TotalCounter

    '--------------------------------------

    Private Class FlashData
        ''' <summary>
        ''' Aperta becomes True once OpenFlash has read the bytes around the window. Chiusa starts
        ''' True, goes False when an open finishes, and is set back from CloseFlash's result.
        ''' WriteFlash and CloseFlash need Aperta True and Chiusa False. ReadFlashByte works only
        ''' while Chiusa is True.
        ''' </summary>
        Public Aperta As Boolean = False
        Public Chiusa As Boolean = True
        ''' <summary>
        ''' BaseBanchi is Indirizzo rounded down to a multiple of &amp;H400 by the &amp;HFFFC00
        ''' mask, so only address bits 10 to 23 survive.
        ''' </summary>
        Public BaseBanchi As UInt32
        Public Indirizzo As UInt32
        Public Dimensione As UInt32
        ''' <summary>
        ''' Banchi is the number of &amp;H400-byte banks, from BaseBanchi upward, that cover the
        ''' whole window.
        ''' </summary>
        Public Banchi As UInt32
        ''' <summary>
        ''' Buffer is indexed by offset from BaseBanchi and holds Banchi * &amp;H400 bytes. The
        ''' bytes read from the device are stored XORed with &amp;HB3.
        ''' </summary>
        Public Buffer() As Byte
        ''' <summary>
        ''' Cambiato has one flag per 64-byte block, which is 16 per bank. CloseFlash rewrites only
        ''' the flagged blocks, and VerifyFlash checks only those.
        ''' </summary>
        Public Cambiato() As Boolean
    End Class

    '---------------------------------------
    Private FlashInfo As New FlashData
    Public Event StartTransfer(ByVal Size As Integer)
    Public Event UpdateTransfer(ByVal Trasfered As Integer, ByRef Annulla As Boolean)
    Public Event EndTransfer(ByVal Eseguito As Boolean)

    ''' <summary>
    ''' Every request goes through this single connection. Requests are strictly sequential, and
    ''' each waits for the echo and the reply.
    ''' </summary>
    Private WithEvents Comm1 As New GenericComm

    ''' <summary>
    ''' These buffers are shared by all requests, and each request overwrites them. A caller must
    ''' copy what it needs from buffRX before the next request. Index 0 holds a length, and the data
    ''' starts at index 1.
    ''' </summary>
    Private buffRX(50) As Byte
    Private buffTX(50) As Byte

    ''' <summary>
    ''' _estensioni and _protocollo are both set only by ReadProtocol. _estensioni gates optional
    ''' commands in WriteTotalCounter, WritePacketSize and ReadRamBytes.
    ''' </summary>
    Private _protocollo As Integer
    Private _estensioni As Integer

    ''' <summary>
    ''' Connect succeeds only when the port opens and the device answers the protocol query. If that
    ''' query fails, both Protocollo and Estensioni read 0.
    ''' </summary>
    Public Function Connect(ByVal Porta As String) As Boolean
        Connect = OpenPort(Porta)
        If Connect Then
            Connect = ReadProtocol()
        End If
    End Function

    Public ReadOnly Property Protocollo() As Integer
        Get
            Return _protocollo
        End Get
    End Property
    Public ReadOnly Property Estensioni() As Integer
        Get
            Return _estensioni
        End Get
    End Property

    ''' <summary>
    ''' The port string is dispatched on its prefix. "COM..." opens a serial port with a 50 ms read
    ''' timeout. "USB:name" passes the text after the colon. "IP:host:port" is split on ":" into
    ''' address and port. Any other prefix, or any exception, returns False.
    ''' </summary>
    Private Function OpenPort(ByVal Porta As String) As Boolean
        If Mid(Porta, 1, 3) = "COM" Then
            Try
                Comm1.ReadTimeout = 50
                Comm1.Open(Porta, 115200, 8, IO.Ports.StopBits.One, IO.Ports.Parity.None)
            Catch ex As Exception
                Return False
            End Try
        ElseIf Mid(Porta, 1, 4) = "USB:" Then
            Try
                Comm1.OpenUSB(Mid(Porta, 5), 115200, 8, IO.Ports.StopBits.One, IO.Ports.Parity.None)
            Catch ex As Exception
                Return False
            End Try
        ElseIf Mid(Porta, 1, 3) = "IP:" Then
            Dim s() As String
            ' For "IP:host:port", s(0) is the address and s(1) is the port. Val turns a
            ' non-numeric port into 0.
            s = Split(Mid(Porta, 4), ":")
            Try
                Comm1.ReadTimeout = 500
                Comm1.Connect(System.Net.IPAddress.Parse(s(0)), CInt(Val(s(1))))
                Comm1.WriteByte(0)
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If
        ' Input that arrived before the first request is discarded here. Otherwise it would be
        ' compared against the echo of the first frame.
        Try
            Comm1.DiscardInBuffer()
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function ClosePort() As Boolean
        Try
            Comm1.Close()
            Return True
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Rilegge la stuttura di memoria usata dal PIC
    ''' </summary>
    Public Function ReadMemoryStructure() As Byte()
        ' This sends cmd19 with no parameters and returns the reply data bytes from buffRX(1)
        ' onward. It throws if the exchange fails.
        Dim Result() As Byte = {}
        buffTX(0) = &H1
        buffTX(1) = cmd19
        If Not Invia() Then Throw New Exception("ReadMemoryStructure error")
        ' If the reply carries no data, buffRX(0) is 0 and the bound is -1. The result is then an
        ' empty array, and the loop does not run.
        ReDim Result(buffRX(0) - 1)
        For i As Byte = 0 To buffRX(0) - 1
            Result(i) = buffRX(i + 1)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' This sends cmd09 with the parameter byte 2. Success requires a one-byte reply equal to 1.
    ''' </summary>
    Public Function ResetNewConfigFlag() As Boolean
        buffTX(0) = &H2
        buffTX(1) = cmd09
        buffTX(2) = &H2
        ResetNewConfigFlag = Invia()
        If ResetNewConfigFlag Then
            ResetNewConfigFlag = (buffRX(0) = &H1) And (buffRX(1) = &H1)
        End If
    End Function

    Public Function ReadNewConfigFlag() As Boolean
        Dim F As Byte = ReadStatusFlags()
        ' The new-config flag is bit 3 (&H8) of the status byte. For example, a status of &H0C
        ' gives True.
        Return (F And &H8) <> 0
    End Function

    ''' <summary>
    ''' This throws when the exchange fails or when the reply is not exactly one data byte.
    ''' </summary>
    Protected Function ReadStatusFlags() As Byte
        buffTX(0) = &H1
        buffTX(1) = cmd22
        If Not Invia() Then Throw New Exception("ReadStatusFlags Exception")
        If buffRX(0) <> 1 Then Throw New Exception("ReadStatusFlags response Exception")
        Return buffRX(1)
    End Function


    ''' <summary>
    ''' Protocol and extensions are cleared first, so a failed query leaves both at 0. The reply
    ''' must carry at least two data bytes.
    ''' </summary>
    Private Function ReadProtocol() As Boolean
        _protocollo = 0
        _estensioni = 0
        buffTX(0) = &H1
        buffTX(1) = cmd01
        ReadProtocol = Invia()
        If ReadProtocol Then
            ReadProtocol = (buffRX(0) >= 2)
        End If
        If ReadProtocol Then
            ' Only the low 6 bits of the first byte count as extensions. For example, a reply of
            ' &H54, 35 gives 20 extensions and protocol 35. That combination makes ReadRamBytes
            ' fall back to single-byte reads.
            _estensioni = buffRX(1) And &H3F
            _protocollo = buffRX(2)
        End If
    End Function


    ''' <summary>
    ''' Scrive il Contatore Totale
    ''' </summary>
    ''' <returns>Stato di esecuzione del comando</returns>
    Public Function WriteTotalCounter(ByVal Number As UInt32) As Boolean
        ' When the device reports fewer than 34 extensions, nothing is sent and the result is
        ' True.
        WriteTotalCounter = True
        If Estensioni >= 34 Then
            ' BitConverter gives the host byte order, least significant first on little-endian
            ' machines. For example, &H01020304 is sent as 04 03 02 01.
            Dim Num() As Byte = BitConverter.GetBytes(Number)
            buffTX(0) = &H5
            buffTX(1) = cmd39
            buffTX(2) = Num(0)
            buffTX(3) = Num(1)
            buffTX(4) = Num(2)
            buffTX(5) = Num(3)
            WriteTotalCounter = Invia()
            If WriteTotalCounter Then
                WriteTotalCounter = buffRX(0) = 1
            End If
        End If
    End Function

    Private ReadOnly Property AddressInstrumentName() As UInt32
        Get
            If _estensioni >= 12 Then
                Return &H5000
            Else
                Return &H48F0
            End If
        End Get
    End Property


    ''' <summary>
    ''' This throws unless the device answers with exactly one data byte equal to 1.
    ''' </summary>
    Protected Sub UpdateDeviceConfig()
        buffTX(0) = &H1
        buffTX(1) = cmd24
        If Not Invia() Then Throw New Exception("UpdateDeviceConfig Exception")
        If (buffRX(0) <> 1) Or (buffRX(1) <> 1) Then Throw New Exception("UpdateDeviceConfig response Exception")
    End Sub


    Public Function WritePacketSize(ByVal Size As UInt16) As Boolean
        ' When the device reports fewer than 14 extensions, nothing is sent and the result is
        ' True. Otherwise the size goes out as two bytes in BitConverter order.
        WritePacketSize = True
        If Estensioni >= 14 Then
            Dim Num() As Byte = BitConverter.GetBytes(Size)
            buffTX(0) = &H3
            buffTX(1) = cmd32
            buffTX(2) = Num(0)
            buffTX(3) = Num(1)
            WritePacketSize = Invia()
            If WritePacketSize Then
                WritePacketSize = buffRX(0) = 1
            End If
        End If
    End Function

    ''' <summary>
    ''' Invia sends the frame prepared by the caller and checks the echo of every byte. It then
    ''' reads the reply count, the data and the checksum. It makes up to four attempts, resetting
    ''' the device between them unless IgnoraErrore is True. On success, buffRX(0) holds the number
    ''' of data bytes, stored from buffRX(1).
    ''' </summary>
    Private Function Invia(Optional ByVal IgnoraErrore As Object = False) As Boolean
        Dim x As Byte, i As Integer
        Dim Tot As Long
        ' buffRX(0) is cleared so that a failed request never leaves an old count behind.
        ' ReadRamBytes compares buffRX(0) even after a failure.
        buffRX(0) = 0
        PreparaMessaggio()
        ' If IsOpen throws, PortaAperta stays False and Invia returns False without sending.
        On Error Resume Next
        Dim PortaAperta As Boolean = Comm1.IsOpen
        On Error GoTo 0

        If PortaAperta Then
            For ctry As Integer = 1 To 4
                ' After PreparaMessaggio, buffTX(0) counts the bytes that follow it. One more byte
                ' is sent for the length byte itself.
                Invia = TxBytes(buffTX, buffTX(0) + 1)
                If Invia Then
                    ' The device echoes every byte of the frame before replying, and any mismatch
                    ' fails the attempt. A failed read also fails it, because Invia is then False.
                    For i = 0 To buffTX(0)
                        If Invia Then
                            Invia = RxByte(x)
                        End If
                        If buffTX(i) <> x Then Invia = False
                    Next
                End If
                If Invia Then
                    ' A reply count of 0 is treated as a failure, just like a read error.
                    Invia = RxByte(x)   'Ora riceve il numero dei bytes trasmessi
                    If Invia And (x > 0) Then
                        buffRX(0) = x
                        Exit For
                    Else
                        Invia = False
                    End If
                End If
                ' After a failed attempt, the device is resynchronised with ResetPic before the
                ' next try. If that reset fails, there are no further attempts.
                If Not IgnoraErrore Then
                    'Problema in Ricezione Serve_com: sconosciuto.
                    If Not ResetPic() Then Exit For
                End If
            Next
            If Invia Then
                ' The reply count must fit buffRX, which has indices 0 to 50.
                Invia = (buffRX(0) <= 50)
            End If
            If Not Invia Then
                Invia = Invia
            End If


            If Invia Then
                'Questa gestione è solo per essere più veloci
                'in caso di errore (o assenza Device) in ricezione
                'Per protocollo prevede il:
                '               Ricevi_Seriale4
                Tot = buffRX(0)
                ' The count includes the checksum byte, so count - 1 data bytes are read into
                ' buffRX(1) onward, and each is added to Tot together with the count.
                For i = 1 To buffRX(0) - 1
                    Invia = RxByte(x)
                    If Not Invia Then
                        Exit For
                    Else
                        buffRX(i) = x
                        Tot += x
                    End If
                Next
                ' The checksum is the low byte of count plus data, with 0 replaced by 1. For
                ' example, count 2 and data byte 1 give a checksum of 3. buffRX(0) then becomes 1
                ' and buffRX(1) becomes 1, which is the usual acknowledgement.
                Invia = RxByte(x)
                If Invia Then
                    Tot = Tot And &HFF
                    If Tot = 0 Then Tot = 1
                    If Tot <> x Then
                        Invia = False
                    End If
                End If
                If Invia Then
                    ' From here on, buffRX(0) counts only the data bytes and no longer includes
                    ' the checksum.
                    buffRX(0) -= 1
                End If
            End If
            If Not Invia Then
                Invia = Invia
            End If
        End If
    End Function

    ''' <summary>
    ''' The caller must first set buffTX(0) to the number of command and parameter bytes. Afterwards
    ''' the frame also ends with a checksum, and buffTX(0) includes that checksum.
    ''' </summary>
    Private Sub PreparaMessaggio()
        Dim xTot As Long = 0
        buffTX(0) += 1
        'Scrive accumula nella posizione del Byte Message 0 il
        'numero dei Bytes Trasmessi.
        'Accumula intanto il Checksum in Tot
        Dim i As Integer
        ' Example: buffTX(0) = 1 with cmd22 (&H16) becomes length 2, and the sum 2 + &H16 gives a
        ' checksum of &H18. The frame sent is 02 16 18.
        For i = 0 To buffTX(0) - 1
            xTot += buffTX(i)
        Next
        xTot = xTot And &HFF
        If xTot = 0 Then
            xTot = 1
        End If
        'Scrive il checksum
        buffTX(buffTX(0)) = xTot
    End Sub

    ''' <summary>
    ''' Exceptions from the port are turned into False, so Invia can retry instead of stopping.
    ''' </summary>
    Private Function TxBytes(ByVal buffer() As Byte, ByVal numBytes As UInt16) As Boolean
        Try
            Comm1.WriteBytes(buffer, numBytes)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When eco is True, one byte is read back and must equal the byte sent. ResetPic turns eco off
    ''' while it floods zeros.
    ''' </summary>
    Private Function TxByte(ByVal Valore As Byte, Optional ByVal eco As Boolean = True) As Boolean
        Dim B As Byte
        Try
            Comm1.WriteByte(Valore)
            If eco Then
                If RxByte(B) Then
                    Return B = Valore
                Else
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' If ReadByte throws, Valore keeps its previous value and the result is False.
    ''' </summary>
    Private Function RxByte(ByRef Valore As Byte) As Boolean
        Try
            Valore = Comm1.ReadByte()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This sends 20 zero bytes without waiting for echoes, then busy-waits 100 ms. It discards
    ''' everything received, including those echoes. It succeeds only if one more zero byte comes
    ''' back as an echo.
    ''' </summary>
    Private Function ResetPic() As Boolean
        Dim T As Date
        For i As Integer = 1 To 20
            TxByte(0, False)
        Next
        T = Now.AddMilliseconds(100)
        Do While Now <= T
        Loop
        Comm1.DiscardInBuffer()
        Return TxByte(0)
    End Function

    ''' <summary>
    ''' This loads every bank touched by the window into Buffer. It reads back the bytes outside the
    ''' window and then erases the banks. Example: Indirizzo &amp;H1234 with Dimensione &amp;H100
    ''' gives BaseBanchi &amp;H1000, i1 &amp;H234, i2 &amp;HCC and one bank. Reads cover &amp;H1000
    ''' to &amp;H1233 and &amp;H1334 to &amp;H13FF.
    ''' </summary>
    Public Function OpenFlash(ByVal Indirizzo As UInt32, ByVal Dimensione As UInt32) As Boolean
        Dim Dato As Byte
        OpenFlash = True
        'in Out: Indirizzo,Dimensione,FlashData
        FlashInfo.Indirizzo = Indirizzo
        FlashInfo.Dimensione = Dimensione
        FlashInfo.BaseBanchi = FlashInfo.Indirizzo And &HFFFC00
        Dim i1 As UInt32 = FlashInfo.Indirizzo - FlashInfo.BaseBanchi 'Primo Offset dalla Base Banchi
        ' i2 is the number of bytes from the end of the window up to the next bank boundary.
        ' Adding &H800 keeps the subtraction from going negative before masking.
        Dim i2 As UInt32 = ((&H800 - (i1 + FlashInfo.Dimensione) And &H3FF)) 'Secondo Offset dalla base Banchi
        Dim i0 As UInt32 = FlashInfo.Indirizzo + FlashInfo.Dimensione + i2 And &HFFFC00
        FlashInfo.Banchi = i0 - FlashInfo.BaseBanchi >> 10
        ReDim FlashInfo.Buffer(FlashInfo.Banchi * &H400 - 1)
        ReDim FlashInfo.Cambiato(FlashInfo.Banchi * &H10 - 1)
        Dim i As Integer
        ' These reads must run while Chiusa is still True, because ReadFlashByte refuses to read
        ' once the flash is open. After the first failure, reading stops, but the loop keeps
        ' filling Buffer.
        For i = 0 To i1 - 1
            If OpenFlash Then
                OpenFlash = ReadFlashByte(FlashInfo.BaseBanchi + i, Dato)
            End If
            FlashInfo.Buffer(i) = Dato Xor &HB3
        Next
        For i = 0 To i2 - 1
            If OpenFlash Then
                OpenFlash = ReadFlashByte(Indirizzo + Dimensione + i, Dato)
            End If
            FlashInfo.Buffer(i1 + Dimensione + i) = Dato Xor &HB3
        Next
        For i = 0 To FlashInfo.Cambiato.Count - 1
            ' A block is pre-flagged when its first byte lies before the window or at or after its
            ' end. In the example above, blocks 0 to 8 and 13 to 15 are flagged.
            FlashInfo.Cambiato(i) = i * 64 < i1 Or (i * 64 >= (i1 + FlashInfo.Dimensione))
        Next
        ' Aperta reflects only the reads. Chiusa goes False whenever those reads succeeded, while
        ' a failed erase shows only in the return value.
        FlashInfo.Aperta = OpenFlash
        'Cancella i banchi
        For i = 0 To FlashInfo.Banchi - 1
            If OpenFlash Then
                OpenFlash = EraseFlashBank(FlashInfo.BaseBanchi + i * &H400, &H400)
            End If
        Next
        If FlashInfo.Aperta Then FlashInfo.Chiusa = False
        Return OpenFlash
    End Function

    ''' <summary>
    ''' The address must be a multiple of bankSize, a check that holds for power-of-two sizes. The
    ''' request carries only the low three address bytes. Success requires a one-byte reply equal to
    ''' 1.
    ''' </summary>
    Protected Function EraseFlashBank(ByVal address As UInt32, ByVal bankSize As UInt16) As Boolean
        Dim MaskerAddr As UInt32
        MaskerAddr = bankSize - 1
        EraseFlashBank = (address And MaskerAddr) = 0
        If EraseFlashBank Then
            Dim Buffer() As Byte = BitConverter.GetBytes(address)
            buffTX(0) = 4
            buffTX(1) = cmd14
            buffTX(2) = Buffer(0)
            buffTX(3) = Buffer(1)
            buffTX(4) = Buffer(2)
            EraseFlashBank = Invia()
            If EraseFlashBank Then
                EraseFlashBank = (buffRX(0) = 1) And (buffRX(1) = 1)
            End If
        End If
    End Function

    ''' <summary>
    ''' Each byte is sent with its own cmd15 request at address + i. A final cmd16 with the block's
    ''' start address then writes the block. The address must be aligned to bankSize, and numBytes
    ''' may not exceed it. After the first failure, nothing more is sent.
    ''' </summary>
    Protected Function WriteFlashBuffer(ByVal address As UInt32, ByVal numBytes As UInt16, ByVal buffer As Byte(), ByVal startIndex As UInt32, ByVal bankSize As UInt16) As Boolean
        Dim MaskerAddr As UInt32
        MaskerAddr = bankSize - 1
        WriteFlashBuffer = (address And MaskerAddr) = 0
        If WriteFlashBuffer Then
            WriteFlashBuffer = numBytes <= bankSize
        End If
        If WriteFlashBuffer Then
            For i As UInt16 = 0 To numBytes - 1
                If WriteFlashBuffer Then
                    Dim AddrBuffer() As Byte = BitConverter.GetBytes(address + i)
                    buffTX(0) = 5
                    buffTX(1) = cmd15
                    buffTX(2) = AddrBuffer(0)
                    buffTX(3) = AddrBuffer(1)
                    buffTX(4) = AddrBuffer(2)
                    buffTX(5) = buffer(i + startIndex)
                    WriteFlashBuffer = Invia()
                    If WriteFlashBuffer Then WriteFlashBuffer = (buffRX(0) = 1) And (buffRX(1) = 1)
                End If
            Next
            If WriteFlashBuffer Then
                Dim AddrBuffer() As Byte = BitConverter.GetBytes(address)
                buffTX(0) = 4
                buffTX(1) = cmd16
                buffTX(2) = AddrBuffer(0)
                buffTX(3) = AddrBuffer(1)
                buffTX(4) = AddrBuffer(2)
                WriteFlashBuffer = Invia()
                If WriteFlashBuffer Then WriteFlashBuffer = (buffRX(0) = 1) And (buffRX(1) = 1)
            End If
        End If
        Return WriteFlashBuffer
    End Function

    ''' <summary>
    ''' This accepts only addresses inside the opened window, from Indirizzo up to Indirizzo +
    ''' Dimensione. Example: with BaseBanchi &amp;H1000, address &amp;H1250 lands at offset
    ''' &amp;H250 and flags block 9.
    ''' </summary>
    Public Function WriteFlash(ByVal Indirizzo As Long, ByVal Value As Byte) As Boolean
        If FlashInfo.Aperta = False Or FlashInfo.Chiusa Then
            Return False
        End If
        If Indirizzo < FlashInfo.Indirizzo Then
            Return False
        End If
        If Indirizzo >= FlashInfo.Indirizzo + FlashInfo.Dimensione Then
            Return False
        End If
        FlashInfo.Cambiato((Indirizzo - FlashInfo.BaseBanchi) >> 6) = True
        ' Value goes into Buffer unchanged, next to bytes that OpenFlash stored XORed with &HB3.
        ' CloseFlash sends Buffer exactly as it is.
        FlashInfo.Buffer(Indirizzo - FlashInfo.BaseBanchi) = Value
        Return True
    End Function

    ''' <summary>
    ''' This writes every flagged 64-byte block at BaseBanchi + block * 64 and stops at the first
    ''' failure. Chiusa then takes the result, so a failed close leaves the flash open.
    ''' </summary>
    Public Function CloseFlash() As Boolean
        Dim c1 As Boolean = True
        Dim i0 As UInt32 = 0
        Dim iMax As UInt32 = FlashInfo.Buffer.Count >> 6
        If FlashInfo.Aperta = False Or FlashInfo.Chiusa Then
            Return False
        End If
        For i As UInt32 = 0 To iMax - 1
            If FlashInfo.Cambiato(i) Then
                Dim indi As UInt32 = FlashInfo.BaseBanchi + (i * &H40)
                c1 = WriteFlashBuffer(indi, &H40, FlashInfo.Buffer, (i * &H40), &H40)
            End If
            If Not c1 Then Exit For
        Next
        FlashInfo.Chiusa = c1
        Return c1
    End Function


    ''' <summary>
    ''' This runs only after a successful CloseFlash, because ReadFlashByte fails while Chiusa is
    ''' False. Only the bytes of flagged blocks are read back. Each must equal the Buffer byte once
    ''' XORed with &amp;HB3. With no flagged block, the result is True.
    ''' </summary>
    Public Function VerifyFlash() As Boolean
        Dim Dato As Byte
        VerifyFlash = True
        Dim iMax As UInt32 = FlashInfo.Buffer.Count - 1
        For i As UInt32 = 0 To iMax
            If FlashInfo.Cambiato(i >> 6) Then
                VerifyFlash = ReadFlashByte(FlashInfo.BaseBanchi + i, Dato)
                If VerifyFlash Then VerifyFlash = (FlashInfo.Buffer(i) = (Dato Xor &HB3))
            End If
            If Not VerifyFlash Then Exit For
        Next
    End Function

    Protected Function ReadFlashBytes1(ByVal address As UInt32, ByVal NumBytes As UInt16, ByRef Buffer As Byte()) As Boolean
        'ReadFlashBytes2 Does not work with 1..15 bytes, so instead of use it, call ReadFlashBytes1
        'to read 1..15 bytes
        'ReadFlashBytes1 Does not work with address<continui.
        Dim t As Byte
        ' Addresses up to &H1000 return False without any request. Buffer must have room for
        ' NumBytes bytes.
        ReadFlashBytes1 = (address > &H1000)
        If ReadFlashBytes1 Then
            ' The first failing byte makes the whole read fail.
            For i As UInt16 = 0 To NumBytes - 1
                If ReadFlashBytes1 Then ReadFlashBytes1 = ReadFlashByte(address + i, t)
                Buffer(i) = t Xor &HB3
            Next
        End If
    End Function

    ''' <summary>
    ''' The 24-bit address is sent low byte first. For example, &amp;H012345 becomes 45 23 01.
    ''' Success requires a one-byte reply.
    ''' </summary>
    Private Function ReadFlashByte(ByVal Addr As UInt32, ByRef Dato As Byte) As Boolean
        If Not FlashInfo.Chiusa Then
            Return False
        End If
        buffTX(0) = 4
        buffTX(1) = cmd13
        buffTX(2) = Addr And &HFF
        buffTX(3) = Int((Addr And &HFF00) / &H100)
        buffTX(4) = Int((Addr And &HFF0000) / &H10000)
        If Invia() Then
            Dato = buffRX(1)
            Return buffRX(0) = 1
        Else
            Return False
        End If
    End Function

    Public Function ResetCPU() As Boolean
        ' The result of cmd31 is discarded, so True only means that ResetPic's echo check passed.
        ' IgnoraErrore stops Invia from resetting again between retries.
        If ResetPic() Then
            buffTX(0) = 1
            buffTX(1) = 31
            'cmd31=Reset
            Invia(True)
            Return True
        Else
            Return False
        End If
    End Function


    Protected Function EnableChanges(ByVal Enable As Boolean) As Boolean
        buffTX(0) = 2
        buffTX(1) = cmd10
        ' The parameter is inverted: Enable True sends 0, and False sends 1. The device must
        ' answer with the single byte 1.
        buffTX(2) = IIf(Enable, 0, 1)
        EnableChanges = Invia()
        If EnableChanges Then
            EnableChanges = (buffRX(0) = &H1) And (buffRX(1) = 1)
        End If
    End Function

    Protected Function ReadRamBytes(ByVal address As UInt16, ByVal NumBytes As UInt16, ByRef Buffer As Byte()) As Boolean
        ReadRamBytes = True
        ' Bulk reads need at least 20 extensions and a protocol other than 35. Otherwise this
        ' falls back to one cmd05 request per byte. Buffer must have room for NumBytes bytes.
        If Estensioni >= 20 And Protocollo <> 35 Then
            Dim j As Integer = 0
            While j < NumBytes
                ' Only the low two bytes of the address are sent. Each request asks for at most 27
                ' bytes, so 60 bytes take three requests of 27, 27 and 6.
                Dim Buffer1() As Byte = BitConverter.GetBytes(address + j)
                buffTX(0) = 4
                buffTX(1) = cmd07
                buffTX(2) = Buffer1(0)
                buffTX(3) = Buffer1(1)
                buffTX(4) = Math.Min(NumBytes - j, 27)
                ReadRamBytes = Invia()
                ' The reply must carry exactly the number of bytes requested, otherwise the whole
                ' read fails.
                If buffRX(0) <> buffTX(4) Then ReadRamBytes = False
                If Not ReadRamBytes Then Exit While
                For i As Byte = 1 To buffTX(4)
                    Buffer(j + i - 1) = buffRX(i)
                Next
                j += buffTX(4)
            End While
        Else
            For i As Integer = 0 To NumBytes - 1
                Try
                    Buffer(i) = ReadRamByte(address + i)
                Catch ex As Exception
                    ReadRamBytes = False
                    Exit For
                End Try
            Next
        End If
    End Function

    ''' <summary>
    ''' This throws when the exchange fails or when the reply is not exactly one data byte. The
    ''' address is sent low byte first.
    ''' </summary>
    Private Function ReadRamByte(ByVal address As UInt16) As Byte
        Dim Buffer() As Byte = BitConverter.GetBytes(address)
        buffTX(0) = 3
        buffTX(1) = cmd05
        buffTX(2) = Buffer(0)
        buffTX(3) = Buffer(1)
        If Not Invia() Then Throw New Exception("ReadRamByte Exception")
        If Not (buffRX(0) = 1) Then Throw New Exception("ReadRamByte Exception")
        Return buffRX(1)
    End Function


    ''' <summary>
    ''' One cmd04 request is sent per byte. A failure sets the result to False, but the remaining
    ''' bytes are still sent.
    ''' </summary>
    Protected Function WriteRamBytes(ByVal address As UInt16, ByVal numBytes As UInt16, ByRef buffer As Byte()) As Boolean
        WriteRamBytes = True
        For i As Integer = 0 To numBytes - 1
            Try
                WriteRamByte(address + i, buffer(i))
            Catch ex As Exception
                WriteRamBytes = False
            End Try
        Next
    End Function

    ''' <summary>
    ''' Only the exchange itself is checked, and the contents of the reply are not inspected.
    ''' </summary>
    Private Sub WriteRamByte(ByVal address As UInt16, ByVal value As Byte)
        Dim Buffer() As Byte = BitConverter.GetBytes(address)
        buffTX(0) = 4
        buffTX(1) = cmd04
        buffTX(2) = Buffer(0)
        buffTX(3) = Buffer(1)
        buffTX(4) = value
        If Not Invia() Then Throw New Exception("ReadRamByte Exception")
    End Sub
End Class
