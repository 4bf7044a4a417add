Public Class frmFail


    Private _url As String

    ''' <summary>
    ''' Shows the message with the error text, and the address as the link.
    ''' </summary>
    Public Sub New(errorText As String, url As String, message As String, isLogin As Boolean)
        InitializeComponent()
        lblInfo.Text = String.Format("{0} ({1})", message, errorText)
        llblUrl.Text = url
        _url = url
    End Sub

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
