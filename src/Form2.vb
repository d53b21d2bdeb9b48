''' <summary>
''' Offers the upload link held in Form1.imgUrl, which is shown in txtLink on load, to be opened
''' with the shell, copied to the clipboard, or both. Every button ends in Finish, which stores the
''' chosen action's name under the ImageToLink General "action" setting only while chkKeep is
''' ticked, then closes the form.
''' </summary>
Public Class Form2

    Private Sub Form2_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        txtLink.Text = Form1.imgUrl
    End Sub

    Private Sub btnOpen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOpen.Click
        System.Diagnostics.Process.Start(Form1.imgUrl)
        Finish("open")
    End Sub

    Private Sub btnCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCopy.Click
        Clipboard.Clear()
        Clipboard.SetText(Form1.imgUrl)
        Finish("clipboard")
    End Sub

    Private Sub btnOpenCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOpenCopy.Click
        Clipboard.Clear()
        Clipboard.SetText(Form1.imgUrl)
        System.Diagnostics.Process.Start(Form1.imgUrl)
        Finish("opencopy")
    End Sub

    Private Sub Finish(ByVal action As String)
        If chkKeep.Checked Then
            SaveSetting("ImageToLink", "General", "action", action)
        End If
        Me.Close()
    End Sub

    Private Sub Form2_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        ' Exits the whole application, so closing this form by any route ends the program.
        Application.Exit()
    End Sub
End Class
