Imports Oracle.DataAccess.Client

Namespace Global.clsJUTZ

    ''' <summary>
    ''' 受注売上共通TR (JUTZT)。接続は mclsCommDB.mcnnMate。失敗は例外で返す (呼出元が受ける)。
    ''' </summary>
    Public Class mclsJUTZ

        ''' <summary>JUTZT の1行。列名は項目名から型の接頭辞を外したもの。</summary>
        Public Structure JUTZT
            ''' <summary>
            ''' Field order matches the column and parameter order in Insert; string fields left as
            ''' Nothing are passed unchanged.
            ''' </summary>
            Public intKAISYA As Integer
            ''' <summary>
            ''' Part of the slip key that Delete matches, together with KAISYA, TENPO, REGNO and
            ''' DENP.
            ''' </summary>
            Public intS_DATE As Integer         '営業年月日
            Public intTENPO As Integer
            Public intREGNO As Integer
            Public intSEQ As Integer
            Public intKUBN As Integer           '11 売上 12 金銭過不足
            Public intMKUBN As Integer          '1 商品 4 値引 5 運賃
            Public lngKYAKU As Long
            Public lngCCD As Long
            Public intDDATE As Integer
            Public lngDENP As Long
            Public intGYO As Integer
            Public intBGYO As Integer
            Public strSNM As String
            Public decZEI As Decimal
            Public decKEI As Decimal
            Public intDIKUBN As Integer
            Public intHSKUBN As Integer
            Public strKTANTO As String
            Public strMEMO1 As String
            Public strMEMO2 As String
            Public strMEMO3 As String
            Public strMEMO4 As String
            Public lngNH_KYAKU As Long          '納品先
            Public strNH_NM As String
            Public strNH_TEL As String
            Public strNH_ZIPCD As String
            Public strNH_ADDR1 As String
            Public strNH_ADDR2 As String
            Public strNH_ADDR3 As String
            Public lngIR_KYAKU As Long          '依頼主
            Public strIR_NM As String
            Public strIR_TEL As String
            Public strIR_ZIPCD As String
            Public strIR_ADDR1 As String
            Public strIR_ADDR2 As String
            Public strIR_ADDR3 As String
        End Structure

        ''' <summary>
        ''' Every row written by Insert carries this fixed program id, whichever program calls it.
        ''' </summary>
        Private Const C_PGMID As String = "H0103MT"
        ''' <summary>
        ''' Both methods take their connection from here, so its mcnnMate must already be open, as
        ''' pfcDBOpen leaves it.
        ''' </summary>
        Private mobjcommDB As clsCommDB.mclsCommDB

        ''' <summary>
        ''' objCommDB must not be Nothing, because both methods dereference it for the connection.
        ''' </summary>
        Public Sub New(ByVal objCommDB As clsCommDB.mclsCommDB)
            mobjcommDB = objCommDB
        End Sub

        ''' <summary>
        ''' 1行書き込み、書いた行数 (1) を返す。作成日・更新日時は今。
        ''' </summary>
        Public Function Insert(ByVal j As JUTZT) As Integer
            ' SETDATE, KOSDATE and KOSTIME are not in the JUTZT structure and are filled from the
            ' clock at insert time.
            Dim strSQL As String = "INSERT INTO JUTZT (KAISYA, S_DATE, TENPO, REGNO, SEQ, KUBN, MKUBN, KYAKU, CCD, DDATE, DENP, GYO, BGYO," &
                " SNM, ZEI, KEI, DIKUBN, HSKUBN, KTANTO, MEMO1, MEMO2, MEMO3, MEMO4," &
                " NH_KYAKU, NH_NM, NH_TEL, NH_ZIPCD, NH_ADDR1, NH_ADDR2, NH_ADDR3," &
                " IR_KYAKU, IR_NM, IR_TEL, IR_ZIPCD, IR_ADDR1, IR_ADDR2, IR_ADDR3, SETDATE, KOSDATE, KOSTIME, PGMID)" &
                " VALUES (:KAISYA, :S_DATE, :TENPO, :REGNO, :SEQ, :KUBN, :MKUBN, :KYAKU, :CCD, :DDATE, :DENP, :GYO, :BGYO," &
                " :SNM, :ZEI, :KEI, :DIKUBN, :HSKUBN, :KTANTO, :MEMO1, :MEMO2, :MEMO3, :MEMO4," &
                " :NH_KYAKU, :NH_NM, :NH_TEL, :NH_ZIPCD, :NH_ADDR1, :NH_ADDR2, :NH_ADDR3," &
                " :IR_KYAKU, :IR_NM, :IR_TEL, :IR_ZIPCD, :IR_ADDR1, :IR_ADDR2, :IR_ADDR3, :SETDATE, :KOSDATE, :KOSTIME, :PGMID)"
            ' The Using disposes the command even when ExecuteNonQuery throws.
            Using cmd As New OracleCommand(strSQL, mobjcommDB.mcnnMate)
                With cmd.Parameters
                    ' Parameters are added in exactly the placeholder order of VALUES, because
                    ' ODP.NET binds by position unless BindByName is set. Adding a column means
                    ' adding it at the same place in both lists.
                    .Add("KAISYA", j.intKAISYA) : .Add("S_DATE", j.intS_DATE) : .Add("TENPO", j.intTENPO)
                    .Add("REGNO", j.intREGNO) : .Add("SEQ", j.intSEQ) : .Add("KUBN", j.intKUBN) : .Add("MKUBN", j.intMKUBN)
                    .Add("KYAKU", j.lngKYAKU) : .Add("CCD", j.lngCCD) : .Add("DDATE", j.intDDATE) : .Add("DENP", j.lngDENP)
                    .Add("GYO", j.intGYO) : .Add("BGYO", j.intBGYO) : .Add("SNM", j.strSNM) : .Add("ZEI", j.decZEI)
                    .Add("KEI", j.decKEI) : .Add("DIKUBN", j.intDIKUBN) : .Add("HSKUBN", j.intHSKUBN) : .Add("KTANTO", j.strKTANTO)
                    .Add("MEMO1", j.strMEMO1) : .Add("MEMO2", j.strMEMO2) : .Add("MEMO3", j.strMEMO3) : .Add("MEMO4", j.strMEMO4)
                    .Add("NH_KYAKU", j.lngNH_KYAKU) : .Add("NH_NM", j.strNH_NM) : .Add("NH_TEL", j.strNH_TEL)
                    .Add("NH_ZIPCD", j.strNH_ZIPCD) : .Add("NH_ADDR1", j.strNH_ADDR1) : .Add("NH_ADDR2", j.strNH_ADDR2)
                    .Add("NH_ADDR3", j.strNH_ADDR3)
                    .Add("IR_KYAKU", j.lngIR_KYAKU) : .Add("IR_NM", j.strIR_NM) : .Add("IR_TEL", j.strIR_TEL)
                    .Add("IR_ZIPCD", j.strIR_ZIPCD) : .Add("IR_ADDR1", j.strIR_ADDR1) : .Add("IR_ADDR2", j.strIR_ADDR2)
                    .Add("IR_ADDR3", j.strIR_ADDR3)
                    ' Dates and times are stored as integers. Format gives "093015" for 09:30:15,
                    ' which CInt turns into 93015, so times before 10:00 have five digits.
                    .Add("SETDATE", CInt(Format(Now, "yyyyMMdd"))) : .Add("KOSDATE", CInt(Format(Now, "yyyyMMdd")))
                    .Add("KOSTIME", CInt(Format(Now, "HHmmss"))) : .Add("PGMID", C_PGMID)
                End With
                ' Returns the driver's affected-row count, which is 1 for a single-row INSERT.
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' 伝票 (会社・営業日・店舗・レジ・伝票番号) の、Insert が書く区分 11・12 の行をすべて消す。
        ''' </summary>
        Public Sub Delete(ByVal intKaisya As Integer, ByVal intS_DATE As Integer, ByVal intTenpo As Integer,
                          ByVal intREGNO As Integer, ByVal intDENP As Integer)
            ' Only kinds 11 and 12 are removed; rows of any other KUBN with the same slip key
            ' stay.
            Dim strSQL As String = "DELETE FROM JUTZT WHERE KAISYA = :KAISYA AND S_DATE = :S_DATE AND TENPO = :TENPO" &
                                   " AND REGNO = :REGNO AND DENP = :DENP AND KUBN IN (11, 12)"
            ' Uses the shared connection, and exceptions propagate as in Insert.
            Using cmd As New OracleCommand(strSQL, mobjcommDB.mcnnMate)
                cmd.Parameters.Add("KAISYA", intKaisya)
                cmd.Parameters.Add("S_DATE", intS_DATE)
                cmd.Parameters.Add("TENPO", intTenpo)
                cmd.Parameters.Add("REGNO", intREGNO)
                cmd.Parameters.Add("DENP", intDENP)
                ' The row count is discarded, so deleting a slip that has no rows is not an error.
                cmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
