Imports System.Net

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The stand-ins of one test, all on loopback: the instrument with its Tibbo module (data port
''' PortaDati) and its USB side, and two FTDI interfaces leading to it.
''' </summary>
Public Class Banco
    Implements IDisposable
    Public Const PortaDati As Integer = 50200
    Public Const PortaUSB As Integer = 50201
    Public Const PortaIP As String = "IP:127.0.0.1:50200"
    Public Const PortaUsbStrumento As String = "USB:MR500001"
    Public S As New Strumento
    Public Modulo As ModuloTibbo
    Private USB As Collegamento
    Private Testo As New IO.StringWriter

    Public Sub New(Optional ByVal Bootloader As Boolean = False)
        ' TibboPort sends here, never to the LAN broadcast.
        Global.ValnoNex.My.MySettings.Default("IndirizzoTibbo") = "127.0.0.1"
        S.Log = IO.TextWriter.Synchronized(Testo)
        S.Bootloader = Bootloader
        Modulo = New ModuloTibbo(S, PortaDati)
        USB = New Collegamento(AddressOf S.Ricevi, IPAddress.Loopback, PortaUSB)
        Interfacce("MR500001", "FTA1B2C3")
    End Sub

    Public ReadOnly Property Log As String
        Get
            Return Testo.ToString()
        End Get
    End Property

    Public Shared Sub Interfacce(ByVal ParamArray Seriali() As String)
        IO.File.WriteAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FTD2XX_NET.devices"), Seriali.Select(Function(x) x & " " & PortaUSB))
    End Sub

    Public Shared Function Firmware(ByVal Nome As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "firmware", Nome)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Modulo.Close()
        USB.Close()
    End Sub

    ''' <summary>
    ''' Pumps the UI messages until Condizione holds, failing after Secondi.
    ''' </summary>
    Public Shared Sub Attendi(ByVal Condizione As Func(Of Boolean), Optional ByVal Secondi As Integer = 20)
        Dim Fine As Date = Now.AddSeconds(Secondi)
        Do Until Condizione()
            Assert.True(Now < Fine, "timed out")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' A mouse click on a control, as its Click handlers see it.
    ''' </summary>
    Public Shared Sub Clic(ByVal C As Control)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(C, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' A dialog step for the first visible form of type T; Azione returns True once it is done.
    ''' </summary>
    Public Shared Function Su(Of T As Form)(ByVal Azione As Func(Of T, Boolean)) As Func(Of Form, Boolean)
        Return Function(F) TypeOf F Is T AndAlso F.Visible AndAlso Azione(DirectCast(F, T))
    End Function

    Public Shared Function Password(ByVal Testo As String) As Func(Of Form, Boolean)
        Return Su(Of ValnoNex.FPassword)(Function(F)
                                             F.txtPassword.Text = Testo
                                             F.cmdOK.PerformClick()
                                             Return True
                                         End Function)
    End Function

    ''' <summary>
    ''' Picks the row with key Chiave in FSceltaPorta, clicks it and confirms.
    ''' </summary>
    Public Shared Function Scegli(ByVal Chiave As String) As Func(Of Form, Boolean)
        Return Su(Of ValnoNex.FSceltaPorta)(Function(F)
                                                Dim Riga As ListViewItem = F.ElencoPorte.Items(Chiave)
                                                If Riga Is Nothing OrElse Riga.SubItems(1).Text = "" Then Return False
                                                Riga.Selected = True
                                                Clic(F.ElencoPorte)
                                                F.cmdOK.PerformClick()
                                                Return True
                                            End Function)
    End Function
End Class

''' <summary>
''' Answers the dialogs a job opens, from a Windows Forms timer on the test's thread: the steps are
''' tried in order on the open forms; message boxes get their last button (OK, or Cancel where
''' there is one) and their texts are kept.
''' </summary>
Public Class Risponditore
    Implements IDisposable
    Private WithEvents T As New Timer With {.Interval = 100}
    Private Passi As New Queue(Of Func(Of Form, Boolean))
    Public Messaggi As New List(Of String)

    Public Sub New(ByVal ParamArray Elenco() As Func(Of Form, Boolean))
        For Each p In Elenco
            Passi.Enqueue(p)
        Next
        T.Start()
    End Sub

    Public ReadOnly Property Finito As Boolean
        Get
            Return Passi.Count = 0
        End Get
    End Property

    Private Sub T_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles T.Tick
        T.Stop()
        For Each F As Form In Application.OpenForms.Cast(Of Form).ToList()
            If F.GetType().Name = "MessageBoxForm" Then
                Messaggi.Add(CStr(F.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(F)))
                Dim Bottoni = F.Controls.OfType(Of Button)()
                Dim Bottone As Button = If(Bottoni.FirstOrDefault(Function(b) b.Text = "Cancel"), Bottoni.First())
                Bottone.PerformClick()
            ElseIf Passi.Count > 0 AndAlso Passi.Peek()(F) Then
                Passi.Dequeue()
            End If
        Next
        If Not Chiuso Then T.Start()
    End Sub

    Private Chiuso As Boolean

    Public Sub Dispose() Implements IDisposable.Dispose
        Chiuso = True
        T.Dispose()
    End Sub
End Class
