''' <summary>
''' Shows and edits the shared modMain.gFolder setting, the folder that scanned images are saved to,
''' either through a folder browser or by typing the path directly.
''' </summary>
Public Class frmAdvanced

    Private Sub frmAdvanced_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtFolder.Text = modMain.gFolder
    End Sub

    Private Sub cmdDir_Click(sender As Object, e As EventArgs) Handles cmdDir.Click
        FolderBrowserDialog1.Description = "Select the directory where your scanned images will be saved to disk."
        ' The browser only starts at the typed path if that folder exists.
        If System.IO.Directory.Exists(txtFolder.Text) Then
            FolderBrowserDialog1.SelectedPath = txtFolder.Text
        End If
        If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
            txtFolder.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Every edit is written back to the shared setting right away.
    ''' </summary>
    Private Sub txtFolder_TextChanged(sender As Object, e As EventArgs) Handles txtFolder.TextChanged
        modMain.gFolder = txtFolder.Text
    End Sub

End Class
