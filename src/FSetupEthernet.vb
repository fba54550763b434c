''' <summary>
''' Dialog that reads a device's current IP address by its MAC through a TibboPort and lets the user
''' send a new one. Load starts the read, and the LetIPaddress event fills the original field and,
''' until the new-address box has been edited, copies it there and enables OK. OK stops any running
''' port operation, waits for it, starts the setup and closes. MAC must be set before the form
''' loads.
''' </summary>
Public Class FSetupEthernet

    Public MAC As String
    Public DeviceOwner As String = "X.Y.Z."
    Public DeviceName As String = ""

    Private Cliccato As Boolean

    Private WithEvents Ethernet As New TibboPort

    Private Sub FSetupEthernet_FormClosed(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        If Ethernet.Running Then
            ' Pumps messages until the port stops, so a setup started by OK keeps running while
            ' the form closes.
            While Ethernet.Running
                Application.DoEvents()
            End While
        End If
    End Sub

    Private Sub FSetupEthernet_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        cmdCancel.Enabled = True
        cmdOK.Enabled = False
        txtIPoriginale.Text = ""
        txtIPnuovo.Text = ""
        ' Reset after clearing the boxes, since setting their text can raise TextChanged.
        Cliccato = False

        Ethernet.StartReadIP(MAC)
    End Sub

    Private Sub cmdOK_Click(sender As System.Object, e As System.EventArgs) Handles cmdOK.Click
        cmdOK.Enabled = False
        cmdCancel.Enabled = False
        If Ethernet.Running Then
            Ethernet.StopList()
            While Ethernet.Running
                Application.DoEvents()
            End While
        End If

        ' The setup is only started here, and the form-closed handler waits for it to finish.
        Ethernet.StartSetupPort(MAC, txtIPnuovo.Text, DeviceOwner, DeviceName, 1)
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(sender As System.Object, e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Ethernet_LetIPaddress(ByVal IndirizzoMAC As String, ByVal Indirizzo As String) Handles Ethernet.LetIPaddress
        txtIPoriginale.Text = Indirizzo
        If Not Cliccato Then
            txtIPnuovo.Text = txtIPoriginale.Text
            cmdOK.Enabled = True
        End If
    End Sub
    Private Sub Ethernet_NewError(Codice As Integer, Descr As String) Handles Ethernet.NewError

    End Sub
    Private Sub txtIPnuovo_GotFocus(sender As System.Object, e As System.EventArgs) Handles txtIPnuovo.GotFocus

    End Sub

    Private Sub txtIPnuovo_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtIPnuovo.TextChanged
        Cliccato = True
        ' Any edit enables OK, including an empty box.
        cmdOK.Enabled = True
    End Sub

End Class
