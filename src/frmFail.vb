Public Class frmFail


    Private _url As String

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click

        Me.Close()

    End Sub

    Private Sub llblUrl_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles llblUrl.LinkClicked

        ' An empty or blank address is skipped, since Process.Start needs a name to open.
        If (Not String.IsNullOrWhiteSpace(_url)) Then
            System.Diagnostics.Process.Start(_url)
        End If


    End Sub
End Class
