''' <summary>
''' Prompts for a password: the caller sets InfoText before showing the form, OK saves the typed
''' text to Password and returns OK, and Cancel returns Cancel without changing Password.
''' </summary>
Public Class FPassword

    Public InfoText As String
    Public Password As String

    Private Sub FPassword_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' InfoText is read only here, at load, so changes made after the form opens are not shown.
        lbInfoText.Text = InfoText
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Password = txtPassword.Text
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
