Imports ValnoNex

''' <summary>
''' One test a job of ../shared/JOBS.md, run as FMain joins the program's classes, against the
''' stand-ins.
''' </summary>
Public Class Lavori

    <Fact>
    Public Sub SceltaStrumento_ElencaUsbEEthernetESalvaLaPorta()
        Using B As New Banco, M As New FMain
            M.Show()
            Dim Usb As String = "", Eth As String = ""
            ' The first step only reads the list. It returns False until both the USB row and the
            ' module's MAC row are listed, so each timer tick retries it while discovery is still
            ' filling the list.
            Using R As New Risponditore(Banco.Su(Of FSceltaPorta)(Function(F)
                                                                        Dim U = F.ElencoPorte.Items("USB:MR500001")
                                                                        Dim E = F.ElencoPorte.Items("MAC:" & B.Modulo.MAC)
                                                                        If U Is Nothing OrElse E Is Nothing Then Return False
                                                                        Usb = U.Text & " " & U.SubItems(1).Text
                                                                        Eth = E.Text
                                                                        Return True
                                                                    End Function),
                                        Banco.Scegli("MAC:" & B.Modulo.MAC))
                ' The click opens the port dialog modally, and the Risponditore's timer answers it
                ' from inside that modal loop.
                M.cmdPorta.PerformClick()
            End Using
            ' The USB row shows the instrument name with the serial in its second column. The
            ' Ethernet row's name comes from the module alone.
            Assert.Equal("ElleVio USB:MR500001", Usb)
            Assert.Equal("ElleVio", Eth)
            ' Choosing the MAC row yields the "IP:address:port" form with the module's IP and data
            ' port. The setting is persisted, not only the text box.
            Assert.Equal(Banco.PortaIP, M.txtPorta.Text)
            Assert.Equal(Banco.PortaIP, Global.ValnoNex.My.MySettings.Default.CommPort)
        End Using
    End Sub

    <Fact>
    Public Sub Configurazione_LettaEScritta()
        Using B As New Banco, M As New FMain
            M.Show()
            M.txtPorta.Text = Banco.PortaIP
            Dim Letti() As String = Nothing
            Using R As New Risponditore(Banco.Su(Of FConfigInstrument)(Function(F)
                                                                             Letti = {F.txtDeviceName.Text, F.txtFZero.Text, F.umFZero.Text, F.txtRejected2mask.Text}
                                                                             ' A negative mask is refused and the dialog stays open.
                                                                             F.txtRejected2mask.Text = "-1"
                                                                             ' The click is posted rather than performed.
                                                                             ' Clicking here would open the "Invalid value" box
                                                                             ' modally inside the tick, while the timer is
                                                                             ' stopped, and nothing would ever answer it.
                                                                             F.BeginInvoke(New Action(AddressOf F.cmdOK.PerformClick))
                                                                             Return True
                                                                         End Function),
                                        Banco.Su(Of FConfigInstrument)(Function(F)
                                                                             ' Both steps match the same FConfigInstrument. This
                                                                             ' guard keeps the second step waiting until the
                                                                             ' error box from the first one has been answered.
                                                                             If Application.OpenForms.Cast(Of Form).Any(Function(x) x.GetType().Name = "MessageBoxForm") Then Return False
                                                                             F.txtDeviceName.Text = "Press 7"
                                                                             F.txtFZero.Text = "240"
                                                                             F.txtRejected2mask.Text = "255"
                                                                             F.cmdOK.PerformClick()
                                                                             Return True
                                                                         End Function))
                M.cmdConfigurazione.PerformClick()
                ' Exactly one message is expected: the refusal of -1. The valid values save
                ' silently.
                Assert.Equal({"Invalid value"}, R.Messaggi)
            End Using
            Assert.Equal({"VP2 DEMO", "150", "daN", "15"}, Letti)
            Dim V As New VP2
            Assert.True(V.Connect(Banco.PortaIP))
            Dim C As VP2.CConfig = V.GetConfiguration()
            V.ClosePort()
            Assert.Equal("Press 7", C.InstrumentName)
            Assert.Equal(240.0F, C.DefaultFZero)
            Assert.Equal(255UI, C.Rejected2mask)
        End Using
    End Sub

    <Fact>
    Public Sub Contatore_LettoEScritto()
        Using B As New Banco, M As New FMain
            M.Show()
            M.txtPorta.Text = Banco.PortaUsbStrumento
            Dim Letto As String = ""
            ' Su(Of Form) matches every visible form, so the title is the only filter for the
            ' counter dialog.
            Using R As New Risponditore(Banco.Su(Of Form)(Function(F)
                                                               If F.Text <> "Counter" Then Return False
                                                               Dim T As TextBox = F.Controls.OfType(Of TextBox).First()
                                                               Letto = T.Text
                                                               T.Text = "777"
                                                               F.AcceptButton.PerformClick()
                                                               Return True
                                                           End Function))
                M.cmdContatore.PerformClick()
                ' No message box at all means the read and the write both succeeded.
                Assert.Empty(R.Messaggi)
            End Using
            Assert.Equal("12345", Letto)
            Dim V As New VP2
            Dim Totale As UInteger
            ' AndAlso skips ReadCounter when the connection fails, so one assertion covers both
            ' calls.
            Assert.True(V.Connect(Banco.PortaUsbStrumento) AndAlso V.ReadCounter(Totale))
            V.ClosePort()
            Assert.Equal(777UI, Totale)
        End Using
    End Sub

    <Fact>
    Public Sub Firmware_ConPasswordResetEDuePassate()
        Using B As New Banco, M As New FMain
            M.Show()
            M.txtPorta.Text = Banco.PortaUsbStrumento
            ' The only step answers the password dialog with "9724". The success message is
            ' collected as a message box.
            Using R As New Risponditore(Banco.Password("9724"))
                Assert.True(M.AggiornaFirmware(Banco.Firmware("VP2.txt")))
                Assert.Equal({"Update succesful"}, R.Messaggi)
            End Using
            ' The log shows the reset into the bootloader, the boot block write and the return to
            ' application mode, in that order of the job.
            Assert.Contains("reset: bootloader mode", B.Log)
            Assert.Contains("boot block 3008 written", B.Log)
            Assert.Contains("end of update: application mode", B.Log)
            ' Line "2050:14:0" of the file; the name at 20480 is kept with the setup.
            Assert.Equal({14, 0}, {B.S.Flash(2050), B.S.Flash(2051)})
            ' The instrument is read over a new connection after the update, so the kept name is
            ' the one stored in the instrument.
            Dim V As New VP2
            Assert.True(V.Connect(Banco.PortaUsbStrumento))
            Assert.Equal("VP2 DEMO", V.GetConfiguration().InstrumentName)
            V.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub FirmwareVIO_ScrittoNellaScheda()
        Using B As New Banco(Bootloader:=True), M As New FMain
            M.Show()
            M.txtPorta.Text = Banco.PortaIP
            ' No steps are needed here: only message boxes appear, and their texts are kept.
            Using R As New Risponditore()
                Assert.True(M.AggiornaFirmwareSD(Banco.Firmware("VIO.txt")))
                Assert.Equal({"Update completed successfully"}, R.Messaggi)
            End Using
            ' 32 lines of two bytes from 4096; "4098:10:7" is the second.
            Assert.Equal(64, B.S.VIO.Flash.Count)
            ' VIO.Flash is keyed by UInteger address. For example, line "4098:10:7" puts 10 at
            ' 4098 and 7 at 4099.
            Assert.Equal({10, 7}, {B.S.VIO.Flash(4098UI), B.S.VIO.Flash(4099UI)})
        End Using
    End Sub

    <Fact>
    Public Sub Ethernet_NuovoIPDelModulo()
        Using B As New Banco, M As New FMain
            M.Show()
            ' The first step picks the module's row in the port dialog. The second waits until the
            ' setup form shows the module's current IP, then sends the new one.
            Using R As New Risponditore(Banco.Scegli("MAC:" & B.Modulo.MAC),
                                        Banco.Su(Of FSetupEthernet)(Function(F)
                                                                          If F.txtIPoriginale.Text <> "127.0.0.1" Then Return False
                                                                          F.txtIPnuovo.Text = "127.0.0.2"
                                                                          F.cmdOK.PerformClick()
                                                                          Return True
                                                                      End Function))
                M.cmdEthernet.PerformClick()
                ' Finito confirms both steps ran, so the setup form actually appeared and was
                ' confirmed.
                Assert.True(R.Finito)
            End Using
            Dim T As New TibboPort
            Dim Elenco As New List(Of String)
            ' Discovery raises NewPort and then LetIPaddress for the module. The list keeps that
            ' order, which the assertion below relies on.
            AddHandler T.NewPort, Sub(MAC, Porta, Owner, Device) Elenco.Add(MAC & " " & Porta & " " & Owner & " " & Device)
            AddHandler T.LetIPaddress, Sub(MAC, IP) Elenco.Add(MAC & " " & IP)
            T.StartList()
            ' Attendi pumps messages, so the TibboPort events can run while the test waits for
            ' discovery to end.
            Banco.Attendi(Function() Not T.Running)
            Assert.Equal({B.Modulo.MAC & " 50200 X.Y.Z. VP2", B.Modulo.MAC & " 127.0.0.2"}, Elenco)
            Dim V As New VP2
            Assert.True(V.Connect("IP:127.0.0.2:50200"))
            V.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub NumeroSerieUSB_ProgrammatoNellaEEPROM()
        ' The registers are opened relative to the working directory. They are copied into a
        ' scratch folder, and the server register is removed so that only the local one counts.
        Dim Cartella As String = IO.Path.Combine(IO.Path.GetTempPath(), "valnonex-sn")
        IO.Directory.CreateDirectory(Cartella)
        For Each Nome In {"NumeriSerie.ini", "NumeriSerie.rtf"}
            IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Nome), IO.Path.Combine(Cartella, Nome), True)
        Next
        IO.File.Delete(IO.Path.Combine(Cartella, "NumeriSerieServer.rtf"))
        Dim Prima As String = Environment.CurrentDirectory
        ' The directory is process-wide, so it is restored in Finally even when an assertion
        ' fails.
        Environment.CurrentDirectory = Cartella
        Try
            Using B As New Banco, M As New FMain
                M.Show()
                Dim Proposto As String = ""
                ' FTA1B2C3 is the interface without an "MR" serial. Picking it leads to
                ' FFormatUSB, where Button2 programs the proposed serial.
                Using R As New Risponditore(Banco.Scegli("USB:FTA1B2C3"),
                                            Banco.Su(Of FFormatUSB)(Function(F)
                                                                          Proposto = F.TextBox1.Text
                                                                          F.Button2.PerformClick()
                                                                          Return True
                                                                      End Function))
                    M.cmdUSB.PerformClick()
                    Assert.Empty(R.Messaggi)
                End Using
                ' The proposal is one above the highest serial in the copied register, as the
                ' rules in Regole show.
                Assert.Equal("2", Proposto)
                Assert.Contains("MR500002  ElleVio", IO.File.ReadAllText("NumeriSerie.rtf"))
                Dim U As New UsbPort
                Assert.True(U.Scan())
                ' After programming, the second interface reports MR500002, so a scan finds two
                ' instrument serials.
                Assert.Equal({"MR500001", "MR500002"}, UsbPort.Devices)
            End Using
        Finally
            Environment.CurrentDirectory = Prima
        End Try
    End Sub

    <Fact>
    Public Sub SessioneFlash_ScrittaEVerificata()
        Using B As New Banco
            ' The byte at &H6005 lies before the session range but in the bank that gets erased.
            ' It shows whether bytes outside the range are written back.
            B.S.Flash(&H6005) = &H42
            Dim V As New VP2
            Assert.True(V.Connect(Banco.PortaUsbStrumento))
            Assert.True(V.WritePacketSize(64))
            ' The session covers &H6010 for &H20 bytes, that is &H6010 to &H602F. The write at
            ' &H6030 must therefore be refused.
            Assert.True(V.OpenFlash(&H6010, &H20))
            For i As Integer = 0 To &H1F
                ' Each address gets its offset from &H6010 as its value: &H6015 gets 5 and &H602F
                ' gets &H1F.
                Assert.True(V.WriteFlash(&H6010 + i, CByte(i)))
            Next
            Assert.False(V.WriteFlash(&H6030, 1))
            Assert.True(V.CloseFlash())
            Assert.True(V.VerifyFlash())
            V.ClosePort()
            ' The bank was erased; the byte before the range was written back.
            Assert.Equal({&H42, 0, 5, &H1F, &HFF}, {B.S.Flash(&H6005), B.S.Flash(&H6010), B.S.Flash(&H6015), B.S.Flash(&H602F), B.S.Flash(&H6030)})
            Assert.Contains("packet size 64", B.Log)
        End Using
    End Sub

End Class
