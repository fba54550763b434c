Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Lists and sets up Tibbo Ethernet modules with their programming protocol: one ASCII command a
''' UDP datagram on port 65535, sent to My.Settings.IndirizzoTibbo (the LAN broadcast by default),
''' each reply starting with a status letter. A command for one module is sent after "W" and its
''' MAC. A Windows Forms timer drives every exchange, so the events reach the forms on the UI
''' thread.
''' </summary>
Public Class TibboPort
    Public Event StartScanning()
    Public Event NewPort(ByVal IndirizzoMAC As String, ByVal Porta As String, ByVal Owner As String, ByVal Device As String)
    Public Event LetIPaddress(ByVal IndirizzoMAC As String, ByVal Indirizzo As String)
    Public Event Completed()
    Public Event NewError(ByVal Codice As Integer, ByVal Descr As String)

    Private Const PortaProgrammazione As Integer = 65535
    ''' <summary>
    ''' Milliseconds to wait for a reply, and for all the replies to a listing.
    ''' </summary>
    Private Const AttesaRisposta As Integer = 500
    Private Const AttesaElenco As Integer = 1000

    Private WithEvents Timer1 As New Timer With {.Interval = 20}
    Private Socket As UdpClient
    ''' <summary>
    ''' Steps still to run: MAC of the module ("" for all of them) and command.
    ''' </summary>
    Private Passi As New Queue(Of String())
    Private Passo() As String
    Private Selezione As Boolean
    Private Scadenza As Date
    Private _Running As Boolean
    Private _Scanning As Boolean

    ''' <summary>
    ''' True while any exchange is under way.
    ''' </summary>
    Public ReadOnly Property Running As Boolean
        Get
            Return _Running
        End Get
    End Property

    ''' <summary>
    ''' True while a listing is under way.
    ''' </summary>
    Public ReadOnly Property Scanning As Boolean
        Get
            Return _Scanning
        End Get
    End Property

    ''' <summary>
    ''' Raises NewPort and then LetIPaddress for every module that answers, then Completed.
    ''' </summary>
    Public Sub StartList()
        Avvia({"", "X"})
        _Scanning = True
        RaiseEvent StartScanning()
    End Sub

    Public Sub StartReadIP(ByVal IndirizzoMAC As String)
        Avvia({IndirizzoMAC, "GIP"})
    End Sub

    ''' <summary>
    ''' Logs in to the module and writes its IP address, owner and device name; with Riavvia not 0
    ''' it then reboots the module, so the new settings take effect.
    ''' </summary>
    Public Sub StartSetupPort(ByVal IndirizzoMAC As String, ByVal IP As String, ByVal Owner As String, ByVal Name As String, ByVal Riavvia As Integer)
        Avvia({IndirizzoMAC, "L"}, {IndirizzoMAC, "SIP" & IP}, {IndirizzoMAC, "SON" & Owner}, {IndirizzoMAC, "SDN" & Name})
        If Riavvia <> 0 Then Passi.Enqueue({IndirizzoMAC, "E"})
    End Sub

    ''' <summary>
    ''' Ends the exchange under way without raising Completed.
    ''' </summary>
    Public Sub StopList()
        _Running = False
        _Scanning = False
        Passi.Clear()
        If Socket IsNot Nothing Then Socket.Close()
        Socket = Nothing
    End Sub

    Private Sub Avvia(ByVal ParamArray Elenco()() As String)
        StopList()
        Socket = New UdpClient(0)
        Socket.EnableBroadcast = True
        For Each p As String() In Elenco
            Passi.Enqueue(p)
        Next
        _Running = True
        Timer1.Enabled = True
        Prossimo()
    End Sub

    Private Sub Prossimo()
        If Passi.Count = 0 Then
            ' Completed comes while Scanning is still True.
            RaiseEvent Completed()
            StopList()
            Return
        End If
        Passo = Passi.Dequeue()
        Selezione = Passo(0) <> ""
        Invia(If(Selezione, "W" & Passo(0), Passo(1)))
    End Sub

    Private Sub Invia(ByVal Comando As String)
        Dim Dati() As Byte = Text.Encoding.ASCII.GetBytes(Comando)
        Socket.Send(Dati, Dati.Length, My.Settings.IndirizzoTibbo, PortaProgrammazione)
        Scadenza = Now.AddMilliseconds(If(Comando = "X", AttesaElenco, AttesaRisposta))
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        ' The timer waits while the events run, since a handler may show a dialog.
        Timer1.Enabled = False
        Do While Running AndAlso Socket.Available > 0
            Dim Da As IPEndPoint = Nothing
            Risposta(Text.Encoding.ASCII.GetString(Socket.Receive(Da)))
        Loop
        ' A step left without reply is skipped; a listing ends here after its wait.
        If Running AndAlso Now > Scadenza Then Prossimo()
        Timer1.Enabled = Running
    End Sub

    Private Sub Risposta(ByVal Testo As String)
        Dim Codice As String = Left(Testo, 1)
        Dim Dati As String = Mid(Testo, 2)
        If Codice <> "A" Then
            RaiseEvent NewError(Asc(Codice), "Command " & Passo(1) & " refused")
            Passi.Clear()
            Prossimo()
        ElseIf Selezione Then
            Selezione = False
            Invia(Passo(1))
        ElseIf Passo(1) = "X" Then
            ' MAC/data port/status flags/buffer flags/owner/device
            Dim Campi() As String = Split(Dati, "/")
            If Campi.Length >= 6 Then
                RaiseEvent NewPort(Campi(0), Campi(1), Campi(4), Campi(5))
                Passi.Enqueue({Campi(0), "GIP"})
            End If
        Else
            If Passo(1) = "GIP" Then RaiseEvent LetIPaddress(Passo(0), Dati)
            Prossimo()
        End If
    End Sub

End Class
