' Imports a POS sales CSV file into the sales tables, one slip at a time. Detail rows are
' collected in module-level lists until the slip's total row arrives. The total row's slip code
' then decides whether the slip is dropped, kept without details, inserted, or turned into a
' weather-code update on the EIGYO table. Regular sales use the URTZ lists and gobjURTZ, and
' advance-receipt (MAEUKE) slips use the parallel _MA lists and gobjTRTZ. The lists are shared
' across records, so each slip's detail rows must come before its total row.
Imports System.Collections.Generic
Imports H0103MT.mod売上共通

Module mod売上Pos

    ''' <summary>
    ''' Per-slip working buffers: M holds detail rows, Bara holds the extra rows built for details
    ''' whose intMKUBN is 1, and T holds total rows. The _TR set is only cleared here, while the _MA
    ''' set serves the MAEUKE path.
    ''' </summary>
    Private mlstM As New List(Of clsURTZ.ClsURTZ.Data_M)
    Private mlstBara As New List(Of clsURTZ.ClsURTZ.Data_M)
    Private mlstT As New List(Of clsURTZ.ClsURTZ.Data_T)
    Private mlstM_TR As New List(Of clsTRTZ.ClsTRTZ.Data_M)
    Private mlstBara_TR As New List(Of clsTRTZ.ClsTRTZ.Data_M)
    Private mlstT_TR As New List(Of clsTRTZ.ClsTRTZ.Data_T)
    Private mlstM_MA As New List(Of clsTRTZ.ClsTRTZ.Data_M)
    Private mlstBara_MA As New List(Of clsTRTZ.ClsTRTZ.Data_M)
    Private mlstT_MA As New List(Of clsTRTZ.ClsTRTZ.Data_T)

    ''' <summary>
    ''' Returns 1 if any record failed to read or process, else 9 if any slip insert or weather
    ''' write returned a negative result, else 0. intCountTotal receives the sum of the positive and
    ''' zero results from those calls.
    ''' </summary>
    Public Function ToUritzFromPos(ByVal strFileName As String, ByRef intCountTotal As Integer) As Integer

        Dim strDelimiter As String = ","
        Dim CsvIN() As String
        Dim intBangou As Integer
        Dim intCountInsert As Integer
        Dim intCountTRInsert As Integer
        Dim intRes As Integer = 0

        '明細数レコード作成中の件数
        intCountInsert = 0
        intCountTRInsert = 0

        Dim blnERR As Boolean = False

        Dim intKUBN As Integer
        Dim intLastIndex As Integer

        mlstM.Clear()
        mlstBara.Clear()
        mlstT.Clear()
        mlstM_TR.Clear()
        mlstBara_TR.Clear()
        mlstT_TR.Clear()
        mlstM_MA.Clear()
        mlstBara_MA.Clear()
        mlstT_MA.Clear()

        ' Reset on entry so the count covers only this file, even when the caller reuses the
        ' variable.
        intCountTotal = 0

        ' Used only on the regular sales path, and only when gblnWriteCsv is set, to write and
        ' copy each inserted slip's key.
        Dim objURI As New clsUriFile(gintSTART_Date, gstrCsvCopyDirectry)

        ' Decoded with the system's default ANSI code page rather than UTF-8.
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(strFileName, System.Text.Encoding.Default)

            MyReader.SetDelimiters(New String() {strDelimiter})

            While Not MyReader.EndOfData

                Try


                    ' A malformed line throws here and is handled by the Catch for this record.
                    ' Reading then continues with the next line.
                    CsvIN = MyReader.ReadFields()

                    ' Records with an unknown first field fall through the Select and are skipped
                    ' without any logging.
                    Select Case Trim(CsvIN(0))
                        Case C_URIAGE_MEISAI

                            '売上Ｍ行作成
                            If fncSetMeisaiData(CsvIN, mlstM, True) Then

                                '商品評価区分が１のバラ行 を作成
                                If mlstM(mlstM.Count - 1).intMKUBN = 1 Then
                                    ' CInt throws on a non-numeric store code, and the per-line
                                    ' Catch handles it.
                                    If fncAdd売上バラ(mlstM(mlstM.Count - 1), mlstBara, CInt(CsvIN(2))) < 0 Then

                                        ' A missing loose-item row is only logged. The detail row
                                        ' stays in mlstM and the slip is still processed.
                                        Write_Log("ToDBfromPos", "■異常売上ﾃﾞｰﾀ。バラ商品情報 無し。    JAN = " & CsvIN(12) & _
                                                  "    部門番号=" & CsvIN(10) & _
                                                  "    伝票番号=" & CsvIN(2) & _
                                                  "    ﾌｧｲﾙ名=" & strFileName)
                                    End If


                                End If

                            End If

                        ' The total row closes a slip. Everything collected in mlstM and mlstBara
                        ' since the last total belongs to it.
                        Case C_URIAGE_GOUKEI '合計行 

                            '売上Ｔデータセット
                            Call subSetGoukeiData(CsvIN, mlstT)

                            '売上Ｍに異常がなければ、インサートする。
                            If Trim(CsvIN(12)) = "0" Then

                                ' The slip code is read from the shared key rather than from
                                ' CsvIN, so subSetGoukeiData must run first.
                                intKUBN = gobjURTZ.mudtKey.intKUBN
                                ' Captured before any reordering, because the branches below refer
                                ' to the total row just appended.
                                intLastIndex = mlstT.Count - 1
                                Rem 取消の場合に例外処理が必要
                                Rem 売掛返品-除外
                                Rem 現金返品-除外
                                Rem クレジット返品-除外
                                '売掛返品の場合、Tはマイナス。
                                Rem 現金返品の場合、Tはマイナス。
                                Rem クレジット返品の場合、Tはマイナス。
                                If (intKUBN >= 23 And intKUBN <= 25) Or _
                                   (intKUBN >= 28 And intKUBN <= 30) Or _
                                    intKUBN = 61 Then
                                    ' Return slips (23-25, 28-30) and code 61 are discarded
                                    ' entirely: their total row and all collected details are
                                    ' removed.
                                    mlstT.RemoveAt(intLastIndex)
                                    mlstM.Clear()
                                    mlstBara.Clear()
                                ElseIf (intKUBN >= 91 And intKUBN <= 94) Or intKUBN = 82 Then
                                    ' Codes 82, 91 and 92 always lose their details. Codes 93 and
                                    ' 94 keep them only when gint取消区分の明細Mode is not 0. In every
                                    ' case the total row is left at the end of mlstT.
                                    If Not (intKUBN >= 93 And intKUBN <= 94) Or gint取消区分の明細Mode = 0 Then
                                        mlstM.Clear()
                                        mlstBara.Clear()
                                    End If
                                Else
                                    ' For ordinary slips, the new total row is moved to index 0.
                                    ' For example, with 3 entries the last is inserted at 0, which
                                    ' shifts it to index 3, and RemoveAt(3) removes that
                                    ' now-duplicate copy.
                                    mlstT.Insert(0, mlstT(intLastIndex))
                                    mlstT.RemoveAt(intLastIndex + 1)
                                End If

                                ' Code 29 only records a weather code from the first total's
                                ' intDKUBN. No sales rows are inserted, and all three lists are
                                ' emptied.
                                If intKUBN = 29 Then
                                    ' The result is 1 when the weather write succeeded. Otherwise
                                    ' it is the count read from EIGYO, so a failed write can still
                                    ' add to intCountTotal.
                                    intBangou = fncWeather(strFileName, mlstT(0).intDKUBN)
                                    mlstM.Clear()
                                    mlstBara.Clear()
                                    mlstT.Clear()
                                Else

                                    Rem フラグ３と返品時の客数を調整する。
                                    If gint売上取消の客数符号を調整する = 1 Then
                                        '伝票区分が1(売上)or93(取消量販)の時
                                        If intKUBN = 1 OrElse _
                                           intKUBN = 93 Then
                                            '合計行の要素数がある
                                            If mlstT.Count > 0 Then
                                                ' The value is read and written back as a whole, so
                                                ' the change reaches the list even if Data_T is a
                                                ' structure, whose list indexer returns a copy.
                                                Dim w_objT = mlstT(0) '追加：2018/08/21
                                                If w_objT.DecDATA1 < Decimal.Zero Then
                                                    w_objT.DecDATA1 = w_objT.DecDATA1 * -1
                                                    mlstT(0) = w_objT
                                                End If
                                            End If

                                        End If
                                    End If

                                    'M,T Insert / テーブルから最新を取得し、LIST変数を更新
                                    intBangou = fncCheckExistsInsert(strFileName, mlstM, mlstBara, mlstT)

                                    ' The key is written to CSV only for slips that
                                    ' fncCheckExistsInsert reported as positive. The copy step
                                    ' runs only if that write reports True.
                                    If gblnWriteCsv Then
                                        If intBangou > 0 Then
                                            If objURI.Write(gobjURTZ.mudtKey, False) = True Then
                                                objURI.Copy()
                                            End If
                                        End If
                                    End If


                                End If

                                ' Any negative result marks the whole file with 9 but does not
                                ' stop processing of later slips.
                                If intBangou < 0 Then
                                    intRes = 9
                                Else
                                    intCountTotal += intBangou
                                End If

                            End If


                        ' Layaway detail and total rows have empty cases, so they are read and
                        ' then ignored.
                        Case C_TORIOKI_MEISAI
                        Case C_TORIOKI_GOUKEI
                        Case C_MAEUKE_MEISAI
                            '売上Ｍ行作成
                            If fncSetMeisaiData_MA(CsvIN, mlstM_MA) Then

                                '商品評価区分が１のバラ行 を作成
                                If mlstM_MA(mlstM_MA.Count - 1).intMKUBN = 1 Then
                                    ' Unlike the sales path, the second argument comes from field
                                    ' 1 of the record.
                                    If fncAddバラ_MA(mlstM_MA(mlstM_MA.Count - 1), mlstBara_MA, CInt(CsvIN(2)), CInt(CsvIN(1))) < 0 Then

                                        Write_Log("ToDBfromPos", "■異常売上ﾃﾞｰﾀ。バラ商品情報 無し。    JAN = " & CsvIN(12) & _
                                                  "    部門番号=" & CsvIN(10) & _
                                                  "    伝票番号=" & CsvIN(2) & _
                                                  "    ﾌｧｲﾙ名=" & strFileName)
                                    End If

                                End If

                            End If

                        ' This mirrors the sales total handling, but only codes 28-29 are
                        ' discarded. Codes 93-94 keep their details solely under the mode flag,
                        ' and there is no customer-count sign fix or CSV output.
                        Case C_MAEUKE_GOUKEI

                            '売上Ｔデータセット
                            Call subSetGoukeiData_MA(CsvIN, mlstT_MA)

                            '売上Ｍに異常がなければ、インサートする。
                            If Trim(CsvIN(12)) = "0" Then

                                ' The slip code comes from gobjTRTZ, so subSetGoukeiData_MA must
                                ' populate it before this line.
                                intKUBN = gobjTRTZ.mudtKey.intKUBN
                                intLastIndex = mlstT_MA.Count - 1
                                Rem 取消の場合に例外処理が必要
                                Rem 売掛返品-除外
                                Rem 現金返品-除外
                                Rem クレジット返品-除外
                                '売掛返品の場合、Tはマイナス。
                                Rem 現金返品の場合、Tはマイナス。
                                Rem クレジット返品の場合、Tはマイナス。
                                If (intKUBN >= 28 And intKUBN <= 29) Then
                                    mlstT_MA.RemoveAt(intLastIndex)
                                    mlstM_MA.Clear()
                                    mlstBara_MA.Clear()
                                ElseIf (intKUBN >= 93 And intKUBN <= 94) Then
                                    If gint取消区分の明細Mode = 0 Then
                                        mlstM_MA.Clear()
                                        mlstBara_MA.Clear()
                                    End If
                                Else
                                    ' The same move-last-to-front step as on the sales path.
                                    mlstT_MA.Insert(0, mlstT_MA(intLastIndex))
                                    mlstT_MA.RemoveAt(intLastIndex + 1)
                                End If

                                If intKUBN = 29 Then
                                    ' fncWeather keys EIGYO by gobjURTZ.mudtKey; this slip's key is in gobjTRTZ.
                                    gobjURTZ.mudtKey = clsURTZ.ClsURTZ.CopyFields(Of clsURTZ.ClsURTZ.Data_Key)(gobjTRTZ.mudtKey)
                                    intBangou = fncWeather(strFileName, mlstT_MA(0).intDKUBN)
                                    mlstM_MA.Clear()
                                    mlstBara_MA.Clear()
                                    mlstT_MA.Clear()
                                Else

                                    'M,T Insert / テーブルから最新を取得し、LIST変数を更新
                                    intBangou = fncCheckExistsInsert_MA(strFileName, mlstM_MA, mlstBara_MA, mlstT_MA)

                                End If

                                ' Results are combined exactly as on the sales path, into the same
                                ' intRes and intCountTotal.
                                If intBangou < 0 Then
                                    intRes = 9
                                Else
                                    intCountTotal += intBangou
                                End If

                            End If

                    End Select

                Catch ex As Exception
                    ' Any exception marks the file as failed, and the loop goes on. Lists are not
                    ' cleared here, so rows already collected stay for the next total row.
                    blnERR = True
                    Write_Log("ToDBfromPos", "■レジ売上処理 読取異常  " & strFileName & "  " & ex.Message)
                End Try

            End While

        End Using

        ' IIf returns Object, which is converted to Integer on return. A read error takes
        ' precedence over an insert failure.
        Return IIf(blnERR, 1, intRes)

    End Function


    '*****************************************************************************************
    '機能：天気更新
    '   ：売上データＳＴＡＲＴＤＡＴＥ時点のデータを更新する
    '*****************************************************************************************
    Private Function fncWeather(ByVal strFileForLog As String, ByVal intCode As Integer) As Integer

        ' intcount starts at -1 so that a failed count query, or a path that writes nothing, ends
        ' up logged as a failure.
        Dim blnExists As Boolean = False
        Dim intcount As Integer
        Dim objEIGYO As clsEIGYO.mclsEIGYO

        Dim strLogMsg As String
        Dim strMessage As String

        Dim pstrSQL As String = ""
        intcount = -1
        strLogMsg = ""
        strMessage = ""
        objEIGYO = New clsEIGYO.mclsEIGYO

        ' Looks up the business-day row for the current company, store and slip start date taken
        ' from gobjURTZ's key.
        pstrSQL &= " select COUNT(*) from EIGYO"
        pstrSQL &= " where "
        pstrSQL &= "     KAISYA = " & gintNowKaisya.ToString
        pstrSQL &= " and TENPO  = " & gobjURTZ.mudtKey.intTENPO.ToString
        pstrSQL &= " and YMD    = " & gobjURTZ.mudtKey.intS_DATE.ToString
        intcount = fncExecuteRead(pstrSQL)

        ' A missing row is created first. If the query finds more than one row, nothing is created
        ' or updated and that count is returned.
        If intcount = 0 Then
            Rem データが存在しない場合、新規作成
            With objEIGYO
                .mintKAISYA = gintNowKaisya
                .mintTENPO = gobjURTZ.mudtKey.intTENPO
                .mintYMD = gobjURTZ.mudtKey.intS_DATE
                .mstrYOUBI = GetDayOfWeek(.mintYMD)
                .mintTNMTNO = gintIni端末
                .mstrPGMID = gstrPGMID
                .mcnnMate = gobjCommDB.mcnnMate
                .mobjcommDB = gobjCommDB

                If .mstrYOUBI = "" Then
                    '曜日取得出来ず
                    strMessage = "■曜日変換 Failure  日付: " & .mintYMD.ToString
                    Call Write_Log("fncWeather", strMessage)
                End If
            End With
            objEIGYO.sub_Clear_All()

            ' If creation fails, blnExists stays False and the update is skipped, so the function
            ' returns 0.
            blnExists = objEIGYO.Fnc新規作成()

        ElseIf intcount = 1 Then

            ' An existing single row is updated as is. intcount stays 1 even if the UPDATE below
            ' affects no rows.
            blnExists = True

        End If
        ' The weather code and the modification stamps are applied to the same key that was
        ' counted above.
        If blnExists Then
            pstrSQL = ""
            pstrSQL &= " update  EIGYO set "
            pstrSQL &= " TENKICD1 = " & intCode.ToString
            ' Dates and times are written as unquoted numeric literals in yyyyMMdd and HHmmss
            ' form.
            pstrSQL &= ",HENDATE = " & Now.ToString("yyyyMMdd")
            pstrSQL &= ",KOSDATE = " & Now.ToString("yyyyMMdd")
            pstrSQL &= ",KOSTIME = " & Now.ToString("HHmmss")
            pstrSQL &= ", TNMTNO = " & gintIni端末.ToString
            pstrSQL &= ", PGMID  = '" & gstrPGMID & "'"
            pstrSQL &= " where "
            pstrSQL &= "     KAISYA = " & gintNowKaisya.ToString
            pstrSQL &= " and TENPO  = " & gobjURTZ.mudtKey.intTENPO.ToString
            pstrSQL &= " and YMD    = " & gobjURTZ.mudtKey.intS_DATE.ToString

            ' intcount becomes 1 only when at least one row changes. For a newly created row, this
            ' is the only way the result reaches 1.
            If fncExecuteNonQuery(pstrSQL) > 0 Then
                intcount = 1
            End If

        End If

        '書込ログ
        If intcount = 1 Then
            ' Success and failure messages carry the same slip, register and file details, and
            ' differ only in their prefix.
            strMessage = "○天気 書込成功。"
            strLogMsg = "    伝票番号=" & gobjURTZ.mudtKey.intDENP.ToString & _
                        "    レジ番号=" & gobjURTZ.mudtKey.intREGNO.ToString & _
                        "    ﾌｧｲﾙ名=" & strFileForLog
        Else
            strMessage = "■天気 書込失敗。"
            strLogMsg = "    伝票番号=" & gobjURTZ.mudtKey.intDENP.ToString & _
                        "    レジ番号=" & gobjURTZ.mudtKey.intREGNO.ToString & _
                        "    ﾌｧｲﾙ名=" & strFileForLog

        End If

        Call Write_Log("fncWeather", strMessage & strLogMsg)
        ' 1 means success. Any other value is the row count that was read, or -1.
        Return intcount

    End Function


    ''' <summary>
    ''' Returns the Japanese single-character weekday for an eight-digit yyyyMMdd integer, or an
    ''' empty string when the value cannot be parsed.
    ''' </summary>
    Private Function GetDayOfWeek(ByVal intYYYYMMDD As Integer) As String

        Try
            Dim mdtWark As Date
            Dim intYoubi As Integer
            ' The numeric format inserts slashes between the year, month and day digits. A
            ' seven-digit value gets a leading zero, and an impossible date makes CDate throw,
            ' which the Catch turns into an empty string.
            mdtWark = CDate(intYYYYMMDD.ToString("0000/00/00"))
            intYoubi = CInt(mdtWark.DayOfWeek)

            ' The array is indexed by DayOfWeek, which runs from Sunday as 0 to Saturday as 6, so
            ' the order must stay Sunday first.
            Dim youbi() As String = {"日", "月", "火", "水", "木", "金", "土"}
            Return youbi(intYoubi)
        Catch ex As Exception
            Return ""
        End Try

    End Function


End Module
