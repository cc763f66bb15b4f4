Public Class frmFail

    Private _url As String

    Public Sub New(response As String, url As String, message As String, login As Boolean)
        InitializeComponent()

        If Not String.IsNullOrWhiteSpace(response) Then
            ' A login response replaces the whole title; any other response is appended to it in
            ' parentheses.
            If login Then
                Me.Text = response
            Else
                Me.Text = $"{Me.Text} ({response})"
            End If

        End If
        _url = url
        Me.llblUrl.Text = message
        ' Only messages of 45 or more characters that hold the word "access" get a link, which runs
        ' from that word to the end.
        If llblUrl.Text.Length >= 45 Then
            Dim index As Integer = message.IndexOf("access", StringComparison.OrdinalIgnoreCase)
            If index >= 0 Then Me.llblUrl.Links.Add(index, message.Length - index)
        End If
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub

    Private Sub llblUrl_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles llblUrl.LinkClicked
        If Not String.IsNullOrWhiteSpace(_url) Then
            Process.Start(_url)
        End If
    End Sub
End Class
