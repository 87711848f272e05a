Imports Oracle.DataAccess.Client

Namespace Global.clsKMF

    ''' <summary>
    ''' 顧客マスター(KMF)と顧客送信ファイル(SKMF)。1行バッファ mudtKMF(0) を読み書きする。
    ''' 顧客は会社単位 (キー KAISYA・CD)。CCD は顧客カードのコード。
    ''' </summary>
    Public Class mclsKMF

        ''' <summary>
        ''' KMF の1行。項目の並びは mstrCols (列番号) と同じ。
        ''' </summary>
        Public Structure Data
            ''' <summary>
            ''' Any column change must be made in step in four places: this Structure, mstrCols,
            ''' fncValues and subSetRow, all of which rely on the same index order.
            ''' </summary>
            Public mintKAISYA As Integer        ' 0 会社
            ''' <summary>
            ''' CD identifies the row for Fnc送信顧客ファイル処理, while reads and updates look rows up by
            ''' KAISYA and CCD.
            ''' </summary>
            Public mlngCD As Long               ' 1 顧客番号
            Public mlngCCD As Long              ' 2 顧客コード(カード)
            Public mstrNM As String             ' 3 氏名
            Public mstrKANA As String           ' 4 カナ
            Public mintTENPO As Integer         ' 5 登録店舗
            Public mintCHIKU As Integer         ' 6 地区
            Public mlngTANTO As Long            ' 7 担当者
            Public mintNYUKAI As Integer        ' 8 入会日
            Public mintMARR As Integer          ' 9 未既婚
            Public mintSEX As Integer           '10 性別
            Public mintBIRTH As Integer         '11 生年月日
            Public mstrTEL As String            '12 電話
            Public mstrKEITAI As String         '13 携帯
            Public mstrFAX As String            '14 FAX
            Public mstrZIPCD As String          '15 郵便番号
            Public mstrADDR1 As String          '16 住所1
            Public mstrADDR2 As String          '17 住所2
            Public mstrADDR3 As String          '18 住所3
            Public mstrMAIL As String           '19 メール
            Public mstrMEMO As String           '20 メモ
            Public mintRANK As Integer          '21 ランク
            Public mintPRANK As Integer         '22 前回ランク
            Public mintMEIFLG As Integer        '23 名簿フラグ
            Public mintDMFLG As Integer         '24 DM区分
            Public mintSKUBN1 As Integer        '25 集計区分1
            Public mintSKUBN2 As Integer        '26 集計区分2
            Public mintSKUBN3 As Integer        '27 集計区分3
            Public mintSKUBN4 As Integer        '28 集計区分4
            Public mintSKUBN5 As Integer        '29 集計区分5
            Public mintPOINT As Integer         '30 ポイント残
            Public mintRPOINT As Integer        '31 累計ポイント
            Public mintUDATE As Integer         '32 最終利用日
            Public mintYUKODATE As Integer      '33 有効期限
            Public mintTYMD As Integer          '34 特典日
            Public mintTAXKUBN As Integer       '35 税区分
            Public mdecKAKERITU As Decimal      '36 掛率
            Public mdecNEBIKIRITU As Decimal    '37 値引率
            Public mintSIMEBI As Integer        '38 締日
            Public mintKAISYUTUKI As Integer    '39 回収月
            Public mintKAISYUBI As Integer      '40 回収日
            Public mintKAISYUKUBN As Integer    '41 回収方法
            Public mintSEIKYUKUBN As Integer    '42 請求区分
            Public mlngSEIKYUSAKI As Long       '43 請求先
            Public mdecGENDOGAKU As Decimal     '44 与信限度額
            Public mstrKINMUSAKI As String      '45 勤務先
            Public mstrKINMUTEL As String       '46 勤務先電話
            Public mintRAITEN As Integer        '47 来店回数
            Public mdecURIKEI As Decimal        '48 累計売上
            Public mintURIDATE As Integer       '49 最終売上日
            Public mintNYUDATE As Integer       '50 最終入金日
            Public mintZANDATE As Integer       '51 残高日
            Public mdecZENZAN As Decimal        '52 前回残
            Public mdecURIKIN As Decimal        '53 売上額
            Public mdecZEIKIN As Decimal        '54 消費税
            Public mdecHENPIN As Decimal        '55 返品
            Public mdecNEBIKI As Decimal        '56 値引
            Public mdecNYUKIN As Decimal        '57 入金
            Public mdecTYOSEI As Decimal        '58 調整
            Public mdecURIZAN As Decimal        '59 売掛残   ← mbln有効(59)
            Public mintSETDATE As Integer       '60 作成日
            Public mintHENDATE As Integer       '61 変更日
            ''' <summary>
            ''' A nonzero value marks a deleted customer; it sets DELFLAG in SKMF and orders the
            ''' lookup in fncRead.
            ''' </summary>
            Public mintDELDATE As Integer       '62 削除日
            Public mintKOSDATE As Integer       '63 更新日
            Public mintKOSTIME As Integer       '64 更新時刻
            Public mintTNMTNO As Integer        '65 端末
            Public mstrPGMID As String          '66 プログラム
        End Structure

        ' KMF の列。添字が mbln有効 の番号 (59 = URIZAN)。60 以降は更新情報。
        Private Shared ReadOnly mstrCols() As String = {
            "KAISYA", "CD", "CCD", "NM", "KANA", "TENPO", "CHIKU", "TANTO", "NYUKAI", "MARR",
            "SEX", "BIRTH", "TEL", "KEITAI", "FAX", "ZIPCD", "ADDR1", "ADDR2", "ADDR3", "MAIL",
            "MEMO", "RANK", "PRANK", "MEIFLG", "DMFLG", "SKUBN1", "SKUBN2", "SKUBN3", "SKUBN4", "SKUBN5",
            "POINT", "RPOINT", "UDATE", "YUKODATE", "TYMD", "TAXKUBN", "KAKERITU", "NEBIKIRITU", "SIMEBI", "KAISYUTUKI",
            "KAISYUBI", "KAISYUKUBN", "SEIKYUKUBN", "SEIKYUSAKI", "GENDOGAKU", "KINMUSAKI", "KINMUTEL", "RAITEN", "URIKEI", "URIDATE",
            "NYUDATE", "ZANDATE", "ZENZAN", "URIKIN", "ZEIKIN", "HENPIN", "NEBIKI", "NYUKIN", "TYOSEI", "URIZAN",
            "SETDATE", "HENDATE", "DELDATE", "KOSDATE", "KOSTIME", "TNMTNO", "PGMID"}
        ''' <summary>
        ''' fnc顧客_変更 starts its loop here, so the three key columns are never SET even when their
        ''' mbln有効 flags are True.
        ''' </summary>
        Private Const C_KEYS As Integer = 3             ' 0-2 はキー (KAISYA・CD・CCD)
        ''' <summary>
        ''' fnc顧客_変更 stops before this index, so flags 60 to 66 have no effect; the audit columns it
        ''' writes are set separately.
        ''' </summary>
        Private Const C_AUDIT As Integer = 60           ' 60 以降は更新情報

        ''' <summary>
        ''' Must be an open connection; no method here opens it.
        ''' </summary>
        Public mcnnMate As OracleConnection
        Public mobjcommDB As clsCommDB.mclsCommDB
        ''' <summary>
        ''' Created with one element, and the methods use element 0 only.
        ''' </summary>
        Public mudtKMF() As Data
        ''' <summary>
        ''' Holds one flag per mstrCols entry; the flags persist between calls, and sub顧客_Clear_All
        ''' does not reset them.
        ''' </summary>
        Public mbln有効() As Boolean                    ' fnc顧客_変更 で更新する列 (列番号)
        Public mintKaisya As Integer                    ' fncGetByCCD の会社

        Public Sub New()
            mudtKMF = New Data(0) {}
            ' The upper bound mstrCols.Length - 1 = 66 gives 67 flags, one per column index.
            mbln有効 = New Boolean(mstrCols.Length - 1) {}
        End Sub

        ''' <summary>
        ''' バッファを1行(要素 0)だけのクリアした状態にする。
        ''' </summary>
        Public Sub sub顧客_Clear_All()
            ' A new array replaces the old one, so numbers go to 0 and strings to Nothing; mbln有効
            ' is left as it was.
            mudtKMF = New Data(0) {}
        End Sub

        ''' <summary>
        ''' 会社 mintKaisya・顧客コード lngCCD の顧客を読み、見つかれば要素 0 に入れて True (mlngCD = 顧客番号)。
        ''' </summary>
        Public Function fncGetByCCD(ByVal lngCCD As Long) As Boolean
            ' The caller must set mintKaisya first; element 0 keeps its old contents when no row
            ' matches.
            Return fncRead(mintKaisya, lngCCD, "fncGetByCCD")
        End Function

        ''' <summary>
        ''' mudtKMF(0) の KAISYA・CCD の顧客を読み、見つかれば要素 0 に全項目を入れて True。
        ''' </summary>
        Public Function fnc顧客_get2() As Boolean
            ' The key fields of element 0 are read before fncRead overwrites the whole element
            ' with the found row.
            Return fncRead(mudtKMF(0).mintKAISYA, mudtKMF(0).mlngCCD, "fnc顧客_get2")
        End Function

        ''' <summary>
        ''' mudtKMF(0) を新しい行として書き込む (作成日・更新日時は今)。
        ''' </summary>
        Public Function fnc顧客_新規() As Boolean
            ' Works on a copy, so the buffer gains the new timestamps only after the insert
            ' succeeds.
            Dim udt As Data = mudtKMF(0)
            ' Stored as a yyyyMMdd integer; KOSDATE reuses the same value, while KOSTIME reads the
            ' clock again.
            udt.mintSETDATE = CInt(Format(Now, "yyyyMMdd"))
            udt.mintKOSDATE = udt.mintSETDATE
            udt.mintKOSTIME = CInt(Format(Now, "HHmmss"))
            Dim objValues() As Object = fncValues(udt)
            Dim strNames As String = ""
            ' Builds ":P0,:P1,...,:P66", one placeholder per column in mstrCols order.
            For i As Integer = 0 To mstrCols.Length - 1
                strNames &= If(i = 0, "", ",") & ":P" & i.ToString
            Next
            ' Column names are joined from mstrCols, so the column list and the placeholders have
            ' the same count and order.
            Dim strSQL As String = "INSERT INTO KMF (" & String.Join(",", mstrCols) & ") VALUES (" & strNames & ")"
            Try
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    For i As Integer = 0 To mstrCols.Length - 1
                        ' Names P0 to P66 are added in the same order as the placeholders, as
                        ' positional binding requires.
                        cmd.Parameters.Add("P" & i.ToString, objValues(i))
                    Next
                    ' Any count other than 1 returns False without touching the buffer.
                    If cmd.ExecuteNonQuery() <> 1 Then Return False
                End Using
                ' Stores the copy, now carrying SETDATE, KOSDATE and KOSTIME, back into element 0.
                mudtKMF(0) = udt
                Return True
            Catch ex As Exception
                subLogErr("fnc顧客_新規", strSQL, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' mudtKMF(0) の KAISYA・CCD の顧客の、mbln有効(i) が True の列 i を要素 0 の値にし、
        ''' TNMTNO・PGMID (要素 0) と変更日・更新日時を書く。行が更新されれば True。
        ''' </summary>
        Public Function fnc顧客_変更() As Boolean
            ' All 67 values are boxed from element 0, though only the flagged columns from 3 to 59
            ' are used.
            Dim objValues() As Object = fncValues(mudtKMF(0))
            Dim strSQL As String = "UPDATE KMF SET"
            ' With flags 3 and 21 set, the text becomes "UPDATE KMF SET NM = :P3, RANK = :P21,
            ' TNMTNO = ...". The trailing comma is always followed by the fixed audit assignments
            ' appended below, and with no flags set only those are written.
            For i As Integer = C_KEYS To C_AUDIT - 1
                ' The length check lets a shorter mbln有効 array assigned by a caller skip the
                ' missing indexes instead of throwing.
                If i < mbln有効.Length AndAlso mbln有効(i) Then
                    strSQL &= " " & mstrCols(i) & " = :P" & i.ToString & ","
                End If
            Next
            strSQL &= " TNMTNO = :TNMTNO, PGMID = :PGMID, HENDATE = :HENDATE, KOSDATE = :KOSDATE, KOSTIME = :KOSTIME" &
                      " WHERE KAISYA = :KAISYA AND CCD = :CCD"
            Try
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    ' Repeats the exact condition of the loop above, so parameters line up one for
                    ' one with the placeholders.
                    For i As Integer = C_KEYS To C_AUDIT - 1
                        If i < mbln有効.Length AndAlso mbln有効(i) Then
                            cmd.Parameters.Add("P" & i.ToString, objValues(i))
                        End If
                    Next
                    ' TNMTNO and PGMID come from element 0 whatever their flags say.
                    cmd.Parameters.Add("TNMTNO", mudtKMF(0).mintTNMTNO)
                    cmd.Parameters.Add("PGMID", mudtKMF(0).mstrPGMID)
                    ' HENDATE and KOSDATE are written from the local clock, not from the buffer's
                    ' own date fields.
                    cmd.Parameters.Add("HENDATE", CInt(Format(Now, "yyyyMMdd")))
                    cmd.Parameters.Add("KOSDATE", CInt(Format(Now, "yyyyMMdd")))
                    cmd.Parameters.Add("KOSTIME", CInt(Format(Now, "HHmmss")))
                    ' Rows are matched on KAISYA and CCD rather than CD, so every row sharing the
                    ' card code is updated, and True means at least one was.
                    cmd.Parameters.Add("KAISYA", mudtKMF(0).mintKAISYA)
                    cmd.Parameters.Add("CCD", mudtKMF(0).mlngCCD)
                    Return cmd.ExecuteNonQuery() > 0
                End Using
            Catch ex As Exception
                subLogErr("fnc顧客_変更", strSQL, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' mudtKMF(0) の KAISYA・CD の顧客を KMF から SKMF (顧客送信) に1行写す。DELFLAG は削除済 (DELDATE≠0)
        ''' なら 1、ほかは 0。PGMID は KMF の行のもの。配信処理が次の回にこの会社の行として送る。
        ''' 引数は使わない (呼出元は 1)。
        ''' </summary>
        Public Function Fnc送信顧客ファイル処理(ByVal intMode As Integer) As Boolean
            ' Copies straight from the stored KMF row inside the database, so unsaved buffer
            ' changes are not sent; only KAISYA and CD are taken from element 0.
            Dim strSQL As String = "INSERT INTO SKMF (KAISYA, PGMID, DELFLAG, CD, CHIKU, TENPO, TANTO, NYUKAI, RANK, MEIFLG," &
                " POINT, UDATE, PRANK, YUKODATE, DMFLG, TYMD, SKUBN3, KANA, TEL, NM, ZIPCD, ADDR1, ADDR2, KEITAI, MEMO)" &
                " SELECT KAISYA, PGMID, CASE WHEN NVL(DELDATE, 0) <> 0 THEN 1 ELSE 0 END, CD, CHIKU, TENPO, TANTO, NYUKAI, RANK, MEIFLG," &
                " POINT, UDATE, PRANK, YUKODATE, DMFLG, TYMD, SKUBN3, KANA, TEL, NM, ZIPCD, ADDR1, ADDR2, KEITAI, MEMO" &
                " FROM KMF WHERE KAISYA = :KAISYA AND CD = :CD"
            Try
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    cmd.Parameters.Add("KAISYA", mudtKMF(0).mintKAISYA)
                    cmd.Parameters.Add("CD", mudtKMF(0).mlngCD)
                    ' When no KMF row has this KAISYA and CD, nothing is inserted and False is
                    ' returned without an exception.
                    Return cmd.ExecuteNonQuery() > 0
                End Using
            Catch ex As Exception
                subLogErr("Fnc送信顧客ファイル処理", strSQL, ex)
                Return False
            End Try
        End Function

        ' 会社・顧客コードで読む
        Private Function fncRead(ByVal intKaisya As Integer, ByVal lngCCD As Long, ByVal strPGM As String) As Boolean
            ' The column list is mstrCols in order, which subSetRow depends on when reading by
            ' ordinal. If several rows share a card code, the first by DELDATE and then CD is
            ' used; for example, a row with DELDATE 0 comes before rows carrying a larger delete
            ' date.
            Dim strSQL As String = "SELECT " & String.Join(",", mstrCols) & " FROM KMF WHERE KAISYA = :KAISYA AND CCD = :CCD ORDER BY DELDATE, CD"
            Try
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    cmd.Parameters.Add("KAISYA", intKaisya)
                    cmd.Parameters.Add("CCD", lngCCD)
                    Using rdr As OracleDataReader = cmd.ExecuteReader()
                        ' No match leaves element 0 unchanged and returns False.
                        If Not rdr.Read() Then Return False
                        ' Fills mudtKMF(0) in place through ByRef; if a conversion throws
                        ' part-way, the fields already set stay overwritten and False is returned.
                        subSetRow(rdr, mudtKMF(0))
                    End Using
                End Using
                Return True
            Catch ex As Exception
                ' strPGM only names the public caller in the log entry.
                subLogErr(strPGM, strSQL, ex)
                Return False
            End Try
        End Function

        ' mstrCols の順の値
        Private Shared Function fncValues(ByVal d As Data) As Object()
            ' Boxed in mstrCols order, so index i must hold the value for column mstrCols(i).
            Return New Object() {
                d.mintKAISYA, d.mlngCD, d.mlngCCD, d.mstrNM, d.mstrKANA, d.mintTENPO, d.mintCHIKU, d.mlngTANTO, d.mintNYUKAI, d.mintMARR,
                d.mintSEX, d.mintBIRTH, d.mstrTEL, d.mstrKEITAI, d.mstrFAX, d.mstrZIPCD, d.mstrADDR1, d.mstrADDR2, d.mstrADDR3, d.mstrMAIL,
                d.mstrMEMO, d.mintRANK, d.mintPRANK, d.mintMEIFLG, d.mintDMFLG, d.mintSKUBN1, d.mintSKUBN2, d.mintSKUBN3, d.mintSKUBN4, d.mintSKUBN5,
                d.mintPOINT, d.mintRPOINT, d.mintUDATE, d.mintYUKODATE, d.mintTYMD, d.mintTAXKUBN, d.mdecKAKERITU, d.mdecNEBIKIRITU, d.mintSIMEBI, d.mintKAISYUTUKI,
                d.mintKAISYUBI, d.mintKAISYUKUBN, d.mintSEIKYUKUBN, d.mlngSEIKYUSAKI, d.mdecGENDOGAKU, d.mstrKINMUSAKI, d.mstrKINMUTEL, d.mintRAITEN, d.mdecURIKEI, d.mintURIDATE,
                d.mintNYUDATE, d.mintZANDATE, d.mdecZENZAN, d.mdecURIKIN, d.mdecZEIKIN, d.mdecHENPIN, d.mdecNEBIKI, d.mdecNYUKIN, d.mdecTYOSEI, d.mdecURIZAN,
                d.mintSETDATE, d.mintHENDATE, d.mintDELDATE, d.mintKOSDATE, d.mintKOSTIME, d.mintTNMTNO, d.mstrPGMID}
        End Function

        ' mstrCols の順に読んだ行を入れる
        Private Shared Sub subSetRow(ByVal r As OracleDataReader, ByRef d As Data)
            ' Reads by ordinal, so r must come from a SELECT that lists exactly mstrCols in order.
            d.mintKAISYA = fncInt(r(0)) : d.mlngCD = fncLng(r(1)) : d.mlngCCD = fncLng(r(2)) : d.mstrNM = fncStr(r(3))
            d.mstrKANA = fncStr(r(4)) : d.mintTENPO = fncInt(r(5)) : d.mintCHIKU = fncInt(r(6)) : d.mlngTANTO = fncLng(r(7))
            d.mintNYUKAI = fncInt(r(8)) : d.mintMARR = fncInt(r(9)) : d.mintSEX = fncInt(r(10)) : d.mintBIRTH = fncInt(r(11))
            d.mstrTEL = fncStr(r(12)) : d.mstrKEITAI = fncStr(r(13)) : d.mstrFAX = fncStr(r(14)) : d.mstrZIPCD = fncStr(r(15))
            d.mstrADDR1 = fncStr(r(16)) : d.mstrADDR2 = fncStr(r(17)) : d.mstrADDR3 = fncStr(r(18)) : d.mstrMAIL = fncStr(r(19))
            d.mstrMEMO = fncStr(r(20)) : d.mintRANK = fncInt(r(21)) : d.mintPRANK = fncInt(r(22)) : d.mintMEIFLG = fncInt(r(23))
            d.mintDMFLG = fncInt(r(24)) : d.mintSKUBN1 = fncInt(r(25)) : d.mintSKUBN2 = fncInt(r(26)) : d.mintSKUBN3 = fncInt(r(27))
            d.mintSKUBN4 = fncInt(r(28)) : d.mintSKUBN5 = fncInt(r(29)) : d.mintPOINT = fncInt(r(30)) : d.mintRPOINT = fncInt(r(31))
            d.mintUDATE = fncInt(r(32)) : d.mintYUKODATE = fncInt(r(33)) : d.mintTYMD = fncInt(r(34)) : d.mintTAXKUBN = fncInt(r(35))
            d.mdecKAKERITU = fncDec(r(36)) : d.mdecNEBIKIRITU = fncDec(r(37)) : d.mintSIMEBI = fncInt(r(38)) : d.mintKAISYUTUKI = fncInt(r(39))
            d.mintKAISYUBI = fncInt(r(40)) : d.mintKAISYUKUBN = fncInt(r(41)) : d.mintSEIKYUKUBN = fncInt(r(42)) : d.mlngSEIKYUSAKI = fncLng(r(43))
            d.mdecGENDOGAKU = fncDec(r(44)) : d.mstrKINMUSAKI = fncStr(r(45)) : d.mstrKINMUTEL = fncStr(r(46)) : d.mintRAITEN = fncInt(r(47))
            d.mdecURIKEI = fncDec(r(48)) : d.mintURIDATE = fncInt(r(49)) : d.mintNYUDATE = fncInt(r(50)) : d.mintZANDATE = fncInt(r(51))
            d.mdecZENZAN = fncDec(r(52)) : d.mdecURIKIN = fncDec(r(53)) : d.mdecZEIKIN = fncDec(r(54)) : d.mdecHENPIN = fncDec(r(55))
            d.mdecNEBIKI = fncDec(r(56)) : d.mdecNYUKIN = fncDec(r(57)) : d.mdecTYOSEI = fncDec(r(58)) : d.mdecURIZAN = fncDec(r(59))
            d.mintSETDATE = fncInt(r(60)) : d.mintHENDATE = fncInt(r(61)) : d.mintDELDATE = fncInt(r(62)) : d.mintKOSDATE = fncInt(r(63))
            d.mintKOSTIME = fncInt(r(64)) : d.mintTNMTNO = fncInt(r(65)) : d.mstrPGMID = fncStr(r(66))
        End Sub

        Private Shared Function fncDec(ByVal v As Object) As Decimal
            ' NULL columns become 0; other values go through CDec, so a non-numeric value throws.
            If v Is Nothing OrElse IsDBNull(v) Then Return 0
            Return CDec(v)
        End Function

        Private Shared Function fncInt(ByVal v As Object) As Integer
            ' Converts via Decimal. CInt rounds half to even, so 2.5 gives 2, and a value outside
            ' the Integer range throws OverflowException.
            Return CInt(fncDec(v))
        End Function

        Private Shared Function fncLng(ByVal v As Object) As Long
            ' Long columns take the same Decimal path.
            Return CLng(fncDec(v))
        End Function

        Private Shared Function fncStr(ByVal v As Object) As String
            ' NULL text becomes an empty string rather than Nothing.
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            Return CStr(v)
        End Function

        Private Sub subLogErr(ByVal strPGM As String, ByVal strSQL As String, ByVal ex As Exception)
            ' Prefixes the method name with "clsKMF."; nothing is logged when mobjcommDB is not
            ' set.
            If mobjcommDB IsNot Nothing Then mobjcommDB.psbログ出力ERR("clsKMF." & strPGM, strSQL, ex)
        End Sub

    End Class

End Namespace
