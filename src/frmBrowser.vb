''' <summary>
''' On load, renders the main window's response text as an HTML page.
''' </summary>
Public Class frmBrowser

    Private Sub frmBrowser_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'メイン画面のレスポンスを表示
        wbResponse.DocumentText = frmMain.txtResponse.Text
    End Sub

End Class
