' Helper routines that compute tax-inclusive and tax-exclusive prices, pick a printer, turn
' formatted text into numbers, pad or cut text to a Shift_JIS byte width, complete partly typed
' dates and round amounts. The tax functions find a tax code from the product master (gobjSYOHN),
' the department master (gobjBumon) or the caller. They then look up the rate in gobjTaxmf as of
' gobjCommDB.mintSYSDATE, which pfcGetSysdate refreshes before each lookup. The arithmetic is done
' by gobj共通TAX or gobj共通4Out5in: input fields are set on the object first, then a method is
' called, then the result is read back. Every function shares these module-level objects and
' overwrites their record arrays on each call.
Imports H0103MT.modH0103MT
Imports System.Drawing.Printing   'プリンタリストに使用

Module modH0103MyTool

#Region "税計算（税抜額計算を行うときに使用）"
    ''' <summary>
    ''' sub計税
    ''' </summary>
    ''' <param name="dec税抜額"></param>
    ''' <param name="int端数処理"></param>
    ''' <param name="intBumon"></param>
    ''' <param name="intTenpo"></param>
    ''' <param name="lngJAN"></param>
    ''' <param name="oTaxInfo"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 一般的な税込額算出
    ''' </remarks>
    Public Function fncGet税込額(ByVal dec税抜額 As Decimal _
                        , ByVal int端数処理 As Integer _
                        , ByVal intBumon As Integer _
                        , ByVal intTenpo As Integer _
                        , ByVal lngJAN As Long _
                        , ByRef oTaxInfo() As clsTAXMF.TaxInfo,
                        ByVal intCalcFlag As Integer) As Decimal

        ' Chooses the product path when lngJAN > 0 and the department path when lngJAN = 0 and
        ' intBumon > 0. Either path fills oTaxInfo slots 0, 1 and 2 with the rates for tax code 1,
        ' tax code 2 and the cost code. intCalcFlag then picks the slot: 0, 1 or 2, and any other
        ' value uses slot 0. The result starts at 0, so a negative lngJAN, or lngJAN = 0 with
        ' intBumon <= 0, returns 0. tfHINMO is never changed and stays True.
        Dim tfHINMO As Boolean = True '「False」と「True」の場合で税率適応が違ってくる
        Dim tfBUMON As Boolean = True

        Dim intZeiCD As Integer = 1
        Dim decRitu As Decimal = 0.0
        ' Holds the three department tax codes in the same slot order as oTaxInfo; each stays 0 if
        ' the department read fails.
        Dim intTAXNO(2) As Integer

        '商品マスタ
        fncGet税込額 = 0
        ' The product read is keyed by gintIni会社, while the department read below uses
        ' gintNowKaisya.
        If lngJAN > 0 Then

            With gobjSYOHN
                '商品マスタ読込
                ReDim .mudtSYOHN(0)
                ' The record array was just resized to one element, so the company, store and
                ' product code set here are the only keys fnc商品_get sees.
                With .mudtSYOHN(0)
                    .mintKAISYA = gintIni会社
                    .mintTENPO = intTenpo
                    .mlngCD = lngJAN
                End With
                ' Refreshes mintSYSDATE so each GetTaxInfo call below returns the rate in force at
                ' the current system date.
                gobjCommDB.pfcGetSysdate()
                ' A product counts only when the read succeeds and DELDATE is 0; And evaluates
                ' both operands, with no short-circuit.
                If .fnc商品_get() And gobjSYOHN.mudtSYOHN(0).mintDELDATE = 0 Then

                    Dim udtTaxInfo As clsTAXMF.TaxInfo

                    '税率取得
                    udtTaxInfo = gobjTaxmf.GetTaxInfo(gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1,
                                                          gobjCommDB.mintSYSDATE)
                    ' On a failed lookup the slot keeps the code with rate 0, and the calculation
                    ' below still runs at that rate. Setting .CD and .RITU directly needs the
                    ' caller's oTaxInfo(0) to already hold an object.
                    If udtTaxInfo Is Nothing Then
                        Dim strLog1 As String = "▲税率の取得失敗(商品マスタ_税分類コード１)。 税率 = 0 "
                        strLog1 &= "    店舗=" & intTenpo.ToString & " 商品コード=" & lngJAN.ToString
                        oTaxInfo(0).CD = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
                        oTaxInfo(0).RITU = 0
                        Write_Log("fncGet税込額", strLog1)
                    Else
                        ' On success the slot is replaced by the returned TaxInfo object, which
                        ' the caller sees through the ByRef array.
                        oTaxInfo(0) = udtTaxInfo
                    End If
                    udtTaxInfo = gobjTaxmf.GetTaxInfo(gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo2,
                                                         gobjCommDB.mintSYSDATE)
                    If udtTaxInfo Is Nothing Then
                        Dim strLog1 As String = "▲税率の取得失敗(商品マスタ_税分類コード２)。 税率 = 0"
                        strLog1 &= "    店舗=" & intTenpo.ToString & " 商品コード=" & lngJAN.ToString
                        oTaxInfo(1).CD = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo2
                        oTaxInfo(1).RITU = 0
                        Write_Log("fncGet税込額", strLog1)
                    Else
                        oTaxInfo(1) = udtTaxInfo
                    End If
                    udtTaxInfo = gobjTaxmf.GetTaxInfo(gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD,
                                                        gobjCommDB.mintSYSDATE)
                    If udtTaxInfo Is Nothing Then
                        Dim strLog1 As String = "▲税率の取得失敗(商品マスタ_税分類コード原価)。 税率 = 0"
                        strLog1 &= "    店舗=" & intTenpo.ToString & " 商品コード=" & lngJAN.ToString
                        oTaxInfo(2).CD = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD
                        oTaxInfo(2).RITU = 0
                        Write_Log("fncGet税込額", strLog1)
                    Else
                        oTaxInfo(2) = udtTaxInfo
                    End If

                    ' For example, intCalcFlag 1 prices at the tax code 2 rate, and intCalcFlag 7
                    ' falls to Case Else and uses slot 0. Every branch passes the same third
                    ' argument 0 and the caller's rounding mode.
                    Select Case intCalcFlag
                        Case 0
                            fncGet税込額 = gobj共通TAX.GetPriceWithTax(dec税抜額,
                                                                         oTaxInfo(0).RITU,
                                                                         0,
                                                                         int端数処理)
                        Case 1
                            fncGet税込額 = gobj共通TAX.GetPriceWithTax(dec税抜額,
                                                                         oTaxInfo(1).RITU,
                                                                         0,
                                                                         int端数処理)
                        Case 2
                            fncGet税込額 = gobj共通TAX.GetPriceWithTax(dec税抜額,
                                                                         oTaxInfo(2).RITU,
                                                                         0,
                                                                         int端数処理)
                        Case Else
                            fncGet税込額 = gobj共通TAX.GetPriceWithTax(dec税抜額,
                                                                         oTaxInfo(0).RITU,
                                                                         0,
                                                                         int端数処理)
                    End Select
                Else
                    ' A product that is not found or is deleted leaves the result at 0. The
                    ' department block is then skipped as well, because lngJAN is not 0.
                    Write_Log("fncGet税込額", "▲税率の取得失敗(商品マスタ)。 税率 = 0")
                End If
            End With
        End If

        '部門マスタ
        If lngJAN = 0 And 0 < intBumon Then
            ' Replaces the shared department array with one fresh element keyed by company and
            ' department code before fnc部門_get.
            gobjBumon.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
            gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
            gobjBumon.mudtBUMON(0).mintCD = intBumon
            tfBUMON = gobjBumon.fnc部門_get()
            If tfBUMON Then
                ' Only a successful read copies codes here; otherwise all three stay 0 for the
                ' lookups below.
                intTAXNO(0) = gobjBumon.mudtBUMON(0).mintTAXNO       '適用ブロック税分類
                intTAXNO(1) = gobjBumon.mudtBUMON(0).mintTAXNO2       '適用ブロック税分類2
                intTAXNO(2) = gobjBumon.mudtBUMON(0).mintTAXNO_D       '原価用2018.10.05
            End If
            gobjCommDB.pfcGetSysdate()
            ' tfHINMO is always True, so this block runs even after a failed department read, and
            ' then looks up tax code 0 in all three slots.
            If tfBUMON Or tfHINMO Then

                Dim udtTaxInfo As clsTAXMF.TaxInfo

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                '税率取得
                udtTaxInfo = gobjTaxmf.GetTaxInfo(intTAXNO(0), gobjCommDB.mintSYSDATE)
                If udtTaxInfo Is Nothing Then
                    Dim strLog1 As String = "▲税率の取得失敗(部門マスタ_税分類コード１)。 税率 = 0"
                    strLog1 &= "    店舗=" & intTenpo.ToString & " 商品コード=" & lngJAN.ToString
                    oTaxInfo(0).CD = intTAXNO(0)
                    oTaxInfo(0).RITU = 0
                    Write_Log("fncGet税込額", strLog1)
                    ' When tax code 1 fails, the function returns 0 at once and leaves slots 1 and
                    ' 2 as the caller passed them. Failures of code 2 or the cost code only zero
                    ' their own slot, and the price is still calculated.
                    Return 0
                Else
                    oTaxInfo(0) = udtTaxInfo
                End If
                udtTaxInfo = gobjTaxmf.GetTaxInfo(intTAXNO(1), gobjCommDB.mintSYSDATE)
                If udtTaxInfo Is Nothing Then
                    Dim strLog1 As String = "▲税率の取得失敗(部門マスタ_税分類コード２)。 税率 = 0"
                    strLog1 &= "    店舗=" & intTenpo.ToString & " 商品コード=" & lngJAN.ToString
                    oTaxInfo(1).CD = intTAXNO(1)
                    oTaxInfo(1).RITU = 0
                    Write_Log("fncGet税込額", strLog1)
                Else
                    oTaxInfo(1) = udtTaxInfo
                End If
                udtTaxInfo = gobjTaxmf.GetTaxInfo(intTAXNO(2), gobjCommDB.mintSYSDATE)
                If udtTaxInfo Is Nothing Then
                    Dim strLog1 As String = "▲税率の取得失敗(部門マスタ_税分類コード原価)。 税率 = 0"
                    strLog1 &= "    店舗=" & intTenpo.ToString & " 商品コード=" & lngJAN.ToString
                    oTaxInfo(2).CD = intTAXNO(2)
                    oTaxInfo(2).RITU = 0
                    Write_Log("fncGet税込額", strLog1)
                Else
                    oTaxInfo(2) = udtTaxInfo
                End If

                Select Case intCalcFlag
                    Case 0
                        fncGet税込額 = gobj共通TAX.GetPriceWithTax(dec税抜額, oTaxInfo(0).RITU, 0, int端数処理)
                    Case 1
                        fncGet税込額 = gobj共通TAX.GetPriceWithTax(dec税抜額, oTaxInfo(1).RITU, 0, int端数処理)
                    Case 2
                        fncGet税込額 = gobj共通TAX.GetPriceWithTax(dec税抜額, oTaxInfo(2).RITU, 0, int端数処理)
                    Case Else
                        fncGet税込額 = gobj共通TAX.GetPriceWithTax(dec税抜額, oTaxInfo(0).RITU, 0, int端数処理)
                End Select
                ' Leaves right after the department price is set, so the trailing check never
                ' overwrites it.
                Exit Function
            End If
        End If

        If tfBUMON = False Then
            Write_Log("fncGet税込額", "▲税率の取得失敗(部門マスタ)。 税率 = 0")
            fncGet税込額 = 0
        End If
    End Function
#End Region

#Region "税計算（税込額計算を行うときに使用）"
    ''' <summary>
    ''' sub計税
    ''' </summary>
    ''' <param name="dec税込額"></param>
    ''' <param name="int端数処理"></param>
    ''' <param name="intBumon"></param>
    ''' <param name="intTenpo"></param>
    ''' <param name="lngJAN"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 一般的な接抜額算出
    ''' </remarks>
    Public Function fncGet税抜額(ByVal dec税込額 As Decimal _
                        , ByVal int端数処理 As Integer _
                        , ByVal intBumon As Integer _
                        , ByVal intTenpo As Integer _
                        , ByVal lngJAN As Long _
                        , ByRef oTaxInfo() As clsTAXMF.TaxInfo,
                        ByVal intCalcFlag As Integer) As Decimal

        ' Mirrors the product and department paths of the tax-inclusive version, but derives the
        ' tax-exclusive amount from dec税込額 with GetPriceWithoutTax. It differs in three ways. A
        ' product that is not found or is deleted is not logged. Any call with lngJAN <= 0 logs a
        ' product failure. The department lookups are nested, so one failure skips the later ones.
        Dim tfHINMO As Boolean = True '「False」と「True」の場合で税率適応が違ってくる
        Dim tfBUMON As Boolean = True

        Dim intZeiCD As Integer = 1
        Dim decRitu As Decimal = 0.0

        '商品マスタ
        fncGet税抜額 = 0
        If lngJAN > 0 Then

            With gobjSYOHN
                '商品マスタ読込
                ReDim .mudtSYOHN(0)
                With .mudtSYOHN(0)
                    .mintKAISYA = gintIni会社
                    .mintTENPO = intTenpo
                    .mlngCD = lngJAN
                End With
                gobjCommDB.pfcGetSysdate()
                ' Same validity test as the inclusive version: a successful read and DELDATE 0.
                If .fnc商品_get() And gobjSYOHN.mudtSYOHN(0).mintDELDATE = 0 Then

                    Dim udtTaxInfo As clsTAXMF.TaxInfo

                    '税率取得
                    udtTaxInfo = gobjTaxmf.GetTaxInfo(gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1,
                                                          gobjCommDB.mintSYSDATE)
                    If udtTaxInfo Is Nothing Then
                        Dim strLog1 As String = "▲税率の取得失敗(商品マスタ_税分類コード１)。 税率 = 0"
                        strLog1 &= "    店舗=" & intTenpo.ToString & " 商品コード=" & lngJAN.ToString
                        oTaxInfo(0).CD = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
                        oTaxInfo(0).RITU = 0
                        Write_Log("fncGet税抜額", strLog1)
                    Else
                        oTaxInfo(0) = udtTaxInfo
                    End If
                    udtTaxInfo = gobjTaxmf.GetTaxInfo(gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo2,
                                                         gobjCommDB.mintSYSDATE)
                    If udtTaxInfo Is Nothing Then
                        Dim strLog1 As String = "▲税率の取得失敗(商品マスタ_税分類コード２)。 税率 = 0"
                        strLog1 &= "    店舗=" & intTenpo.ToString & " 商品コード=" & lngJAN.ToString
                        oTaxInfo(1).CD = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo2
                        oTaxInfo(1).RITU = 0
                        Write_Log("fncGet税抜額", strLog1)
                    Else
                        oTaxInfo(1) = udtTaxInfo
                    End If
                    udtTaxInfo = gobjTaxmf.GetTaxInfo(gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD,
                                                        gobjCommDB.mintSYSDATE)
                    If udtTaxInfo Is Nothing Then
                        Dim strLog1 As String = "▲税率の取得失敗(商品マスタ_税分類コード原価)。 税率 = 0"
                        strLog1 &= "    店舗=" & intTenpo.ToString & " 商品コード=" & lngJAN.ToString
                        oTaxInfo(2).CD = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD
                        oTaxInfo(2).RITU = 0
                        Write_Log("fncGet税抜額", strLog1)
                    Else
                        oTaxInfo(2) = udtTaxInfo
                    End If

                    ' Slot selection by intCalcFlag works as in fncGet税込額; any value other than 1
                    ' or 2 uses slot 0.
                    Select Case intCalcFlag
                        Case 0
                            fncGet税抜額 = gobj共通TAX.GetPriceWithoutTax(dec税込額,
                                                                             oTaxInfo(0).RITU,
                                                                             0,
                                                                             int端数処理)
                        Case 1
                            fncGet税抜額 = gobj共通TAX.GetPriceWithoutTax(dec税込額,
                                                                             oTaxInfo(1).RITU,
                                                                             0,
                                                                             int端数処理)
                        Case 2
                            fncGet税抜額 = gobj共通TAX.GetPriceWithoutTax(dec税込額,
                                                                             oTaxInfo(2).RITU,
                                                                             0,
                                                                             int端数処理)
                        Case Else
                            fncGet税抜額 = gobj共通TAX.GetPriceWithoutTax(dec税込額,
                                                                             oTaxInfo(0).RITU,
                                                                             0,
                                                                             int端数処理)
                    End Select
                End If
            End With
        Else
            ' This logs for every lngJAN <= 0, including department-only calls that go on to a
            ' valid result below.
            Write_Log("fncGet税抜額", "▲税率の取得失敗(商品マスタ）。 税率 = 0")
        End If

        ' Department tax codes, in oTaxInfo slot order; they stay 0 when the department read
        ' fails.
        Dim intTAXNO(2) As Integer

        '部門マスタ
        If lngJAN = 0 And 0 < intBumon Then
            ' Department path, taken only when no product code is given; it resets the shared
            ' array and keys it by gintNowKaisya.
            gobjBumon.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
            gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
            gobjBumon.mudtBUMON(0).mintCD = intBumon
            tfBUMON = gobjBumon.fnc部門_get()
            If tfBUMON Then
                intTAXNO(0) = gobjBumon.mudtBUMON(0).mintTAXNO       '適用ブロック税分類
                intTAXNO(1) = gobjBumon.mudtBUMON(0).mintTAXNO2       '適用ブロック税分類2
                intTAXNO(2) = gobjBumon.mudtBUMON(0).mintTAXNO_D       '原価用2018.10.05
            End If
            gobjCommDB.pfcGetSysdate()
            ' Always entered, because tfHINMO is True, so it ends in Exit Function whether or not
            ' the department read succeeded.
            If tfBUMON Or tfHINMO Then

                Dim udtTaxInfo As clsTAXMF.TaxInfo

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                '税率取得
                udtTaxInfo = gobjTaxmf.GetTaxInfo(intTAXNO(0), gobjCommDB.mintSYSDATE)
                ' The lookups are chained. A failed code 1 skips code 2 and the cost code, and a
                ' failed code 2 skips the cost code. Skipped slots keep whatever the caller put in
                ' oTaxInfo, and the Select below still uses them.
                If udtTaxInfo Is Nothing Then
                    Dim strLog1 As String = "▲税率の取得失敗(部門マスタ_税分類コード１)。 税率 = 0"
                    oTaxInfo(0).CD = intTAXNO(0)
                    oTaxInfo(0).RITU = 0
                    Write_Log("fncGet税抜額", strLog1)
                Else
                    oTaxInfo(0) = udtTaxInfo
                    udtTaxInfo = gobjTaxmf.GetTaxInfo(intTAXNO(1), gobjCommDB.mintSYSDATE)
                    If udtTaxInfo Is Nothing Then
                        Dim strLog1 As String = "▲税率の取得失敗(部門マスタ_税分類コード２)。 税率 = 0"
                        oTaxInfo(1).CD = intTAXNO(1)
                        oTaxInfo(1).RITU = 0
                        Write_Log("fncGet税抜額", strLog1)
                    Else
                        oTaxInfo(1) = udtTaxInfo
                        udtTaxInfo = gobjTaxmf.GetTaxInfo(intTAXNO(2), gobjCommDB.mintSYSDATE)
                        If udtTaxInfo Is Nothing Then
                            Dim strLog1 As String = "▲税率の取得失敗(部門マスタ_税分類コード原価)。 税率 = 0"
                            oTaxInfo(2).CD = intTAXNO(2)
                            oTaxInfo(2).RITU = 0
                            Write_Log("fncGet税抜額", strLog1)
                        Else
                            oTaxInfo(2) = udtTaxInfo
                        End If
                    End If

                    ' For example, if code 1 fails and intCalcFlag is 2, the price uses the rate
                    ' already in the caller's slot 2, not a fresh lookup.
                    Select Case intCalcFlag
                        Case 0
                            fncGet税抜額 = gobj共通TAX.GetPriceWithoutTax(dec税込額, oTaxInfo(0).RITU, 0, int端数処理)
                        Case 1
                            fncGet税抜額 = gobj共通TAX.GetPriceWithoutTax(dec税込額, oTaxInfo(1).RITU, 0, int端数処理)
                        Case 2
                            fncGet税抜額 = gobj共通TAX.GetPriceWithoutTax(dec税込額, oTaxInfo(2).RITU, 0, int端数処理)
                        Case Else
                            fncGet税抜額 = gobj共通TAX.GetPriceWithoutTax(dec税込額, oTaxInfo(0).RITU, 0, int端数処理)
                    End Select
                    Exit Function
                End If
            End If

            If tfBUMON = False Then
                Write_Log("fncGet税抜額", "▲税率の取得失敗(部門マスタ）。 税率 = 0")
            End If
        End If
    End Function
#End Region

#Region "税率を返す"
    ''' <summary>
    ''' Returns the rate for tax code intZeiCD in force at the current system date, or 0 with a log
    ''' line when no rate is found. It reads no master record and fills no oTaxInfo.
    ''' </summary>
    Public Function fncGet税率(ByVal intZeiCD As Integer) As Decimal
        Dim tfBUMON As Boolean = True

        Dim decRitu As Decimal = 0.0
        fncGet税率 = 0

        ' The system date must be refreshed before GetTaxInfo, which takes it as the effective
        ' date.
        gobjCommDB.pfcGetSysdate()

        Dim udtTaxInfo As clsTAXMF.TaxInfo
        udtTaxInfo = gobjTaxmf.GetTaxInfo(intZeiCD, gobjCommDB.mintSYSDATE)
        If udtTaxInfo Is Nothing Then
            Write_Log("fncGet税率2", "▲税率の取得失敗。 税率 = 0")
        Else
            fncGet税率 = udtTaxInfo.RITU
        End If

    End Function
#End Region

#Region "税計算"
    ''' <summary>
    ''' sub計税
    ''' </summary>
    ''' <param name="dec税抜額"></param>
    ''' <param name="int端数処理"></param>
    ''' <param name="intTaxno"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 一般的な税込額算出
    ''' </remarks>
    Public Function fncGet税込額2(ByVal dec税抜額 As Decimal _
                        , ByVal int端数処理 As Integer _
                        , ByVal intTaxno As Integer) As Decimal

        ' Prices directly from a given tax code and reads no product or department master; the If
        ' below is always entered.
        Dim tfBUMON As Boolean = True

        gobjCommDB.pfcGetSysdate()
        If tfBUMON Or True Then

            Dim udtTaxInfo As clsTAXMF.TaxInfo

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '税率取得
            udtTaxInfo = gobjTaxmf.GetTaxInfo(intTaxno, gobjCommDB.mintSYSDATE)
            If udtTaxInfo Is Nothing Then
                Dim strLog1 As String = "▲税率の取得失敗。 税率 = 0"
                strLog1 &= "    税分類コード=" & intTaxno.ToString
                Write_Log("fncGet税込額2", strLog1)
                ' A missing rate returns 0 outright, where the product path above still calculates
                ' at rate 0.
                Return 0
            Else
                Return gobj共通TAX.GetPriceWithTax(dec税抜額, udtTaxInfo.RITU, 0, int端数処理)
            End If
        End If
    End Function
#End Region

#Region "税計算"
    ''' <summary>
    ''' sub計税
    ''' </summary>
    ''' <param name="dec税込額"></param>
    ''' <param name="int端数処理"></param>
    ''' <param name="intTaxno"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 一般的な接抜額算出
    ''' </remarks>
    Public Function fncGet税抜額2(ByVal dec税込額 As Decimal _
                        , ByVal int端数処理 As Integer _
                        , ByVal intTaxno As Integer) As Decimal

        ' Reverse of fncGet税込額2: from a tax-inclusive amount and a given tax code, it returns the
        ' tax-exclusive amount, or 0 when no rate exists.
        Dim tfBUMON As Boolean = True



        gobjCommDB.pfcGetSysdate()
        If tfBUMON Or True Then

            Dim udtTaxInfo As clsTAXMF.TaxInfo

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '税率取得
            udtTaxInfo = gobjTaxmf.GetTaxInfo(intTaxno, gobjCommDB.mintSYSDATE)
            If udtTaxInfo Is Nothing Then
                Dim strLog1 As String = "▲税率の取得失敗。 税率 = 0"
                strLog1 &= "    税分類コード=" & intTaxno.ToString
                Write_Log("fncGet税抜額2", strLog1)
                ' Returns 0, not the input amount, when the tax code has no rate at the current
                ' date.
                Return 0
            Else
                Return gobj共通TAX.GetPriceWithoutTax(dec税込額, udtTaxInfo.RITU, 0, int端数処理)
            End If

        End If

    End Function
#End Region


#Region "税計算"
    ''' <summary>
    ''' sub計税
    ''' </summary>
    ''' <param name="dec税抜額"></param>
    ''' <param name="int端数処理"></param>
    ''' <param name="intBumon"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 一般的な税込額算出
    ''' </remarks>
    Public Function fncGet税込額(ByVal dec税抜額 As Decimal _
                        , ByVal int端数処理 As Integer _
                        , ByVal intBumon As Integer) As Decimal

        ' Uses the tax master's own fields and gobj共通TAX.subTAXIN in place of GetTaxInfo and
        ' GetPriceWithTax. The tax code is 1 unless a department is given and found, in which case
        ' its mintTAXNO is used.
        Dim tfHINMO As Boolean = True '「False」と「True」の場合で税率適応が違ってくる
        Dim tfBUMON As Boolean = True

        Dim intZeiCD As Integer = 1
        Dim decRitu As Decimal = 0.0

        If 0 < intBumon Then
            gobjBumon.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
            gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
            gobjBumon.mudtBUMON(0).mintCD = intBumon
            tfBUMON = gobjBumon.fnc部門_get()
            ' For example, intBumon 0 skips the read and keeps code 1; a department that is not
            ' found also keeps code 1.
            If tfBUMON Then intZeiCD = gobjBumon.mudtBUMON(0).mintTAXNO       '適用ブロック税分類
        End If

        ' Always true, because tfHINMO is True; the tax master is checked on every call.
        If tfBUMON Or tfHINMO Then

            With gobjTaxmf
                ' Clears the shared tax record array and keys the check by company and code;
                ' tfBUMON now holds the result of the tax master check.
                ReDim .mudtTAXMF(0)
                .mintKAISYA = gintNowKaisya
                .mintCD = intZeiCD
                tfBUMON = .fncTAXMF_Check()
                If tfBUMON Then
                    gobjCommDB.pfcGetSysdate()
                    ' A ZDATE of 0 or later than today selects RITU1; a ZDATE of today or earlier
                    ' selects RITU2.
                    If .mintZDATE = 0 Or .mintZDATE > gobjCommDB.mintSYSDATE Then
                        decRitu = .mdecRITU1
                    Else
                        decRitu = .mdecRITU2
                    End If
                End If
            End With
        End If

        ' A failed tax master check is only logged; decRitu stays 0 and the calculation below
        ' still runs.
        If tfBUMON = False Then
            Write_Log("fncGet税込額", "▲税率の取得失敗。 税率 = 0")
        End If
        ' Inputs go into the shared object's fields before subTAXIN runs. mdecTAXOutData holds the
        ' tax-exclusive input here, and mintInKeta 0 is passed as in the other calls.
        With gobj共通TAX
            .mdecTAXOutData = dec税抜額
            .mintInType = int端数処理
            .mintInKeta = 0
            .mintTAX = decRitu
            .subTAXIN()
        End With

        ' The tax-inclusive result is read from mdecTAXInData, which subTAXIN sets.
        fncGet税込額 = gobj共通TAX.mdecTAXInData

    End Function
#End Region

#Region "税計算"
    ''' <summary>
    ''' sub計税
    ''' </summary>
    ''' <param name="dec税込額"></param>
    ''' <param name="int端数処理"></param>
    ''' <param name="intBumon"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 一般的な接抜額算出(税込額から逆算)
    ''' </remarks>
    Public Function fncGet税抜額(ByVal dec税込額 As Decimal _
                        , ByVal int端数処理 As Integer _
                        , ByVal intBumon As Integer) As Decimal

        ' Same tax code and rate selection as the three-argument fncGet税込額, but the amount runs
        ' the other way through subTAXOut.
        Dim tfHINMO As Boolean = True '「False」と「True」の場合で税率適応が違ってくる
        Dim tfBUMON As Boolean = True

        Dim intZeiCD As Integer = 1
        Dim decRitu As Decimal = 0.0

        If 0 < intBumon Then
            gobjBumon.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
            gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
            gobjBumon.mudtBUMON(0).mintCD = intBumon
            tfBUMON = gobjBumon.fnc部門_get()
            If tfBUMON Then intZeiCD = gobjBumon.mudtBUMON(0).mintTAXNO       '適用ブロック税分類
        End If

        If tfBUMON Or tfHINMO Then

            With gobjTaxmf
                ReDim .mudtTAXMF(0)
                .mintKAISYA = gintNowKaisya
                .mintCD = intZeiCD
                tfBUMON = .fncTAXMF_Check()
                If tfBUMON Then
                    gobjCommDB.pfcGetSysdate()
                    ' Same switch: ZDATE 0 or in the future gives RITU1, and otherwise RITU2.
                    If .mintZDATE = 0 Or .mintZDATE > gobjCommDB.mintSYSDATE Then
                        decRitu = .mdecRITU1
                    Else
                        decRitu = .mdecRITU2
                    End If
                End If
            End With
        End If

        If tfBUMON = False Then
            Write_Log("fncGet税込額", "▲税率の取得失敗。 税率 = 0")
        End If
        'subTAXOut
        With gobj共通TAX
            ' Field roles are swapped from the inclusive version: the tax-inclusive input goes
            ' into mdecTAXInData, and subTAXOut writes mdecTAXOutData.
            .mdecTAXInData = dec税込額
            .mintInType = int端数処理
            .mintInKeta = 0
            .mintTAX = decRitu
            .subTAXOut()
        End With

        ' Read right after subTAXOut, before any other call reuses the shared object.
        fncGet税抜額 = gobj共通TAX.mdecTAXOutData

    End Function
#End Region

#Region "プリンタ名が一致するものがあればそれ　なければ既定のプリンタ"
    ''' <summary>
    ''' プリンター名で一致するものがあればそれにする
    ''' 一致しなければ既定のプリンター
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fncCheckPrinter(strMyPrinter As String) As String
        ' Order of preference: the requested printer, then the configured gstrIniプリンター, then the
        ' system default; if none applies, the result is the empty string.
        Dim tfPrinterExist As Boolean = False
        Dim strDefaultPrinter As String = ""
        ' One PrinterSettings object is reused; setting PrinterName makes IsDefaultPrinter answer
        ' for that printer.
        Dim objPS As New PrinterSettings
        For Each prt As String In PrinterSettings.InstalledPrinters
            objPS.PrinterName = prt
            If objPS.IsDefaultPrinter = True Then strDefaultPrinter = prt
            If prt = gstrIniプリンター Then tfPrinterExist = True
            ' An exact name match returns at once, even if the loop has not reached the default
            ' printer yet.
            If prt = strMyPrinter Then Return strMyPrinter
        Next
        If tfPrinterExist = True Then Return gstrIniプリンター '■構成マスタのプリンター名にする
        Return strDefaultPrinter
    End Function
#End Region

#Region "nothing系オブジェクトの変換"
    ''' <summary>
    ''' Nothing becomes the text "0"; any other value has its commas and backslashes removed, so
    ''' "\1,234" becomes "1234". The result is not checked to be numeric.
    ''' </summary>
    Public Function fncCheckNothing(ByVal objValue As Object) As String
        Dim strData As String = ""

        If objValue Is Nothing Then
            Return "0"
        Else
            strData = Replace(objValue.ToString, ",", "")
            strData = Replace(strData, "\", "")
            Return strData
        End If

    End Function
#End Region

#Region "CInt(Replace())"
    ''' <summary>
    ''' fncCheck_CInt
    ''' </summary>
    ''' <param name="strValue"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Function fncCheck_CInt(ByVal strValue As String) As Integer

        ' Blank or all-space input returns 0 before conversion.
        If Trim(strValue) = "" Then Return 0

        Dim strRep As String

        strRep = Replace(strValue, ",", "")
        strRep = Replace(strRep, "/", "")
        strRep = Replace(strRep, ":", "")
        ' After stripping, "1,234" gives 1234 and "12:30" gives 1230. CInt rounds halves to even,
        ' so "2.5" gives 2, and it throws on text that is not numeric or is out of Integer range.
        Return CInt(strRep)

    End Function
#End Region

#Region "CLong(Replace())"
    ''' <summary>
    ''' fncCheck_CLng
    ''' </summary>
    ''' <param name="strValue"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Function fncCheck_CLng(ByVal strValue As String) As Long

        ' Blank or all-space input returns 0 before conversion.
        If Trim(strValue) = "" Then Return 0

        Dim strRep As String

        strRep = Replace(strValue, ",", "")
        strRep = Replace(strRep, "/", "")
        strRep = Replace(strRep, ":", "")
        ' Same stripping as fncCheck_CInt but with the Long range; CLng still throws on text that
        ' is not numeric.
        Return CLng(strRep)

    End Function
#End Region

    ''' <summary>
    ''' Pads on the right with half-width spaces up to intWidth Shift_JIS bytes. For example, "あい"
    ''' is 4 bytes, so width 6 adds 2 spaces.
    ''' </summary>
    Public Function fncPadRightByte(ByVal strSorce As String, intWidth As Integer) As String
        Dim strRtn As String = strSorce
        Dim iLenB As Integer
        iLenB = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(strSorce)
        ' Text already at or over the width is returned unchanged, not cut; fncTrimByteSize does
        ' the cutting.
        If intWidth > iLenB Then
            strRtn = strSorce & Space(intWidth - iLenB)
        End If
        Return strRtn
    End Function

    Public Function fncTrimByteSize(ByVal strSorce As String, intWidth As Integer) As String
        Dim strRtn As String = "" & strSorce
        ' Nothing returns the empty string; the concatenation above does not need a non-null
        ' value.
        If strSorce Is Nothing Then
            Return ""
        End If
        Dim iLenB As Int32
        Dim iLen As Int32
        iLen = strSorce.Length
        ' Drops one character at a time from the end until the Shift_JIS byte count fits, so a
        ' double-byte character is never split. The loop stops at length 0, so a width below 0
        ' returns the empty string.
        Do While iLen >= 0
            strRtn = strSorce.Substring(0, iLen)
            iLenB = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(strRtn)
            ' For example, "あいう" is 6 bytes; with width 5 it shortens to "あい", which is 4 bytes.
            If iLenB <= intWidth Then
                Exit Do
            End If
            iLen = iLen - 1
        Loop

        Return strRtn
    End Function

    ''' <summary>
    ''' 2バイト文字列が含まれるか
    ''' </summary>
    ''' <param name="strStr">チェックしたい文字列</param>
    ''' <returns>含まれている場合True</returns>
    ''' <remarks></remarks>
    Public Function fncCheck_2ByteStr(ByVal strStr As String) As Boolean
        Dim iLenB As Integer
        ' A double-byte character in Shift_JIS adds 2 bytes but counts as 1 character. Half-width
        ' katakana counts as 1 byte and does not trigger True. Characters outside Shift_JIS are
        ' encoded as "?" by the default fallback, which is 1 byte.
        iLenB = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(strStr)
        If strStr.Length = iLenB Then
            Return False
        Else
            Return True
        End If
    End Function

#Region "日付チェック"
    ''' <summary>
    ''' fcCheckDate
    ''' </summary>
    ''' <param name="strValue"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Function fcCheckDate(ByVal strValue As String) As String

        'strValue            前の値
        '変数宣言
        Dim intNENGETSUHI As Integer
        Dim strChk As String
        Dim strNOW As String
        ' Removes slashes so that typed "MM/DD" or "YYYY/MM/DD" input is handled as a digit string
        ' by its length.
        strChk = strValue.Replace("/", "")

        '日付をチェック用に取得
        strNOW = Format(Now(), "yyyyMMdd")

        '空の場合本日を返す
        If strChk = "" Then Return Format(Now(), "yyyy/MM/dd")

        ' Missing leading digits are filled from today's yyyyMMdd. One or two digits are a day in
        ' the current month, three or four digits are MMDD in the current year, and five or six
        ' digits are YYMMDD with the current century digits. Seven digits lack only the first
        ' digit of the year. Input of more than 8 digits leaves the value at 0, and non-numeric
        ' text makes CInt throw.
        Select Case Len(strChk)
            Case 1 To 2         'DD
                ' For example, "5" adds 5 to the current year and month times 100, giving day 05
                ' of this month.
                intNENGETSUHI = CInt(strNOW.Substring(0, 6)) * 100 + CInt(strChk)
            Case 3 To 4         'MMDD
                intNENGETSUHI = CInt(strNOW.Substring(0, 4)) * 10000 + CInt(strChk)
            Case 5 To 6         'YYMMDD
                ' The first two digits of the current year, times 1000000, are prefixed to the six
                ' typed digits.
                intNENGETSUHI = CInt(strNOW.Substring(0, 2)) * 1000000 + CInt(strChk)
            Case 7              'YYMMDD (足りないのは1のみと判断)
                intNENGETSUHI = CInt(strNOW.Substring(0, 1)) * 10000000 + CInt(strChk)
            Case 8              'YYYYMMDD
                intNENGETSUHI = CInt(strChk)
        End Select

        '日付チェック
        If IsDate(Format(intNENGETSUHI, "####/##/##")) Then
            ' The ####/##/## pattern puts slashes into the digits, so 8 digits come out as 4/2/2
            ' groups. Only text that IsDate accepts is returned; a month of 13 or a day of 32
            ' gives the empty string.
            Return Format(intNENGETSUHI, "####/##/##")
        Else
            Return ""
        End If

    End Function
#End Region

#Region "四捨五入処理"
    ''' <summary>
    ''' fncRound
    ''' </summary>
    ''' <param name="decValue">金額 </param>
    ''' <param name="intDigit">小数点以下の有効桁数（0の場合整数位に丸める）</param>
    ''' <param name="intType">1:常に切捨て、2:そのまま、3:常に切り上げ、4:四捨五入</param>
    ''' <returns name="fncRound">0:通常(intTYPE=2相当) 1以上:四捨五入</returns>
    ''' <remarks>
    ''' 四捨五入後の値を返す
    ''' </remarks>
    Public Function fncRound(ByVal decValue As Decimal _
                , ByVal intDigit As Integer _
                , ByVal intType As Integer) As Decimal

        ' Sets the value, digit count and mode on the shared rounding object before sub4Out5In
        ' runs; any call that reuses the object in between overwrites these fields.
        With gobj共通4Out5in
            .mdecInData = decValue
            .mintInType = intType
            .mintInKETA = intDigit
            .sub4Out5In()
        End With
        ' The rounded value is read back from mdecOutData, which sub4Out5In fills.
        fncRound = gobj共通4Out5in.mdecOutData
    End Function
#End Region

End Module
