''' <summary>
''' Manages a serial-number register kept as a rich-text file in two copies, one local and one on a
''' server, whose paths are read from the key=value file named by FileConfig. On load, both copies
''' are scanned for the last "MR" serial number. The copy with the higher number is shown, and the
''' next number is proposed. Button2 appends a new dated line and saves the text to both paths, then
''' closes with Yes. Button1 only saves, then closes with Cancel. The caller must set FileConfig and
''' IDStrumento before the form loads.
''' </summary>
Public Class FFormatUSB

    'Dichiarazione delle proprietà della finestra di dailogo
    Public NomeStrumento As String = ""
    Public SerialNumber As String = ""
    Public IDStrumento As Integer = 0
    Public FileConfig As String = ""

    'variabile di lavoro interne
    Private FileLocale As String = TrovaNomeFile(FileConfig, "FileLocaleSN")
    ''' <summary>
    ''' These initializers run before the caller can assign FileConfig, so Load reads both paths
    ''' again from the real configuration file.
    ''' </summary>
    Private FileServer As String = TrovaNomeFile(FileConfig, "FileServerSN")
    Private FileNuovoSuServer As Boolean

    Private Sub FFormatUSB_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim uSNLocale As Integer
        Dim uSNServer As Integer
        Dim EsisteConfig As Boolean = True

        'Cerca i due numeri progressivi e i file che sono contenuti in
        FileLocale = TrovaNomeFile(FileConfig, "FileLocaleSN")
        FileServer = TrovaNomeFile(FileConfig, "FileServerSN")

        uSNLocale = TrovaUltimoSN(FileLocale)
        uSNServer = TrovaUltimoSN(FileServer)

        'comprime i due numeri progressivi e i file per trovare quello valido
        If FileLocale = "" And FileServer = "" Then
            MsgBox("Il file " & FileConfig & " non contiene le voci ""FileLocaleSN"" o ""FileServerSN"" e di conseguenza non posso trovare il file con l'elenco dei numeri di serie", MsgBoxStyle.Critical)
            EsisteConfig = False
        End If

        If EsisteConfig = True Then
            RichTextBox1.WordWrap = False

            ' The server copy wins only when its number is strictly higher, so a tie goes to the
            ' local copy. For example, local 41 and server 42 loads the server text and proposes
            ' 43.
            FileNuovoSuServer = uSNServer > uSNLocale
            If FileNuovoSuServer Then
                RichTextBox1.LoadFile(FileServer)
                TextBox1.Text = uSNServer + 1
            Else
                ' On first use the local file does not exist yet; SalvaFile creates it.
                If IO.File.Exists(FileLocale) Then RichTextBox1.LoadFile(FileLocale)
                TextBox1.Text = uSNLocale + 1
            End If

            ' IDs 3 and 5 override whatever name the caller passed in.
            If IDStrumento = 3 Then
                NomeStrumento = "CSQ-Visual"
            ElseIf IDStrumento = 5 Then
                NomeStrumento = "ElleVio"
            End If

            TextBox2.Text = NomeStrumento
            TextBox3.Text = "Magazzino"

        End If

        ' When neither key is found, the form closes from Load itself and reports Cancel.
        If EsisteConfig = False Then
            DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
        End If

    End Sub

    Private Function TrovaUltimoSN(ByVal NomeFile As String) As Integer
        Dim Riga As String
        Dim UltimoSN As String = ""
        Dim numeroSN As Long = 0
        Dim ConvUltimoSN As String
        Dim Pos As Integer
        Dim PosizioneNumero As Integer
        Dim LunghezzaNumero = 6
        Dim FileAperto As Boolean = True

        Try
            FileOpen(1, NomeFile, OpenMode.Input)
        Catch ex As Exception
            FileAperto = False
        End Try

        If FileAperto = True Then
            ' Every line containing "MR" overwrites UltimoSN, so the last matching line in the
            ' file is kept, whichever branch matches.
            Do Until EOF(1)
                Riga = LineInput(1)
                'Controlla che non sia impostata la parola chiave della riga commentata
                PosizioneNumero = InStr(Riga, "\par MR", vbTextCompare)
                If PosizioneNumero <> 0 Then
                    UltimoSN = Riga
                Else 'controllo che funzioni ancora
                    PosizioneNumero = InStr(Riga, "MR", vbTextCompare)
                    If PosizioneNumero <> 0 Then UltimoSN = Riga
                End If
            Loop
            FileClose(1)

            'Troviamo l'ultimo SN utilizato e aumentiamo di uno il numero
            Pos = InStr(UltimoSN, "MR", vbTextCompare)
            If Pos <> 0 Then
                ' The offset skips "MR" and one more character, the instrument digit. For example,
                ' "MR300042  CSQ-Visual" gives Mid "00042 ", and Val gives 42.
                ConvUltimoSN = Mid(UltimoSN, Pos + 3, LunghezzaNumero)
                numeroSN = Val(ConvUltimoSN)
            End If
        End If
        ' Returns 0 when the file cannot be opened or has no "MR" line, so a missing register
        ' starts numbering at 1.
        Return numeroSN
    End Function

    Private Function TrovaNomeFile(ByVal NomeFile As String, ByVal ID As String) As String
        Dim RigaLetta As String = ""
        Dim PosUguale As Integer = 0

        Dim FileAperto As Boolean = True

        Try
            FileOpen(1, NomeFile, OpenMode.Input)
        Catch ex As Exception
            FileAperto = False
        End Try

        If FileAperto = True Then
            Do Until EOF(1)
                RigaLetta = LineInput(1)
                ' The key must begin the line and is matched without regard to case. For example,
                ' "FileLocaleSN = elenco.rtf" yields "elenco.rtf".
                If InStr(RigaLetta, ID, vbTextCompare) = 1 Then
                    ' The "=" is searched only after the key, so text between the key and "=" is
                    ' tolerated.
                    PosUguale = InStr(Len(ID) + 1, RigaLetta, "=", vbTextCompare)
                    If PosUguale <> 0 Then
                        Exit Do
                    End If
                End If
            Loop
            FileClose(1)
        End If

        If PosUguale <> 0 Then
            Return Trim(Mid(RigaLetta, PosUguale + 1))
        Else
            Return ""
        End If

    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If SalvaFile() Then
            ' Saving without adding a serial still reports Cancel to the caller.
            DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
        Else
            MsgBox("Non è stato possibile salvare il file " & FileLocale, MsgBoxStyle.Exclamation)
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim CSQVisual_NRS As Integer = Val(TextBox1.Text)
        ' With IDStrumento 3 and TextBox1 "43", this gives "MR300043", the format TrovaUltimoSN
        ' parses back.
        SerialNumber = "MR" & IDStrumento & Format(CSQVisual_NRS, "00000")
        NomeStrumento = TextBox2.Text
        ' The name is padded to 20 columns so that dates line up. Longer names get no padding.
        RichTextBox1.AppendText(SerialNumber & "  " & NomeStrumento & Space(Math.Max(0, 20 - Len(NomeStrumento))) & Format(Now, "dd/MM/yyyy") & "  " & TextBox3.Text & vbCrLf)
        If SalvaFile() Then
            DialogResult = Windows.Forms.DialogResult.Yes
            Me.Close()
        Else
            MsgBox("Non è stato possibile salvare il file " & FileLocale, MsgBoxStyle.Exclamation)
        End If
    End Sub

    Private Function SalvaFile() As Boolean
        'Copia il file locale
        Dim RitornoSalva As Boolean = True

        Try
            ' Only a failure to save the local copy makes SalvaFile return False.
            RichTextBox1.SaveFile(FileLocale)
        Catch ex As Exception
            RitornoSalva = False
        End Try

        'Se è il file server
        Try
            ' Errors saving the server copy are swallowed, so an unreachable server does not block
            ' the dialog.
            RichTextBox1.SaveFile(FileServer)
        Catch ex As Exception

        End Try

        Return RitornoSalva
    End Function
End Class
