Imports System.IO
Imports System.Text
Imports Oracle.DataAccess.Client

Namespace Global.clsCommDB

    ''' <summary>
    ''' 共通DBクラス：共通初期設定(INI\共通初期設定.xml)の読込、データベース接続、システム日付、ログ出力
    ''' </summary>
    Public Class mclsCommDB

        ''' <summary>
        ''' 共通初期設定ファイルの内容。項目はすべて文字列で、無い項目は Nothing のまま。
        ''' </summary>
        Public Class XmlIni
            ''' <summary>
            ''' XmlSerializer fills these public fields by matching element names, under a root
            ''' element named after this class.
            ''' </summary>
            Public Xml会社 As String
            Public Xml店舗 As String
            Public Xml名称 As String
            Public Xml端末 As String
            Public Xml端末名称 As String
            Public Xml担当者 As String
            Public Xml複数起動 As String
            Public Xmlオラクル As String                 'データソース  ホスト:ポート/データベース
            Public XmlオラクルUSER As String
            Public XmlオラクルPASS As String
            Public XmlUSER_DIR As String                 'ASP利用者フォルダー
            Public XmlCSV_READ_PATH As String
            Public XmlCSV_READ_PATHLast As String
            Public XmlCSV_READ_Last As String
            Public XmlCSV_WRITE_PATH As String
            Public XmlCSV_WRITE_PATHLast As String
            Public XmlCSV_WRITE_Last As String
            Public XmlEXCEL_PATH As String
            Public XmlPDF_PATH As String
            Public XmlLOG_PATH As String
            Public XmlLOG As String
            Public Xml端末Level As String
            Public Xml担当Level As String
            Public XmlメンテMode As String
            Public Xml実行チェック As String
            Public XmlSuperPassWord As String
            Public XmlPrintNo As String
            Public Xml検索 As String
            Public Xml処理店舗 As String
            Public Xml週開始曜日 As String
            Public Xmlプリンター As String
            Public Xml合計検証 As String
            Public Xml複数実行 As String
            Public Xml履歴実行 As String
            Public XmlMATE As String
            Public Xml発仕分配 As String
            Public Xml伝票変更Pass As String
            Public Xml伝票削除Pass As String
            Public Xml下代表示 As String
        End Class

        ''' <summary>
        ''' Must be assigned before pfc共通開始, which builds the settings file path from it.
        ''' </summary>
        Public mstrPATH As String = ""                  '起動パス
        Public mstrUSER_DIR As String = ""              'ASP利用者フォルダー
        ''' <summary>
        ''' Replaced by a new instance on each successful pfc共通開始; until then every field is
        ''' Nothing.
        ''' </summary>
        Public Xml初期設定 As New XmlIni
        Public mcnnMate As OracleConnection
        Public mblnMsgBox禁止 As Boolean = False
        ''' <summary>
        ''' Filled by pfcGetSysdate and zero until it has run.
        ''' </summary>
        Public mintSYSDATE As Integer                   'yyyyMMdd
        Public mintSYSDATE_Time As Integer              'HHmmss
        ''' <summary>
        ''' Advanced only by pfcGetLabelSEQ_999; starts at 0.
        ''' </summary>
        Public mintLabelSEQ_999 As Integer

        ''' <summary>
        ''' 共通開始処理：mstrPATH\INI\共通初期設定.xml (Shift_JIS) を Xml初期設定 に読み込む。読めなければ False。
        ''' </summary>
        Public Function pfc共通開始(ByVal blnLog As Boolean) As Boolean
            Dim x As New Xml.Serialization.XmlSerializer(GetType(XmlIni))
            Try
                ' The file is decoded as Shift_JIS, so it must be saved in that encoding.
                Using sr As New StreamReader(mstrPATH & "\INI\共通初期設定.xml", Encoding.GetEncoding("Shift_JIS"))
                    Xml初期設定 = CType(x.Deserialize(sr), XmlIni)
                End Using
            Catch ex As Exception
                ' Fails without logging, because the log folder itself comes from this file;
                ' Xml初期設定 keeps its earlier contents.
                Return False
            End Try
            ' Copied only after a successful read.
            mstrUSER_DIR = Xml初期設定.XmlUSER_DIR
            If blnLog Then psbログ出力("共通開始 " & mstrPATH)
            Return True
        End Function

        ''' <summary>
        ''' データベース接続。接続できなければ False。
        ''' </summary>
        Public Function pfcDBOpen() As Boolean
            Try
                ' Built from the three settings loaded by pfc共通開始, which must run first. On
                ' failure the log records the data source but not the user or the password.
                mcnnMate = New OracleConnection("Data Source=" & Xml初期設定.Xmlオラクル & ";User Id=" & Xml初期設定.XmlオラクルUSER & ";Password=" & Xml初期設定.XmlオラクルPASS)
                mcnnMate.Open()
                Return True
            Catch ex As Exception
                psbログ出力ERR("pfcDBOpen", Xml初期設定.Xmlオラクル, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' データベースの日付・時刻を mintSYSDATE(yyyyMMdd)・mintSYSDATE_Time(HHmmss) に取得する。
        ''' </summary>
        Public Sub pfcGetSysdate()
            ' Preset to the local clock, so if the database query fails the values below still
            ' come from this machine's time.
            Dim dtmNow As DateTime = Now
            Try
                Using cmd As New OracleCommand
                    cmd.Connection = mcnnMate
                    cmd.CommandText = "SELECT CURRENT_TIMESTAMP FROM DUAL"
                    dtmNow = CDate(cmd.ExecuteScalar())
                End Using
            Catch ex As Exception
                psbログ出力ERR("pfcGetSysdate", "SELECT CURRENT_TIMESTAMP FROM DUAL", ex)
            End Try
            mintSYSDATE = CInt(dtmNow.ToString("yyyyMMdd"))
            ' Formatting and then parsing gives integers; for example, 09:05:07 becomes "090507"
            ' and then 90507.
            mintSYSDATE_Time = CInt(dtmNow.ToString("HHmmss"))
        End Sub

        ''' <summary>
        ''' 次のラベル連番(0～999)
        ''' </summary>
        Public Sub pfcGetLabelSEQ_999()
            ' Wraps after 999: from 999 the next call gives 0, and from the initial 0 the first
            ' call gives 1.
            mintLabelSEQ_999 = (mintLabelSEQ_999 + 1) Mod 1000
        End Sub

        Public Sub psbログ出力(ByVal strMsg As String)
            Try
                ' Writes one file per day per program, named from the log folder, today's date and
                ' the assembly name. Any write error is swallowed, so logging never throws into
                ' the caller.
                File.AppendAllText(Xml初期設定.XmlLOG_PATH & "\" & Today.ToString("yyyyMMdd_") & Global.H0103MT.My.Application.Info.AssemblyName & ".LOG",
                                   String.Format("{0:yyyy/MM/dd HH:mm:ss}  ", Now) & strMsg & vbCrLf, Encoding.Default)
            Catch ex As Exception
            End Try
        End Sub

        Public Sub psbログ出力ERR(ByVal strPGMID As String, ByVal strSQL As String, ByVal objErr As Object)
            ' The exception message is appended only when objErr is an Exception; any other object
            ' is ignored.
            psbログ出力("■ERR " & strPGMID & "  " & strSQL & If(TypeOf objErr Is Exception, "  " & CType(objErr, Exception).Message, ""))
        End Sub

        Public Sub psbログ出力ERR_LOG(ByVal strPGMID As String, ByVal strMsg As String, ByVal objErr As Object)
            ' Produces the same output as psbログ出力ERR, with strMsg placed where the SQL text would
            ' go.
            psbログ出力ERR(strPGMID, strMsg, objErr)
        End Sub

        ''' <summary>
        ''' 共通終了処理
        ''' </summary>
        Public Sub psb共通終了()
            psbログ出力("共通終了")
        End Sub

    End Class

End Namespace
