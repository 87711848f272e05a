Imports Oracle.DataAccess.Client

Namespace Global.clsTAXMF

    ''' <summary>
    ''' 税率（GetTaxInfo の結果）。RITU は百分率（10 = 10%）。
    ''' </summary>
    Public Class TaxInfo
        Public CD As Integer
        Public RITU As Decimal
    End Class

    ''' <summary>
    ''' TAXMF（消費税マスター）アクセスクラス。キーは KAISYA, CD。
    ''' ZDATE（切替日）より前は RITU1、ZDATE 以降は RITU2（ZDATE が 0 なら常に RITU1）。
    ''' </summary>
    Public Class mclsTAXMF

        Public mcnnMate As OracleConnection
        Public mobjcommDB As clsCommDB.mclsCommDB

        ' fncTAXMF_Check のキーと結果
        Public mudtTAXMF() As Data
        ''' <summary>
        ''' Key for fncTAXMF_Check only; GetTaxInfo ignores it and reads the current company
        ''' instead.
        ''' </summary>
        Public mintKAISYA As Integer
        Public mintCD As Integer
        ''' <summary>
        ''' mintZDATE, mdecRITU1 and mdecRITU2 hold the result of the most recent fncRead, whichever
        ''' public method triggered it.
        ''' </summary>
        Public mintZDATE As Integer
        Public mdecRITU1 As Decimal
        Public mdecRITU2 As Decimal

        Public Structure Data
            Public mintCD As Integer
        End Structure

        Public Sub New()
            ReDim mudtTAXMF(0)
        End Sub

        ''' <summary>
        ''' 処理中の会社（gintNowKaisya）の税分類 intTaxNo について、日付 intYmd（yyyyMMdd、0 はシステム日付）に
        ''' 有効な税率を返す。税分類が無い時・エラーの時は Nothing。
        ''' </summary>
        Public Function GetTaxInfo(ByVal intTaxNo As Integer, ByVal intYmd As Integer) As TaxInfo
            ' The read refills the shared result fields, so it overwrites anything an earlier
            ' fncTAXMF_Check left there.
            If Not fncRead(Global.H0103MT.modH0103MT.gintNowKaisya, intTaxNo) Then Return Nothing
            If intYmd = 0 Then
                ' A zero date means today: the system date is fetched into mobjcommDB.mintSYSDATE
                ' and used instead.
                mobjcommDB.pfcGetSysdate()
                intYmd = mobjcommDB.mintSYSDATE
            End If
            Dim objTax As New TaxInfo
            objTax.CD = intTaxNo
            ' yyyyMMdd integers compare in date order. Example: ZDATE 20191001, RITU1 8 and RITU2
            ' 10 give 8 for 20190930 and 10 for 20191001; with ZDATE 0, every date gives 8.
            If mintZDATE = 0 OrElse intYmd < mintZDATE Then
                objTax.RITU = mdecRITU1
            Else
                objTax.RITU = mdecRITU2
            End If
            Return objTax
        End Function

        ''' <summary>
        ''' mintKAISYA, mintCD の行を読み、mintZDATE, mdecRITU1, mdecRITU2 を埋める。無い時・エラーの時は False。
        ''' </summary>
        Public Function fncTAXMF_Check() As Boolean
            Return fncRead(mintKAISYA, mintCD)
        End Function

        Private Function fncRead(ByVal intKaisya As Integer, ByVal intCd As Integer) As Boolean
            ' NVL maps a NULL ZDATE to 0, which GetTaxInfo treats as having no switch date.
            Dim strSQL As String = "SELECT NVL(ZDATE,0) AS ZDATE, NVL(RITU1,0) AS RITU1, NVL(RITU2,0) AS RITU2" &
                                   " FROM TAXMF WHERE KAISYA = :KAISYA AND CD = :CD"
            ' Reset first so that a missing row or an error leaves zeros, not the rates of an
            ' earlier read.
            mintZDATE = 0
            mdecRITU1 = 0
            mdecRITU2 = 0
            Try
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    cmd.Parameters.Add("KAISYA", intKaisya)
                    cmd.Parameters.Add("CD", intCd)
                    Using dr As OracleDataReader = cmd.ExecuteReader()
                        ' With no row the method returns False and the zeroed fields stay, so
                        ' GetTaxInfo returns Nothing.
                        If Not dr.Read() Then Return False
                        mintZDATE = CInt(dr.Item("ZDATE"))
                        mdecRITU1 = CDec(dr.Item("RITU1"))
                        mdecRITU2 = CDec(dr.Item("RITU2"))
                    End Using
                End Using
                Return True
            Catch ex As Exception
                If mobjcommDB IsNot Nothing Then mobjcommDB.psbログ出力ERR("mclsTAXMF", strSQL, ex)
                Return False
            End Try
        End Function

    End Class

End Namespace
