' Shows a dialog that lists serial, USB and network instruments and returns the one the user picks
' in Porta. Callers set the Porta* and option fields before showing it; Load builds the list
' columns and starts a 400 ms timer. Each tick refreshes the serial and USB entries and restarts
' the Ethernet scan when it goes idle. Ethernet events add, update and prune network entries. Each
' list item is keyed by a four-character prefix ("COM:", "USB:" or "MAC:") plus its identifier, so
' refresh code can find and remove entries of one kind only.
Imports System.IO.Ports

Public Class FSceltaPorta
    Public Porta As String
    Public PortaSeriale As Boolean = False
    Public PortaUSB As Boolean = False
    Public FiltroUSB As String = "MR"
    Public PortaEthernet As Boolean = False
    Public ReturnMacAddress As Boolean = False
    Public Dettagli As Boolean = False
    WithEvents Ethernet As New TibboPort
    Dim USB As New UsbPort
    Dim AttesaScanETH As Integer
    Dim AttesaScanUSB As Integer
#Region "form"


    Private Sub FSceltaPorta_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F5 Then
            ' F5 rebuilds the list only while an Ethernet scan is running.
            If Ethernet.Scanning Then
                CreaListaStrumenti()
            End If
        End If
    End Sub

    Private Sub FSceltaPorta_Load(sender As Object, e As EventArgs) Handles Me.Load
        cmdCancel.Enabled = True
        KeyPreview = True

        txtPort.Text = Porta
        CreaListaStrumenti()
    End Sub


    Private Sub FSceltaPorta_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Timer1.Enabled = False

        ' Before the form closes, any running Ethernet listing is stopped. Events are pumped until
        ' Running drops, so no Ethernet handler touches the list after the form is gone.
        If PortaEthernet = True Then
            If Ethernet.Running = True Then
                cmdCancel.Enabled = False
                cmdOK.Enabled = False
                Ethernet.StopList()
                Do While Ethernet.Running = True
                    Application.DoEvents()
                Loop
            End If
        End If


        ' The options go back to their defaults, so a caller has to set them again before each
        ' showing.
        ReturnMacAddress = False
        PortaSeriale = False
        PortaUSB = False
        FiltroUSB = "MR"
        PortaEthernet = False
        Dettagli = False

        Me.Text = "Select"
    End Sub

#End Region


    Private Sub CreaListaStrumenti()
        ElencoPorte.MultiSelect = False
        ElencoPorte.View = View.Details
        ElencoPorte.FullRowSelect = True
        ElencoPorte.GridLines = True

        ElencoPorte.Columns.Clear()
        ElencoPorte.Columns.Add("Name", 160)
        ElencoPorte.Columns.Add("Port", 150)
        ' The third column depends on mode: IP when MAC addresses are returned, Version when
        ' details are asked for, otherwise none.
        If ReturnMacAddress = True Then
            ElencoPorte.Columns.Add("IP", 120)
        Else
            If Dettagli = True Then
                ElencoPorte.Columns.Add("Version")
            End If
        End If

        ElencoPorte.Items.Clear()

        If PortaEthernet = True Then
            Ethernet.StartList()
        End If

        ' USB starts at zero, so the first tick scans USB at once.
        AttesaScanUSB = 0
        AttesaScanETH = 0
        Timer1.Interval = 400
        Timer1.Enabled = True

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        If PortaEthernet = True Then
            If Ethernet.Scanning Then
                ' 5 * (1000 / 400) is 12.5, which rounds to 12 when stored as an Integer. After a
                ' scan ends, about 11 idle ticks (roughly 4.4 s) pass before StartList runs again.
                AttesaScanETH = 5 * (1000 / Timer1.Interval)
            Else
                If AttesaScanETH > 1 Then
                    AttesaScanETH -= 1
                Else
                    Ethernet.StartList()
                End If
            End If
        End If

        'Porte SERIALI
        If PortaSeriale = True Then
            Dim ElcomPorte() As String
            ElcomPorte = IO.Ports.SerialPort.GetPortNames
            ' The current system port names are added as "COM:" items. The port column holds the
            ' bare name, for example "COM3".
            For Each Porta As String In ElcomPorte
                If ElencoPorte.Items.ContainsKey("COM:" & Porta) = False Then
                    Dim NewItem As ListViewItem = ElencoPorte.Items.Add("COM:" & Porta, "Instrument on port " & Porta, 1)
                    NewItem.SubItems.Add(Porta)
                End If
            Next


            'Cancello quelli in elenco ma non esistono
            For Each iKey As ListViewItem In ElencoPorte.Items
                ' Mid(…, 5) removes the four-character prefix. Any serial item whose port no
                ' longer exists is dropped.
                If InStr(iKey.Name, "COM:") = 1 Then
                    Dim testo As String = Mid(iKey.Name, 5)
                    If IO.Ports.SerialPort.GetPortNames.Contains(testo) = False Then
                        iKey.Remove()
                    End If
                End If
            Next
        End If

        'Porte USB
        If PortaUSB = True Then

            If AttesaScanUSB > 1 Then
                AttesaScanUSB -= 1
            Else
                ' The USB scan runs only when the countdown is spent, then the counter is reset to
                ' 12 ticks. The list is updated only if Scan reports True.
                If USB.Scan = True Then

                    For Each Device As String In UsbPort.Devices
                        If ElencoPorte.Items.ContainsKey("USB:" & Device) = False Then
                            ' A device is added only when its identifier starts with FiltroUSB,
                            ' ignoring case. With the default "MR", "mr5…" matches but "XMR5" does
                            ' not.
                            If InStr(Device, FiltroUSB, CompareMethod.Text) = 1 Then
                                AddUsbPort(Device)
                            End If
                        End If
                    Next


                    'Cancello quelli in elenco ma non esistono
                    For Each iKey As ListViewItem In ElencoPorte.Items
                        If InStr(iKey.Name, "USB:") = 1 Then
                            Dim testo As String = Mid(iKey.Name, 5)
                            If UsbPort.Devices.Contains(testo) = False Then
                                iKey.Remove()
                            End If
                        End If
                    Next

                End If
                AttesaScanUSB = 5 * (1000 / Timer1.Interval)
            End If

        End If

    End Sub


    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Porta = txtPort.Text
        DialogResult = DialogResult.OK
        Me.Close()

    End Sub

    Private Sub ElencoPorte_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ElencoPorte.Click
        If ReturnMacAddress = True Then
            ' In MAC mode the item key (for example "MAC:…") is returned. Otherwise the text in
            ' the port column is returned.
            txtPort.Text = ElencoPorte.SelectedItems.Item(0).Name
        Else
            txtPort.Text = ElencoPorte.SelectedItems.Item(0).SubItems(1).Text
        End If

        ' OK is enabled only for non-blank text. The Shown and TextChanged handlers apply the same
        ' rule.
        If Trim(txtPort.Text) = "" Then
            cmdOK.Enabled = False
        Else
            cmdOK.Enabled = True
        End If

    End Sub

    Private Sub ElencoPorte_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ElencoPorte.DoubleClick
        Porta = txtPort.Text
        DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub txtPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPort.TextChanged
        If Trim(txtPort.Text) = "" Then
            cmdOK.Enabled = False
        Else
            cmdOK.Enabled = True
        End If
    End Sub


#Region "Eventi ethernet"
    'Porte ETHERNET
    Private Sub Ethernet_LetIPaddress(ByVal IndirizzoMAC As String, ByVal Indirizzo As String) Handles Ethernet.LetIPaddress
        ' Only items that NewPort has already created are updated. In MAC mode the IP goes into
        ' the IP column. Otherwise the port column becomes "IP:address:port", using the port held
        ' in the fourth subitem.
        If ElencoPorte.Items.ContainsKey("MAC:" & IndirizzoMAC) = True Then
            Dim Item As ListViewItem
            Item = ElencoPorte.Items.Item("MAC:" & IndirizzoMAC)
            If ReturnMacAddress = True Then
                Item.SubItems(2).Text = Indirizzo
            Else
                Item.SubItems(1).Text = "IP:" & Indirizzo & ":" & Item.SubItems(3).Text
            End If
        End If
    End Sub

    ''' <summary>
    ''' Holds the MAC addresses reported during the current scan. StartScanning clears it, NewPort
    ''' fills it, and ListCompleted uses it to prune.
    ''' </summary>
    Dim ElencoMAC As New ArrayList

    Private Sub Ethernet_ListCompleted() Handles Ethernet.Completed
        ' After a scan, network items whose MAC was not reported in that scan are removed.
        If Ethernet.Scanning Then
            For Each iKey As ListViewItem In ElencoPorte.Items
                If InStr(iKey.Name, "MAC:") = 1 Then
                    Dim testo As String = Mid(iKey.Name, 5)
                    If ElencoMAC.Contains(testo) = False Then
                        iKey.Remove()
                    End If
                End If
            Next

        End If
    End Sub

    Private Sub Ethernet_NewError(ByVal Codice As Integer, ByVal Descr As String) Handles Ethernet.NewError
        ' Chr turns the reply code into a character for display.
        MsgBox(Descr & vbNewLine & "Reply code: " & Chr(Codice), MsgBoxStyle.Exclamation)
    End Sub

    Private Sub AddUsbPort(ByVal SerialNumber As String)
        Dim Produttore As String = ""
        Dim Img As Integer = 0
        ' The display label comes from the first three characters of the serial number. An unknown
        ' prefix leaves the label empty, while the item is still added with image 0.
        Select Case Mid(SerialNumber, 1, 3)
            Case "MR3"
                Produttore = "GalneLix"
                Img = 0
            Case "MR4"
                Produttore = "MILEVAN"
                Img = 0
            Case "MR5"
                Produttore = "ElleVio"
                Img = 0
            Case "MR6"
                Produttore = "LanviRia"
                Img = 0
        End Select

        Dim NewItem As ListViewItem = ElencoPorte.Items.Add("USB:" & SerialNumber, Produttore, Img)
        NewItem.SubItems.Add("USB:" & SerialNumber)
    End Sub

    Private Sub Ethernet_NewPort(ByVal IndirizzoMAC As String, ByVal Porta As String, ByVal Owner As String, ByVal Device As String) Handles Ethernet.NewPort
        ' The MAC is recorded even when the item already exists, so ListCompleted keeps it.
        ElencoMAC.Add(IndirizzoMAC)
        If ElencoPorte.Items.ContainsKey("MAC:" & IndirizzoMAC) = False Then

            Dim Produttore As String = ""
            Dim Img As Integer = 0
            Select Case Device
                Case "VP2"
                    Produttore = "ElleVio"
                    Img = 0
                Case "TROA"
                    Produttore = "MILEVAN"
                    Img = 0
                Case "CSQV"
                    Produttore = "GalneLix"
                    Img = 0
                Case "PR"
                    Produttore = "LanviRia"
                    Img = 0

            End Select

            ' The subitems are the port or MAC column, an empty column that LetIPaddress later
            ' fills, and the device port. LetIPaddress reads that port back as subitem 3.
            Dim NewItem As ListViewItem = ElencoPorte.Items.Add("MAC:" & IndirizzoMAC, Produttore, Img)
            If ReturnMacAddress = True Then
                NewItem.SubItems.Add("MAC:" & IndirizzoMAC)
            Else
                NewItem.SubItems.Add("")
            End If
            NewItem.SubItems.Add("")
            NewItem.SubItems.Add(Porta)


        End If
    End Sub

    Private Sub Ethernet_StartScanning() Handles Ethernet.StartScanning
        ElencoMAC.Clear()
    End Sub

#End Region

    Private Sub FSceltaPorta_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown
        ' The OK state is set from the text that Load copied from Porta.
        cmdOK.Enabled = Trim(txtPort.Text) <> ""
    End Sub
End Class
