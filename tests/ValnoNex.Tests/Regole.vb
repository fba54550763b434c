Imports System.Net
Imports ValnoNex

''' <summary>
''' The rules, branches and error paths that the jobs rest on.
''' </summary>
Public Class Regole

    ''' <summary>
    ''' A peer on UDP 127.0.0.1:50300 that echoes zero bytes and answers each frame with Risposta.
    ''' </summary>
    Private Class Finto
        Implements IDisposable
        Private Socket As Collegamento
        ''' <summary>
        ''' Counts only frames whose first byte is non-zero. Zero-first-byte frames are echoed
        ''' unchanged and not counted.
        ''' </summary>
        Public Frame As Integer

        Public Sub New(ByVal Risposta As Func(Of Byte(), Byte()))
            Socket = New Collegamento(Function(D)
                                          ' A frame starting with 0 goes back as-is, so only the
                                          ' other frames reach Risposta and count.
                                          If D(0) = 0 Then Return D
                                          Frame += 1
                                          Return Risposta(D)
                                      End Function, IPAddress.Loopback, 50300)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Socket.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Runs one Connect against a Finto built from Risposta. It returns the protocol object on
    ''' success and Nothing on failure. Frame receives how many counted frames the attempt sent.
    ''' </summary>
    Private Shared Function Protocollo(ByVal Risposta As Func(Of Byte(), Byte()), ByRef Frame As Integer) As VP2protocol
        ' The Finto is disposed on return, so the returned object is only good for reading what
        ' Connect stored.
        Using F As New Finto(Risposta)
            Dim P As New VP2protocol
            If Not P.Connect("IP:127.0.0.1:50300") Then P = Nothing
            Frame = F.Frame
            Return P
        End Using
    End Function

    <Fact>
    Public Sub Protocollo_RisposteErrateEChecksumZero()
        Dim Frame As Integer
        ' A wrong echo fails after four tries; a wrong checksum and a count above 50 at once.
        Assert.Null(Protocollo(Function(D) {D(0), CByte(D(1) + 1), D(2), 3, 34, 33, 70}, Frame))
        ' A wrong echo is retried: four counted frames before Connect gives up.
        Assert.Equal(4, Frame)
        ' The bytes 3, 34, 33 sum to 70, as used above. 71 is the wrong checksum, and it fails
        ' after a single frame without retries.
        Assert.Null(Protocollo(Function(D) D.Concat({3, 34, 33, 71}).ToArray(), Frame))
        Assert.Equal(1, Frame)
        ' A count byte of 51 is refused on the first frame.
        Assert.Null(Protocollo(Function(D) D.Concat({51}).ToArray(), Frame))
        Assert.Equal(1, Frame)
        ' A sum of 0 goes as checksum 1.
        Dim P As VP2protocol = Protocollo(Function(D) D.Concat({3, 34, 219, 1}).ToArray(), Frame)
        ' The two bytes after the count are stored as Estensioni and Protocollo.
        Assert.Equal({34, 219}, {P.Estensioni, P.Protocollo})
        Assert.Null(Protocollo(Function(D) D.Concat({3, 34, 219, 0}).ToArray(), Frame))
        ' One name byte answered with two data bytes fails the name read, though the last byte is read.
        Dim S As New Strumento With {.Log = IO.TextWriter.Null}
        ' Only the request with those three bytes gets the altered answer. Every other frame goes
        ' to the simulated instrument, so Connect succeeds and only the name read fails.
        Using F As New Finto(Function(D) If(D(1) = 13 AndAlso D(2) = 1 AndAlso D(3) = &H50, D.Concat({3, 0, 0, 3}).ToArray(), S.Ricevi(D)))
            Assert.Null(Leggi("IP:127.0.0.1:50300"))
        End Using
    End Sub

    ''' <summary>
    ''' Connects, reads the configuration and closes. It returns Nothing when Connect fails or when
    ''' GetConfiguration gives Nothing.
    ''' </summary>
    Private Shared Function Leggi(ByVal Porta As String) As VP2.CConfig
        Dim V As New VP2
        If Not V.Connect(Porta) Then Return Nothing
        Leggi = V.GetConfiguration()
        V.ClosePort()
    End Function

    ''' <summary>
    ''' Derives from VP2protocol to reach ReadRamBytes directly. It returns the bytes read, or
    ''' Nothing when the read fails.
    ''' </summary>
    Private Class Lettore
        Inherits VP2protocol
        Public Function Leggi(ByVal Indirizzo As UInt16, ByVal Quanti As UInt16) As Byte()
            Dim Letti(Quanti - 1) As Byte
            Return If(ReadRamBytes(Indirizzo, Quanti, Letti), Letti, Nothing)
        End Function
    End Class

    <Fact>
    Public Sub VP2_StrutturaDiMemoriaELivelli()
        Using B As New Banco
            ' A block read of more than 255 bytes goes in requests of 27.
            B.S.RAM(999) = 42
            Dim L As New Lettore
            Assert.True(L.Connect(Banco.PortaUsbStrumento))
            Assert.Equal(B.S.RAM.Skip(700).Take(300), L.Leggi(700, 300))
            L.ClosePort()
            ' With this twelve-byte structure, the configuration read is expected to fail.
            B.S.StrutturaMemoria = {20, 8, 2, 0, 40, 100, 27, 190, 16, 50, 10, 8}
            Assert.Null(Leggi(Banco.PortaUsbStrumento))
            ' Eight bytes: no extended setup, which reads and writes as empty.
            B.S.StrutturaMemoria = {20, 8, 2, 0, 40, 100, 27, 190}
            Dim V As New VP2
            ' Writes need AllowChanges first. Writing back what was read must succeed even though
            ' the extended setup is empty.
            Assert.True(V.Connect(Banco.PortaUsbStrumento) AndAlso V.AllowChanges())
            Assert.True(V.WriteConfiguration(V.GetConfiguration()))
            V.ClosePort()
            ' Level 11: name, default job and setup at the old addresses, byte reads, no counter.
            B.S.Estensioni = 11
            B.S.ScriviNome(18672, "OLD NAME")
            ' The bytes 77 and 0 at the old default-job address read back as FZero 77.
            B.S.Flash(18560) = 77
            B.S.Flash(18561) = 0
            ' At this level the setup starts at 64, and Rejected2mask sits at offset 24 in it.
            B.S.RAM(64 + 24) = 7
            Dim C As VP2.CConfig = Leggi(Banco.PortaUsbStrumento)
            Assert.Equal({"OLD NAME", "77", "7"}, {C.InstrumentName, CStr(C.DefaultFZero), CStr(C.Rejected2mask)})
            Dim Totale As UInteger
            Assert.True(V.Connect(Banco.PortaUsbStrumento) AndAlso V.WriteCounter(5) AndAlso V.ReadCounter(Totale))
            V.ClosePort()
            Assert.Equal(12345UI, Totale)
            Assert.DoesNotContain("total counter", B.Log)
            ' Protocol 35: setup at 48.
            B.S.Estensioni = 34
            B.S.Protocollo = 35
            B.S.RAM(48 + 24) = 9
            Assert.Equal(9UI, Leggi(Banco.PortaUsbStrumento).Rejected2mask)
        End Using
    End Sub

    <Fact>
    Public Sub VP2_RegoleDellaConfigurazione()
        Using B As New Banco
            B.S.RAM(992) = &HFF
            ' A value above 16 bits checks that every byte of the counter is read.
            B.S.ScriviContatore(&H123456)
            ' A length byte above 15 reads the 15 characters the area holds.
            B.S.ScriviNome(20480, "Seventeen letters")
            Dim V As New VP2
            Dim Totale As UInteger
            Assert.True(V.Connect(Banco.PortaUsbStrumento) AndAlso V.ReadCounter(Totale))
            Assert.Equal(&H123456UI, Totale)
            Dim C As VP2.CConfig = V.GetConfiguration()
            ' Seventeen letters are cut to the first 15.
            Assert.Equal("Seventeen lette", C.InstrumentName)
            C.InstrumentName = "  A much longer instrument name "
            ' Without AllowChanges the write fails before any RAM access appears in the log.
            Assert.False(V.WriteConfiguration(C))
            Assert.DoesNotContain("RAM", B.Log)
            Assert.True(V.AllowChanges())
            C.DefaultFZero = 70000
            ' 70000 is refused. 1234.4 is accepted and reads back as 1234, so FZero is stored as a
            ' whole number.
            Assert.False(V.WriteConfiguration(C))
            C.DefaultFZero = 1234.4
            Assert.True(V.WriteConfiguration(C))
            Assert.True(V.PreventChanges())
            V.ClosePort()
            C = Leggi(Banco.PortaUsbStrumento)
            ' Leading spaces are dropped, then the name is cut to 15 characters.
            Assert.Equal("A much longer i", C.InstrumentName)
            Assert.Equal(1234.0F, C.DefaultFZero)
        End Using
    End Sub

    <Fact>
    Public Sub Firmware_RifiutiSenzaScrivere()
        ' A one-line file with first line "22". The instrument refuses it, and the message quotes
        ' code 19.
        Dim Altro As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(Altro, "22" & vbCrLf & "2048:1:2" & vbCrLf)
        Using B As New Banco, M As New FMain
            M.Show()
            M.txtPorta.Text = Banco.PortaUsbStrumento
            ' An empty path must return False without any dialog. With no Risponditore running, a
            ' modal box would block the test.
            Assert.False(M.AggiornaFirmware(""))
            ' A wrong password, then Annulla: the dialog comes back and nothing is reset.
            Using R As New Risponditore(Banco.Password("1111"), Banco.Su(Of FPassword)(Function(F)
                                                                                           F.cmdCancel.PerformClick()
                                                                                           Return True
                                                                                       End Function))
                Assert.False(M.AggiornaFirmware(Banco.Firmware("VP2.txt")))
                Assert.True(R.Finito)
            End Using
            Assert.DoesNotContain("bootloader mode", B.Log)
            ' A file made for another instrument.
            B.S.Bootloader = True
            Using R As New Risponditore()
                Assert.False(M.AggiornaFirmware(Altro))
                Assert.Contains("The update file was not created for this instrument." & vbCrLf & "The code of the instrument is 19", R.Messaggi)
            End Using
            ' The instrument stops answering once the transfer starts.
            Dim U As New VP2updater
            ' Disposing the Banco closes the module and USB sockets as soon as the transfer
            ' starts, so the instrument goes silent mid-update.
            AddHandler U.StartTransfer, Sub(Dimensione) B.Dispose()
            Using R As New Risponditore()
                Assert.False(U.ScriviFirmware(Banco.PortaUsbStrumento, Banco.Firmware("VP2.txt")))
                ' Both texts are expected as message boxes, in this order.
                Assert.Equal({"Communication error", "Failled"}, R.Messaggi)
            End Using
            Assert.DoesNotContain("written", B.Log)
            Assert.DoesNotContain("erased", B.Log)
        End Using
    End Sub

    <Fact>
    Public Sub Firmware_SenzaSetupEInterrotto()
        Using B As New Banco(Bootloader:=True), M As New FMain
            M.Show()
            M.txtPorta.Text = Banco.PortaUsbStrumento
            ' With "keep setup" cleared, the file's own page at 20480 is written too.
            M.chkTieniSetup.Checked = False
            Using R As New Risponditore()
                Assert.True(M.AggiornaFirmware(Banco.Firmware("VP2.txt")))
            End Using
            ' Without "keep setup" the file's page at 20480 replaces the name.
            Assert.Equal("VP2", Leggi(Banco.PortaUsbStrumento).InstrumentName)
            ' The successful update above ends in application mode. Setting the bootloader again
            ' avoids the password dialog, which no step here would answer.
            B.S.Bootloader = True
            ' The step waits on FMain itself until Stop is enabled, that is, until the transfer
            ' has started, and then stops it.
            Using R As New Risponditore(Banco.Su(Of FMain)(Function(F)
                                                               If Not F.cmdStop.Enabled Then Return False
                                                               F.cmdStop.PerformClick()
                                                               Return True
                                                           End Function))
                Assert.False(M.AggiornaFirmware(Banco.Firmware("VP2.txt")))
                Assert.Equal({"Failled"}, R.Messaggi)
            End Using
            ' After the stop, the instrument is left in its bootloader and the Firmware button is
            ' usable again.
            Assert.True(B.S.Bootloader)
            Assert.True(M.cmdFirmware.Enabled)
            ' The boot page only partly in the file, a line above it last: the page is padded.
            Dim Parziale As String = IO.Path.GetTempFileName()
            ' Lines are "address:byte:byte". 2048 to 2051 come from the file, and 2052 is padding
            ' up to the end of the boot page.
            IO.File.WriteAllLines(Parziale, {"21", "2048:10:20", "2050:10:20", "4096:10:20"})
            Using R As New Risponditore()
                Assert.True(M.AggiornaFirmware(Parziale))
            End Using
            ' The padding byte reads &HFF. 4096, above the boot page, is still written even though
            ' it is the last line.
            Assert.Equal({10, 20, 10, 20, &HFF, 10}, {B.S.Flash(2048), B.S.Flash(2049), B.S.Flash(2050), B.S.Flash(2051), B.S.Flash(2052), B.S.Flash(4096)})
        End Using
    End Sub

    <Fact>
    Public Sub FirmwareVIO_Rifiuti()
        Using B As New Banco, M As New FMain
            M.Show()
            M.txtPorta.Text = Banco.PortaUsbStrumento
            ' Not in its bootloader: the user is asked to switch it on so, and cancels.
            Using R As New Risponditore()
                Assert.False(M.AggiornaFirmwareSD(Banco.Firmware("VIO.txt")))
                ' The message box gets Cancel, its last button, so the update stops.
                Assert.Equal({"Switch on instrument while pressing R and UP and press OK"}, R.Messaggi)
            End Using
            B.S.Bootloader = True
            ' With boot version 2, the SD update is refused before anything is written, as the
            ' empty Flash shows.
            B.S.VIO.VersioneBoot = 2
            Using R As New Risponditore()
                Assert.False(M.AggiornaFirmwareSD(Banco.Firmware("VIO.txt")))
                Assert.Equal({"The SD bootloader is not supported."}, R.Messaggi)
            End Using
            Assert.Empty(B.S.VIO.Flash)
        End Using
    End Sub

    Private Shared Function Registro(ByVal Cartella As String, ByVal Nome As String, ByVal Numero As String) As String
        ' Writes a minimal RTF register whose only entry is MR50000 followed by the single digit
        ' in Numero.
        IO.File.WriteAllText(IO.Path.Combine(Cartella, Nome), "{\rtf1\ansi\deff0" & vbCrLf & "MR50000" & Numero & "  ElleVio             01/12/2026  Magazzino" & vbCrLf & "\par" & vbCrLf & "}" & vbCrLf)
        Return Nome
    End Function

    ''' <summary>
    ''' Shows FFormatUSB modally for instrument 5 with the given ini, answering it with Passi. The
    ''' collected message texts are joined with "|" into Tag so they can be checked after the dialog
    ''' closes.
    ''' </summary>
    Private Shared Function Formatta(ByVal Ini As String, ByVal ParamArray Passi() As Func(Of Form, Boolean)) As FFormatUSB
        Dim F As New FFormatUSB
        F.IDStrumento = 5
        F.FileConfig = Ini
        Using R As New Risponditore(Passi)
            F.ShowDialog()
            Formatta = F
            F.Tag = String.Join("|", R.Messaggi)
        End Using
    End Function

    <Fact>
    Public Sub NumeroSerie_RegistriLocaleEServer()
        Dim Cartella As String = IO.Path.Combine(IO.Path.GetTempPath(), "valnonex-registri")
        ' The folder is recreated empty so neither register exists at the start.
        If IO.Directory.Exists(Cartella) Then IO.Directory.Delete(Cartella, True)
        IO.Directory.CreateDirectory(Cartella)
        Dim Prima As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = Cartella
        Try
            IO.File.WriteAllText("vuoto.ini", "Altro = x" & vbCrLf)
            Dim F As FFormatUSB = Formatta("vuoto.ini")
            Assert.Equal(DialogResult.Cancel, F.DialogResult)
            ' An ini without the register keys closes the dialog with Cancel and a message naming
            ' the file.
            Assert.StartsWith("Il file vuoto.ini non contiene le voci", CStr(F.Tag))
            IO.File.WriteAllText("sn.ini", "FileLocaleSN = locale.rtf" & vbCrLf & "FileServerSN = server.rtf" & vbCrLf)
            Dim Proposto As String = ""
            Dim Leggi = Banco.Su(Of FFormatUSB)(Function(X)
                                                    ' Records the proposed number, and whether the
                                                    ' register shown holds MR500009, the server entry
                                                    ' written below. Button1 leaves without programming.
                                                    Proposto = X.TextBox1.Text & " " & X.RichTextBox1.Text.Contains("MR500009")
                                                    X.Button1.PerformClick()
                                                    Return True
                                                End Function)
            ' First use: neither register exists yet.
            Formatta("sn.ini", Leggi)
            Assert.Equal("1 False", Proposto)
            ' A server register without entries counts as 0.
            Registro(Cartella, "locale.rtf", "7")
            Formatta("sn.ini", Leggi)
            ' Local 7 against no server entries gives 7 + 1 = 8.
            Assert.Equal("8 False", Proposto)
            ' The higher register wins and is the one shown.
            Registro(Cartella, "server.rtf", "9")
            Formatta("sn.ini", Leggi)
            ' Server 9 beats local 7, so 10 is proposed, and the server register is the one
            ' displayed.
            Assert.Equal("10 True", Proposto)
            F = Formatta("sn.ini", Banco.Su(Of FFormatUSB)(Function(X)
                                                               X.Button2.PerformClick()
                                                               Return True
                                                           End Function))
            Assert.Equal(DialogResult.Yes, F.DialogResult)
            Assert.Equal("MR500010", F.SerialNumber)
            ' The entry pads the name column with 13 spaces and carries today's date. It is
            ' appended to both registers.
            Dim Riga As String = "MR500010  ElleVio" & Space(13) & Format(Now, "dd/MM/yyyy") & "  Magazzino"
            Assert.Contains(Riga, IO.File.ReadAllText("locale.rtf"))
            Assert.Contains(Riga, IO.File.ReadAllText("server.rtf"))
        Finally
            Environment.CurrentDirectory = Prima
        End Try
    End Sub

    <Fact>
    Public Sub SceltaPorta_FiltroRigheTolteEPortaScritta()
        Using B As New Banco
            Dim F As New FSceltaPorta
            F.PortaUSB = True
            F.PortaEthernet = True
            ' Row names sorted and joined by spaces, so the checks do not depend on the order of
            ' insertion.
            Dim Righe As Func(Of String) = Function() String.Join(" ", F.ElencoPorte.Items.Cast(Of ListViewItem).Select(Function(r) r.Name).OrderBy(Function(n) n))
            Dim Elenco As String = ""
            Using R As New Risponditore(Banco.Su(Of FSceltaPorta)(Function(X)
                                                                      ' Waits until discovery has listed both a MAC row
                                                                      ' and a USB row.
                                                                      If Not (Righe().Contains("MAC:") And Righe().Contains("USB:")) Then Return False
                                                                      Elenco = Righe()
                                                                      ' Leaving only the non-"MR" interface and closing
                                                                      ' the module should empty the list. Attendi pumps
                                                                      ' messages here, while the Risponditore's timer is
                                                                      ' stopped during its own tick.
                                                                      Banco.Interfacce("FTA1B2C3")
                                                                      B.Modulo.Close()
                                                                      Banco.Attendi(Function() Righe() = "")
                                                                      ' A port typed by hand becomes the dialog's Porta
                                                                      ' when no row is selected.
                                                                      X.txtPort.Text = "COM7"
                                                                      X.cmdOK.PerformClick()
                                                                      Return True
                                                                  End Function))
                Assert.Equal(DialogResult.OK, F.ShowDialog())
            End Using
            ' The default filter shows "MR" interfaces only.
            Assert.Equal("MAC:" & B.Modulo.MAC & " USB:MR500001", Elenco)
            Assert.Equal("COM7", F.Porta)
        End Using
    End Sub

    <Fact>
    Public Sub Tibbo_ComandiRifiutati()
        Using B As New Banco
            Dim T As New TibboPort
            Dim Errori As New List(Of String)
            AddHandler T.NewError, Sub(Codice, Descr) Errori.Add(Chr(Codice) & " " & Descr)
            ' The IP "abc" is refused by the module with error code R.
            T.StartSetupPort(B.Modulo.MAC, "abc", "X.Y.Z.", "VP2", 1)
            Banco.Attendi(Function() Not T.Running)
            ' Once the module has a password, the next command, L, is refused with code D.
            B.Modulo.Password = "secret"
            T.StartSetupPort(B.Modulo.MAC, "127.0.0.3", "X.Y.Z.", "VP2", 1)
            Banco.Attendi(Function() Not T.Running)
            Assert.Equal({"R Command SIPabc refused", "D Command L refused"}, Errori)
            ' Neither refused command changed the module's IP.
            Assert.Equal("127.0.0.1", B.Modulo.IP)
        End Using
    End Sub

    <Fact>
    Public Sub UsbPort_TimeoutDiLettura()
        Using B As New Banco
            Dim U As New UsbPort
            ' A serial with no device behind it throws IOException on Open.
            Assert.Throws(Of IO.IOException)(Sub() U.Open("MR999999"))
            U.Open("MR500001")
            Dim Inizio As Date = Now
            ' Nothing is sent, so the read times out. The 400 to 2000 ms window bounds the read
            ' timeout.
            Assert.Throws(Of TimeoutException)(Function() U.ReadByte())
            Assert.InRange((Now - Inizio).TotalMilliseconds, 400, 2000)
            U.Close()
        End Using
    End Sub

    <Fact>
    Public Sub FMain_ErroriInnocui()
        Using B As New Banco, M As New FMain
            M.Show()
            M.txtPorta.Text = ""
            Using R As New Risponditore()
                M.cmdConfigurazione.PerformClick()
                ' An empty port yields the "Communication error" box rather than an exception.
                Assert.Equal({"Communication error"}, R.Messaggi)
            End Using
            M.txtPorta.Text = Banco.PortaUsbStrumento
            Using R As New Risponditore(Banco.Su(Of Form)(Function(F)
                                                               If F.Text <> "Counter" Then Return False
                                                               ' A negative counter is refused with "Invalid
                                                               ' value". The log then shows that no counter write
                                                               ' reached the instrument.
                                                               F.Controls.OfType(Of TextBox).First().Text = "-3"
                                                               F.AcceptButton.PerformClick()
                                                               Return True
                                                           End Function))
                M.cmdContatore.PerformClick()
                Assert.Equal({"Invalid value"}, R.Messaggi)
            End Using
            Assert.DoesNotContain("total counter", B.Log)
        End Using
    End Sub

End Class
