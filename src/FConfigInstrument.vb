''' <summary>
''' Dialog that shows an instrument configuration's name, default zero force with its unit, and a
''' rejection mask, and writes edited values back only when OK passes the mask range check. Conf
''' must be set before the form loads, and Cancel leaves it untouched.
''' </summary>
Public Class FConfigInstrument
    Public Conf As VP2.CConfig

    Private Sub FConfigInstrument_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        txtDeviceName.Text = Conf.InstrumentName
        ' Str puts a leading space before non-negative numbers, and Trim removes it.
        txtFZero.Text = Trim(Str(Conf.DefaultFZero))
        umFZero.Text = VP2.textunit(Conf.ForceUnit)
        Me.txtRejected2mask.Text = Trim(Str(Conf.Rejected2mask))
    End Sub

    Private Sub cmdOK_Click(sender As System.Object, e As System.EventArgs) Handles cmdOK.Click
        ' A mask outside the UInteger range is refused before anything changes, and the dialog
        ' stays open.
        Dim Mask As Double = Val(Me.txtRejected2mask.Text)
        If Mask < 0 Or Mask > UInteger.MaxValue Then
            MsgBox("Invalid value", MsgBoxStyle.Exclamation)
            Return
        End If
        Conf.InstrumentName = Trim(Me.txtDeviceName.Text)
        ' Val returns 0 for text that does not start with a number, so unreadable input stores
        ' zero.
        Conf.DefaultFZero = CSng(Val(Me.txtFZero.Text))
        ' CUInt rounds the fraction, so 3.6 is stored as 4.
        Conf.Rejected2mask = CUInt(Mask)
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(sender As System.Object, e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub


End Class
