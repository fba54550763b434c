' STAND-IN for the VP2 instrument, its bootloader and the VIO card behind it: devices that are not
' to be had here. It answers what VP2protocol, VP2 and VP2updater send, over the UDP links that
' Collegamento gives it, with RAM and flash kept as real memory, and logs what it does.
Imports System.Net
Imports System.Net.Sockets

Public Class Strumento
    Public RAM(2047) As Byte
    Public Flash(&H1FFFF) As Byte
    Public VIO As New SchedaVIO
    Public Bootloader As Boolean
    Public Estensioni As Byte = 34
    Public Protocollo As Byte = 33
    ''' <summary>
    ''' Code sent by the bootloader: &amp;H80 (bootloader), &amp;H10 (VIO card), 3 (header "21").
    ''' </summary>
    Public CodiceBoot As Byte = &H93
    ''' <summary>
    ''' Reply to the memory structure command: jobs, checkpoints, CPU type 2 (1 KB flash banks), 0,
    ''' setup size, job size, measures size, counters size, extended setup size, timer period,
    ''' period multiplier, inputs, outputs.
    ''' </summary>
    Public StrutturaMemoria() As Byte = {20, 8, 2, 0, 40, 100, 27, 190, 16, 50, 10, 8, 8}
    Public Log As IO.TextWriter = Console.Out

    Public Const IndirizzoContatore As Integer = 989
    Private Const FlagNuovaConfigurazione As Byte = 8
    Private Flags As Byte = FlagNuovaConfigurazione
    Private Frame As New List(Of Byte)
    Private UltimoByte As Date
    Private Latch As New Dictionary(Of Integer, Byte)
    Private Comando As New List(Of Byte)

    Public Sub New()
        For i As Integer = 0 To Flash.Length - 1
            Flash(i) = &HFF
        Next
        ' Setup image at 62: rejected2 mask in bytes 24-27.
        RAM(62 + 24) = &HF
        ' Default job at 19456: contact force 150.
        Flash(19456) = 150
        Flash(19457) = 0
        ScriviNome(20480, "VP2 DEMO")
        ScriviContatore(12345)
    End Sub

    Public Sub ScriviNome(ByVal Indirizzo As Integer, ByVal Nome As String)
        Flash(Indirizzo) = Nome.Length
        Text.Encoding.ASCII.GetBytes(Nome).CopyTo(Flash, Indirizzo + 1)
    End Sub

    Public Sub ScriviContatore(ByVal Valore As UInteger)
        Array.Copy(BitConverter.GetBytes(Valore), 0, RAM, IndirizzoContatore, 3)
    End Sub

    Private Sub Scrivi(ByVal Testo As String)
        Log.WriteLine("VP2: " & Testo)
        Log.Flush()
    End Sub

    ''' <summary>
    ''' Takes the bytes of one datagram and returns the bytes to send back.
    ''' </summary>
    Public Function Ricevi(ByVal Dati() As Byte) As Byte()
        Dim Risposta As New List(Of Byte)
        SyncLock Me
            For Each b As Byte In Dati
                If Bootloader Then ByteBootloader(b, Risposta) Else ByteApplicazione(b, Risposta)
            Next
        End SyncLock
        Return Risposta.ToArray()
    End Function

#Region "Application mode"
    Private Sub ByteApplicazione(ByVal b As Byte, ByVal Risposta As List(Of Byte))
        Risposta.Add(b)
        If Frame.Count > 0 And (Now - UltimoByte).TotalMilliseconds > 100 Then
            Scrivi("unfinished frame dropped")
            Frame.Clear()
        End If
        UltimoByte = Now
        If Frame.Count = 0 And b = 0 Then Return
        Frame.Add(b)
        ' [length][command][data][checksum]: the length counts what follows it.
        If Frame.Count < Frame(0) + 1 Then Return
        Dim Lunghezza As Integer = Frame(0)
        Dim Comando As Byte = Frame(1)
        Dim Dati As List(Of Byte) = Frame.GetRange(2, Lunghezza - 2)
        Dim Ricevuto As Byte = Frame(Lunghezza)
        Dim Somma As Byte = Checksum(Frame.GetRange(0, Lunghezza))
        Frame.Clear()
        If Somma <> Ricevuto Then
            Scrivi("checksum error")
            Return
        End If
        Dim Dato() As Byte = Esegui(Comando, Dati)
        If Dato Is Nothing Then
            Scrivi("unknown command " & Comando)
            Return
        End If
        ' [count][data][checksum]: the count includes the checksum.
        Dim Uscita As New List(Of Byte) From {CByte(Dato.Length + 1)}
        Uscita.AddRange(Dato)
        Uscita.Add(Checksum(Uscita))
        Risposta.AddRange(Uscita)
        If Comando = 31 Then
            Bootloader = True
            Scrivi("reset: bootloader mode")
        End If
    End Sub

    Private Shared Function Checksum(ByVal Dati As IEnumerable(Of Byte)) As Byte
        Dim Somma As Integer = Dati.Sum(Function(x) CInt(x)) And &HFF
        Return If(Somma = 0, 1, Somma)
    End Function

    Private Function Esegui(ByVal Comando As Byte, ByVal D As List(Of Byte)) As Byte()
        Dim Indirizzo As Integer = If(D.Count >= 2, D(0) + D(1) * 256, 0)
        Dim Indirizzo24 As Integer = If(D.Count >= 3, Indirizzo + D(2) * 65536, 0)
        Select Case Comando
            Case 1
                Return {Estensioni, Protocollo}
            Case 4
                RAM(Indirizzo) = D(2)
                Scrivi("RAM " & Indirizzo & " = " & D(2))
            Case 5
                Return {RAM(Indirizzo)}
            Case 7
                Return RAM.Skip(Indirizzo).Take(D(2)).ToArray()
            Case 9
                Flags = Flags And Not FlagNuovaConfigurazione
            Case 10
                Scrivi(If(D(0) = 0, "changes enabled", "changes disabled"))
            Case 13
                Return {Flash(Indirizzo24) Xor &HB3}
            Case 14
                CancellaPagina(Indirizzo24)
            Case 15
                Latch(Indirizzo24) = D(3)
            Case 16
                For Each a As Integer In Latch.Keys.Where(Function(k) k >= Indirizzo24 And k < Indirizzo24 + 64).ToList()
                    Flash(a) = Latch(a)
                    Latch.Remove(a)
                Next
                Scrivi("flash block " & Indirizzo24 & " written")
            Case 19
                Return StrutturaMemoria
            Case 22
                Return {Flags}
            Case 24
                Flags = Flags Or FlagNuovaConfigurazione
                Scrivi("configuration updated")
            Case 32
                Scrivi("packet size " & Indirizzo)
            Case 39
                RAM(IndirizzoContatore) = D(0)
                RAM(IndirizzoContatore + 1) = D(1)
                RAM(IndirizzoContatore + 2) = D(2)
                Scrivi("total counter " & BitConverter.ToUInt32(D.ToArray(), 0))
            Case 31
            Case Else
                Return Nothing
        End Select
        Return {1}
    End Function

    Private Sub CancellaPagina(ByVal Indirizzo As Integer)
        Dim Inizio As Integer = Indirizzo And Not &H3FF
        For i As Integer = Inizio To Inizio + &H3FF
            Flash(i) = &HFF
        Next
        Scrivi("flash page " & Inizio & " erased")
    End Sub
#End Region

#Region "Bootloader"
    Private Sub ByteBootloader(ByVal b As Byte, ByVal Risposta As List(Of Byte))
        Comando.Add(b)
        Dim Indirizzo As Integer = If(Comando.Count >= 4, Comando(1) + Comando(2) * 256 + Comando(3) * 65536, 0)
        Select Case Comando(0)
            Case 10
                Risposta.Add(CodiceBoot)
            Case &HE
                If Comando.Count < 4 Then Return
                CancellaPagina(Indirizzo)
                Risposta.AddRange({1, 1})
            Case &H12
                If Comando.Count < 4 Then Return
                Risposta.AddRange({1, SommaBlocco(Indirizzo)})
            Case &H10
                ' The address is acknowledged, then the 64 coded bytes of the block.
                If Comando.Count = 4 Then Risposta.Add(1)
                If Comando.Count < 68 Then Return
                For i As Integer = 0 To 63
                    Flash(Indirizzo + i) = Decodifica(Comando(4 + i), i)
                Next
                Scrivi("boot block " & Indirizzo & " written")
                Risposta.Add(1)
            Case &HC
                Bootloader = False
                Scrivi("end of update: application mode")
            Case &H16
                If Comando.Count < 2 OrElse Comando.Count < Comando(1) + 2 Then Return
                For Each x As Byte In Comando.Skip(2)
                    VIO.Ricevi(x, Me)
                Next
                Risposta.Add(1)
            Case &H17
                Risposta.AddRange({1, VIO.Prossimo()})
        End Select
        Comando.Clear()
    End Sub

    ''' <summary>
    ''' Undoes the coding of a block byte: XOR 4, rotation left by one bit, and XOR &amp;H40 at
    ''' positions 0 and 3 of every four.
    ''' </summary>
    Private Shared Function Decodifica(ByVal Inviato As Byte, ByVal Posizione As Integer) As Byte
        Dim t As Integer = Inviato Xor 4
        t = ((t << 1) Or (t >> 7)) And &HFF
        If Posizione Mod 4 = 0 Or Posizione Mod 4 = 3 Then t = t Xor &H40
        Return t
    End Function

    ''' <summary>
    ''' Sum of the 64 bytes of a block, each rotated left by one bit and XORed with &amp;H20.
    ''' </summary>
    Private Function SommaBlocco(ByVal Indirizzo As Integer) As Byte
        Dim Somma As Integer = 0
        For i As Integer = Indirizzo To Indirizzo + 63
            Somma += (((Flash(i) << 1) Or (Flash(i) >> 7)) And &HFF) Xor &H20
        Next
        Return Somma And &HFF
    End Function
#End Region

    ''' <summary>
    ''' The VIO card: its commands come forwarded by the bootloader, its answers are read one byte
    ''' at a time.
    ''' </summary>
    Public Class SchedaVIO
        Public Flash As New Dictionary(Of UInteger, Byte)
        Public VersioneBoot As Byte = 1
        Public VersioneHardware As Byte = 2
        Private Comando As New List(Of Byte)
        Private Uscita As New Queue(Of Byte)

        Public Sub Ricevi(ByVal b As Byte, ByVal S As Strumento)
            Comando.Add(b)
            Select Case Comando(0)
                Case 1
                    Uscita.Enqueue(VersioneBoot)
                    Uscita.Enqueue(VersioneHardware)
                Case &H14
                    Flash.Clear()
                    S.Scrivi("VIO flash erased")
                Case &H15
                    ' &H15, address (4 bytes), data (4 bytes), low byte of their sum.
                    If Comando.Count < 10 Then Return
                    Dim Indirizzo As UInteger = BitConverter.ToUInt32(Comando.ToArray(), 1)
                    If (Comando.Skip(1).Take(8).Sum(Function(x) CInt(x)) And &HFF) = Comando(9) Then
                        For i As Integer = 0 To 3
                            Flash(Indirizzo + i) = Comando(5 + i)
                        Next
                        S.Scrivi("VIO " & Indirizzo & " written")
                        Uscita.Enqueue(4)
                    Else
                        Uscita.Enqueue(0)
                    End If
            End Select
            Comando.Clear()
        End Sub

        Public Function Prossimo() As Byte
            Return If(Uscita.Count > 0, Uscita.Dequeue(), 0)
        End Function
    End Class

End Class

''' <summary>
''' A UDP socket on loopback: each datagram goes to Risposta, and what it returns goes back to the
''' sender.
''' </summary>
Public Class Collegamento
    Private Socket As UdpClient
    Private Chiuso As Boolean

    Public Sub New(ByVal Risposta As Func(Of Byte(), Byte()), ByVal Indirizzo As IPAddress, ByVal Porta As Integer)
        Socket = New UdpClient(New IPEndPoint(Indirizzo, Porta))
        Dim T As New Threading.Thread(
            Sub()
                Do
                    Try
                        Dim Da As IPEndPoint = Nothing
                        Dim Dati() As Byte = Risposta(Socket.Receive(Da))
                        If Dati IsNot Nothing AndAlso Dati.Length > 0 Then Socket.Send(Dati, Dati.Length, Da)
                    Catch ex As Exception When Not Chiuso
                    Catch ex As Exception
                        Exit Do
                    End Try
                Loop
            End Sub)
        T.IsBackground = True
        T.Start()
    End Sub

    Public Sub Close()
        Chiuso = True
        Socket.Close()
    End Sub
End Class
