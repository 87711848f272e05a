Imports System.Reflection
Imports Oracle.DataAccess.Client

Namespace Global.clsURTZ

    ''' <summary>
    ''' 売上取引データ：URTZT（合計・支払行）、URTZM（明細行）、SITZM（明細の写しとセット構成品：原価率の集計元）。
    ''' 伝票のキーは mintKaisya + mudtKey。mudtM/mudtMB/mudtT は 1 始まり（0 番は未使用）、件数は *_udt_Max。
    ''' 列名は構造体の項目名から型の接頭辞を外したもの（decURKEN→URKEI、decURKES→URKEIS）。
    ''' </summary>
    Public Class ClsURTZ

        ''' <summary>
        ''' intKAISYA is filled only by callers such as ClsTRTZ; KeyWhere and InsertRow skip it and
        ''' take the KAISYA value from mintKaisya.
        ''' </summary>
        Public Structure Data_Key
            Public intKAISYA As Integer
            Public intS_DATE As Integer         '営業年月日
            Public intTENPO As Integer          '店舗
            Public intREGNO As Integer          'レジ番号
            Public intKUBN As Integer           '取引区分
            Public lngKYAKU As Long             '顧客番号
            Public lngCCD As Long               '顧客コード（キーには入れない）
            Public intDDATE As Integer          '伝票日付
            Public intDENP As Integer           '伝票番号
        End Structure

        ''' <summary>合計・支払行（URTZT）。DKUBN 0 = 伝票合計、1～20 = 支払手段</summary>
        Public Structure Data_T
            ''' <summary>
            ''' Replaced by the array index in WriteSlip; FncURTZ_DATA_Get fills it back from the
            ''' stored column.
            ''' </summary>
            Public intGYO As Integer
            Public lngTANTO As Long
            Public intKYKSO As Integer
            Public intUTIME As Integer
            Public intDKUBN As Integer
            Public DecDATA1 As Decimal
            Public DecDATA2 As Decimal
            Public DecDATA3 As Decimal
            Public DecDATA4 As Decimal
            Public DecDATA5 As Decimal
            Public DecDATA6 As Decimal
            Public DecDATA7 As Decimal
            Public DecDATA8 As Decimal
            Public DecDATA9 As Decimal
            Public DecDATA10 As Decimal
            Public DecDATA11 As Decimal
            Public DecDATA12 As Decimal
            Public DecDATA13 As Decimal
            Public strMEMO1 As String
            Public strMEMO2 As String
        End Structure

        ''' <summary>明細行（URTZM）。*_Old、intLine、intJAN_Flag、intchkDelete は作業用で列はない</summary>
        Public Structure Data_M
            ''' <summary>
            ''' Header rows keep this GYO on insert, while set components in mudtMB are written with
            ''' their header's GYO instead.
            ''' </summary>
            Public intGYO As Integer
            Public intBGYO As Integer           'セット構成品の行（0 = 見出し・通常）
            Public intMKUBN As Integer
            Public intPACKFLAG As Integer
            Public lngTANTO As Long
            Public intSIIRE As Integer
            Public intMAKER As Integer
            Public intBUMON As Integer
            Public intKYKSU As Integer
            Public lngJAN As Long
            Public intMIX As Integer
            Public intITAK As Integer
            Public intTOKUBAI As Integer
            Public intTAXKUBN As Integer
            Public intTAXNO As Integer
            Public intTAXNO_D As Integer
            Public intTAXSWITCHFLAG As Integer
            Public decTAXRATE As Decimal
            Public decTAXRATE_D As Decimal
            Public decKOSU As Decimal
            Public decDKIN As Decimal
            Public decDKINS As Decimal
            Public decUKIN As Decimal
            Public decUKINS As Decimal
            Public decURKIN As Decimal
            Public decURKINS As Decimal
            Public decDKEI As Decimal
            Public decDKEIS As Decimal
            Public decUKEI As Decimal
            Public decUKEIS As Decimal
            Public decURKEN As Decimal          '列 URKEI
            Public decURKES As Decimal          '列 URKEIS
            Public intNKUBN As Integer
            Public decNEBK As Decimal
            Public decNEBKS As Decimal
            Public decSKEIANBN As Decimal
            Public decMIXANBN As Decimal
            Public decTAXANBN As Decimal
            Public intKYKSO As Integer
            Public intKYKSO1 As Integer
            Public intUTIME As Integer
            Public intZKOSIN As Integer
            Public strHINBAN As String
            Public intCOLONO As Integer
            Public intSIZENO As Integer
            Public intKISETU As Integer
            Public intKIKAKCD1 As Integer
            Public intKIKAKCD2 As Integer
            Public intKIKAKCD3 As Integer
            Public intKIKAKCD4 As Integer
            Public intKIKAKCD5 As Integer
            Public intKIKAKCD6 As Integer
            Public intHINKUBN1 As Integer
            Public intHINKUBN2 As Integer
            Public intGENKA As Integer
            Public intPRES As Integer
            Public strNAME As String
            Public strCOLONAME As String
            Public strSIZENAME As String
            Public intSIRTAX As Integer
            Public intCLASS As Integer
            Public intHINBAN_N As Integer
            Public intCOLOR_N As Integer
            Public intDATEPAIED As Integer
            Public intAPPLYPOINT As Integer
            Public intMENKUBN As Integer
            Public intMEN_KIN As Integer
            Public strMEN_STATE As String
            Public intMEN_STATE_CD As Integer
            Public intBAIHENFLAG As Integer     'mbln売変フラグ の時だけ書く
            Public strBARCD1 As String          'mblnBARCD の時だけ書く
            Public strBARCD2 As String
            Public intTANI As Integer
            Public decIRISUU As Decimal
            Public decTEIKA As Decimal
            Public strOPEN1 As String
            Public strTANINM As String
            '作業用
            Public intLine As Integer           '見出し行の配列番号（構成品は見出しの番号）
            Public intJAN_Flag As Integer
            Public intchkDelete As Integer
            Public lngJan_Old As Long
            Public decZKOSU_Old As Decimal
            Public decZDKEI_Old As Decimal
            Public decZUKEI_Old As Decimal
        End Structure

        ''' <summary>
        ''' Must be open; every query and transaction in this class runs on it.
        ''' </summary>
        Public mcnnMate As OracleConnection
        ''' <summary>
        ''' Must be set: inserts read mintSYSDATE and mintSYSDATE_Time from it, and every error path
        ''' logs through it.
        ''' </summary>
        Public mobjcommDB As clsCommDB.mclsCommDB
        Public mblnBARCD As Boolean                     'URTZM に BARCD1/BARCD2 がある
        Public mbln売変フラグ As Boolean                'URTZM に BAIHENFLAG がある
        Public mblnKmfUpdate禁止 As Boolean             '顧客マスタは呼び出し側が更新する（このクラスは更新しない）

        Public mudtKey As Data_Key
        ''' <summary>
        ''' mudtM rows go to both URTZM and SITZM; mudtMB rows go only to SITZM, each pointing at
        ''' its header through intLine.
        ''' </summary>
        Public mudtM() As Data_M
        Public mudtMB() As Data_M
        Public mudtT() As Data_T

        Public mintTNMTNO As Integer
        Public mlngTANTO As Long
        Public mintKaisya As Integer
        Public mstrPGMID As String = ""
        ''' <summary>
        ''' Loops run from 1 to these counts, so each array needs Max + 1 elements; FncURTZ_DATA_Get
        ''' sets them to the row counts it read, and mintM_Raed_Max keeps the detail count as read.
        ''' </summary>
        Public mintM_udt_Max As Integer
        Public mintMB_udt_Max As Integer
        Public mintT_udt_Max As Integer
        Public mintM_Raed_Max As Integer

        Public Sub New()
            ' A single unused element each, so an object that was never loaded writes no rows.
            mudtM = New Data_M(0) {}
            mudtMB = New Data_M(0) {}
            mudtT = New Data_T(0) {}
        End Sub

        ''' <summary>
        ''' 伝票（mintKaisya + mudtKey）の URTZT 行数。0 = なし、-1 = エラー。
        ''' 顧客番号 0 は顧客番号を問わない（gint顧客番号除く の時に呼び出し側が 0 にする）。
        ''' </summary>
        Public Function FncURTZ_Check(ByVal blnChk As Boolean) As Integer
            Try
                Using cmd As New OracleCommand("", mcnnMate)
                    ' With lngKYAKU 0 the KYAKU condition is dropped, so the count covers every
                    ' 顧客番号 for the rest of the key; CCD is never part of the match.
                    cmd.CommandText = "SELECT COUNT(*) FROM URTZT" & KeyWhere(cmd, mintKaisya, mudtKey, If(mudtKey.lngKYAKU = 0, "KYAKU", ""))
                    Return CInt(cmd.ExecuteScalar())
                End Using
            Catch ex As Exception
                mobjcommDB.psbログ出力ERR("FncURTZ_Check", "URTZT", ex)
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' 伝票を1トランザクションで書く。blnSITZMins = True は明細0件の伝票（合計・支払行だけになる）。
        ''' </summary>
        Public Function FncURTZ_Insert_Syori(ByVal blnSITZMins As Boolean) As Boolean
            ' Fetched once before writing, so every row of the slip shares the same SETDATE,
            ' KOSDATE and KOSTIME.
            mobjcommDB.pfcGetSysdate()
            Dim tran As OracleTransaction = mcnnMate.BeginTransaction()
            Try
                ' Any failing INSERT throws out of WriteSlip, so the rollback below removes the
                ' rows already written.
                WriteSlip(tran)
                tran.Commit()
                Return True
            Catch ex As Exception
                tran.Rollback()
                mobjcommDB.psbログ出力ERR("FncURTZ_Insert_Syori", "URTZT/URTZM/SITZM 伝票番号=" & mudtKey.intDENP, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' URTZT に mudtT(1..)（GYO = 配列番号）、URTZM と SITZM に明細 mudtM(1..) を書く。
        ''' セット構成品 mudtMB(1..) は SITZM だけに、見出し行（mudtM(intLine)）の GYO で書く（BGYO はセットマスタの行）。
        ''' URTZM は送られた明細のまま（見出し MKUBN 1 と構成品 MKUBN 0 を両方置くと売上 CSV が二重になる）。
        ''' </summary>
        Friend Sub WriteSlip(ByVal tran As OracleTransaction)
            ' Runs on the caller's transaction and neither begins nor commits one; ClsTRTZ calls
            ' it inside its own transaction.
            Dim i As Integer
            For i = 1 To mintT_udt_Max
                ' This is a structure copy: the GYO set here goes to the database, while mudtT
                ' keeps its own value.
                Dim udtT As Data_T = mudtT(i)
                udtT.intGYO = i
                InsertRow(tran, "URTZT", udtT, "")
            Next
            ' Lists the columns to leave out when the table lacks them; for example, mblnBARCD
            ' False with mbln売変フラグ True gives "BARCD1,BARCD2,", so only the two barcode columns
            ' are skipped.
            Dim strSkip As String = If(mblnBARCD, "", "BARCD1,BARCD2,") & If(mbln売変フラグ, "", "BAIHENFLAG")
            For i = 1 To mintM_udt_Max
                ' Each detail goes to both tables with the same values, so SITZM holds a copy of
                ' every URTZM row of the slip.
                InsertRow(tran, "URTZM", mudtM(i), strSkip)
                InsertRow(tran, "SITZM", mudtM(i), strSkip)
            Next
            For i = 1 To mintMB_udt_Max
                Dim udtMB As Data_M = mudtMB(i)
                ' Example: intLine 2 with mudtM(2).intGYO 3 writes the component as GYO 3; an
                ' intLine outside 1..mintM_udt_Max keeps the component's own GYO.
                If udtMB.intLine >= 1 AndAlso udtMB.intLine <= mintM_udt_Max Then udtMB.intGYO = mudtM(udtMB.intLine).intGYO
                InsertRow(tran, "SITZM", udtMB, strSkip)
            Next
        End Sub

        ''' <summary>
        ''' mudtKey の伝票を mudtT（URTZT、GYO 順）と mudtM（URTZM、GYO・BGYO 順）に 1 始まりで読む。
        ''' 行があれば True。
        ''' </summary>
        Public Function FncURTZ_DATA_Get() As Boolean
            Dim dtbT As New DataTable
            Dim dtbM As New DataTable
            Try
                Using cmd As New OracleCommand("", mcnnMate)
                    ' Built once and reused: both SELECTs share the parameters on this command, so
                    ' the second query must have the identical WHERE clause.
                    Dim strWhere As String = KeyWhere(cmd, mintKaisya, mudtKey, "")
                    cmd.CommandText = "SELECT * FROM URTZT" & strWhere & " ORDER BY GYO"
                    Using rd As OracleDataReader = cmd.ExecuteReader()
                        dtbT.Load(rd)
                    End Using
                    cmd.CommandText = "SELECT * FROM URTZM" & strWhere & " ORDER BY GYO, BGYO"
                    Using rd As OracleDataReader = cmd.ExecuteReader()
                        dtbM.Load(rd)
                    End Using
                End Using
            Catch ex As Exception
                ' On failure the arrays and counts keep their earlier contents, because the
                ' reassignment below is never reached.
                mobjcommDB.psbログ出力ERR("FncURTZ_DATA_Get", "URTZT/URTZM 伝票番号=" & mudtKey.intDENP, ex)
                Return False
            End Try

            ' Count + 1 elements, so the rows land at indexes 1..Count and index 0 stays unused.
            mudtT = New Data_T(dtbT.Rows.Count) {}
            mudtM = New Data_M(dtbM.Rows.Count) {}
            ' Set components are not read back; they live only in SITZM, which this method does
            ' not query.
            mudtMB = New Data_M(0) {}
            For i As Integer = 1 To dtbT.Rows.Count
                mudtT(i) = FromRow(Of Data_T)(dtbT.Rows(i - 1))
            Next
            For i As Integer = 1 To dtbM.Rows.Count
                mudtM(i) = FromRow(Of Data_M)(dtbM.Rows(i - 1))
                ' intLine records the row's own index, which is the value components use to find
                ' their header.
                mudtM(i).intLine = i
            Next
            mintT_udt_Max = dtbT.Rows.Count
            mintM_udt_Max = dtbM.Rows.Count
            mintMB_udt_Max = 0
            mintM_Raed_Max = mintM_udt_Max
            ' True when either table has a row; for example, 1 URTZT row and 0 URTZM rows still
            ' returns True.
            Return dtbT.Rows.Count + dtbM.Rows.Count > 0
        End Function

        ''' <summary>
        ''' mudtKey の伝票の URTZT・URTZM・SITZM 行を1トランザクションで削除する。
        ''' </summary>
        Public Function FncURTZ_Delete_Syori(ByVal blnChk As Boolean) As Boolean
            ' As with the inserts, the three DELETEs commit or roll back together.
            Dim tran As OracleTransaction = mcnnMate.BeginTransaction()
            Try
                ' All three tables are cleared with the same key; a table with no matching rows is
                ' not an error.
                For Each strTable As String In {"URTZT", "URTZM", "SITZM"}
                    ' A new command for each table, so the parameters KeyWhere adds do not pile up
                    ' across tables.
                    Using cmd As New OracleCommand("", mcnnMate)
                        cmd.Transaction = tran
                        cmd.CommandText = "DELETE FROM " & strTable & KeyWhere(cmd, mintKaisya, mudtKey, "")
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                tran.Commit()
                Return True
            Catch ex As Exception
                tran.Rollback()
                mobjcommDB.psbログ出力ERR("FncURTZ_Delete_Syori", "URTZT/URTZM/SITZM 伝票番号=" & mudtKey.intDENP, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' SELECT の結果を dtbData に読む（列名は別名）。戻り値は行数、失敗は -1。
        ''' </summary>
        Public Function FncSQL_DataTable_EXEC(ByVal strSQL As String, ByRef dtbData As DataTable) As Integer
            Try
                If dtbData Is Nothing Then dtbData = New DataTable
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    Using rd As OracleDataReader = cmd.ExecuteReader()
                        dtbData.Load(rd)
                    End Using
                End Using
                ' Counts every row in the table after the load, including any rows the caller's
                ' table already held.
                Return dtbData.Rows.Count
            Catch ex As Exception
                mobjcommDB.psbログ出力ERR("FncSQL_DataTable_EXEC", strSQL, ex)
                Return -1
            End Try
        End Function

        '------------------------------------------------------------------------------------------
        '   共通（ClsTRTZ も使う）

        ''' <summary>1行 INSERT：キー列、構造体の列（strSkip の列を除く）、登録情報列</summary>
        Friend Sub InsertRow(ByVal tran As OracleTransaction, ByVal strTable As String, ByVal objRow As Object, ByVal strSkip As String)
            ' Passes this slip's connection, company, key and audit values to the shared version.
            InsertRow(mcnnMate, tran, strTable, mintKaisya, mudtKey, objRow, strSkip, mobjcommDB, mintTNMTNO, mstrPGMID)
        End Sub

        Friend Shared Sub InsertRow(ByVal cnn As OracleConnection, ByVal tran As OracleTransaction, ByVal strTable As String,
                                    ByVal intKaisya As Integer, ByVal objKey As Object, ByVal objRow As Object, ByVal strSkip As String,
                                    ByVal objCommDB As clsCommDB.mclsCommDB, ByVal intTNMTNO As Integer, ByVal strPGMID As String)
            ' KAISYA comes first, from intKaisya; because columns already listed are skipped, a
            ' key field named intKAISYA never adds a second KAISYA.
            Dim lstCol As New List(Of String) From {"KAISYA"}
            Dim lstVal As New List(Of Object) From {intKaisya}
            ' Key fields are processed before row fields, so if both map to the same column, the
            ' key value is the one written.
            For Each obj As Object In {objKey, objRow}
                For Each f As FieldInfo In obj.GetType().GetFields()
                    Dim strCol As String = ColName(f)
                    ' ColName gives Nothing for work fields, so intLine, intJAN_Flag, intchkDelete
                    ' and the *_Old fields never reach the table.
                    If strCol Is Nothing OrElse lstCol.Contains(strCol) OrElse Array.IndexOf(strSkip.Split(","c), strCol) >= 0 Then Continue For
                    lstCol.Add(strCol)
                    lstVal.Add(f.GetValue(obj))
                Next
            Next
            ' Audit columns: SETDATE and KOSDATE take mintSYSDATE, KOSTIME takes mintSYSDATE_Time,
            ' and HENDATE and DELDATE are 0; the system date must be fetched into objCommDB
            ' beforehand, as the insert methods do.
            lstCol.AddRange({"SETDATE", "HENDATE", "DELDATE", "KOSDATE", "KOSTIME", "TNMTNO", "PGMID"})
            lstVal.AddRange(New Object() {objCommDB.mintSYSDATE, 0, 0, objCommDB.mintSYSDATE, objCommDB.mintSYSDATE_Time, intTNMTNO, strPGMID})

            Using cmd As New OracleCommand("", cnn)
                cmd.Transaction = tran
                ' For example, the columns KAISYA and S_DATE give "INSERT INTO URTZT
                ' (KAISYA,S_DATE,...) VALUES (:KAISYA,:S_DATE,...)".
                cmd.CommandText = "INSERT INTO " & strTable & " (" & String.Join(",", lstCol) & ") VALUES (:" & String.Join(",:", lstCol) & ")"
                For i As Integer = 0 To lstCol.Count - 1
                    ' Parameters are added in the same order as the placeholders; a Nothing value
                    ' such as an unset string is sent as DBNull, while numeric fields are always
                    ' sent, 0 included.
                    cmd.Parameters.Add(lstCol(i), If(lstVal(i), DBNull.Value))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' キーの WHERE 句（KAISYA と Data_Key の各列。CCD と strAny の列は入れない）を作り、値をパラメータに足す。
        ''' </summary>
        Friend Shared Function KeyWhere(ByVal cmd As OracleCommand, ByVal intKaisya As Integer, ByVal objKey As Object, ByVal strAny As String) As String
            ' KAISYA comes from intKaisya, so a key field named intKAISYA is skipped below to
            ' avoid a second condition.
            Dim strWhere As String = " WHERE KAISYA = :KAISYA"
            cmd.Parameters.Add("KAISYA", intKaisya)
            For Each f As FieldInfo In objKey.GetType().GetFields()
                Dim strCol As String = ColName(f)
                ' strAny names one column to leave out of the match, such as "KUBN" or "KYAKU";
                ' CCD is always left out.
                If strCol = "KAISYA" OrElse strCol = "CCD" OrElse strCol = strAny Then Continue For
                strWhere &= " AND " & strCol & " = :" & strCol
                ' Parameters are added in the order their placeholders appear, which lets one
                ' command reuse them for several queries with the same WHERE clause.
                cmd.Parameters.Add(strCol, f.GetValue(objKey))
            Next
            Return strWhere
        End Function

        ''' <summary>項目名 → 列名（型の接頭辞を外す）。作業用の項目は Nothing。</summary>
        Friend Shared Function ColName(ByVal f As FieldInfo) As String
            Dim strName As String = f.Name
            ' Work fields map to Nothing, which InsertRow and FromRow both treat as having no
            ' column.
            If strName.EndsWith("_Old") OrElse strName = "intLine" OrElse strName = "intJAN_Flag" OrElse strName = "intchkDelete" Then Return Nothing
            If strName = "decURKEN" Then Return "URKEI"
            If strName = "decURKES" Then Return "URKEIS"
            ' The first matching prefix is removed, so intGYO → GYO, DecDATA1 → DATA1 and strMEMO1
            ' → MEMO1; a name with none of these prefixes is used unchanged.
            For Each strPre As String In {"int", "lng", "dec", "Dec", "str"}
                If strName.StartsWith(strPre) Then Return strName.Substring(strPre.Length)
            Next
            Return strName
        End Function

        ''' <summary>行の列を同名の項目に入れた構造体（NULL・無い列は既定値のまま）</summary>
        Friend Shared Function FromRow(Of T As Structure)(ByVal row As DataRow) As T
            Dim obj As ValueType = New T        'Object 型だと VB が箱をコピーするので ValueType で持つ
            For Each f As FieldInfo In GetType(T).GetFields()
                Dim strCol As String = ColName(f)
                ' Matching runs from field to column through ColName, so URKEI fills decURKEN, and
                ' table columns with no field, such as SETDATE, are ignored.
                If strCol IsNot Nothing AndAlso row.Table.Columns.Contains(strCol) AndAlso Not IsDBNull(row(strCol)) Then
                    ' Convert.ChangeType turns the provider's value into the field's Integer,
                    ' Long, Decimal or String type.
                    f.SetValue(obj, Convert.ChangeType(row(strCol), f.FieldType))
                End If
            Next
            Return DirectCast(obj, T)
        End Function

        ''' <summary>同名の項目を写した構造体（ClsTRTZ の行を売上の行にする時に使う）</summary>
        Friend Shared Function CopyFields(Of T As Structure)(ByVal objSrc As Object) As T
            Dim obj As ValueType = New T
            For Each f As FieldInfo In GetType(T).GetFields()
                ' Fields are matched by exact field name, not by column name; a target field with
                ' no source field, such as intCLASS when copying from ClsTRTZ.Data_M, keeps its
                ' default.
                Dim fSrc As FieldInfo = objSrc.GetType().GetField(f.Name)
                ' The value is assigned as is, so same-named fields need compatible types; the
                ' pairs in ClsTRTZ and this class share them.
                If fSrc IsNot Nothing Then f.SetValue(obj, fSrc.GetValue(objSrc))
            Next
            Return DirectCast(obj, T)
        End Function

    End Class

End Namespace
