Imports Oracle.DataAccess.Client

Namespace Global.clsBUMON

    ''' <summary>
    ''' BUMON（部門マスター）アクセスクラス。
    ''' </summary>
    Public Class mclsBUMON

        ''' <summary>
        ''' Must be set to an open connection before either method is called; the class neither
        ''' creates nor opens it.
        ''' </summary>
        Public mcnnMate As OracleConnection
        ''' <summary>
        ''' Optional; when it is Nothing, errors are returned as False without any log entry.
        ''' </summary>
        Public mobjcommDB As clsCommDB.mclsCommDB

        ''' <summary>読込対象（要素 0 のみ使用。キー KAISYA, CD）</summary>
        Public mudtBUMON() As Data

        ''' <summary>fncSQL_DataTable_Index_Get の会社</summary>
        Public mintKaisya As Integer

        ''' <summary>
        ''' Data is a value type, so assigning an element copies it; fnc部門_get builds a local copy
        ''' and stores it back rather than editing mudtBUMON(0) in place.
        ''' </summary>
        Public Structure Data
            Public mintKAISYA As Integer
            Public mintCD As Integer
            Public mstrNM As String
            Public mstrKANA As String
            Public mintURITAX As Integer
            Public mintSIRTAX As Integer
            Public mintIKUBN As Integer
            Public mdecGENKARITU As Decimal
            Public mintPBAISU As Integer
            Public mintMENKUBN As Integer
            Public mintTAXNO As Integer
            Public mintTAXNO2 As Integer
            Public mintTAXNO_D As Integer
            Public mintSIZEKUBN As Integer
            ''' <summary>売上用税分類（TAXNO、0 なら 1）</summary>
            Public EffectiveTaxNo1 As Integer
            ''' <summary>売上用税分類 2（TAXNO2、0 なら EffectiveTaxNo1）</summary>
            Public EffectiveTaxNo2 As Integer
            ''' <summary>原価用税分類（TAXNO_D、0 なら EffectiveTaxNo1）</summary>
            Public EffectiveTaxNoD As Integer
        End Structure

        Public Sub New()
            ' Creates element 0, which fnc部門_get reads its keys from and writes its result to.
            ReDim mudtBUMON(0)
        End Sub

        ''' <summary>
        ''' mudtBUMON(0) の KAISYA, CD の部門を読み、残りの項目を埋める。
        ''' 無い時・エラーの時は False（キー以外の項目はクリアしたまま）。
        ''' </summary>
        Public Function fnc部門_get() As Boolean
            Dim strSQL As String = ""
            ' Starts from a fresh Data that holds only the two keys and empty name strings, and
            ' stores it at once. A miss or an exception therefore leaves element 0 with its keys
            ' only and every other field, the Effective tax numbers included, at zero.
            Dim udt As New Data
            udt.mintKAISYA = mudtBUMON(0).mintKAISYA
            udt.mintCD = mudtBUMON(0).mintCD
            udt.mstrNM = ""
            udt.mstrKANA = ""
            mudtBUMON(0) = udt
            Try
                ' NVL maps NULL numeric columns to 0 so the CInt and CDec calls below never see
                ' DBNull; NM and KANA are not wrapped, and DBNull.ToString gives an empty string.
                strSQL = "SELECT NM, KANA, NVL(URITAX,0) AS URITAX, NVL(SIRTAX,0) AS SIRTAX, NVL(IKUBN,0) AS IKUBN," &
                         " NVL(GENKARITU,0) AS GENKARITU, NVL(PBAISU,0) AS PBAISU, NVL(MENKUBN,0) AS MENKUBN," &
                         " NVL(TAXNO,0) AS TAXNO, NVL(TAXNO2,0) AS TAXNO2, NVL(TAXNO_D,0) AS TAXNO_D, NVL(SIZEKUBN,0) AS SIZEKUBN" &
                         " FROM BUMON WHERE KAISYA = :KAISYA AND CD = :CD"
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    ' Parameters are added in placeholder order for ODP.NET positional binding.
                    cmd.Parameters.Add("KAISYA", udt.mintKAISYA)
                    cmd.Parameters.Add("CD", udt.mintCD)
                    Using dr As OracleDataReader = cmd.ExecuteReader()
                        ' Returning here skips the store at the end, so element 0 keeps the
                        ' cleared copy made above.
                        If Not dr.Read() Then Return False
                        udt.mstrNM = dr.Item("NM").ToString()
                        udt.mstrKANA = dr.Item("KANA").ToString()
                        udt.mintURITAX = CInt(dr.Item("URITAX"))
                        udt.mintSIRTAX = CInt(dr.Item("SIRTAX"))
                        udt.mintIKUBN = CInt(dr.Item("IKUBN"))
                        udt.mdecGENKARITU = CDec(dr.Item("GENKARITU"))
                        udt.mintPBAISU = CInt(dr.Item("PBAISU"))
                        udt.mintMENKUBN = CInt(dr.Item("MENKUBN"))
                        udt.mintTAXNO = CInt(dr.Item("TAXNO"))
                        udt.mintTAXNO2 = CInt(dr.Item("TAXNO2"))
                        udt.mintTAXNO_D = CInt(dr.Item("TAXNO_D"))
                        udt.mintSIZEKUBN = CInt(dr.Item("SIZEKUBN"))
                    End Using
                End Using
                ' These fallbacks are derived only after a successful read. For example, TAXNO 0,
                ' TAXNO2 0 and TAXNO_D 3 give EffectiveTaxNo1 1, EffectiveTaxNo2 1 and
                ' EffectiveTaxNoD 3.
                udt.EffectiveTaxNo1 = If(udt.mintTAXNO = 0, 1, udt.mintTAXNO)
                udt.EffectiveTaxNo2 = If(udt.mintTAXNO2 = 0, udt.EffectiveTaxNo1, udt.mintTAXNO2)
                udt.EffectiveTaxNoD = If(udt.mintTAXNO_D = 0, udt.EffectiveTaxNo1, udt.mintTAXNO_D)
                ' The full row reaches the shared buffer only here, after every conversion has
                ' succeeded.
                mudtBUMON(0) = udt
                Return True
            Catch ex As Exception
                If mobjcommDB IsNot Nothing Then mobjcommDB.psbログ出力ERR("mclsBUMON.fnc部門_get", strSQL, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' mintKaisya の部門を dtb（列 CD, NM は呼出側が作成）に入れ直す。
        ''' </summary>
        Public Function fncSQL_DataTable_Index_Get(ByRef dtb As DataTable) As Boolean
            Dim strSQL As String = "SELECT CD, NM FROM BUMON WHERE KAISYA = :KAISYA ORDER BY CD"
            Try
                ' Existing rows are removed before reading; if the query fails part-way, rows
                ' already added stay in dtb and False is returned.
                dtb.Rows.Clear()
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    ' mintKaisya must be set by the caller beforehand and is independent of the
                    ' keys held in mudtBUMON(0).
                    cmd.Parameters.Add("KAISYA", mintKaisya)
                    Using dr As OracleDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            ' Values are added by position, so dtb's first column must take CD and
                            ' its second NM; rows arrive sorted by CD.
                            dtb.Rows.Add(CInt(dr.Item("CD")), dr.Item("NM").ToString())
                        End While
                    End Using
                End Using
                Return True
            Catch ex As Exception
                If mobjcommDB IsNot Nothing Then mobjcommDB.psbログ出力ERR("mclsBUMON.fncSQL_DataTable_Index_Get", strSQL, ex)
                Return False
            End Try
        End Function

    End Class

    ''' <summary>部門の定数（呼出側が Imports するだけで、中身は使われていない）</summary>
    Public Class clsBUMONConst
    End Class

End Namespace
