' STAND-IN starter: runs the instrument stand-in with its Tibbo module and its USB side on loopback,
' logging on the standard output until it is stopped.
'   VP2StandIn.exe [--port N] [--usb N] [--bootloader]
' --port: the data port of the Tibbo module (default 50100); --usb: the UDP port that the FTDI
' stand-in's interfaces point at (default 50101); --bootloader: switched on with R and UP held.
Imports System.Net

Module Programma
    Sub Main(ByVal Args() As String)
        Dim PortaDati As Integer = 50100
        Dim PortaUSB As Integer = 50101
        Dim S As New Strumento
        For i As Integer = 0 To Args.Length - 1
            Select Case Args(i)
                Case "--port" : PortaDati = CInt(Args(i + 1))
                Case "--usb" : PortaUSB = CInt(Args(i + 1))
                Case "--bootloader" : S.Bootloader = True
            End Select
        Next
        Dim Modulo As New ModuloTibbo(S, PortaDati)
        Dim USB As New Collegamento(AddressOf S.Ricevi, IPAddress.Loopback, PortaUSB)
        Console.WriteLine("VP2 stand-in: Tibbo module " & Modulo.MAC & " on 127.0.0.1:" & ModuloTibbo.PortaProgrammazione &
                          ", data link 127.0.0.1:" & PortaDati & ", USB link 127.0.0.1:" & PortaUSB &
                          If(S.Bootloader, ", in bootloader mode", ""))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
