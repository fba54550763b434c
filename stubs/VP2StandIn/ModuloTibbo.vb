' STAND-IN for the Tibbo Ethernet-to-serial module in front of the instrument: a device that is not
' here. It answers the Tibbo programming protocol (../shared/tibbo.md) on UDP 127.0.0.1:65535 with
' its MAC, the instrument's data port, its owner and device name, and carries the instrument's
' data link on its own IP address. Written settings stay; a new IP, owner or device name shows in
' the next listing, and the IP becomes the data link's address after the reboot ("E"). Only
' loopback addresses (127.x.x.x) are taken as IP.
Imports System.Net

Public Class ModuloTibbo
    Public Const PortaProgrammazione As Integer = 65535
    Public MAC As String = "0.150.30.1.2.3"
    Public IP As String = "127.0.0.1"
    Public Owner As String = "X.Y.Z."
    Public Device As String = "VP2"
    Public Password As String = ""
    Public PortaDati As Integer

    Private Strumento As Strumento
    Private Dati As Collegamento
    Private Programmazione As Collegamento
    Private Loggato As Boolean
    Private Escluso As Boolean

    Public Sub New(ByVal S As Strumento, ByVal Porta As Integer)
        Strumento = S
        PortaDati = Porta
        Dati = New Collegamento(AddressOf S.Ricevi, IPAddress.Parse(IP), Porta)
        Programmazione = New Collegamento(Function(Comando)
                                              Dim Risposta As String = Rispondi(Text.Encoding.ASCII.GetString(Comando))
                                              Return If(Risposta Is Nothing, Nothing, Text.Encoding.ASCII.GetBytes(Risposta))
                                          End Function, IPAddress.Loopback, PortaProgrammazione)
    End Sub

    Public Sub Close()
        Programmazione.Close()
        Dati.Close()
    End Sub

    ''' <summary>
    ''' The reply to one command, or Nothing when this module does not answer it.
    ''' </summary>
    Private Function Rispondi(ByVal Comando As String) As String
        Strumento.Log.WriteLine("Tibbo: " & Comando)
        Strumento.Log.Flush()
        ' "W" and a MAC choose the module that takes the next command.
        If Left(Comando, 1) = "W" Then
            Escluso = Mid(Comando, 2) <> MAC
            Return If(Escluso, Nothing, "A")
        End If
        If Escluso Then
            Escluso = False
            Return Nothing
        End If
        Dim Valore As String = Mid(Comando, 4)
        Select Case Left(Comando, 1)
            Case "X"
                Return "A" & MAC & "/" & Format(PortaDati, "00000") & "/NS*IC/*S/" & Owner & "/" & Device
            Case "L"
                Loggato = Mid(Comando, 2) = Password
                Return If(Loggato, "A", "D")
            Case "G"
                If Comando = "GIP" Then Return "A" & IP
            Case "S", "E"
                If Not Loggato Then Return "D"
                Select Case Left(Comando, 3)
                    Case "SIP"
                        Dim Nuovo As IPAddress = Nothing
                        If Not IPAddress.TryParse(Valore, Nuovo) OrElse Not IPAddress.IsLoopback(Nuovo) Then Return "R"
                        IP = Valore
                        Return "A"
                    Case "SON"
                        Owner = Valore
                        Return "A"
                    Case "SDN"
                        Device = Valore
                        Return "A"
                    Case "E"
                        Loggato = False
                        Dati.Close()
                        Dati = New Collegamento(AddressOf Strumento.Ricevi, IPAddress.Parse(IP), PortaDati)
                        Strumento.Log.WriteLine("Tibbo: rebooted, data link on " & IP & ":" & PortaDati)
                        Return "A"
                End Select
        End Select
        Return "C"
    End Function
End Class
