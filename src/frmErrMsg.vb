''' <summary>
''' Shows an error notice with the current time, a folder name and a file name, and closes when its
''' button is clicked. The caller sets gstrDir and gstrFile before showing the form. The Shown
''' handler copies them into the labels only once, so values set later are not displayed.
''' </summary>
Public Class frmErrMsg
    '************************************************************************************************
    '　クラス名   ：frmErrMsg
    '　機能       ：処理エラー発生時にメッセージを表示する
    '　備考       ：
    '************************************************************************************************


    Public gstrDir As String = ""       'エラー発生時のフォルダ名()
    Public gstrFile As String = ""      'エラー発生時のファイル名()


    ''' <summary>
    ''' The time is taken when the form first appears, on a 24-hour clock. An empty gstrDir or
    ''' gstrFile leaves only the label caption.
    ''' </summary>
    Private Sub frmErrMsg_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        '************************************************************************************************
        '　処理名     ：frmErrMsg_Shown
        '　機能       ：表示時に日付とエラー発生の情報を表示
        '　備考       ：
        '************************************************************************************************

        'メッセージ内容の変更()
        Me.lblTime.Text = "発生時刻：" & Now.ToString("yyyy/MM/dd HH:mm:ss")
        Me.lblDir.Text = "対象ﾌｫﾙﾀﾞｰ： " & Me.gstrDir
        Me.lblFile.Text = "対象ファイル： " & Me.gstrFile

    End Sub
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        '************************************************************************************************
        '　処理名     ：Button1_Click
        '　機能       ：ボタンが押下されたときにフォームを閉じる
        '　備考       ：
        '************************************************************************************************

        Me.Close()

    End Sub

End Class
