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
            Using R As New Risponditore(Banco.Su(Of FSceltaPorta)(Function(F)
                                                                        Dim U = F.ElencoPorte.Items("USB:MR500001")
                                                                        Dim E = F.ElencoPorte.Items("MAC:" & B.Modulo.MAC)
                                                                        If U Is Nothing OrElse E Is Nothing Then Return False
                                                                        Usb = U.Text & " " & U.SubItems(1).Text
                                                                        Eth = E.Text
                                                                        Return True
                                                                    End Function),
                                        Banco.Scegli("MAC:" & B.Modulo.MAC))
                M.cmdPorta.PerformClick()
            End Using
            Assert.Equal("ElleVio USB:MR500001", Usb)
            Assert.Equal("ElleVio", Eth)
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
                                                                             F.txtDeviceName.Text = "Press 7"
                                                                             F.txtFZero.Text = "240"
                                                                             F.txtRejected2mask.Text = "255"
                                                                             F.cmdOK.PerformClick()
                                                                             Return True
                                                                         End Function))
                M.cmdConfigurazione.PerformClick()
                Assert.Empty(R.Messaggi)
            End Using
            Assert.Equal({"VP2 DEMO", "150", "daN", "15"}, Letti)
            Dim V As New VP2
            Assert.True(V.Connect(Banco.PortaIP))
            Dim C As VP2.CConfig = V.GetConfiguration()
            V.ClosePort()
            Assert.Equal("Press 7", C.InstrumentName)
            Assert.Equal(240.0F, C.DefaultFZero)
            Assert.Equal(255UI, C.Rejecte2mask)
        End Using
    End Sub

End Class
