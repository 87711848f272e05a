Imports Oracle.DataAccess.Client

Namespace Global.clsTENPO

    ''' <summary>
    ''' TENPO（店舗マスター）アクセスクラス。任意の SELECT を DataTable に読む汎用処理も持つ。
    ''' </summary>
    Public Class mclsTENPO

        Public mcnnMate As OracleConnection
        Public mobjcommDB As clsCommDB.mclsCommDB

        ''' <summary>fncSQL_DataTable_Index_Get の会社</summary>
        Public mintKAISYA As Integer

        ''' <summary>
        ''' SELECT を実行して結果を dtb に入れる。列は SELECT 順、名前は別名（大文字）。
        ''' </summary>
        Public Function pfcSQL_DataTable_EXEC(ByVal strSQL As String, ByRef dtb As DataTable) As Boolean
            ' Runs the caller's SQL text as is, with no parameters; a Nothing table is created
            ' here and handed back through ByRef.
            Try
                If dtb Is Nothing Then dtb = New DataTable
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    Using dr As OracleDataReader = cmd.ExecuteReader()
                        ' Load adds to what the table already holds (merging by primary key if one
                        ' is set), so pass an empty table to get a fresh result.
                        dtb.Load(dr)
                    End Using
                End Using
                Return True
            Catch ex As Exception
                If mobjcommDB IsNot Nothing Then mobjcommDB.psbログ出力ERR("mclsTENPO.pfcSQL_DataTable_EXEC", strSQL, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' mintKAISYA の店舗を dtb（列 CD, NM は呼出側が作成）に入れ直す。
        ''' </summary>
        Public Function fncSQL_DataTable_Index_Get(ByRef dtb As DataTable) As Boolean
            ' Set mintKAISYA before calling; ORDER BY CD returns the stores in code order.
            Dim strSQL As String = "SELECT CD, NM FROM TENPO WHERE KAISYA = :KAISYA ORDER BY CD"
            Try
                ' Rows are cleared before the query, so a failure leaves the table empty or
                ' holding only the stores read before the error.
                dtb.Rows.Clear()
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    cmd.Parameters.Add("KAISYA", mintKAISYA)
                    Using dr As OracleDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            ' Values are added by position, so the table's first column must take
                            ' the integer CD and its second column the name.
                            dtb.Rows.Add(CInt(dr.Item("CD")), dr.Item("NM").ToString())
                        End While
                    End Using
                End Using
                Return True
            Catch ex As Exception
                If mobjcommDB IsNot Nothing Then mobjcommDB.psbログ出力ERR("mclsTENPO.fncSQL_DataTable_Index_Get", strSQL, ex)
                Return False
            End Try
        End Function

    End Class

End Namespace
