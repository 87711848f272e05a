' Reads and writes rows of the URLOAN table through a shared Oracle connection held by the
' clsCommDB.mclsCommDB object given to the constructor. GetData, Insert and Update each build
' literal SQL text and pass it to oraRead or oraWrite. Those two run the text on that connection,
' log any exception together with the SQL through the same object, and return a status code
' instead of throwing. Insert and Update take an Item whose nested Key supplies the identifying
' columns. The audit dates and times also come from the shared object: Update refreshes them
' first, while Insert uses whatever values it last held.
Option Strict On
Option Explicit On

Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types

Public Class clsURLOAN

    '************************************************************************************************
    '* クラス名      : clsURLOAN
    '* 
    '* 機能          : URLOAN テーブルのアクセスメソッドを実装
    '*
    '* 機能説明      : 
    '*                 
    '* 備考          :
    '************************************************************************************************

    Public Structure Key    'キー情報
        ''' <summary>
        ''' These seven fields are the columns Insert writes first and Update matches in its where
        ''' clause. Update also matches Item.intGYO, so a row is identified by these seven plus the
        ''' line number.
        ''' </summary>
        Dim intKAISYA As Integer
        Dim intS_DATE As Integer
        Dim intTENPO As Integer
        Dim intREGNO As Integer
        Dim intKUBN As Integer
        Dim lngKYAKU As Long
        Dim intDENP As Integer
    End Structure

    Public Structure Item
        Dim udtKey As Key
        '項目()
        Dim intGYO As Integer
        Dim intBUMON As Integer
        Dim strBUMON_NM As String
        Dim lngJAN As Long
        Dim strSYOHN_NM As String
        Dim strMEMO1 As String
        Dim strMEMO2 As String
        Dim intSTRDATE As Integer
        Dim intENDDATE As Integer
        Dim intURKEI As Integer
        Dim intLKEI As Integer
        Dim intMKEI As Integer
        Dim intMKAI As Integer
        Dim intBKEI As Integer
        Dim intBKAI As Integer
        Dim intSETDATE As Integer
        Dim intHENDATE As Integer
        Dim intDELDATE As Integer
        Dim intKOSDATE As Integer
        Dim intKOSTIME As Integer
        Dim intTNMTNO As Integer
        Dim strPGMID As String
    End Structure

    '変数定義()
    Dim mobjCommDB As clsCommDB.mclsCommDB

    ''' <summary>
    ''' Only the reference is kept. Every method later uses this object's mcnnMate connection, its
    ''' date and time fields and its error log.
    ''' </summary>
    Sub New(ByVal objCommDB As clsCommDB.mclsCommDB)
        '**************************************************************************************
        '*
        '* 機能      : 初期処理 (Sub New)
        '*
        '* 機能説明  : クラスの準備処理を実行する
        '*
        '* 備考      :
        '*
        '**************************************************************************************
        mobjCommDB = objCommDB
    End Sub
    ''' <summary>
    ''' Loads every row for company gintIni会社 and customer lngKyaku into dtb, newest S_DATE first
    ''' and then by DENP and GYO. The result is 0 whenever the query ran, even if it found no rows,
    ''' and -1 when oraRead failed. Emptiness therefore has to be read from dtb's row count.
    ''' </summary>
    Public Function GetData(ByVal lngKyaku As Long, ByRef dtb As DataTable) As Integer

        '**************************************************************************************
        '　関数名     ：GetData
        '　機能       ：テーブルからデータを取得する
        '　戻り値     ：0: 該当データ無し、！0：該当データ有り
        '　備考       :
        '**************************************************************************************

        Dim strSQL As New System.Text.StringBuilder
        Dim oraDR As Oracle.DataAccess.Client.OracleDataReader
        Dim intSTAT As Integer

        '初期値設定
        GetData = 0
        intSTAT = 0
        oraDR = Nothing

        strSQL.AppendLine(" select")
        strSQL.AppendLine("  TENPO")
        strSQL.AppendLine(" ,REGNO")
        strSQL.AppendLine(" ,KUBN ")
        strSQL.AppendLine(" ,GYO ")
        ' Null text columns come back as a single space and the null numeric columns below as 0.
        ' This keeps DBNull out of those columns of the loaded table.
        strSQL.AppendLine(" ,coalesce(BUMON_NM, ' ') as BUMON_NM")
        strSQL.AppendLine(" ,coalesce(SYOHN_NM, ' ') as SYOHN_NM")
        strSQL.AppendLine(" ,coalesce(MEMO1, ' ') as MEMO1")
        strSQL.AppendLine(" ,coalesce(MEMO2, ' ') as MEMO2")
        strSQL.AppendLine(" ,S_DATE")
        strSQL.AppendLine(" ,coalesce(STRDATE, 0) as STRDATE ")
        strSQL.AppendLine(" ,coalesce(URKEI  , 0) as URKEI ")
        strSQL.AppendLine(" ,coalesce(LKEI   , 0) as LKEI ")
        strSQL.AppendLine(" ,coalesce(MKAI   , 0) as MKAI ")
        strSQL.AppendLine(" ,coalesce(MKEI   , 0) as MKEI ")
        strSQL.AppendLine(" ,coalesce(BKAI   , 0) as BKAI ")
        strSQL.AppendLine(" ,coalesce(BKEI   , 0) as BKEI ")
        strSQL.AppendLine(" ,coalesce(ENDDATE, 0) as ENDDATE ")
        strSQL.AppendLine(" ,DENP ")
        strSQL.AppendLine(" from URLOAN ")
        ' KAISYA and KYAKU only filter and are not selected; BUMON, JAN and the audit columns are
        ' not loaded either. Both filter values are numbers concatenated directly into the text.
        strSQL.AppendLine(" where KAISYA = " & gintIni会社.ToString)
        strSQL.AppendLine("  and KYAKU = " & lngKyaku.ToString)
        strSQL.AppendLine(" order by S_DATE desc, DENP, GYO")

        ' dtb is emptied before the read, so a failed query leaves the caller with an empty table
        ' rather than stale rows.
        dtb.Clear()
        intSTAT = oraRead(strSQL.ToString, oraDR)
        If intSTAT = 0 Then
            dtb.Load(oraDR, LoadOption.OverwriteChanges)
        End If

        ' oraDR stays Nothing when oraRead failed, so this check avoids calling Close on Nothing.
        If Not oraDR Is Nothing Then
            oraDR.Close()
        End If

        '戻り値設定
        GetData = intSTAT

    End Function
    ''' <summary>
    ''' Adds one row, inside oraTransaction when one is given. The initial -1 is always overwritten
    ''' by oraWrite's result: the ExecuteNonQuery row count, so 1 for the inserted row, or -2 after
    ''' a logged exception.
    ''' </summary>
    Public Function Insert(ByVal udtM As Item, ByVal oraTransaction As OracleTransaction) As Integer

        '**************************************************************************************
        '　関数名     ：Insert
        '　機能       ：テーブルのデータを１レコード挿入する
        '　戻り値     ：0:正常終了、0以外：異常終了
        '　備考       :
        '**************************************************************************************

        Dim strSQL As New System.Text.StringBuilder
        Insert = -1

        strSQL.AppendLine(" insert into URLOAN ( ")
        strSQL.AppendLine("  KAISYA ")
        strSQL.AppendLine(" ,S_DATE ")
        strSQL.AppendLine(" ,TENPO  ")
        strSQL.AppendLine(" ,REGNO  ")
        strSQL.AppendLine(" ,KUBN   ")
        strSQL.AppendLine(" ,KYAKU  ")
        strSQL.AppendLine(" ,DENP   ")
        strSQL.AppendLine(" ,GYO")
        strSQL.AppendLine(" ,BUMON")
        strSQL.AppendLine(" ,BUMON_NM")
        strSQL.AppendLine(" ,JAN")
        strSQL.AppendLine(" ,SYOHN_NM")
        strSQL.AppendLine(" ,MEMO1")
        strSQL.AppendLine(" ,MEMO2")
        strSQL.AppendLine(" ,STRDATE")
        strSQL.AppendLine(" ,ENDDATE")
        strSQL.AppendLine(" ,URKEI")
        strSQL.AppendLine(" ,LKEI")
        strSQL.AppendLine(" ,MKEI")
        strSQL.AppendLine(" ,MKAI")
        strSQL.AppendLine(" ,BKEI")
        strSQL.AppendLine(" ,BKAI")
        strSQL.AppendLine(" ,SETDATE")
        strSQL.AppendLine(" ,HENDATE")
        strSQL.AppendLine(" ,DELDATE")
        strSQL.AppendLine(" ,KOSDATE")
        strSQL.AppendLine(" ,KOSTIME")
        strSQL.AppendLine(" ,TNMTNO")
        strSQL.AppendLine(" ,PGMID")
        strSQL.AppendLine(" ) VALUES ( ")
        ' Values follow the same order as the column list above. Adding a column means adding to
        ' both lists at matching positions.
        strSQL.AppendLine("  " & udtM.udtKey.intKAISYA)
        strSQL.AppendLine(" ," & udtM.udtKey.intS_DATE)
        strSQL.AppendLine(" ," & udtM.udtKey.intTENPO)
        strSQL.AppendLine(" ," & udtM.udtKey.intREGNO)
        strSQL.AppendLine(" ," & udtM.udtKey.intKUBN)
        strSQL.AppendLine(" ," & udtM.udtKey.lngKYAKU)
        strSQL.AppendLine(" ," & udtM.udtKey.intDENP)

        strSQL.AppendLine(" ," & udtM.intGYO)
        strSQL.AppendLine(" ," & udtM.intBUMON)
        ' Text is quoted with embedded single quotes doubled, so ab'c is written as 'ab''c'.
        strSQL.AppendLine(" ,'" & Replace(udtM.strBUMON_NM, "'", "''") & "'")
        strSQL.AppendLine(" ," & udtM.lngJAN)
        strSQL.AppendLine(" ,'" & Replace(udtM.strSYOHN_NM, "'", "''") & "'")
        strSQL.AppendLine(" ,'" & Replace(udtM.strMEMO1, "'", "''") & "'")
        strSQL.AppendLine(" ,'" & Replace(udtM.strMEMO2, "'", "''") & "'")
        strSQL.AppendLine(" ," & udtM.intSTRDATE)
        strSQL.AppendLine(" ," & udtM.intENDDATE)
        strSQL.AppendLine(" ," & udtM.intURKEI)
        strSQL.AppendLine(" ," & udtM.intLKEI)
        strSQL.AppendLine(" ," & udtM.intMKEI)
        strSQL.AppendLine(" ," & udtM.intMKAI)
        strSQL.AppendLine(" ," & udtM.intBKEI)
        strSQL.AppendLine(" ," & udtM.intBKAI)
        ' SETDATE, KOSDATE and KOSTIME take mintSYSDATE and mintSYSDATE_Time as currently held,
        ' since Insert does not call pfcGetSysdate. HENDATE and DELDATE start at 0.
        strSQL.AppendLine(" ," & mobjCommDB.mintSYSDATE)
        strSQL.AppendLine(" ,0")
        strSQL.AppendLine(" ,0")
        strSQL.AppendLine(" ," & mobjCommDB.mintSYSDATE)
        strSQL.AppendLine(" ," & mobjCommDB.mintSYSDATE_Time)
        strSQL.AppendLine(" ," & udtM.intTNMTNO)
        strSQL.AppendLine(" ,'" & Replace(udtM.strPGMID, "'", "''") & "'")
        strSQL.AppendLine("  ) ")

        Insert = oraWrite(strSQL.ToString, oraTransaction)

    End Function
    ''' <summary>
    ''' Rewrites the text fields, STRDATE, ENDDATE and the MKAI, MKEI, BKAI and BKEI columns of rows
    ''' matching all key fields plus GYO. URKEI, LKEI, BUMON and JAN keep their stored values. No
    ''' transaction is passed. The result is the matched row count, so 0 means nothing matched, and
    ''' -2 means an exception was logged.
    ''' </summary>
    Public Function Update(ByVal udt As Item) As Integer

        '**************************************************************************************
        '　関数名     ：Update
        '　機能       ：テーブルのデータを１レコード変更する
        '　戻り値     ：0:正常終了、0以外：異常終了
        '　備考       :
        '**************************************************************************************

        Dim strSQL As New System.Text.StringBuilder
        Update = 0
        ' Refreshes the held date and time before they are read below, so HENDATE, KOSDATE and
        ' KOSTIME record the moment of this update.
        mobjCommDB.pfcGetSysdate()          'システム日付を取得する()

        strSQL.AppendLine("update URLOAN set")
        strSQL.AppendLine("  HENDATE = " & mobjCommDB.mintSYSDATE)
        strSQL.AppendLine(" ,KOSDATE = " & mobjCommDB.mintSYSDATE)
        strSQL.AppendLine(" ,KOSTIME = " & mobjCommDB.mintSYSDATE_Time)
        strSQL.AppendLine(" ,TNMTNO  = " & udt.intTNMTNO)
        strSQL.AppendLine(" ,PGMID   = '" & Replace(udt.strPGMID, "'", "''") & "'")
        strSQL.AppendLine(" ,BUMON_NM  = '" & Replace(udt.strBUMON_NM, "'", "''") & "'")
        strSQL.AppendLine(" ,SYOHN_NM  = '" & Replace(udt.strSYOHN_NM, "'", "''") & "'")
        strSQL.AppendLine(" ,MEMO1  = '" & Replace(udt.strMEMO1, "'", "''") & "'")
        strSQL.AppendLine(" ,MEMO2  = '" & Replace(udt.strMEMO2, "'", "''") & "'")
        strSQL.AppendLine(" ,STRDATE  = " & udt.intSTRDATE)
        strSQL.AppendLine(" ,MKAI     = " & udt.intMKAI)
        strSQL.AppendLine(" ,MKEI     = " & udt.intMKEI)
        strSQL.AppendLine(" ,BKAI     = " & udt.intBKAI)
        strSQL.AppendLine(" ,BKEI     = " & udt.intBKEI)
        strSQL.AppendLine(" ,ENDDATE  = " & udt.intENDDATE)
        strSQL.AppendLine("where KAISYA   = " & udt.udtKey.intKAISYA)
        strSQL.AppendLine("  and S_DATE   = " & udt.udtKey.intS_DATE)
        strSQL.AppendLine("  and TENPO    = " & udt.udtKey.intTENPO)
        strSQL.AppendLine("  and REGNO    = " & udt.udtKey.intREGNO)
        strSQL.AppendLine("  and KUBN     = " & udt.udtKey.intKUBN)
        strSQL.AppendLine("  and KYAKU     = " & udt.udtKey.lngKYAKU)
        strSQL.AppendLine("  and DENP     = " & udt.udtKey.intDENP)
        strSQL.AppendLine("  and GYO     = " & udt.intGYO)

        Update = oraWrite(strSQL.ToString)

    End Function
    ''' <summary>
    ''' Runs a statement that returns no rows on the shared connection and returns ExecuteNonQuery's
    ''' affected-row count. Any exception is caught, logged with the SQL text and turned into -2, so
    ''' callers never see it.
    ''' </summary>
    Function oraWrite(ByVal strSQL As String, Optional ByVal oraTransaction As OracleTransaction = Nothing) As Integer

        '**************************************************************************************
        '　関数名     ：oraWrite
        '　機能       ：
        '　戻り値     ：
        '　備考       :
        '**************************************************************************************

        Dim oraCOM As Oracle.DataAccess.Client.OracleCommand
        Dim intSTAT As Integer

        intSTAT = 0
        oraCOM = mobjCommDB.mcnnMate.CreateCommand()

        Try
            With oraCOM
                .CommandText = strSQL
                .Connection = mobjCommDB.mcnnMate

                ' Insert supplies a transaction here; Update calls without one.
                If Not oraTransaction Is Nothing Then
                    oraCOM.Transaction = oraTransaction
                End If
            End With

            '件数設定
            intSTAT = oraCOM.ExecuteNonQuery()

        Catch ex As Exception

            intSTAT = -2

            'エラーログ出力()
            mobjCommDB.psbログ出力ERR_LOG(Application.ProductName, ex.Message & "  SQL = " & strSQL, Nothing)

        End Try

        ' Runs on both the success path and the caught-exception path, because the Catch does not
        ' rethrow.
        oraCOM.Dispose()

        oraWrite = intSTAT
    End Function
    ''' <summary>
    ''' Opens a data reader for strSQL and hands it back through ByRef oraReader. It returns 0 with
    ''' an open reader, or -1 with oraReader left Nothing after the error and SQL are logged. The
    ''' caller must close the reader, as GetData does.
    ''' </summary>
    Function oraRead(ByVal strSQL As String,
                     ByRef oraReader As Oracle.DataAccess.Client.OracleDataReader) As Integer

        '**************************************************************************************
        '　関数名     ：oraRead
        '　機能       ：
        '　戻り値     ：
        '　備考       :
        '**************************************************************************************
        Dim oraCOM As Oracle.DataAccess.Client.OracleCommand
        Dim intSTAT As Integer

        intSTAT = 0
        oraCOM = mobjCommDB.mcnnMate.CreateCommand()
        oraReader = Nothing

        Try
            With oraCOM
                .CommandText = strSQL
                .Connection = mobjCommDB.mcnnMate
            End With

            'データリーダーは　CommandBehavior.CloseConnection はつけない
            '　命令を実行する処理を行っているため

            oraReader = oraCOM.ExecuteReader()
            intSTAT = 0

        Catch ex As Exception

            intSTAT = -1

            'エラーログ出力()
            mobjCommDB.psbログ出力ERR_LOG(Application.ProductName, ex.Message & "  SQL = " & strSQL, Nothing)

        End Try

        oraRead = intSTAT

    End Function
End Class
