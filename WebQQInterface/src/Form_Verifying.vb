''' <summary>
''' Dialog whose OK button closes it, reporting DialogResult.OK to the caller.
''' </summary>
Public Class Form_Verifying

 
    Private Sub Button_OK_Click(sender As Object, e As EventArgs) Handles Button_OK.Click

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub
End Class
