''' <summary>
''' Passes the folder, the book name and their backslash-joined path to ReSet_Illust on Run, and
''' hands the log text to Savetxtfile on Save.
''' </summary>
Public Class Form1

    Private Sub RunButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RunButton.Click
        ReSet_Illust(FolderText.Text, BookNameText.Text, FolderText.Text & "\" & BookNameText.Text)
    End Sub

    Private Sub SaveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveButton.Click
        Savetxtfile(csvtext.Text)
    End Sub
End Class
