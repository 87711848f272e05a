Imports Oracle.DataAccess.Client

Namespace Global.clsSNAME

    ''' <summary>
    ''' SNAME（その他名称マスター）アクセスクラス。キーは KAISYA, MAIN, SUB。
    ''' </summary>
    Public Class mclsSNAME

        ''' <summary>
        ''' Connection for every query in this class; it has to be open before any method runs.
        ''' </summary>
        Public mcnnMate As OracleConnection
        Public mobjcommDB As clsCommDB.mclsCommDB

        ''' <summary>fncその他名_get の対象（要素 0 のみ使用）</summary>
        Public mudtSNAME() As Data

        ' fncSname_Check のキーと結果（名称 NM）
        Public mintKaisya As Integer
        ''' <summary>
        ''' mintMain and mlngSub are read only by fncSname_Check, while mintKaisya is also the
        ''' company filter of fncMainDBTable.
        ''' </summary>
        Public mintMain As Integer
        Public mlngSub As Long
        ''' <summary>
        ''' Starts as "" so the name is never Nothing, even before the first lookup.
        ''' </summary>
        Public mstrSname_Name As String = ""

        ''' <summary>
        ''' Key and result buffer for fncその他名_get: the caller sets KAISYA, MAIN and SUB, and the
        ''' method fills NM2, VALUE1 and VALUE2.
        ''' </summary>
        Public Structure Data
            Public mintKAISYA As Integer
            Public mintMAIN As Integer
            Public mlngSUB As Long
            Public mstrNM2 As String
            Public mdecVALUE1 As Decimal
            Public mdecVALUE2 As Decimal
        End Structure

        Public Sub New()
            ' Ensures mudtSNAME(0) exists from construction on.
            subその他名_Clear_All()
        End Sub

        Public Sub subその他名_Clear_All()
            ' ReDim without Preserve also zeroes the key fields of element 0, so the caller has to
            ' set them again before the next fncその他名_get.
            ReDim mudtSNAME(0)
            ' NM2 starts as "" rather than Nothing.
            mudtSNAME(0).mstrNM2 = ""
            mstrSname_Name = ""
        End Sub

        ''' <summary>
        ''' mudtSNAME(0) の KAISYA, MAIN, SUB の行を読み、VALUE1, VALUE2, NM2 を埋める。
        ''' 無い時・エラーの時は False（この 3 項目はクリア）。
        ''' </summary>
        Public Function fncその他名_get() As Boolean
            Dim strSQL As String = "SELECT NM2, NVL(VALUE1,0) AS VALUE1, NVL(VALUE2,0) AS VALUE2" &
                                   " FROM SNAME WHERE KAISYA = :KAISYA AND MAIN = :MAIN AND SUB = :SUB"
            ' Results are cleared before the query, so a missing row or an exception leaves them
            ' empty and zero, never holding a previous lookup's values.
            With mudtSNAME(0)
                .mstrNM2 = ""
                .mdecVALUE1 = 0
                .mdecVALUE2 = 0
            End With
            Try
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    cmd.Parameters.Add("KAISYA", mudtSNAME(0).mintKAISYA)
                    cmd.Parameters.Add("MAIN", mudtSNAME(0).mintMAIN)
                    cmd.Parameters.Add("SUB", mudtSNAME(0).mlngSUB)
                    Using dr As OracleDataReader = cmd.ExecuteReader()
                        ' Leaving here on no row still disposes the reader and command through
                        ' Using.
                        If Not dr.Read() Then Return False
                        ' DBNull.ToString gives an empty string, so a NULL NM2 becomes ""; VALUE1
                        ' and VALUE2 are already NVL'd to 0.
                        mudtSNAME(0).mstrNM2 = dr.Item("NM2").ToString()
                        mudtSNAME(0).mdecVALUE1 = CDec(dr.Item("VALUE1"))
                        mudtSNAME(0).mdecVALUE2 = CDec(dr.Item("VALUE2"))
                    End Using
                End Using
                Return True
            Catch ex As Exception
                If mobjcommDB IsNot Nothing Then mobjcommDB.psbログ出力ERR("mclsSNAME.fncその他名_get", strSQL, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' mintKaisya, mintMain, mlngSub の名称（NM）を mstrSname_Name に入れる。無い時・エラーの時は False（名称は ""）。
        ''' </summary>
        Public Function fncSname_Check() As Boolean
            Dim strSQL As String = "SELECT NM FROM SNAME WHERE KAISYA = :KAISYA AND MAIN = :MAIN AND SUB = :SUB"
            ' Cleared first so both a missing row and an error leave the name as "".
            mstrSname_Name = ""
            Try
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    cmd.Parameters.Add("KAISYA", mintKaisya)
                    cmd.Parameters.Add("MAIN", mintMain)
                    cmd.Parameters.Add("SUB", mlngSub)
                    Using dr As OracleDataReader = cmd.ExecuteReader()
                        If Not dr.Read() Then Return False
                        mstrSname_Name = dr.Item("NM").ToString()
                    End Using
                End Using
                Return True
            Catch ex As Exception
                If mobjcommDB IsNot Nothing Then mobjcommDB.psbログ出力ERR("mclsSNAME.fncSname_Check", strSQL, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' mintKaisya の MAIN = intMain の名称を dtb（列 CD, NM は呼出側が作成）に入れ直し、件数を返す（エラーは -1）。
        ''' lngStart, lngEnd は使わない。
        ''' </summary>
        Public Function fncMainDBTable(ByRef dtb As DataTable, ByVal intMain As Integer, ByVal lngStart As Long, ByVal lngEnd As Long) As Integer
            ' ORDER BY SUB keeps the table rows in SUB order; only the company and MAIN filter the
            ' rows.
            Dim strSQL As String = "SELECT SUB, NM FROM SNAME WHERE KAISYA = :KAISYA AND MAIN = :MAIN ORDER BY SUB"
            Try
                ' Rows are cleared before the query, so on error the table may hold only the rows
                ' added before the failure while -1 is returned.
                dtb.Rows.Clear()
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    cmd.Parameters.Add("KAISYA", mintKaisya)
                    cmd.Parameters.Add("MAIN", intMain)
                    Using dr As OracleDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            ' Rows.Add fills columns by position, SUB as Integer first and NM as
                            ' text second, so dtb needs at least two columns in that order.
                            dtb.Rows.Add(CInt(dr.Item("SUB")), dr.Item("NM").ToString())
                        End While
                    End Using
                End Using
                ' The count is taken from the table, which equals the rows read because the table
                ' was emptied first.
                Return dtb.Rows.Count
            Catch ex As Exception
                If mobjcommDB IsNot Nothing Then mobjcommDB.psbログ出力ERR("mclsSNAME.fncMainDBTable", strSQL, ex)
                Return -1
            End Try
        End Function

    End Class

    ''' <summary>その他名称の定数（呼出側が Imports するだけで、中身は使われていない）</summary>
    Public Class clsSNAMEConst
    End Class

End Namespace
