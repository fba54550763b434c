' Updates an instrument's firmware from a text file over a serial port, USB link or TCP
' connection, using one shared GenericComm link and a byte protocol in which most commands are
' answered with a single byte. ScriviFirmware opens the link and gets a bootloader code through
' StartBootloader, which may reset the CPU through a VP2 object. It then runs WriteCode twice on
' the same file and sends &HC. ScriviFirmwareSD waits for a bootloader code, checks the SD
' bootloader version and streams word pairs through WriteCodePicSD. The code stored in Versione by
' GetVersione sets the per-byte delay in InviaByte and decides which update files are accepted.
Imports System.IO.Ports

Public Class VP2updater

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Codes raised by this class: 1 when a byte cannot be written, 2 when no code is received
    ''' after five tries, 4 when a write sequence fails, and 5 in ScriviFirmware's
    ''' communication-error branch.
    ''' </summary>
    Event Errore(ByVal Tipo As Integer)
    Event StartTransfer(ByVal Size As Integer)
    ''' <summary>
    ''' Trasfered is in hundreds of characters, the same scale as StartTransfer's Size; a handler
    ''' that sets Annulla to True stops WriteCode or WriteCodePicSD, which then return False.
    ''' </summary>
    Event UpdateTransfer(ByVal Trasfered As Integer, ByRef Annulla As Boolean)
    Event EndTransfer(ByVal Eseguito As Boolean)

    ''' <summary>
    ''' The single link used by every send and receive; it is opened by ApriComunicazione and closed
    ''' by ChiudiComunicazione, and its ReadTimeout bounds every wait for a reply.
    ''' </summary>
    Dim WithEvents Comm1 As New GenericComm
    ''' <summary>
    ''' Characters of decoded lines plus 2 per line; ScriviFirmware zeroes it once before both
    ''' WriteCode passes, so the second pass continues the count, while WriteCodePicSD zeroes it
    ''' itself.
    ''' </summary>
    Dim ByteTrasferiti As Integer
    ''' <summary>
    ''' Last code read by GetVersione; bit &amp;H80 is what the callers test before writing, and the
    ''' low bits select the file header and the delay in InviaByte.
    ''' </summary>
    Dim Versione As Short
    Dim Esegui As Boolean

    ''' <summary>
    ''' The prefix of Porta picks the transport: "COM..." is serial at 115200 8N1 with a 50 ms read
    ''' timeout, "USB:name" goes to OpenUSB, and "IP:host:port" is TCP with a 500 ms timeout plus a
    ''' single 0 byte written after connecting. Any other prefix or any exception gives False.
    ''' </summary>
    Public Function ApriComunicazione(ByVal Porta As String) As Boolean
        If Mid(Porta, 1, 3) = "COM" Then
            Try
                Comm1.ReadTimeout = 50
                Comm1.Open(Porta, 115200, 8, StopBits.One, Parity.None)
            Catch ex As Exception
                Return False
            End Try
        ElseIf Mid(Porta, 1, 4) = "USB:" Then
            Try
                Comm1.OpenUSB(Mid(Porta, 5), 115200, 8, StopBits.One, Parity.None)
            Catch ex As Exception
                Return False
            End Try
        ElseIf Mid(Porta, 1, 3) = "IP:" Then
            ' temp(0) is the host and temp(1) the port; a missing port makes temp(1) fail inside
            ' the Try below, so the call returns False.
            Dim temp() As String = Split(Mid(Porta, 4), ":")
            Try
                Comm1.ReadTimeout = 500
                Comm1.Connect(Net.IPAddress.Parse(temp(0)), CInt(Val(temp(1))))
                Comm1.WriteByte(0)
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If

        ' Pending input is discarded after opening so that stale bytes are not taken as the first
        ' reply.
        Try
            Comm1.DiscardInBuffer()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function ChiudiComunicazione() As Boolean
        Try
            Comm1.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Writes one byte and returns False if the write throws, raising Errore(1) unless IgnoraErrori
    ''' is set. When the low 7 bits of Versione equal 3, every byte is followed by a busy-wait until
    ''' the clock passes 1 ms after the write.
    ''' </summary>
    Private Function InviaByte(ByVal Valore As Byte, Optional ByVal IgnoraErrori As Boolean = False) As Boolean
        Try
            Comm1.WriteByte(Valore)
            If (Versione And &H7F) = &H3 Then
                Dim DelayDiscard As Date
                DelayDiscard = Now.AddMilliseconds(1)
                Do While (Now <= DelayDiscard)
                Loop
            End If
            Return True
        Catch ex As Exception
            If IgnoraErrori = False Then
                RaiseEvent Errore(1)
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads one byte within Comm1.ReadTimeout; on a timeout or any other exception it returns
    ''' False and Valore keeps its previous value.
    ''' </summary>
    Private Function RiceviByte(ByRef Valore As Byte) As Boolean
        Try
            Valore = Comm1.ReadByte()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The acknowledgement check used after commands: True only when a byte arrives and equals 1.
    ''' </summary>
    Private Function RiceviOK() As Boolean
        Dim Valore As Byte
        If RiceviByte(Valore) Then
            If Valore = &H1 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads until ReadByte throws, normally on the read timeout, so whatever is pending is
    ''' drained; it always returns True and takes at least one timeout period.
    ''' </summary>
    Private Function SvuotaBuffer() As Boolean
        Try
            Do While (True)
                Comm1.ReadByte()
            Loop
        Catch ex As Exception
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Restituisce il codice dello strumento
    ''' </summary>
    Public Function GetVersione() As Byte
        ' Up to five attempts, each draining input, sending command 10 and taking the first reply
        ' byte as the code. After five failures it raises Errore(2) and returns 0, which every
        ' caller treats as no instrument; a reply of 0 looks the same to them.
        Dim i As Byte
        Dim Valore As Byte
        For i = 1 To 5
            SvuotaBuffer()
            If InviaByte(10) Then
                If RiceviByte(Valore) Then
                    Return Valore
                End If
            End If
        Next

        RaiseEvent Errore(2)

        Return 0
    End Function

    ''' <summary>
    ''' Sends only the three low bytes that BitConverter returns, least significant first on
    ''' little-endian machines, and then needs an acknowledgement; for 2048 (&amp;H800) the bytes
    ''' are 00, 08, 00.
    ''' </summary>
    Private Function SendIndirizzo(ByRef Indirizzo As Integer) As Boolean
        Dim ByteIndirizzo() As Byte = BitConverter.GetBytes(Indirizzo)

        If Not InviaByte(ByteIndirizzo(0)) Then Return False
        If Not InviaByte(ByteIndirizzo(1)) Then Return False
        If Not InviaByte(ByteIndirizzo(2)) Then Return False

        Return RiceviOK()

    End Function

    ''' <summary>
    ''' Rearranges a file line by fixed character slices chosen by its length, so that the result
    ''' reads "address:data1:data2" for the later parsing. Lines of any length other than 7, 8, 11,
    ''' 12, 13, 15 or 16 are returned unchanged. For example, an 8-character line "abcdefgh" becomes
    ''' "h" + "ab" + "cdefg" = "habcdefg".
    ''' </summary>
    Private Function Decodifica(ByRef Linea As String) As String
        Dim Word As String

        If Len(Linea) = 8 Then
            '16 bit
            Word = Mid(Linea, 8, 1) + Mid(Linea, 1, 2) + Mid(Linea, 3, 5)
            Return Word
        ElseIf Len(Linea) = 7 Then
            'record di sottolivello
            Word = Mid(Linea, 3, 5) + Mid(Linea, 1, 2)
            Return Word
        ElseIf Len(Linea) = 11 Then
            '24 bit + indirizzo 24 bit
            Word = Mid(Linea, 3, 4) + Mid(Linea, 1, 2) + Mid(Linea, 7, 5)
            Return Word
        ElseIf Len(Linea) = 12 Then
            '24 bit + indirizzo 32 bit
            Word = Mid(Linea, 4, 1) + Mid(Linea, 1, 3) + Mid(Linea, 10, 3) + Mid(Linea, 5, 5)
            Return Word
        ElseIf Len(Linea) = 13 Then
            '32 bit + indirizzo 32 bit
            Word = Mid(Linea, 4, 4) + Mid(Linea, 8, 5) + Mid(Linea, 1, 3) + Mid(Linea, 13, 1)
            Return Word
        ElseIf Len(Linea) = 15 Then
            '32 bit + indirizzo 32 bit
            Word = Mid(Linea, 9, 7) + Mid(Linea, 1, 7) + Mid(Linea, 8, 1)
            Return Word

        ElseIf Len(Linea) = 16 Then
            '32 bit + indirizzo 32 bit
            Word = Mid(Linea, 10, 7) + Mid(Linea, 1, 7) + Mid(Linea, 8, 2)
            Return Word
        Else
            Return Linea
        End If

    End Function

    ''' <summary>
    ''' Sends &amp;HE plus the address, which needs two acknowledgements (one inside SendIndirizzo
    ''' and one more here). Then, for each CheckSize block in EraseSize, it sends &amp;H12 with the
    ''' block address and requires the reply &amp;HC0. With 1024 and 64 that is 16 checks at
    ''' Indirizzo, +64 and so on up to +960; with 64 and 64 it is a single check.
    ''' </summary>
    Private Function EraseBanco(ByRef Indirizzo As Integer, ByVal EraseSize As Short, ByVal CheckSize As Short) As Boolean
        Dim ByteRitornati As Byte
        Dim IndirizzoEffettivo As Integer
        Dim Ok As Boolean
        Try
            Comm1.DiscardInBuffer()
        Catch ex As Exception
        End Try
        If Not InviaByte(&HE) Then Return False
        If Not SendIndirizzo(Indirizzo) Then Return False

        Ok = RiceviOK()
        If Not Ok Then Return False

        For i As Integer = 0 To EraseSize / CheckSize - 1
            If Not InviaByte(&H12) Then Return False
            IndirizzoEffettivo = Indirizzo + CheckSize * i

            If Not SendIndirizzo(IndirizzoEffettivo) Then Return False

            If RiceviByte(ByteRitornati) Then
                If Not ByteRitornati = &HC0 Then Return False
            Else
                Return False
            End If
        Next
        Return True
    End Function


    ''' <summary>
    ''' Encodes a data byte before sending it. It XORs with &amp;H40 when bit 1 of (8 - Indice) is
    ''' 0, which holds for Indice mod 4 equal to 0 or 3, then rotates right by one bit and XORs with
    ''' &amp;H4. Example: &amp;H01 at Indice 0 becomes &amp;H41, then &amp;H41 + 255 = &amp;H140, /2
    ''' = &amp;HA0, and XOR 4 gives &amp;HA4.
    ''' </summary>
    Private Function TxByteCodificato(ByRef Valore As Byte, ByRef Indice As Short) As Boolean
        Dim Temp As Short
        Dim i As Short
        Temp = Valore
        i = 8 - Indice
        If (i And &H2) = 0 Then
            Temp = Temp Xor &H40
        End If
        If (Temp And &H1) Then
            Temp = Temp + 256
            Temp -= 1
        End If
        ' The odd case above has already moved bit 0 to the top and made Temp even, so this
        ' halving is exact and the whole step is a one-bit right rotation.
        Temp = Temp / 2
        Temp = Temp Xor &H4
        Return InviaByte(Temp)
    End Function

    ''' <summary>
    ''' Runs one pass over the update file. It checks the header line against the instrument code,
    ''' then decodes each line into an address and two bytes and keeps only the lines this pass
    ''' handles. Kept lines are sent page by page: an erase at each page start, a &amp;H10 write
    ''' command every DimensioneScrittura/2 words, two encoded bytes per word, an acknowledgement
    ''' per write block, and a checksum read-back per check block with one retry. Any failure, a
    ''' wrong header or a cancellation returns False.
    ''' </summary>
    Private Function WriteCode(ByVal NomeFile As String, ByVal ConservaDati As Boolean, ByVal UltimoBanco As Boolean) As Boolean
        Dim Linea As String = ""
        Dim PosizioneSeparatore1 As Short
        Dim PosizioneSeparatore2 As Short
        Dim Indirizzo As Integer
        Dim IndiceStrutturaPagina As Integer = 0
        Dim Dato1 As Short
        Dim Dato2 As Short
        Dim ChecksumCorrente As Integer
        Dim Tentativo As Integer
        Dim Ok As Boolean = True
        Dim ByteRicevuto As Byte
        Dim DimensionePagina As Short = 1024
        Dim DimensioneCheck As Short = 64
        Dim DimensioneScrittura As Short = 64
        Dim Scrivere As Boolean
        Dim ByteDaScrivere As Byte
        Dim IndirizzoRiga As Integer
        Dim UltimaRigaScritta As Integer
        Dim Eliminare1, Eliminare2 As ULong
        Dim Eliminare3, Eliminare4 As ULong
        Dim Saltato As Boolean = False

        SvuotaBuffer()
        ' Refreshing Versione here also switches the per-byte delay in InviaByte for the rest of
        ' the pass.
        Versione = GetVersione()


        If Versione > 0 Then
            FileOpen(1, NomeFile, OpenMode.Input)
            Linea = LineInput(1)

            ' Codes whose low nibble is 3 or 5 accept header "21". When data is kept, the first
            ' pass skips the word ranges [&H4400, &H5400) and [&HE000, &H1E000). Code &H84 accepts
            ' header "22" only when data is not kept, and it uses 64-word pages.
            If (Versione And &HF) = &H3 Or (Versione And &HF) = &H5 Then
                Ok = Linea = "21"
                If ConservaDati = True Then
                    Eliminare1 = &H4400
                    Eliminare2 = &H5400
                    Eliminare3 = &HE000
                    Eliminare4 = &H1E000
                End If
            ElseIf Versione = &H84 Then
                If ConservaDati = True Then
                    MsgBox("Update without deleting all data are not possible." & vbCrLf & "The code of the instrument is " & (Versione And &H7F), MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
                    Ok = False
                Else
                    Ok = Linea = "22"
                End If
                ' With a 64 page, the page, the write block and the check block coincide, so every
                ' 32 words are erased, written, acknowledged and verified on their own.
                DimensionePagina = 64
            Else
                Ok = False
            End If

            If Ok = False Then MsgBox("The update file was not created for this instrument." & vbCrLf & "The code of the instrument is " & (Versione And &H7F), MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
        Else
            Ok = False
            MsgBox("Communication error", MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
        End If

        If Ok Then
            ' Only the first pass sends the erase sequence for address 2048 up front; that is the
            ' page this pass leaves out and the second pass writes.
            If Not UltimoBanco Then
                Ok = EraseBanco(2048, DimensionePagina, DimensioneScrittura)
                If Not Ok Then Ok = False
            End If
        End If

        Do While (True)
            If Ok = False Then Exit Do

            ' At the end of the file a partly filled page is padded with &HFF at the addresses
            ' that follow the last line written, until the index wraps to 0.
            If EOF(1) Then
                ' Index 0 means the last page was completed, or nothing was written, so no padding
                ' is needed.
                If IndiceStrutturaPagina = 0 Then Exit Do
                IndirizzoRiga = UltimaRigaScritta + 2
                Scrivere = True
                PosizioneSeparatore1 = -1
            Else
                Linea = LineInput(1)
                Linea = Decodifica(Linea)
                PosizioneSeparatore1 = InStr(1, Linea, ":")
                ' The address is the text before the first ":"; the padding step of +2 above shows
                ' that consecutive lines are two address units apart.
                IndirizzoRiga = Val(Mid(Linea, 1, PosizioneSeparatore1 - 1))

                ' At this point Scrivere only decides whether the line counts toward progress; it
                ' is recomputed below. With a 1024 page the boundary is 3072. A line at 100 counts
                ' in neither pass in this test's first form, but in the second pass it counts and
                ' is then dropped by the range check.
                Scrivere = IndirizzoRiga >= 2048 + DimensionePagina

                If UltimoBanco Then
                    Scrivere = Not Scrivere
                End If

                If Scrivere Then
                    ByteTrasferiti = ByteTrasferiti + Len(Linea) + 2
                    RaiseEvent UpdateTransfer(ByteTrasferiti / 100, Saltato)
                    If Saltato Then
                        Ok = False
                        Exit Do
                    End If
                End If

                ' The final filter. The second pass keeps only [2048, 2048 + page). The first pass
                ' also drops the excluded ranges, which are active only when their lower bound was
                ' set above.
                If UltimoBanco Then
                    Scrivere = IndirizzoRiga < 2048 + DimensionePagina And IndirizzoRiga >= 2048
                Else
                    If Eliminare1 > 0 Then
                        If (IndirizzoRiga >= Eliminare1 And IndirizzoRiga < Eliminare2) Then
                            Scrivere = False
                        End If
                    End If

                    If Eliminare3 > 0 Then
                        If (IndirizzoRiga >= Eliminare3 And IndirizzoRiga < Eliminare4) Then
                            Scrivere = False
                        End If
                    End If
                End If

            End If

            If Scrivere Then
                UltimaRigaScritta = IndirizzoRiga
                ' The masks act as a modulo because the halves (32 and 512, or 32 and 32) are
                ' powers of two. For example, index 64 And 31 = 0 starts a check block and records
                ' its address, while 33 And 31 = 1 does not.
                If (IndiceStrutturaPagina And (DimensioneCheck / 2 - 1)) = 0 Then
                    Indirizzo = IndirizzoRiga
                    ChecksumCorrente = 0
                End If
                ' Index 0 is a page start: the page beginning at this line's address is erased and
                ' checked before any of its words are written.
                If IndiceStrutturaPagina = 0 Then
                    If Ok Then
                        Ok = EraseBanco(IndirizzoRiga, DimensionePagina, DimensioneScrittura)
                        If Not Ok Then Ok = False
                    End If
                End If
                ' Each write block of 32 words (64 bytes) opens with &H10 and the address of its
                ' first line.
                If (IndiceStrutturaPagina And (DimensioneScrittura / 2 - 1)) = 0 Then
                    If Ok Then Ok = InviaByte(&H10)
                    If Not Ok Then Ok = False
                    If Ok Then Ok = SendIndirizzo(IndirizzoRiga)
                    If Not Ok Then Ok = False
                End If

                ' The -1 marker comes only from the end-of-file padding, which fills with &HFF
                ' bytes.
                If PosizioneSeparatore1 = -1 Then
                    Dato1 = &HFF
                    Dato2 = &HFF
                Else
                    PosizioneSeparatore2 = InStr(PosizioneSeparatore1 + 1, Linea, ":")

                    ' The Mid span includes the second ":", but Val stops reading there.
                    Dato1 = Val(Mid(Linea, PosizioneSeparatore1 + 1, PosizioneSeparatore2 - PosizioneSeparatore1))
                    Dato2 = Val(Mid(Linea, PosizioneSeparatore2 + 1))
                End If

                If Ok Then
                    ByteDaScrivere = Dato1 And &HFF
                    ' Byte positions within the page are 2*index and 2*index+1, so the encoding
                    ' pattern in TxByteCodificato restarts with each page.
                    Ok = TxByteCodificato(ByteDaScrivere, (IndiceStrutturaPagina * 2) + 0)
                End If
                If Not Ok Then Ok = False
                If Ok Then
                    ByteDaScrivere = Dato2 And &HFF
                    Ok = TxByteCodificato(ByteDaScrivere, (IndiceStrutturaPagina * 2) + 1)
                End If
                If Not Ok Then Ok = False

                ' The checksum uses the raw values rotated left by one bit and XORed with &H20.
                ' For example, &H81 becomes &H102, bit 8 is folded back to give &H03, and XOR
                ' gives &H23, which is then added to the running sum.
                Dato1 = Dato1 * 2
                If (Dato1 And &H100) Then
                    Dato1 += 1
                    Dato1 -= 256
                End If
                Dato1 = Dato1 Xor &H20
                Dato2 = Dato2 * 2
                If (Dato2 And &H100) Then
                    Dato2 += 1
                    Dato2 -= 256
                End If
                Dato2 = Dato2 Xor &H20
                ChecksumCorrente = ChecksumCorrente + (Dato1 And &HFF)
                ChecksumCorrente = ChecksumCorrente + (Dato2 And &HFF)

                IndiceStrutturaPagina = IndiceStrutturaPagina + 1

                ' After 32 words the write block is complete, and the instrument must acknowledge
                ' it with 1.
                If (IndiceStrutturaPagina And (DimensioneScrittura / 2 - 1)) = 0 Then
                    'la scrittura è finita, controllo il byte ricevuto
                    If Ok Then
                        Ok = RiceviOK()
                        If Not Ok Then Ok = False
                    End If
                End If

                ' At a check-block end the index wraps to 0 once it reaches page/2 words, so the
                ' next line written erases a new page. The sum is cut to 8 bits and must equal the
                ' byte returned for &H12 with the block's start address, with up to two tries.
                If (IndiceStrutturaPagina And (DimensioneCheck / 2 - 1)) = 0 Then
                    If (IndiceStrutturaPagina And (DimensionePagina / 2 - 1)) = 0 Then
                        IndiceStrutturaPagina = 0
                    End If

                    ChecksumCorrente = ChecksumCorrente And &HFF

                    If Ok Then

                        For Tentativo = 1 To 2
                            Ok = InviaByte(&H12)
                            If Not Ok Then Ok = False
                            If Ok Then Ok = SendIndirizzo(Indirizzo)
                            If Not Ok Then Ok = False
                            If Ok Then
                                Ok = RiceviByte(ByteRicevuto)
                                If Ok Then Ok = ByteRicevuto = ChecksumCorrente
                                If Not Ok Then Ok = False
                            End If

                            If Ok Then Exit For
                        Next

                    End If

                End If

                ' Any failure ends the pass; file 1 is closed below on this exit as well.
                If Not Ok Then Exit Do
            End If

        Loop

        FileClose(1)
        Return Ok
    End Function

    ''' <summary>
    ''' Returns a code with bit &amp;H80 once the bootloader answers, &amp;HFF on link or reset
    ''' failure, and 0 when the password dialog is cancelled. A wrong password falls through to the
    ''' end of the loop, which closes the link, reopens it and reads the code again. An instrument
    ''' that was restarted by the keys in the meantime is then returned directly.
    ''' </summary>
    Private Function StartBootloader(ByVal Porta As String) As Byte
        Dim Ok As Boolean
        Dim Tentativo As Integer

        Do While (True)
            Ok = ApriComunicazione(Porta)
            If Ok = True Then
                Versione = GetVersione()
                Ok = Versione > 0
            End If

            If Ok Then
                If (Versione And &H80) = 0 Then
                    FPassword.InfoText = "Insert the password or switch on instrument while pressing R and UP and then click OK"
                    If FPassword.ShowDialog = Windows.Forms.DialogResult.OK Then
                        If FPassword.Password = "9724" Then
                            Dim Tmp As New VP2
                            Dim DelayReset As Date


                            ' Up to ten reset attempts: this class closes its link, VP2 connects
                            ' and resets the CPU, a wait of about 10 ms follows, and the link is
                            ' reopened to read the code again. The attempts stop as soon as bit
                            ' &H80 appears. If the tries run out with Ok still True, the code
                            ' without &H80 is returned and ScriviFirmware writes nothing.
                            For Tentativo = 1 To 10

                                ChiudiComunicazione()
                                Ok = Tmp.Connect(Porta)
                                If Ok Then
                                    If Tmp.ResetCPU Then
                                        Tmp.ClosePort()

                                        DelayReset = Now.AddMilliseconds(10)
                                        Do While (Now <= DelayReset)

                                        Loop

                                        Ok = ApriComunicazione(Porta)
                                        If Ok = True Then
                                            Versione = GetVersione()
                                            Ok = Versione > 0
                                        End If

                                        If (Versione And &H80) Then Exit For
                                    Else
                                        Tmp.ClosePort()
                                    End If
                                End If

                                ' A failed connect, reopen or code read ends the attempts, and
                                ' &HFF is returned.
                                If Not Ok Then
                                    Tmp.ClosePort()
                                    Exit For
                                End If
                            Next

                            If Ok Then
                                Return Versione
                            Else
                                Return &HFF
                            End If
                        End If
                    Else
                        Return 0
                    End If
                Else
                    Return Versione
                End If
            Else
                Return &HFF
            End If

            ChiudiComunicazione()
        Loop
    End Function

    Public Function ScriviFirmware(ByVal Porta As String, ByVal NomeFile As String, Optional ByVal TieniSetup As Boolean = False) As Boolean 'scrive file testo
        Dim Lunghezza As Integer
        Dim Codice As Short
        Dim Ok As Boolean

        If NomeFile <> "" Then
            ' The file length, scaled by /100, is sent with StartTransfer so that it matches the
            ' progress values of UpdateTransfer.
            Lunghezza = FileLen(NomeFile)

            If Lunghezza = 0 Then
                MsgBox("Wrong or empty file", MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
                Return False
            End If


            Do While (True)
                Codice = StartBootloader(Porta)
                ' Only &HFF offers a retry. A 0, or a code without &H80, ends without writing and
                ' returns False.
                Ok = Codice <> &HFF
                If Ok Then

                    If (Codice And &H80) Then
                        RaiseEvent StartTransfer(Lunghezza / 100)

                        If Codice And &H80 Then
                            Ok = True
                            Esegui = True
                            ByteTrasferiti = 0

                            ' The first pass writes everything except the page at 2048, the second
                            ' writes only that page, and &HC is sent only after both succeed.
                            If Ok Then Ok = WriteCode(NomeFile, TieniSetup, False)
                            If Ok Then Ok = WriteCode(NomeFile, TieniSetup, True)
                            If Ok Then Ok = InviaByte(&HC)

                            If Not Ok Then
                                RaiseEvent Errore(4)
                                MsgBox("Failled", MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
                            End If
                        Else
                            If Codice > 0 Then
                                RaiseEvent Errore(5)
                                MsgBox("Communication error", MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
                            End If
                        End If

                        RaiseEvent EndTransfer(Ok)
                    Else
                        Ok = False
                    End If
                    ' The link is closed after every bootloader attempt, whether or not anything
                    ' was written.
                    ChiudiComunicazione()

                    If Ok Then
                        If (Codice And &H80) Then
                            MsgBox("Update succesful", MsgBoxStyle.Information, My.Application.Info.AssemblyName)
                        End If
                    End If

                    Exit Do
                Else
                    ChiudiComunicazione()

                    If MsgBox("Communication error" & vbCrLf & "Retry?", MsgBoxStyle.Exclamation Or MsgBoxStyle.RetryCancel, My.Application.Info.AssemblyName) <> MsgBoxResult.Retry Then Exit Do
                End If
            Loop

        End If

        Return Ok

    End Function

    ''' <summary>
    ''' Connesso starts True so that the file check runs. The loop then waits for a code with
    ''' &amp;H80, asking the user to restart the instrument into bootloader mode. Cancel leaves
    ''' Connesso True and shows no communication error, while a failed open or code read sets it
    ''' False. The code must have one of the bits &amp;H10, &amp;H20 or &amp;H40, and the SD
    ''' versions must be 1 and 2. The result is True only when the update succeeded and the link
    ''' worked.
    ''' </summary>
    Public Function ScriviFirmwareSD(ByVal Porta As String, ByVal NomeFile As String, Optional ByVal TieniSetup As Boolean = False) As Boolean 'scrive file testo
        Dim Lunghezza As Integer
        Dim Codice As Short
        Dim Ok As Boolean
        Dim Connesso As Boolean = True
        Dim BootVer, HardVer As Byte

        Ok = NomeFile <> ""

        If Ok And Connesso Then
            Lunghezza = FileLen(NomeFile)

            If Lunghezza = 0 Then
                MsgBox("Wrong or empty file", MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
                Ok = False
            End If

        End If


        If Ok And Connesso Then
            Do While (True)
                Connesso = ApriComunicazione(Porta)
                If Connesso = True Then
                    Codice = GetVersione()
                    Connesso = Codice > 0
                End If

                ' Boolean And Short works bitwise here: with Connesso True (-1) and Codice &H93,
                ' -1 And &H80 = &H80, which is nonzero, so the loop exits.
                If (Connesso And (Codice And &H80)) Then Exit Do

                ChiudiComunicazione()
                If Not Connesso Then Exit Do

                If MsgBox("Switch on instrument while pressing R and UP and press OK", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkCancel, My.Application.Info.AssemblyName) <> MsgBoxResult.Ok Then
                    Ok = False
                    Exit Do
                End If
            Loop


        End If

        If Ok And Connesso Then
            If (Codice And (&H10 Or &H20 Or &H40)) = 0 Then
                MsgBox("The connected instrument does not support SD firmware update.", MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
                Ok = False
            End If

            If Ok And Connesso Then

                Connesso = ReadVersioneSD(BootVer, HardVer)
                If Connesso Then

                    If Not ((BootVer = 1 And (HardVer = 2))) Then
                        MsgBox("The SD bootloader is not supported.", MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
                        Ok = False
                    End If

                End If

            End If

            If Ok And Connesso Then
                RaiseEvent StartTransfer(Lunghezza / 100)


                Ok = WriteCodePicSD(NomeFile, False)

                If Not Ok Then
                    RaiseEvent Errore(4)
                    MsgBox("Failled", MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
                End If


                RaiseEvent EndTransfer(Ok)
            End If

            ' Reached only after the file check passed, so the link is closed whenever it may have
            ' been opened.
            ChiudiComunicazione()
        End If

        If Connesso Then
            If Ok Then
                MsgBox("Update completed successfully", MsgBoxStyle.Information)
            End If
        Else
            MsgBox("Communication error", MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
        End If

        Return Ok And Connesso

    End Function

    ''' <summary>
    ''' Needs SD versions 1 and 2 and header "5B", erases the SD flash, and waits 5 s before
    ''' writing. Lines are paired so that two words (four bytes) go out per WriteFlashSD call, at
    ''' the second line's address masked to a multiple of 4. For example, lines at 100 and 102 are
    ''' sent at 102 And &amp;HFFFFFFFC = 100.
    ''' </summary>
    Private Function WriteCodePicSD(ByVal NomeFile As String, ByVal UltimoBanco As Boolean) As Boolean
        Dim Linea As String = ""
        Dim PosizioneSeparatore1 As Short
        Dim PosizioneSeparatore2 As Short
        Dim Indirizzo As Integer
        Dim IndiceStrutturaPagina As Integer = 0
        Dim Ok As Boolean = True
        Dim Scrivere As Boolean
        Dim ByteDaScrivere1, ByteDaScrivere2 As Byte
        Dim DimensionePagina As Short = 1024
        Dim DimensioneCheck As Short = 64
        Dim DimensioneScrittura As Short = 64
        Dim Dato1 As Byte
        Dim Dato2 As Byte
        Dim Saltato As Boolean = False

        Scrivere = False
        ByteTrasferiti = 0
        ' Input is discarded so that ReadVersioneSD reads only replies to its own commands.
        Comm1.DiscardInBuffer()

        Dim VVers, HVers As Byte
        Ok = ReadVersioneSD(VVers, HVers)
        If Ok Then
            FileOpen(1, NomeFile, OpenMode.Input)
            Linea = LineInput(1)
            If Linea = "5B" Then
                Ok = VVers = 1 And HVers = 2
            Else
                Ok = False
            End If

            If Not Ok Then
                MsgBox("The update file was not created for this VIO card." & vbCrLf & "The code of the VIO card is " & VVers & "." & HVers, MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
            End If
        Else
            MsgBox("Communication error", MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
        End If

        If Ok Then
            Ok = EraseFlashSD()
        End If

        If Ok Then
            Dim DelayScrittura As Date
            DelayScrittura = Now.AddMilliseconds(5000)
            ' The 5 s busy-wait follows the erase; it blocks the calling thread with no DoEvents.
            Do While (Now <= DelayScrittura)
            Loop

            Do While (True)

                If EOF(1) Then
                    ' An odd number of lines leaves a half-filled pair, which is completed with
                    ' &HFF &HFF at the next address (+2).
                    If Scrivere Then
                        Indirizzo = Indirizzo + 2
                        PosizioneSeparatore1 = -1
                    Else
                        Exit Do
                    End If
                Else
                    Linea = LineInput(1)
                    Linea = Decodifica(Linea)
                    PosizioneSeparatore1 = InStr(1, Linea, ":")
                    Indirizzo = Val(Mid(Linea, 1, PosizioneSeparatore1 - 1))

                    ByteTrasferiti = ByteTrasferiti + Len(Linea) + 2
                    ' DoEvents lets the UI process events once per line, including a cancel that
                    ' sets Saltato.
                    Application.DoEvents()
                    RaiseEvent UpdateTransfer(ByteTrasferiti / 100, Saltato)
                    If Saltato Then
                        Ok = False
                        Exit Do
                    End If
                End If

                If PosizioneSeparatore1 = -1 Then
                    Dato1 = &HFF
                    Dato2 = &HFF
                Else
                    PosizioneSeparatore2 = InStr(PosizioneSeparatore1 + 1, Linea, ":")

                    Dato1 = Val(Mid(Linea, PosizioneSeparatore1 + 1, PosizioneSeparatore2 - PosizioneSeparatore1))
                    Dato2 = Val(Mid(Linea, PosizioneSeparatore2 + 1))
                End If

                ' The second line of a pair sends the bytes stored from the first line together
                ' with its own two bytes.
                If Scrivere = True Then
                    Indirizzo = Indirizzo And &HFFFFFFFCL
                    Ok = WriteFlashSD(Indirizzo, ByteDaScrivere1, ByteDaScrivere2, Dato1, Dato2)
                    If Not Ok Then Ok = False

                    Scrivere = False
                Else
                    ByteDaScrivere1 = Dato1
                    ByteDaScrivere2 = Dato2
                    Scrivere = True
                End If

                If Not Ok Then Exit Do
            Loop

        End If

        FileClose(1)
        Return Ok
    End Function

    ''' <summary>
    ''' Sends SD command &amp;H1 through InviaByteToSD, then fetches two bytes through
    ''' RiceviByteFromSD: the boot version first, then the hardware version.
    ''' </summary>
    Private Function ReadVersioneSD(ByRef BootVers As Byte, ByRef HardVers As Byte) As Boolean
        If InviaByteToSD(&H1) Then
            If RiceviByteFromSD(BootVers) Then
                If RiceviByteFromSD(HardVers) Then
                    Return True
                End If
            End If

        End If
        Return False
    End Function

    Private Function EraseFlashSD() As Boolean
        Dim CodiceRicevuto As Byte

        Comm1.DiscardInBuffer()
        If Not InviaByte(&H16) Then Return False 'serial port
        If Not InviaByte(&H1) Then Return False 'comando
        If Not InviaByte(&H14) Then Return False 'comando

        ' Erasing succeeds only if the single reply byte is 1.
        If RiceviByte(CodiceRicevuto) Then
            Return CodiceRicevuto = &H1
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds 8 bytes, the 4 address bytes in BitConverter order followed by the 4 data bytes, and
    ''' sends them after the frame &amp;H16, &amp;HA, &amp;H15, then sends the low byte of their
    ''' sum. For example, address 100 with four &amp;HFF bytes sums to 100 + 1020 = &amp;H460, so
    ''' &amp;H60 is sent. After an acknowledgement of 1, the SD status read must be 4 or 2.
    ''' </summary>
    Private Function WriteFlashSD(ByVal Indirizzo As UInteger, ByVal Byte0 As Byte, ByVal Byte1 As Byte, ByVal Byte2 As Byte, ByVal Byte3 As Byte) As Boolean
        Dim CodiceRicevuto As Byte
        Dim Ok As Byte = 1

        Dim ByteIndirizzo() As Byte = BitConverter.GetBytes(Indirizzo)
        Dim ByteDati(8) As Byte
        Dim ChecksumCalcolato As UShort = 0

        ByteDati(0) = ByteIndirizzo(0)
        ByteDati(1) = ByteIndirizzo(1)
        ByteDati(2) = ByteIndirizzo(2)
        ByteDati(3) = ByteIndirizzo(3)
        ByteDati(4) = Byte0
        ByteDati(5) = Byte1
        ByteDati(6) = Byte2
        ByteDati(7) = Byte3

        If Not InviaByte(&H16) Then Ok = 0
        If Not InviaByte(&HA) Then Ok = 0
        If Not InviaByte(&H15) Then Ok = 0

        For z As Integer = 0 To 7
            ' Every byte is sent even after an earlier send has failed; Ok only records the
            ' failure.
            If Not InviaByte(ByteDati(z)) Then Ok = 0

            ChecksumCalcolato += ByteDati(z)
        Next

        If Not InviaByte(ChecksumCalcolato And &HFF) Then Ok = 0


        If RiceviByte(CodiceRicevuto) Then
            If Not CodiceRicevuto = &H1 Then Ok = 0
        Else
            Ok = 0
        End If


        If Ok Then
            If RiceviByteFromSD(Ok) Then
                Return Ok = 4 Or Ok = 2
            End If
        End If
        Return False

    End Function

    ''' <summary>
    ''' Sends the frame &amp;H16, &amp;H1, Valore after discarding input; the send results are
    ''' ignored, so a failure shows only as a missing or wrong acknowledgement.
    ''' </summary>
    Private Function InviaByteToSD(ByVal Valore As Byte, Optional ByVal IgnoraErrori As Boolean = False) As Boolean
        Comm1.DiscardInBuffer()

        InviaByte(&H16)
        InviaByte(&H1)
        InviaByte(Valore)

        Dim Risposta As Byte
        If RiceviByte(Risposta) Then
            Return Risposta = &H1
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Asks for one SD byte with &amp;H17; an acknowledgement of 1 must come first, and the byte
    ''' after it is the value.
    ''' </summary>
    Private Function RiceviByteFromSD(ByRef Valore As Byte) As Boolean
        Dim Ok As Boolean

        Ok = InviaByte(&H17)
        Dim Risposta As Byte
        If Ok Then Ok = RiceviByte(Risposta)
        If Ok Then Ok = Risposta = &H1
        If Ok Then Ok = RiceviByte(Valore)

        Return Ok
    End Function

End Class
