Imports Oracle.DataAccess.Client

Namespace Global.clsSYOHN

    ''' <summary>
    ''' 商品マスター(SYOHN)と商品送信ファイル(SSYOHN)。1行バッファ mudtSYOHN(0) を読み書きする。
    ''' mintSyohnTenpoLock = 1 (SNAME 999/40 商品単独登録) のとき、商品は会社共通で店舗 0 に置かれる。
    ''' </summary>
    Public Class mclsSYOHN

        ''' <summary>
        ''' SYOHN の1行。項目の並びは mstrCols (列番号) と同じ。EffectiveTaxNo1/2/D は読込時に
        ''' TAXNO/TAXNO2/TAXNO_D から決まる適用税分類 (部門と同じ: TAXNO が 0 なら 1、TAXNO2・TAXNO_D が
        ''' 0 なら EffectiveTaxNo1)。
        ''' </summary>
        Public Structure Data
            Public mintKAISYA As Integer        ' 0 会社
            Public mintTENPO As Integer         ' 1 店舗
            Public mlngCD As Long               ' 2 商品コード
            Public mlngSCD As Long              ' 3 小コード
            Public mstrNM As String             ' 4 商品名
            Public mstrKANA As String           ' 5 商品名カナ
            Public mintBUMON As Integer         ' 6 部門
            Public mintCLASS As Integer         ' 7 クラス
            Public mintMAKER As Integer         ' 8 メーカー
            Public mintSIIRE As Integer         ' 9 仕入先
            Public mintKISETU As Integer        '10 季節
            Public mstrHINBAN As String         '11 品番
            Public mintHINBAN_N As Integer      '12 品番区分
            Public mstrCOLOR As String          '13 カラー
            Public mintCOLOR_N As Integer       '14 カラー区分
            Public mstrSSIZE As String          '15 サイズ
            Public mintCOLONO As Integer        '16 カラーNO
            Public mintSIZENO As Integer        '17 サイズNO
            Public mintKIKAKCD1 As Integer      '18 規格1
            Public mintKIKAKCD2 As Integer      '19 規格2
            Public mintKIKAKCD3 As Integer      '20 規格3
            Public mintKIKAKCD4 As Integer      '21 規格4
            Public mintKIKAKCD5 As Integer      '22 規格5
            Public mintKIKAKCD6 As Integer      '23 規格6
            Public mintHINKUBN1 As Integer      '24 品区分1
            Public mintHINKUBN2 As Integer      '25 品区分2
            Public mintURITAX As Integer        '26 課税区分(売上)
            Public mintSIRTAX As Integer        '27 課税区分(仕入)
            Public mintTAXNO As Integer         '28 税分類1
            Public mintTAXNO2 As Integer        '29 税分類2
            Public mintTAXNO_D As Integer       '30 税分類(原価)
            Public mdecDKIN As Decimal          '31 原単価(税抜)
            Public mdecDKINS As Decimal         '32 原単価(税込)
            Public mdecUKIN As Decimal          '33 売単価(税抜)   ← mbln有効(33)
            Public mdecUKINS As Decimal         '34 売単価(税込)   ← mbln有効(34)
            Public mdecUKIN_K2 As Decimal       '35 売単価2(税抜)
            Public mdecUKINS_K2 As Decimal      '36 売単価2(税込)
            Public mdecTEIKA As Decimal         '37 定価
            Public mdecTUKIN As Decimal         '38 積送金額
            Public mintGENKA As Integer         '39 原価区分
            Public mdecKUKIN1 As Decimal        '40 区分売価1
            Public mdecKUKIN2 As Decimal        '41 区分売価2
            Public mdecKUKIN3 As Decimal        '42 区分売価3
            Public mintITAK As Integer          '43 委託区分
            Public mintNKUBN1 As Integer        '44 値札区分
            Public mintNKUBN2 As Integer        '45 値下区分
            Public mdecNBRITU As Decimal        '46 値下率
            Public mintMENKUBN As Integer       '47 免税区分
            Public mintMIX As Integer           '48 ミックス
            Public mintPBAISU As Integer        '49 ポイント倍数
            Public mintSETKUB As Integer        '50 セット区分
            Public mintMKUBN As Integer         '51 値段区分
            Public mintPRES As Integer          '52 プレゼント区分
            Public mintFPOINT As Integer        '53 ポイント
            Public mintTANI As Integer          '54 単位
            Public mdecIRISUU As Decimal        '55 入数
            Public mintSSDATE As Integer        '56 販売開始日
            Public mlngTANTO As Long            '57 担当者
            Public mintKINKYU As Integer        '58 緊急登録区分 (4 = 売上取込で作成)
            Public mstrOPEN1 As String          '59 予備
            Public mintSETDATE As Integer       '60 作成日
            Public mintHENDATE As Integer       '61 変更日
            Public mintDELDATE As Integer       '62 削除日 (≠0 は削除済)
            Public mintKOSDATE As Integer       '63 更新日
            Public mintKOSTIME As Integer       '64 更新時刻
            Public mintTNMTNO As Integer        '65 端末
            Public mstrPGMID As String          '66 プログラム
            ''' <summary>
            ''' These three are not in mstrCols, so they are never written to SYOHN or SSYOHN; only
            ''' subEffective sets them, after a read or a successful insert.
            ''' </summary>
            Public EffectiveTaxNo1 As Integer
            Public EffectiveTaxNo2 As Integer
            Public EffectiveTaxNoD As Integer
        End Structure

        ' SYOHN の列。添字が mbln有効 の番号 (33 = UKIN, 34 = UKINS)。60 以降は更新情報。
        Private Shared ReadOnly mstrCols() As String = {
            "KAISYA", "TENPO", "CD", "SCD", "NM", "KANA", "BUMON", "CLASS", "MAKER", "SIIRE",
            "KISETU", "HINBAN", "HINBAN_N", "COLOR", "COLOR_N", "SSIZE", "COLONO", "SIZENO", "KIKAKCD1", "KIKAKCD2",
            "KIKAKCD3", "KIKAKCD4", "KIKAKCD5", "KIKAKCD6", "HINKUBN1", "HINKUBN2", "URITAX", "SIRTAX", "TAXNO", "TAXNO2",
            "TAXNO_D", "DKIN", "DKINS", "UKIN", "UKINS", "UKIN_K2", "UKINS_K2", "TEIKA", "TUKIN", "GENKA",
            "KUKIN1", "KUKIN2", "KUKIN3", "ITAK", "NKUBN1", "NKUBN2", "NBRITU", "MENKUBN", "MIX", "PBAISU",
            "SETKUB", "MKUBN", "PRES", "FPOINT", "TANI", "IRISUU", "SSDATE", "TANTO", "KINKYU", "OPEN1",
            "SETDATE", "HENDATE", "DELDATE", "KOSDATE", "KOSTIME", "TNMTNO", "PGMID"}
        ''' <summary>
        ''' The update loop starts here, so KAISYA, TENPO and CD never appear in a SET clause and
        ''' only identify the row.
        ''' </summary>
        Private Const C_KEYS As Integer = 3             ' 0-2 はキー
        ''' <summary>
        ''' Columns from SETDATE on are left out of the flag loop; fnc商品_変更 writes HENDATE, KOSDATE,
        ''' KOSTIME, TNMTNO and PGMID itself and never changes SETDATE or DELDATE.
        ''' </summary>
        Private Const C_AUDIT As Integer = 60           ' 60 以降は更新情報

        ''' <summary>
        ''' Connection for every statement here; it has to be open before any method runs.
        ''' </summary>
        Public mcnnMate As OracleConnection
        Public mobjcommDB As clsCommDB.mclsCommDB
        ''' <summary>
        ''' One-row buffer: read, insert, update and the send file all use element 0, while fnc商品_削除
        ''' and fncSyohn_Check use the separate key fields.
        ''' </summary>
        Public mudtSYOHN() As Data
        ''' <summary>
        ''' The constructor sizes it to 67 flags indexed like mstrCols; only indexes 3 to 59 have
        ''' any effect in fnc商品_変更.
        ''' </summary>
        Public mbln有効() As Boolean                    ' fnc商品_変更 で更新する列 (列番号)

        ''' <summary>
        ''' mintKaisya, mintTenpo and mlngCd are also the key of fncSyohn_Check, kept apart from
        ''' mudtSYOHN(0).
        ''' </summary>
        Public mintKaisya As Integer                    ' fnc商品_削除 のキー
        Public mintTenpo As Integer
        Public mlngCd As Long

        ''' <summary>
        ''' Read by fncTenpo on every keyed statement; any value other than 1 leaves the store code
        ''' as given.
        ''' </summary>
        Public mintSyohnTenpoLock As Integer            ' 1 = 商品は店舗 0 (会社共通)
        Public mintSyohnPR_TNMTNO As Integer            ' 送信ファイル: 端末
        Public mstrSyohnPR_PGMID As String = ""         ' 送信ファイル: プログラム
        Public mlngSyohnPR_TANTO As Long                ' 送信ファイル: 担当者
        ''' <summary>
        ''' For the send row only 0 matters: it gives DELFLAG 1, and 1, 2 and 3 all give DELFLAG 0.
        ''' </summary>
        Public mintSyohnPR_Mode As Integer              ' 送信ファイル: 0 削除 1 取消(新規) 2 変更 3 新規

        ''' <summary>
        ''' Element 0 exists from construction, so callers can fill the key before fnc商品_get or
        ''' fnc商品_新規.
        ''' </summary>
        Public Sub New()
            mudtSYOHN = New Data(0) {}
            mbln有効 = New Boolean(mstrCols.Length - 1) {}
        End Sub

        ''' <summary>
        ''' バッファを1行(要素 0)だけのクリアした状態にする。
        ''' </summary>
        Public Sub sub商品_Clear_All()
            ' A fresh array resets every field, key included, to 0 and strings to Nothing, so the
            ' key has to be set again before the next read.
            mudtSYOHN = New Data(0) {}
        End Sub

        ''' <summary>
        ''' mudtSYOHN(0) の KAISYA・TENPO・CD で読み、見つかれば要素 0 に全項目を入れて True。
        ''' 無い時・エラーの時は False (要素 0 はそのまま)。
        ''' </summary>
        Public Function fnc商品_get() As Boolean
            ' Columns are selected in mstrCols order because subSetRow reads them by ordinal, not
            ' by name.
            Dim strSQL As String = "SELECT " & String.Join(",", mstrCols) & " FROM SYOHN" &
                                   " WHERE KAISYA = :KAISYA AND TENPO = :TENPO AND CD = :CD"
            Try
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    cmd.Parameters.Add("KAISYA", mudtSYOHN(0).mintKAISYA)
                    ' The store code goes through fncTenpo. Example: with mintSyohnTenpoLock 1 and
                    ' mintTENPO 5 the query uses TENPO 0, and subSetRow then writes 0 back into
                    ' element 0.
                    cmd.Parameters.Add("TENPO", fncTenpo(mudtSYOHN(0).mintTENPO))
                    cmd.Parameters.Add("CD", mudtSYOHN(0).mlngCD)
                    Using rdr As OracleDataReader = cmd.ExecuteReader()
                        ' No row returns False before subSetRow, so element 0 keeps what the
                        ' caller put there; the Using blocks still dispose reader and command.
                        If Not rdr.Read() Then Return False
                        ' Overwrites every field of element 0, the key included, and recomputes
                        ' the three effective tax numbers.
                        subSetRow(rdr, mudtSYOHN(0))
                    End Using
                End Using
                Return True
            Catch ex As Exception
                subLogErr("fnc商品_get", strSQL, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' mudtSYOHN(0) を新しい行として書き込む (作成日・更新日時は今、削除日 0)。
        ''' 成功すると要素 0 の EffectiveTaxNo1/2/D も読込時と同じに決める。
        ''' </summary>
        Public Function fnc商品_新規() As Boolean
            ' Works on a copy so the buffer stays untouched unless the insert succeeds.
            Dim udt As Data = mudtSYOHN(0)
            ' The stored TENPO is normalized too, so with the lock on the row is written under
            ' store 0 whatever the caller set.
            udt.mintTENPO = fncTenpo(udt.mintTENPO)
            ' KOSDATE copies this date; KOSTIME is HHmmss as an integer, so 09:05:07 becomes
            ' 90507.
            udt.mintSETDATE = CInt(Format(Now, "yyyyMMdd"))
            udt.mintHENDATE = 0
            udt.mintDELDATE = 0
            udt.mintKOSDATE = udt.mintSETDATE
            udt.mintKOSTIME = CInt(Format(Now, "HHmmss"))
            Dim objValues() As Object = fncValues(udt)
            Dim strNames As String = ""
            ' Builds :P0 to :P66, one placeholder per column in mstrCols order.
            For i As Integer = 0 To mstrCols.Length - 1
                strNames &= If(i = 0, "", ",") & ":P" & i.ToString
            Next
            Dim strSQL As String = "INSERT INTO SYOHN (" & String.Join(",", mstrCols) & ") VALUES (" & strNames & ")"
            Try
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    For i As Integer = 0 To mstrCols.Length - 1
                        ' Parameter Pi carries element i of fncValues, so both lists have to keep
                        ' matching mstrCols; ODP.NET binds by position unless BindByName is set.
                        cmd.Parameters.Add("P" & i.ToString, objValues(i))
                    Next
                    ' Anything other than exactly one inserted row returns False and leaves the
                    ' buffer unchanged.
                    If cmd.ExecuteNonQuery() <> 1 Then Return False
                End Using
                ' Only now is the normalized copy stored back, and subEffective recomputes the
                ' effective tax numbers from the TAXNO fields just written.
                mudtSYOHN(0) = udt
                subEffective(mudtSYOHN(0))
                Return True
            Catch ex As Exception
                subLogErr("fnc商品_新規", strSQL, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' mintKaisya・mintTenpo・mlngCd の行を消す。消した行があれば True。
        ''' </summary>
        Public Function fnc商品_削除() As Boolean
            ' Removes the row outright rather than setting DELDATE; the TENPO key goes through
            ' fncTenpo like the other statements.
            Dim strSQL As String = "DELETE FROM SYOHN WHERE KAISYA = :KAISYA AND TENPO = :TENPO AND CD = :CD"
            Try
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    cmd.Parameters.Add("KAISYA", mintKaisya)
                    cmd.Parameters.Add("TENPO", fncTenpo(mintTenpo))
                    cmd.Parameters.Add("CD", mlngCd)
                    Return cmd.ExecuteNonQuery() > 0
                End Using
            Catch ex As Exception
                subLogErr("fnc商品_削除", strSQL, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' mudtSYOHN(0) の KAISYA・TENPO・CD の行の、mbln有効(i) が True の列 i を要素 0 の値にし、
        ''' TNMTNO・PGMID (要素 0) と変更日・更新日時を書く。行が更新されれば True。
        ''' </summary>
        Public Function fnc商品_変更() As Boolean
            ' Values for all 67 columns are built once; only those whose flag is set get a
            ' parameter.
            Dim objValues() As Object = fncValues(mudtSYOHN(0))
            Dim strSQL As String = "UPDATE SYOHN SET"
            ' Each flagged column appends "COL = :Pi,", and the fixed TNMTNO clause that follows
            ' closes the trailing comma. Example: flags 33 and 34 give SET UKIN = :P33, UKINS =
            ' :P34, TNMTNO = :TNMTNO and so on; with no flag set only the audit columns change.
            For i As Integer = C_KEYS To C_AUDIT - 1
                ' The length test skips flags beyond the array when a caller has replaced mbln有効
                ' with a shorter one.
                If i < mbln有効.Length AndAlso mbln有効(i) Then
                    strSQL &= " " & mstrCols(i) & " = :P" & i.ToString & ","
                End If
            Next
            strSQL &= " TNMTNO = :TNMTNO, PGMID = :PGMID, HENDATE = :HENDATE, KOSDATE = :KOSDATE, KOSTIME = :KOSTIME" &
                      " WHERE KAISYA = :KAISYA AND TENPO = :TENPO AND CD = :CD"
            Try
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    ' Repeats the same test as the SQL loop so the parameters match the
                    ' placeholders one for one and in order.
                    For i As Integer = C_KEYS To C_AUDIT - 1
                        If i < mbln有効.Length AndAlso mbln有効(i) Then
                            cmd.Parameters.Add("P" & i.ToString, objValues(i))
                        End If
                    Next
                    cmd.Parameters.Add("TNMTNO", mudtSYOHN(0).mintTNMTNO)
                    cmd.Parameters.Add("PGMID", mudtSYOHN(0).mstrPGMID)
                    ' Unlike fnc商品_新規, which stores HENDATE 0, an update sets HENDATE to today as
                    ' yyyyMMdd.
                    cmd.Parameters.Add("HENDATE", CInt(Format(Now, "yyyyMMdd")))
                    cmd.Parameters.Add("KOSDATE", CInt(Format(Now, "yyyyMMdd")))
                    cmd.Parameters.Add("KOSTIME", CInt(Format(Now, "HHmmss")))
                    cmd.Parameters.Add("KAISYA", mudtSYOHN(0).mintKAISYA)
                    ' The key comes from element 0 after fncTenpo; True means at least one row
                    ' matched.
                    cmd.Parameters.Add("TENPO", fncTenpo(mudtSYOHN(0).mintTENPO))
                    cmd.Parameters.Add("CD", mudtSYOHN(0).mlngCD)
                    Return cmd.ExecuteNonQuery() > 0
                End Using
            Catch ex As Exception
                subLogErr("fnc商品_変更", strSQL, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' mudtSYOHN(0) の商品の送信行を SSYOHN に1行書く。DELFLAG は mintSyohnPR_Mode が 0 (削除) なら 1、
        ''' ほかは 0 (登録・変更)。PGMID は mstrSyohnPR_PGMID。配信処理が次の回にこの会社・店舗の行として送る。
        ''' 引数は使わない (呼出元は 1)。
        ''' </summary>
        Public Function Fnc送信商品ファイル処理(ByVal intMode As Integer) As Boolean
            ' SSYOHN receives a subset of the SYOHN columns plus PGMID and DELFLAG; columns such
            ' as SIIRE, TAXNO_D and the KIKAKCD codes are not sent.
            Dim strSQL As String = "INSERT INTO SSYOHN (KAISYA, TENPO, PGMID, DELFLAG, CD, SCD, BUMON, CLASS, MAKER, KISETU," &
                " URITAX, DKIN, DKINS, UKIN, UKINS, ITAK, NKUBN1, MENKUBN, SSDATE, MIX, TEIKA, TUKIN, NBRITU, NKUBN2, PBAISU," &
                " NM, KANA, HINBAN, COLOR, SSIZE, KUKIN1, KUKIN2, KUKIN3, MKUBN, FPOINT, TANI, IRISUU, COLONO, SIZENO," &
                " TAXNO, TAXNO2, UKIN_K2, UKINS_K2)" &
                " VALUES (:KAISYA, :TENPO, :PGMID, :DELFLAG, :CD, :SCD, :BUMON, :CLASS, :MAKER, :KISETU," &
                " :URITAX, :DKIN, :DKINS, :UKIN, :UKINS, :ITAK, :NKUBN1, :MENKUBN, :SSDATE, :MIX, :TEIKA, :TUKIN, :NBRITU, :NKUBN2, :PBAISU," &
                " :NM, :KANA, :HINBAN, :COLOR, :SSIZE, :KUKIN1, :KUKIN2, :KUKIN3, :MKUBN, :FPOINT, :TANI, :IRISUU, :COLONO, :SIZENO," &
                " :TAXNO, :TAXNO2, :UKIN_K2, :UKINS_K2)"
            Try
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    With mudtSYOHN(0)
                        cmd.Parameters.Add("KAISYA", .mintKAISYA)
                        cmd.Parameters.Add("TENPO", fncTenpo(.mintTENPO))
                        ' PGMID comes from mstrSyohnPR_PGMID, not from element 0.
                        cmd.Parameters.Add("PGMID", mstrSyohnPR_PGMID)
                        ' Example: mode 0 writes DELFLAG 1; modes 1, 2 and 3 write 0.
                        cmd.Parameters.Add("DELFLAG", If(mintSyohnPR_Mode = 0, 1, 0))
                        cmd.Parameters.Add("CD", .mlngCD)
                        cmd.Parameters.Add("SCD", .mlngSCD)
                        cmd.Parameters.Add("BUMON", .mintBUMON)
                        cmd.Parameters.Add("CLASS", .mintCLASS)
                        cmd.Parameters.Add("MAKER", .mintMAKER)
                        cmd.Parameters.Add("KISETU", .mintKISETU)
                        cmd.Parameters.Add("URITAX", .mintURITAX)
                        cmd.Parameters.Add("DKIN", .mdecDKIN)
                        cmd.Parameters.Add("DKINS", .mdecDKINS)
                        cmd.Parameters.Add("UKIN", .mdecUKIN)
                        cmd.Parameters.Add("UKINS", .mdecUKINS)
                        cmd.Parameters.Add("ITAK", .mintITAK)
                        cmd.Parameters.Add("NKUBN1", .mintNKUBN1)
                        cmd.Parameters.Add("MENKUBN", .mintMENKUBN)
                        cmd.Parameters.Add("SSDATE", .mintSSDATE)
                        cmd.Parameters.Add("MIX", .mintMIX)
                        cmd.Parameters.Add("TEIKA", .mdecTEIKA)
                        cmd.Parameters.Add("TUKIN", .mdecTUKIN)
                        cmd.Parameters.Add("NBRITU", .mdecNBRITU)
                        cmd.Parameters.Add("NKUBN2", .mintNKUBN2)
                        cmd.Parameters.Add("PBAISU", .mintPBAISU)
                        cmd.Parameters.Add("NM", .mstrNM)
                        cmd.Parameters.Add("KANA", .mstrKANA)
                        cmd.Parameters.Add("HINBAN", .mstrHINBAN)
                        cmd.Parameters.Add("COLOR", .mstrCOLOR)
                        cmd.Parameters.Add("SSIZE", .mstrSSIZE)
                        cmd.Parameters.Add("KUKIN1", .mdecKUKIN1)
                        cmd.Parameters.Add("KUKIN2", .mdecKUKIN2)
                        cmd.Parameters.Add("KUKIN3", .mdecKUKIN3)
                        cmd.Parameters.Add("MKUBN", .mintMKUBN)
                        cmd.Parameters.Add("FPOINT", .mintFPOINT)
                        cmd.Parameters.Add("TANI", .mintTANI)
                        cmd.Parameters.Add("IRISUU", .mdecIRISUU)
                        cmd.Parameters.Add("COLONO", .mintCOLONO)
                        cmd.Parameters.Add("SIZENO", .mintSIZENO)
                        cmd.Parameters.Add("TAXNO", .mintTAXNO)
                        cmd.Parameters.Add("TAXNO2", .mintTAXNO2)
                        cmd.Parameters.Add("UKIN_K2", .mdecUKIN_K2)
                        cmd.Parameters.Add("UKINS_K2", .mdecUKINS_K2)
                    End With
                    ' True only when exactly one row went in; each call inserts a new row, so
                    ' repeated calls for one product add several rows.
                    Return cmd.ExecuteNonQuery() = 1
                End Using
            Catch ex As Exception
                subLogErr("Fnc送信商品ファイル処理", strSQL, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' mintKaisya・mintTenpo・mlngCd の商品が削除されずにあれば True。
        ''' </summary>
        Public Function fncSyohn_Check() As Boolean
            ' Counts instead of reading the row, and a row with a nonzero DELDATE counts as
            ' absent.
            Dim strSQL As String = "SELECT COUNT(*) FROM SYOHN WHERE KAISYA = :KAISYA AND TENPO = :TENPO AND CD = :CD AND DELDATE = 0"
            Try
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    cmd.Parameters.Add("KAISYA", mintKaisya)
                    cmd.Parameters.Add("TENPO", fncTenpo(mintTenpo))
                    cmd.Parameters.Add("CD", mlngCd)
                    ' CInt converts the numeric COUNT result; an error also returns False, the
                    ' same as not found.
                    Return CInt(cmd.ExecuteScalar()) > 0
                End Using
            Catch ex As Exception
                subLogErr("fncSyohn_Check", strSQL, ex)
                Return False
            End Try
        End Function

        ' 商品単独登録 (mintSyohnTenpoLock = 1) では商品はすべて店舗 0。
        Private Function fncTenpo(ByVal intTenpo As Integer) As Integer
            ' Example: with the lock at 1, store 7 becomes 0; with the lock at 0 or 2 it stays 7.
            If mintSyohnTenpoLock = 1 Then Return 0
            Return intTenpo
        End Function

        ''' <summary>
        ''' Example: TAXNO 0, TAXNO2 0 and TAXNO_D 3 give 1, 1 and 3; TAXNO 2 with the other two at
        ''' 0 gives 2, 2 and 2. EffectiveTaxNo1 is resolved first because the other two fall back to
        ''' it.
        ''' </summary>
        Private Shared Sub subEffective(ByRef udt As Data)
            udt.EffectiveTaxNo1 = If(udt.mintTAXNO = 0, 1, udt.mintTAXNO)
            udt.EffectiveTaxNo2 = If(udt.mintTAXNO2 = 0, udt.EffectiveTaxNo1, udt.mintTAXNO2)
            udt.EffectiveTaxNoD = If(udt.mintTAXNO_D = 0, udt.EffectiveTaxNo1, udt.mintTAXNO_D)
        End Sub

        ' mstrCols の順の値
        Private Shared Function fncValues(ByVal d As Data) As Object()
            ' Positions have to line up with mstrCols because INSERT and UPDATE both bind :Pi to
            ' element i; adding a column means changing this list, mstrCols and subSetRow
            ' together.
            Return New Object() {
                d.mintKAISYA, d.mintTENPO, d.mlngCD, d.mlngSCD, d.mstrNM, d.mstrKANA, d.mintBUMON, d.mintCLASS, d.mintMAKER, d.mintSIIRE,
                d.mintKISETU, d.mstrHINBAN, d.mintHINBAN_N, d.mstrCOLOR, d.mintCOLOR_N, d.mstrSSIZE, d.mintCOLONO, d.mintSIZENO, d.mintKIKAKCD1, d.mintKIKAKCD2,
                d.mintKIKAKCD3, d.mintKIKAKCD4, d.mintKIKAKCD5, d.mintKIKAKCD6, d.mintHINKUBN1, d.mintHINKUBN2, d.mintURITAX, d.mintSIRTAX, d.mintTAXNO, d.mintTAXNO2,
                d.mintTAXNO_D, d.mdecDKIN, d.mdecDKINS, d.mdecUKIN, d.mdecUKINS, d.mdecUKIN_K2, d.mdecUKINS_K2, d.mdecTEIKA, d.mdecTUKIN, d.mintGENKA,
                d.mdecKUKIN1, d.mdecKUKIN2, d.mdecKUKIN3, d.mintITAK, d.mintNKUBN1, d.mintNKUBN2, d.mdecNBRITU, d.mintMENKUBN, d.mintMIX, d.mintPBAISU,
                d.mintSETKUB, d.mintMKUBN, d.mintPRES, d.mintFPOINT, d.mintTANI, d.mdecIRISUU, d.mintSSDATE, d.mlngTANTO, d.mintKINKYU, d.mstrOPEN1,
                d.mintSETDATE, d.mintHENDATE, d.mintDELDATE, d.mintKOSDATE, d.mintKOSTIME, d.mintTNMTNO, d.mstrPGMID}
        End Function

        ' mstrCols の順に読んだ行を入れる
        Private Shared Sub subSetRow(ByVal r As OracleDataReader, ByRef d As Data)
            ' Reads by ordinal and relies on fnc商品_get selecting in mstrCols order; NULLs become 0
            ' or "" through the helpers.
            d.mintKAISYA = fncInt(r(0)) : d.mintTENPO = fncInt(r(1)) : d.mlngCD = fncLng(r(2)) : d.mlngSCD = fncLng(r(3))
            d.mstrNM = fncStr(r(4)) : d.mstrKANA = fncStr(r(5)) : d.mintBUMON = fncInt(r(6)) : d.mintCLASS = fncInt(r(7))
            d.mintMAKER = fncInt(r(8)) : d.mintSIIRE = fncInt(r(9)) : d.mintKISETU = fncInt(r(10)) : d.mstrHINBAN = fncStr(r(11))
            d.mintHINBAN_N = fncInt(r(12)) : d.mstrCOLOR = fncStr(r(13)) : d.mintCOLOR_N = fncInt(r(14)) : d.mstrSSIZE = fncStr(r(15))
            d.mintCOLONO = fncInt(r(16)) : d.mintSIZENO = fncInt(r(17))
            d.mintKIKAKCD1 = fncInt(r(18)) : d.mintKIKAKCD2 = fncInt(r(19)) : d.mintKIKAKCD3 = fncInt(r(20))
            d.mintKIKAKCD4 = fncInt(r(21)) : d.mintKIKAKCD5 = fncInt(r(22)) : d.mintKIKAKCD6 = fncInt(r(23))
            d.mintHINKUBN1 = fncInt(r(24)) : d.mintHINKUBN2 = fncInt(r(25)) : d.mintURITAX = fncInt(r(26)) : d.mintSIRTAX = fncInt(r(27))
            d.mintTAXNO = fncInt(r(28)) : d.mintTAXNO2 = fncInt(r(29)) : d.mintTAXNO_D = fncInt(r(30))
            d.mdecDKIN = fncDec(r(31)) : d.mdecDKINS = fncDec(r(32)) : d.mdecUKIN = fncDec(r(33)) : d.mdecUKINS = fncDec(r(34))
            d.mdecUKIN_K2 = fncDec(r(35)) : d.mdecUKINS_K2 = fncDec(r(36)) : d.mdecTEIKA = fncDec(r(37)) : d.mdecTUKIN = fncDec(r(38))
            d.mintGENKA = fncInt(r(39)) : d.mdecKUKIN1 = fncDec(r(40)) : d.mdecKUKIN2 = fncDec(r(41)) : d.mdecKUKIN3 = fncDec(r(42))
            d.mintITAK = fncInt(r(43)) : d.mintNKUBN1 = fncInt(r(44)) : d.mintNKUBN2 = fncInt(r(45)) : d.mdecNBRITU = fncDec(r(46))
            d.mintMENKUBN = fncInt(r(47)) : d.mintMIX = fncInt(r(48)) : d.mintPBAISU = fncInt(r(49)) : d.mintSETKUB = fncInt(r(50))
            d.mintMKUBN = fncInt(r(51)) : d.mintPRES = fncInt(r(52)) : d.mintFPOINT = fncInt(r(53)) : d.mintTANI = fncInt(r(54))
            d.mdecIRISUU = fncDec(r(55)) : d.mintSSDATE = fncInt(r(56)) : d.mlngTANTO = fncLng(r(57)) : d.mintKINKYU = fncInt(r(58))
            d.mstrOPEN1 = fncStr(r(59)) : d.mintSETDATE = fncInt(r(60)) : d.mintHENDATE = fncInt(r(61)) : d.mintDELDATE = fncInt(r(62))
            d.mintKOSDATE = fncInt(r(63)) : d.mintKOSTIME = fncInt(r(64)) : d.mintTNMTNO = fncInt(r(65)) : d.mstrPGMID = fncStr(r(66))
            ' Effective tax numbers are derived here so every read fills them.
            subEffective(d)
        End Sub

        Private Shared Function fncDec(ByVal v As Object) As Decimal
            ' NULL and Nothing become 0; any other value goes through CDec.
            If v Is Nothing OrElse IsDBNull(v) Then Return 0
            Return CDec(v)
        End Function

        Private Shared Function fncInt(ByVal v As Object) As Integer
            ' The Integer and Long helpers convert through Decimal and share its NULL handling;
            ' CInt on a fractional Decimal rounds half to even, so 2.5 becomes 2.
            Return CInt(fncDec(v))
        End Function

        Private Shared Function fncLng(ByVal v As Object) As Long
            Return CLng(fncDec(v))
        End Function

        Private Shared Function fncStr(ByVal v As Object) As String
            ' NULL becomes "", so string fields are never Nothing after a read.
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            Return CStr(v)
        End Function

        Private Sub subLogErr(ByVal strPGM As String, ByVal strSQL As String, ByVal ex As Exception)
            ' Prefixes the method name with "clsSYOHN." and logs nothing when mobjcommDB is unset.
            If mobjcommDB IsNot Nothing Then mobjcommDB.psbログ出力ERR("clsSYOHN." & strPGM, strSQL, ex)
        End Sub

    End Class

End Namespace
