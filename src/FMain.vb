''' <summary>
''' The form drives one instrument through the port typed in txtPorta, which is saved to
''' My.Settings.CommPort on every edit. The configuration and counter actions each open their own
''' VP2 connection, make their exchange and close the port, whether or not it succeeded. Firmware
''' updates go through the shared Updater: its StartTransfer, UpdateTransfer and EndTransfer events
''' lock the form, show progress and pass a Stop request back through Interrompi. The Ethernet and
''' USB actions pick a device with FSceltaPorta and pass its MAC to FSetupEthernet, or its serial
''' number to UsbPort.
''' </summary>
Public Class FMain
    ''' <summary>
    ''' The ini naming the registers of the USB serial numbers, in the program's folder.
    ''' </summary>
    Private Const FileConfigSN As String = "NumeriSerie.ini"

    Private WithEvents Updater As New VP2updater
    ''' <summary>
    ''' Set by cmdStop, cleared when each transfer starts, and read at every progress event.
    ''' </summary>
    Private Interrompi As Boolean

    Private Sub FMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        txtPorta.Text = My.Settings.CommPort
    End Sub

    Private Sub txtPorta_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtPorta.TextChanged
        My.Settings.CommPort = txtPorta.Text
    End Sub

    Private Sub cmdPorta_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdPorta.Click
        Dim F As New FSceltaPorta
        F.Porta = txtPorta.Text
        F.PortaSeriale = True
        F.PortaUSB = True
        F.PortaEthernet = True
        If F.ShowDialog() = DialogResult.OK Then txtPorta.Text = F.Porta
    End Sub

    Private Sub cmdConfigurazione_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdConfigurazione.Click
        Dim Strumento As New VP2
        If Strumento.Connect(txtPorta.Text) Then
            Dim F As New FConfigInstrument
            F.Conf = Strumento.GetConfiguration()
            If F.ShowDialog() = DialogResult.OK Then
                Dim Ok As Boolean = Strumento.AllowChanges() AndAlso Strumento.WriteConfiguration(F.Conf)
                ' And, not AndAlso, so PreventChanges runs even when AllowChanges or the write
                ' failed; Ok ends False if any of the steps failed.
                Ok = Strumento.PreventChanges() And Ok
                If Not Ok Then MsgBox("The configuration was not written", MsgBoxStyle.Exclamation)
            End If
        Else
            MsgBox("Communication error", MsgBoxStyle.Exclamation)
        End If
        ' Reached on both branches, so the port is closed even after a failed Connect.
        Strumento.ClosePort()
    End Sub

    Private Sub cmdContatore_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdContatore.Click
        Dim Strumento As New VP2
        Dim Totale As UInteger
        If Strumento.Connect(txtPorta.Text) AndAlso Strumento.ReadCounter(Totale) Then
            Dim Nuovo As String = InputBox("Total counter", "Counter", CStr(Totale))
            ' An empty answer (Cancel) or the unchanged value writes nothing: with 12345 read and
            ' 12345 confirmed, the instrument is left alone.
            If Nuovo <> "" And Nuovo <> CStr(Totale) Then
                ' TryParse refuses negatives and values above UInteger.MaxValue, so "-1" gives
                ' "Invalid value" and is not written.
                If Not UInteger.TryParse(Nuovo, Totale) Then
                    MsgBox("Invalid value", MsgBoxStyle.Exclamation)
                ElseIf Not Strumento.WriteCounter(Totale) Then
                    MsgBox("The counter was not written", MsgBoxStyle.Exclamation)
                End If
            End If
        Else
            MsgBox("Communication error", MsgBoxStyle.Exclamation)
        End If
        Strumento.ClosePort()
    End Sub

    ''' <summary>
    ''' Asks for an update file, starting from the last one used.
    ''' </summary>
    Private Function ScegliFile() As Boolean
        ' With no earlier path saved, the dialog keeps its own starting folder and name.
        If My.Settings.PathUpdateFile <> "" Then
            OpenFileDialog1.InitialDirectory = IO.Path.GetDirectoryName(My.Settings.PathUpdateFile)
            OpenFileDialog1.FileName = IO.Path.GetFileName(My.Settings.PathUpdateFile)
        End If
        If OpenFileDialog1.ShowDialog() <> DialogResult.OK Then Return False
        ' The chosen path is saved before returning, because both update buttons read it back from
        ' the settings.
        My.Settings.PathUpdateFile = OpenFileDialog1.FileName
        Return True
    End Function

    Private Sub cmdFirmware_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdFirmware.Click
        If ScegliFile() Then AggiornaFirmware(My.Settings.PathUpdateFile)
    End Sub

    Friend Function AggiornaFirmware(ByVal NomeFile As String) As Boolean
        Return Updater.ScriviFirmware(txtPorta.Text, NomeFile, chkTieniSetup.Checked)
    End Function

    Private Sub cmdFirmwareSD_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdFirmwareSD.Click
        If ScegliFile() Then AggiornaFirmwareSD(My.Settings.PathUpdateFile)
    End Sub

    Friend Function AggiornaFirmwareSD(ByVal NomeFile As String) As Boolean
        Return Updater.ScriviFirmwareSD(txtPorta.Text, NomeFile)
    End Function

    ''' <summary>
    ''' While an update runs only Stop answers.
    ''' </summary>
    Private Sub Updater_StartTransfer(ByVal Size As Integer) Handles Updater.StartTransfer
        Interrompi = False
        ' A size of 0 or less still gives the bar a valid range of 1.
        ProgressBar1.Maximum = Math.Max(Size, 1)
        ProgressBar1.Value = 0
        For Each C As Control In Controls
            ' Only the form's top-level controls are walked; controls inside a container follow
            ' the container's Enabled state.
            C.Enabled = C Is cmdStop Or C Is ProgressBar1
        Next
    End Sub

    Private Sub Updater_UpdateTransfer(ByVal Trasfered As Integer, ByRef Annulla As Boolean) Handles Updater.UpdateTransfer
        ' Clamped because a Value above Maximum would throw.
        ProgressBar1.Value = Math.Min(Trasfered, ProgressBar1.Maximum)
        ' Lets a click on Stop through.
        Application.DoEvents()
        ' Annulla is ByRef, so the updater sees a Stop click that DoEvents let cmdStop_Click
        ' record.
        Annulla = Interrompi
    End Sub

    Private Sub Updater_EndTransfer(ByVal Eseguito As Boolean) Handles Updater.EndTransfer
        For Each C As Control In Controls
            ' This runs on success and on failure alike: every control, the progress bar included,
            ' is enabled again and only Stop is disabled.
            C.Enabled = C IsNot cmdStop
        Next
        ProgressBar1.Value = 0
    End Sub

    Private Sub cmdStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdStop.Click
        Interrompi = True
    End Sub

    Private Sub cmdEthernet_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEthernet.Click
        Dim F As New FSceltaPorta
        F.PortaEthernet = True
        F.ReturnMacAddress = True
        ' Only a choice of the form "MAC:0.150.30.1.2.3" goes on; the text after the fourth
        ' character is the MAC.
        If F.ShowDialog() = DialogResult.OK And Mid(F.Porta, 1, 4) = "MAC:" Then
            Dim S As New FSetupEthernet
            S.MAC = Mid(F.Porta, 5)
            S.DeviceName = "VP2"
            S.ShowDialog()
        End If
    End Sub

    Private Sub cmdUSB_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdUSB.Click
        Dim F As New FSceltaPorta
        F.PortaUSB = True
        F.FiltroUSB = ""
        ' The text after "USB:" is the serial number of the interface to reprogram.
        If F.ShowDialog() = DialogResult.OK And Mid(F.Porta, 1, 4) = "USB:" Then
            Dim U As New FFormatUSB
            U.IDStrumento = 5
            U.FileConfig = FileConfigSN
            If U.ShowDialog() = DialogResult.Yes Then
                ' The new UsbPort opens that interface itself and closes it again after writing,
                ' whether or not the write worked.
                If Not New UsbPort().WriteSerialNumber(Mid(F.Porta, 5), U.SerialNumber) Then
                    MsgBox("The serial number was not written to the EEPROM", MsgBoxStyle.Exclamation)
                End If
            End If
        End If
    End Sub

End Class
