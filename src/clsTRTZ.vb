Imports Oracle.DataAccess.Client

Namespace Global.clsTRTZ

    ''' <summary>
    ''' 前受取引データ：TRTZT（合計・支払行）、TRTZM（明細行とセット構成品）。形は URTZT/URTZM と同じ。
    ''' 伝票のキーは mintKaisya + mudtKey。mudtM/mudtMB/mudtT は 1 始まり（0 番は未使用）、件数は *_udt_Max。
    ''' </summary>
    Public Class ClsTRTZ

        ''' <summary>
        ''' Field names match ClsURTZ.Data_Key except that there is no intKAISYA; ClsURTZ.ColName
        ''' turns each field into a column by dropping the type prefix (intS_DATE → S_DATE).
        ''' </summary>
        Public Structure Data_Key
            Public intS_DATE As Integer         '営業年月日
            Public intTENPO As Integer          '店舗
            Public intREGNO As Integer          'レジ番号
            Public intKUBN As Integer           '取引区分
            Public lngKYAKU As Long             '顧客番号
            Public lngCCD As Long               '顧客コード（キーには入れない）
            Public intDDATE As Integer          '伝票日付
            Public intDENP As Integer           '伝票番号
        End Structure

        ''' <summary>合計・支払行（TRTZT）</summary>
        Public Structure Data_T
            ''' <summary>
            ''' Overwritten with the array index when the row is inserted, so a value set by the
            ''' caller is not stored.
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

        ''' <summary>明細行（TRTZM）。*_Old、intLine、intJAN_Flag、intchkDelete は作業用で列はない</summary>
        Public Structure Data_M
            ''' <summary>
            ''' Fields are matched by name to ClsURTZ.Data_M; the sales-only fields there (intCLASS
            ''' through strTANINM) have no counterpart here, so they stay 0 or Nothing on the copy.
            ''' </summary>
            Public intGYO As Integer
            Public intBGYO As Integer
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
            '作業用
            Public intLine As Integer
            Public intJAN_Flag As Integer
            Public intchkDelete As Integer
            Public lngJan_Old As Long
            Public decZKOSU_Old As Decimal
            Public decZDKEI_Old As Decimal
            Public decZUKEI_Old As Decimal
        End Structure

        ''' <summary>
        ''' Must be open; the insert begins its transaction on it, and the sales copy reuses the
        ''' same connection.
        ''' </summary>
        Public mcnnMate As OracleConnection
        ''' <summary>
        ''' Must be set: the insert reads the system date from it, and every failure path logs
        ''' through it.
        ''' </summary>
        Public mobjcommDB As clsCommDB.mclsCommDB

        ''' <summary>
        ''' Identifies the slip together with mintKaisya; CCD is left out of the WHERE clause but is
        ''' still written as a column by InsertRow.
        ''' </summary>
        Public mudtKey As Data_Key
        Public mudtM() As Data_M
        Public mudtMB() As Data_M
        Public mudtT() As Data_T

        ''' <summary>
        ''' mintKaisya, mintTNMTNO and mstrPGMID fill the KAISYA, TNMTNO and PGMID columns of every
        ''' inserted row; in this class mlngTANTO is only passed on to the sales copy.
        ''' </summary>
        Public mintTNMTNO As Integer
        Public mlngTANTO As Long
        Public mintKaisya As Integer
        Public mstrPGMID As String = ""
        ''' <summary>
        ''' Loops run from 1 to these counts, so each array needs at least Max + 1 elements.
        ''' </summary>
        Public mintM_udt_Max As Integer
        Public mintMB_udt_Max As Integer
        Public mintT_udt_Max As Integer
        Public mintM_Raed_Max As Integer

        Public Sub New()
            ' One element each, so index 0 exists and a slip with every Max at 0 writes nothing.
            mudtM = New Data_M(0) {}
            mudtMB = New Data_M(0) {}
            mudtT = New Data_T(0) {}
        End Sub

        ''' <summary>
        ''' 伝票（mintKaisya + mudtKey）の TRTZT 行数。0 = なし、-1 = エラー。
        ''' 取引区分 0 は区分を問わない（前受で振替作成の時に呼び出し側が 0 にする）。blnChk_Nmf は使わない。
        ''' </summary>
        Public Function FncTRTZ_Check(ByRef blnChk_Nmf As Boolean) As Integer
            Try
                Using cmd As New OracleCommand("", mcnnMate)
                    ' KeyWhere adds the bind parameters and returns the WHERE clause; with intKUBN
                    ' 0 the KUBN condition is dropped, so slips of any 取引区分 with the other key
                    ' values are counted.
                    cmd.CommandText = "SELECT COUNT(*) FROM TRTZT" & clsURTZ.ClsURTZ.KeyWhere(cmd, mintKaisya, mudtKey, If(mudtKey.intKUBN = 0, "KUBN", ""))
                    Return CInt(cmd.ExecuteScalar())
                End Using
            Catch ex As Exception
                mobjcommDB.psbログ出力ERR("FncTRTZ_Check", "TRTZT", ex)
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' 前受伝票を1トランザクションで書く：TRTZT に mudtT(1..)（GYO = 配列番号）、TRTZM に mudtM(1..) と
        ''' 構成品 mudtMB(1..)（見出し行の GYO）。blncreatefg = True（前受で振替作成）の時は、同じ伝票を
        ''' 同じキーで売上（URTZT/URTZM/SITZM）にも書く。
        ''' </summary>
        Public Function FncTRTZ_Insert_Syori(ByVal blncreatefg As Boolean) As Boolean
            ' Fetched once before any insert, so every row of the slip, the sales copy included,
            ' gets the same SETDATE, KOSDATE and KOSTIME.
            mobjcommDB.pfcGetSysdate()
            ' One transaction covers the TRTZT/TRTZM rows and any sales rows, so either all of
            ' them are stored or none are.
            Dim tran As OracleTransaction = mcnnMate.BeginTransaction()
            Try
                Dim i As Integer
                For i = 1 To mintT_udt_Max
                    ' Data_T is a structure, so this is a copy; setting GYO on it leaves mudtT
                    ' unchanged.
                    Dim udtT As Data_T = mudtT(i)
                    udtT.intGYO = i
                    InsertRow(tran, "TRTZT", udtT)
                Next
                For i = 1 To mintM_udt_Max
                    InsertRow(tran, "TRTZM", mudtM(i))
                Next
                For i = 1 To mintMB_udt_Max
                    Dim udtMB As Data_M = mudtMB(i)
                    ' A component takes its header's GYO; for example, intLine 2 with
                    ' mudtM(2).intGYO 3 is written as GYO 3. An intLine outside 1..mintM_udt_Max
                    ' keeps the component's own GYO.
                    If udtMB.intLine >= 1 AndAlso udtMB.intLine <= mintM_udt_Max Then udtMB.intGYO = mudtM(udtMB.intLine).intGYO
                    ' Unlike on the sales slip, components go into the same table as their
                    ' headers.
                    InsertRow(tran, "TRTZM", udtMB)
                Next

                If blncreatefg Then
                    '振替：売上伝票として書く
                    Dim objURTZ As New clsURTZ.ClsURTZ
                    With objURTZ
                        .mcnnMate = mcnnMate
                        .mobjcommDB = mobjcommDB
                        .mintKaisya = mintKaisya
                        .mintTNMTNO = mintTNMTNO
                        .mlngTANTO = mlngTANTO
                        .mstrPGMID = mstrPGMID
                        ' Copied by field name; the source key has no intKAISYA, so it is set on
                        ' the next line.
                        .mudtKey = clsURTZ.ClsURTZ.CopyFields(Of clsURTZ.ClsURTZ.Data_Key)(mudtKey)
                        .mudtKey.intKAISYA = mintKaisya
                        ' ConvertAll maps every element, index 0 included, so the indexes and each
                        ' intLine stay aligned with the source arrays.
                        .mudtM = Array.ConvertAll(Of Data_M, clsURTZ.ClsURTZ.Data_M)(mudtM, Function(x) clsURTZ.ClsURTZ.CopyFields(Of clsURTZ.ClsURTZ.Data_M)(x))
                        .mudtMB = Array.ConvertAll(Of Data_M, clsURTZ.ClsURTZ.Data_M)(mudtMB, Function(x) clsURTZ.ClsURTZ.CopyFields(Of clsURTZ.ClsURTZ.Data_M)(x))
                        .mudtT = Array.ConvertAll(Of Data_T, clsURTZ.ClsURTZ.Data_T)(mudtT, Function(x) clsURTZ.ClsURTZ.CopyFields(Of clsURTZ.ClsURTZ.Data_T)(x))
                        .mintM_udt_Max = mintM_udt_Max
                        .mintMB_udt_Max = mintMB_udt_Max
                        .mintT_udt_Max = mintT_udt_Max
                        ' Writes URTZT, URTZM and SITZM on this transaction without committing; it
                        ' uses the same mobjcommDB, so the system date fetched above applies.
                        .WriteSlip(tran)
                    End With
                End If

                ' Committed only after both the TRTZ rows and any sales rows succeed.
                tran.Commit()
                Return True
            Catch ex As Exception
                tran.Rollback()
                mobjcommDB.psbログ出力ERR("FncTRTZ_Insert_Syori", "TRTZT/TRTZM 伝票番号=" & mudtKey.intDENP, ex)
                Return False
            End Try
        End Function

        Private Sub InsertRow(ByVal tran As OracleTransaction, ByVal strTable As String, ByVal objRow As Object)
            ' Passes no skip list, so every mapped field of Data_T or Data_M becomes a column.
            clsURTZ.ClsURTZ.InsertRow(mcnnMate, tran, strTable, mintKaisya, mudtKey, objRow, "", mobjcommDB, mintTNMTNO, mstrPGMID)
        End Sub

    End Class

End Namespace
