''' <summary>
''' Turns delimited sales-record fields into detail rows, set-component rows and total rows, then
''' writes one slip through gobjTRTZ. fncSetMeisaiData_MA and subSetGoukeiData_MA each append one
''' row per call to lists the caller owns. fncAddバラ_MA expands a detail row's item into its set
''' components. fncCheckExistsInsert_MA copies the three lists into gobjTRTZ's arrays, checks
''' whether the slip already exists, inserts it, logs and shows the outcome, and then empties the
''' lists for the next slip. Every step reads and writes shared global objects (gobjBumon,
''' gobjSYOHN, gobjSETMF, gobjSName, gobjTaxmf, gobjTRTZ), so the calls must run one after another,
''' and the slip key must be set by subSetGoukeiData_MA before the insert.
''' </summary>
Module mod前受

    '売上明細データのセット(前受残マスター)
    Public Function fncSetMeisaiData_MA(ByVal strFields() As String, _
                              ByVal lstM As List(Of clsTRTZ.ClsTRTZ.Data_M)) As Boolean

        ' Sale date from field 1, used as the effective date for every tax-rate lookup in this
        ' function.
        Dim intSDate As Integer

        Dim lngJan As Long
        
        Dim udtM_T As New clsTRTZ.ClsTRTZ.Data_M

        ' Cost-rate percentage, used only when the row has no item code and the department master
        ' supplies the cost.
        Dim decGenkaritu As Decimal                   ' 作業用
        Dim clsTAX As cls共通.mclsTAX
        Dim blnret As Boolean

        Dim udtTaxInfo As clsTAXMF.TaxInfo


        ' Item code from field 12; zero sends the row down the department branch below, any other
        ' value down the item-master branch.
        lngJan = CType(strFields(12), Long)

        '部門単位の課税区分がないのでここで判断
        gobjBumon.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
        ' Field 1 is read again here so that both branches can pass the sale date to GetTaxInfo.
        intSDate = CType(strFields(1), Integer)

        ' The tax-switch flag exists only in records with at least 47 fields; otherwise it keeps
        ' the value of a new Data_M. A value of 2 later selects the second tax number and the K2
        ' prices.
        If strFields.Length > 46 Then udtM_T.intTAXSWITCHFLAG = CType(strFields(46), Integer)

        ' With no item code, a pseudo item is built in gobjSYOHN slot 0 from the department
        ' record, so the shared code after the If can read slot 0 either way.
        If lngJan = 0 Then

            gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
            gobjBumon.mudtBUMON(0).mintCD = CType(strFields(10), Integer)
            ' Reads the department keyed by company and the code in field 10; blnret is True when
            ' the record is found.
            blnret = gobjBumon.fnc部門_get()
            decGenkaritu = gobjBumon.mudtBUMON(0).mdecGENKARITU
            ' A found department with a zero cost rate falls back to Get原価率, keyed by the
            ' department code and the store code in field 2.
            If decGenkaritu = 0 And blnret = True Then
                decGenkaritu = Get原価率(gobjBumon.mudtBUMON(0).mintCD, strFields(2))
            End If

            ' 商品マスタの変数初期化
            gobjSYOHN.sub商品_Clear_All()

            ' Everything in this block writes into slot 0 of the item object, which Clear_All has
            ' just reset.
            With gobjSYOHN.mudtSYOHN(0)
                .mintURITAX = gobjBumon.mudtBUMON(0).mintURITAX
                .mintBUMON = gobjBumon.mudtBUMON(0).mintCD
                .mintITAK = gobjBumon.mudtBUMON(0).mintIKUBN
                ' Unit prices come from fields 17 and 18, but fields 30 and 31 replace them when
                ' the record has at least 32 fields.
                .mdecUKIN = CType(strFields(17), Decimal)
                .mdecUKINS = CType(strFields(18), Decimal)
                If strFields.Length > 31 Then
                    .mdecUKIN = CType(strFields(30), Decimal)
                    .mdecUKINS = CType(strFields(31), Decimal)
                End If
                ' The second price set is a plain copy, so a tax-switch flag of 2 gives the same
                ' prices on a department row.
                .mdecUKIN_K2 = .mdecUKIN
                .mdecUKINS_K2 = .mdecUKINS
                ' The cost is always based on field 17, even when fields 30/31 override the
                ' selling price. Example: 1000 × 65 / 100 = 650, then rounded to 0 decimals using
                ' gint端数処理.
                .mdecDKIN = CType(strFields(17), Decimal) * decGenkaritu / 100
                .mdecDKIN = fncRound(.mdecDKIN, 0, gint端数処理)
                .EffectiveTaxNo1 = gobjBumon.mudtBUMON(0).EffectiveTaxNo1
                .EffectiveTaxNo2 = gobjBumon.mudtBUMON(0).EffectiveTaxNo2
                .EffectiveTaxNoD = gobjBumon.mudtBUMON(0).EffectiveTaxNoD
                ' The tax number for the cost side and its rate at the sale date are stored on the
                ' row as well as used to price the cost.
                udtM_T.intTAXNO_D = .EffectiveTaxNoD
                udtTaxInfo = gobjTaxmf.GetTaxInfo(.EffectiveTaxNoD, intSDate)
                ' When no tax entry matches, the rate falls back to 0 and a log line is written,
                ' but processing continues.
                If udtTaxInfo Is Nothing Then
                    udtM_T.decTAXRATE_D = 0D
                    Write_Log("fncGet税込額", "▲税率の取得失敗。 税率 = 0")
                Else
                    udtM_T.decTAXRATE_D = udtTaxInfo.RITU
                End If

                clsTAX = New cls共通.mclsTAX
                ' The tax-inclusive cost is computed from the tax-exclusive cost and the cost-side
                ' rate.
                .mdecDKINS = clsTAX.GetPriceWithTax(.mdecDKIN, udtM_T.decTAXRATE_D, 0, gint端数処理)

                ' A department SIRTAX of 2 discards the computed tax-inclusive cost and sets it
                ' equal to the tax-exclusive cost.
                If gobjBumon.mudtBUMON(0).mintSIRTAX = 2 Then
                    ' 内税の場合
                    .mdecDKINS = .mdecDKIN
                End If

            End With

        Else

            ' 商品マスタの変数初期化
            gobjSYOHN.sub商品_Clear_All()


            ' ロックしない場合
            If gintSyohnTenpoLock = 1 Then
                ' With lock setting 1, store 0 is the lookup key for every store.
                gobjSYOHN.mudtSYOHN(0).mintTENPO = 0
            Else
                ' Otherwise the store comes from field 2 of the record.
                gobjSYOHN.mudtSYOHN(0).mintTENPO = CType(strFields(2), Integer)
            End If

            gobjSYOHN.mudtSYOHN(0).mintKAISYA = gintNowKaisya
            gobjSYOHN.mudtSYOHN(0).mlngCD = lngJan
            ' Loads the item into slot 0; a missing record or a nonzero deletion date counts as
            ' unusable.
            blnret = gobjSYOHN.fnc商品_get()
            If blnret = False OrElse gobjSYOHN.mudtSYOHN(0).mintDELDATE <> 0 Then
                ' Only when gblnCreateFlagSyohn is set is the item created; otherwise the row
                ' continues with whatever slot 0 holds after the read.
                If gblnCreateFlagSyohn Then
                    gobjSYOHN.mudtSYOHN(0).mintKAISYA = gintNowKaisya
                    gobjSYOHN.mudtSYOHN(0).mintTENPO = 0
                    gobjSYOHN.mudtSYOHN(0).mlngCD = lngJan
                    ' Retries under store 0 so that CreateSyohn is told whether a live store-0
                    ' item exists.
                    blnret = gobjSYOHN.fnc商品_get()
                    If blnret = True And gobjSYOHN.mudtSYOHN(0).mintDELDATE = 0 Then
                        '現在有効な商品
                        CreateSyohn(strFields, True)
                    Else
                        ' When no live store-0 record exists, both effective tax numbers take the
                        ' item's own tax number, and the second price set copies the first, so the
                        ' switch flag has no effect.
                        CreateSyohn(strFields, False)
                        gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1 = gobjSYOHN.mudtSYOHN(0).mintTAXNO
                        gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo2 = gobjSYOHN.mudtSYOHN(0).mintTAXNO
                        gobjSYOHN.mudtSYOHN(0).mdecUKIN_K2 = gobjSYOHN.mudtSYOHN(0).mdecUKIN
                        gobjSYOHN.mudtSYOHN(0).mdecUKINS_K2 = gobjSYOHN.mudtSYOHN(0).mdecUKINS
                    End If
                End If
            End If
            ' Unlike the department branch, the item branch does not recompute the tax-inclusive
            ' cost; it keeps the value from the item master.
            udtM_T.intTAXNO_D = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD
            udtTaxInfo = gobjTaxmf.GetTaxInfo(gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD, intSDate)
            If udtTaxInfo Is Nothing Then
                udtM_T.decTAXRATE_D = 0D
                Write_Log("fncGet税込額", "▲税率の取得失敗。 税率 = 0")
            Else
                udtM_T.decTAXRATE_D = udtTaxInfo.RITU
            End If

        End If

        '行番号
        udtM_T.intLine = lstM.Count + 1

        '明細区分
        If UBound(strFields) >= 29 Then
            ' Field 29 exists only in records with at least 30 fields. A value of 0 marks a plain
            ' row. Values 3 and 4 map the detail class to 1 and 2 respectively, take the row
            ' number from field 28 and keep the raw 3 or 4 as the pack flag. Any other value
            ' leaves these fields at their Data_M defaults.
            Select Case CType(strFields(29), Integer)
                Case 0
                    udtM_T.intMKUBN = 0
                    udtM_T.intBGYO = 0
                    udtM_T.intPACKFLAG = 0
                Case 3, 4
                    If CType(strFields(29), Integer) = 3 Then
                        udtM_T.intMKUBN = 1
                    Else
                        udtM_T.intMKUBN = 2
                    End If
                    udtM_T.intBGYO = CType(strFields(28), Integer)
                    udtM_T.intPACKFLAG = CType(strFields(29), Integer)
            End Select
        Else
            ' Short records are treated as plain rows.
            udtM_T.intMKUBN = 0
            udtM_T.intBGYO = 0
            udtM_T.intPACKFLAG = 0
        End If

        '行数
        udtM_T.intGYO = CType(strFields(8), Integer)
        '担当者コード
        udtM_T.lngTANTO = CType(strFields(9), Long)
        '仕入先コード
        udtM_T.intSIIRE = gobjSYOHN.mudtSYOHN(0).mintSIIRE
        '作成元コード
        udtM_T.intMAKER = gobjSYOHN.mudtSYOHN(0).mintMAKER
        '部門コード
        udtM_T.intBUMON = CType(strFields(10), Integer)
        '行キー数
        udtM_T.intKYKSU = CType(strFields(11), Integer)
        ' The previous-value fields always start at zero for a newly built row.
        udtM_T.lngJan_Old = 0
        udtM_T.decZKOSU_Old = 0D
        udtM_T.decZDKEI_Old = 0D
        udtM_T.decZUKEI_Old = 0D
        '商品コード
        udtM_T.lngJAN = CType(strFields(12), Long)
        'ミックス区分
        udtM_T.intMIX = CType(strFields(13), Integer)
        '位置区分
        udtM_T.intITAK = gobjSYOHN.mudtSYOHN(0).mintITAK
        '特売区分
        udtM_T.intTOKUBAI = CType(strFields(14), Integer)
        '課税区分
        udtM_T.intTAXKUBN = CType(strFields(15), Integer)
        '個数
        udtM_T.decKOSU = CType(strFields(16), Decimal)
        '店入金（税抜き）
        udtM_T.decDKIN = gobjSYOHN.mudtSYOHN(0).mdecDKIN
        '店入金（税込）
        udtM_T.decDKINS = gobjSYOHN.mudtSYOHN(0).mdecDKINS
        '売上金（税抜き）
        '売上金（税込）
        If udtM_T.intTAXSWITCHFLAG = 2 Then
            ' A switch flag of 2 picks the second tax number and the K2 prices; any other value
            ' picks the first set.
            udtM_T.intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo2
            udtM_T.decUKIN = gobjSYOHN.mudtSYOHN(0).mdecUKIN_K2
            udtM_T.decUKINS = gobjSYOHN.mudtSYOHN(0).mdecUKINS_K2
        Else
            udtM_T.intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
            udtM_T.decUKIN = gobjSYOHN.mudtSYOHN(0).mdecUKIN
            udtM_T.decUKINS = gobjSYOHN.mudtSYOHN(0).mdecUKINS
        End If
        ' Fields 30 and 31, when present, override both price sets regardless of the switch flag.
        If strFields.Length > 31 Then
            udtM_T.decUKIN = CType(strFields(30), Decimal)
            udtM_T.decUKINS = CType(strFields(31), Decimal)
        End If

        '売上値入金（税抜き）
        udtM_T.decURKIN = CType(strFields(17), Decimal)
        '売上値入金（税込）
        udtM_T.decURKINS = CType(strFields(18), Decimal)

        '店入計(税抜き)
        udtM_T.decDKEI = fncRound(udtM_T.decDKIN * udtM_T.decKOSU, 0, gintRound売上_原価)
        '店入計(税込)
        udtM_T.decDKEIS = fncRound(udtM_T.decDKINS * udtM_T.decKOSU, 0, gintRound売上_原価)
        '売上計(税抜き)
        udtM_T.decUKEI = fncRound(udtM_T.decUKIN * udtM_T.decKOSU, 0, gintRound売上_売価)
        '売上計(税込)
        udtM_T.decUKEIS = fncRound(udtM_T.decUKINS * udtM_T.decKOSU, 0, gintRound売上_売価)

        '値入
        udtM_T.decURKEN = CType(strFields(19), Decimal)
        '値入率
        udtM_T.decURKES = CType(strFields(20), Decimal)
        '値引区分
        udtM_T.intNKUBN = CType(strFields(21), Integer)
        '値引金額
        udtM_T.decNEBK = CType(strFields(22), Decimal)
        ' When gbln値引計算 is off, a nonzero discount is replaced by the sales total minus the markup
        ' from field 19. Example: UKEI 1000 and URKEN 900 give 100. A zero discount stays zero.
        If gbln値引計算 Then
            udtM_T.decNEBK = CType(strFields(22), Decimal)
        Else
            If CType(strFields(22), Decimal) = 0D Then
                udtM_T.decNEBK = 0D
            Else
                udtM_T.decNEBK = udtM_T.decUKEI - udtM_T.decURKEN
            End If
        End If
        '値引金額
        udtM_T.decNEBKS = CType(strFields(23), Decimal)
        '相殺案分額
        udtM_T.decSKEIANBN = CType(strFields(24), Decimal)
        'ミックス案分額
        udtM_T.decMIXANBN = CType(strFields(25), Decimal)
        '消費税案分額
        udtM_T.decTAXANBN = 0D
        '競作相手分類
        udtM_T.intKYKSO = CType(strFields(26), Decimal)

        ' Field 26 fills both KYKSO fields.
        udtM_T.intKYKSO1 = CType(strFields(26), Integer)

        '売上時間(時)
        udtM_T.intUTIME = CType(strFields(27), Integer)

        '追加 00.08.19
        udtM_T.intZKOSIN = 0

        ' Concatenating with "" turns a Nothing string into an empty string, so names are never
        ' Nothing on the row.
        udtM_T.strHINBAN = "" & gobjSYOHN.mudtSYOHN(0).mstrHINBAN
        udtM_T.intCOLONO = gobjSYOHN.mudtSYOHN(0).mintCOLONO
        udtM_T.intSIZENO = gobjSYOHN.mudtSYOHN(0).mintSIZENO
        udtM_T.intKISETU = gobjSYOHN.mudtSYOHN(0).mintKISETU
        udtM_T.intKIKAKCD1 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD1
        udtM_T.intKIKAKCD2 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD2
        udtM_T.intKIKAKCD3 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD3
        udtM_T.intKIKAKCD4 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD4
        udtM_T.intKIKAKCD5 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD5
        udtM_T.intKIKAKCD6 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD6
        udtM_T.intHINKUBN1 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN1
        udtM_T.intHINKUBN2 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN2
        udtM_T.intGENKA = gobjSYOHN.mudtSYOHN(0).mintGENKA
        udtM_T.intPRES = gobjSYOHN.mudtSYOHN(0).mintPRES
        udtM_T.intJAN_Flag = 0
        udtM_T.strNAME = "" & gobjSYOHN.mudtSYOHN(0).mstrNM
        '名称コードの場合
        If gintIniMATE <> 1 Then
            '色
            udtM_T.strCOLONAME = ""
            ' With gintIniMATE equal to 1, both name fields keep their defaults. Otherwise the
            ' color text comes either straight from the item master or from the name master under
            ' main code 8 and the color number; a failed lookup leaves an empty name.
            If gblnColorNameType Then
                udtM_T.strCOLONAME = "" & gobjSYOHN.mudtSYOHN(0).mstrCOLOR
            Else
                gobjSName.subその他名_Clear_All()
                With gobjSName
                    .mintKaisya = gintNowKaisya
                    .mintMain = 8
                    .mlngSub = gobjSYOHN.mudtSYOHN(0).mintCOLONO
                End With
                blnret = gobjSName.fncSname_Check()
                If blnret = True Then
                    udtM_T.strCOLONAME = "" & gobjSName.mstrSname_Name
                End If
            End If
            'サイズ
            udtM_T.strSIZENAME = ""
            ' The size name uses the same rule as color, with main code 6 and the size number.
            If gblnSizeNameType Then
                udtM_T.strSIZENAME = "" & gobjSYOHN.mudtSYOHN(0).mstrSSIZE
            Else
                gobjSName.subその他名_Clear_All()
                With gobjSName
                    .mintKaisya = gintNowKaisya
                    .mintMain = 6
                    .mlngSub = gobjSYOHN.mudtSYOHN(0).mintSIZENO
                End With
                blnret = gobjSName.fncSname_Check()
                If blnret = True Then
                    udtM_T.strSIZENAME = "" & gobjSName.mstrSname_Name
                End If
            End If
        End If
        '売上時課税区分
        udtM_T.intSIRTAX = gobjSYOHN.mudtSYOHN(0).mintSIRTAX

        ' Field 45, when present, overrides the selling tax number. The rate is then looked up at
        ' the sale date, and a failed lookup leaves decTAXRATE unchanged without logging.
        If strFields.Length > 45 Then udtM_T.intTAXNO = CType(strFields(45), Integer)
        udtTaxInfo = gobjTaxmf.GetTaxInfo(udtM_T.intTAXNO, intSDate)
        If udtTaxInfo IsNot Nothing Then udtM_T.decTAXRATE = udtTaxInfo.RITU
        ' Field 47, when present, replaces the looked-up rate directly.
        If strFields.Length > 47 Then udtM_T.decTAXRATE = CType(strFields(47), Decimal)

        ' The row goes into the caller's list, so the line number of the next call is one higher.
        lstM.Add(udtM_T)


        ' The result is whichever lookup set blnret last: the department or item read, or a later
        ' color or size name check when those run.
        fncSetMeisaiData_MA = blnret

    End Function

    'バラ出し(前受残)
    Public Function fncAddバラ_MA(ByVal udtM As clsTRTZ.ClsTRTZ.Data_M, ByRef lstBara As List(Of clsTRTZ.ClsTRTZ.Data_M), _
                                  ByVal intTenpo As Integer, ByVal intSDate As Integer) As Integer

        ' Returns the number of set components, 0 or less when the set master has none, or -1 when
        ' a component item cannot be read.
        Dim blnret As Boolean
        Dim i As Integer
        Dim j As Integer

        Dim udtM_T As New clsTRTZ.ClsTRTZ.Data_M

        Dim clsTAX As cls共通.mclsTAX
        Dim udtTaxInfo_D As clsTAXMF.TaxInfo
        Dim udtTaxInfo As clsTAXMF.TaxInfo

        j = 0
        i = 0

        ' Set-master key: company, store and the parent row's item code; lock setting 1 forces
        ' store 0.
        gobjSETMF.mintKaisya = gintNowKaisya
        gobjSETMF.mintTenpo = intTenpo
        gobjSETMF.mlngCd = udtM.lngJAN
        ' ロックしない場合
        If gintSyohnTenpoLock = 1 Then gobjSETMF.mintTenpo = 0

        ' fncGetAll's count doubles as the return value, and the components are read from
        ' mudtSETMF starting at index 1.
        fncAddバラ_MA = gobjSETMF.fncGetAll()
        If fncAddバラ_MA > 0 Then
            For j = 1 To fncAddバラ_MA
                ' 商品マスタの変数初期化
                gobjSYOHN.sub商品_Clear_All()
                ' 商品マスタの値セット
                Const i_userkey As Integer = 0
                ' The component's item read uses intTenpo as given; the store-0 substitution
                ' applies only to the set-master key.
                With gobjSYOHN.mudtSYOHN(i_userkey)
                    .mintKAISYA = gintNowKaisya
                    .mintTENPO = intTenpo
                    .mlngCD = gobjSETMF.mudtSETMF(j).mlngJAN
                End With
                ' 商品マスタから取得
                blnret = gobjSYOHN.fnc商品_get()

                ' Each component row keeps the parent's line number so it stays grouped with the
                ' parent. Its quantity is the per-set quantity times the parent quantity, e.g. 2
                ' per set × 3 sets gives 6.
                If blnret = True Then
                    '行番号
                    udtM_T.intLine = udtM.intLine
                    '明細区分
                    udtM_T.intMKUBN = gobjSYOHN.mudtSYOHN(i_userkey).mintSETKUB
                    '行数
                    udtM_T.intBGYO = gobjSETMF.mudtSETMF(j).mintGYO
                    '担当者コード
                    udtM_T.lngTANTO = udtM.lngTANTO
                    '仕入先コード
                    udtM_T.intSIIRE = gobjSYOHN.mudtSYOHN(i_userkey).mintSIIRE
                    '作成元コード
                    udtM_T.intMAKER = gobjSYOHN.mudtSYOHN(i_userkey).mintMAKER
                    '部門コード
                    udtM_T.intBUMON = gobjSYOHN.mudtSYOHN(i_userkey).mintBUMON
                    '行キー数
                    udtM_T.intKYKSU = 1
                    '商品コード
                    udtM_T.lngJAN = gobjSETMF.mudtSETMF(j).mlngJAN
                    'ミックス区分
                    udtM_T.intMIX = 0
                    '位置区分
                    udtM_T.intITAK = gobjSYOHN.mudtSYOHN(i_userkey).mintITAK
                    '特売区分
                    udtM_T.intTOKUBAI = 0
                    '課税区分
                    udtM_T.intTAXKUBN = gobjSYOHN.mudtSYOHN(i_userkey).mintURITAX
                    '個数
                    udtM_T.decKOSU = gobjSETMF.mudtSETMF(j).mdecKOSU * udtM.decKOSU
                    '店入金（税抜き）
                    udtM_T.decDKIN = gobjSETMF.mudtSETMF(j).mdecDKIN
                    '店入金（税込）
                    udtM_T.decDKINS = gobjSETMF.mudtSETMF(j).mdecDKINS
                    '売上金（税抜き）
                    udtM_T.decUKIN = gobjSETMF.mudtSETMF(j).mdecUKIN
                    '売上金（税込）
                    udtM_T.decUKINS = gobjSETMF.mudtSETMF(j).mdecUKINS
                    '売上値入金（税抜き）
                    udtM_T.decURKIN = udtM_T.decUKIN
                    '売上値入金（税込）
                    udtM_T.decURKINS = udtM_T.decUKINS

                    ' 20120419 （EffectiveTaxNoD使用）
                    udtM_T.intTAXNO_D = gobjSYOHN.mudtSYOHN(i_userkey).EffectiveTaxNoD
                    ' Cost-side tax rate at the sale date, falling back to 0 with a log line when
                    ' no entry matches.
                    udtTaxInfo_D = gobjTaxmf.GetTaxInfo(udtM_T.intTAXNO_D, intSDate)
                    If udtTaxInfo_D Is Nothing Then
                        udtM_T.decTAXRATE_D = 0D
                        Write_Log("fncGet税込額", "▲税率の取得失敗。 税率 = 0")
                    Else
                        udtM_T.decTAXRATE_D = udtTaxInfo_D.RITU
                    End If

                    udtM_T.intTAXNO = gobjSYOHN.mudtSYOHN(i_userkey).EffectiveTaxNo1
                    ' A nonzero tax number on the parent row overrides the component's own first
                    ' tax number.
                    If udtM.intTAXNO <> 0 Then udtM_T.intTAXNO = udtM.intTAXNO    ' 20120713add
                    udtTaxInfo = gobjTaxmf.GetTaxInfo(udtM_T.intTAXNO, intSDate)
                    If udtTaxInfo Is Nothing Then
                        udtM_T.decTAXRATE = 0D
                        Write_Log("fncGet税込額", "▲税率の取得失敗。 税率 = 0")
                    Else
                        udtM_T.decTAXRATE = udtTaxInfo.RITU
                    End If

                    ' With gintMultiTax equal to 1, the tax-inclusive cost is recomputed from the
                    ' cost-side rate. The selling tax-inclusive price is recomputed only when the
                    ' parent supplied a tax number; otherwise the set-master values stand.
                    If gintMultiTax = 1 Then
                        clsTAX = New cls共通.mclsTAX
                        udtM_T.decDKINS = clsTAX.GetPriceWithTax(udtM_T.decDKIN, udtM_T.decTAXRATE_D, 0, gint端数処理)
                        If udtM.intTAXNO <> 0 Then ' 20120713add
                            udtM_T.decUKINS = clsTAX.GetPriceWithTax(udtM_T.decUKIN, udtM_T.decTAXRATE, 0, gint端数処理)
                        End If
                    End If

                    '店入計(税抜き)
                    udtM_T.decDKEI = fncRound(udtM_T.decDKIN * udtM_T.decKOSU, 0, gintRound売上_原価)
                    '店入計(税込)
                    udtM_T.decDKEIS = fncRound(udtM_T.decDKINS * udtM_T.decKOSU, 0, gintRound売上_原価)
                    '売上計(税抜き)
                    udtM_T.decUKEI = fncRound(udtM_T.decUKIN * udtM_T.decKOSU, 0, gintRound売上_売価)
                    '売上計(税込)
                    udtM_T.decUKEIS = fncRound(udtM_T.decUKINS * udtM_T.decKOSU, 0, gintRound売上_売価)
                    ' The markup totals use the same unit prices as the sales totals, so on
                    ' component rows they equal UKEI and UKEIS.
                    udtM_T.decURKEN = fncRound(udtM_T.decURKIN * udtM_T.decKOSU, 0, gintRound売上_売価)
                    udtM_T.decURKES = fncRound(udtM_T.decURKINS * udtM_T.decKOSU, 0, gintRound売上_売価)
                    '値引区分
                    udtM_T.intNKUBN = 0
                    '値引金額
                    udtM_T.decNEBK = 0D
                    '値引金額
                    udtM_T.decNEBKS = 0D
                    '相殺案分額
                    udtM_T.decSKEIANBN = 0D
                    'ミックス案分額
                    udtM_T.decMIXANBN = 0D
                    '消費税案分額
                    udtM_T.decTAXANBN = 0D
                    '競作相手分類
                    udtM_T.intKYKSO = 0D
                    udtM_T.intKYKSO1 = 0D

                    '売上時間(時)
                    udtM_T.intUTIME = udtM.intUTIME
                    udtM_T.intZKOSIN = 0
                    '取消フラグ
                    udtM_T.intchkDelete = 0
                    udtM_T.strHINBAN = gobjSYOHN.mudtSYOHN(i_userkey).mstrHINBAN
                    udtM_T.intCOLONO = gobjSYOHN.mudtSYOHN(i_userkey).mintCOLONO
                    udtM_T.intSIZENO = gobjSYOHN.mudtSYOHN(i_userkey).mintSIZENO
                    udtM_T.intKISETU = gobjSYOHN.mudtSYOHN(i_userkey).mintKISETU
                    udtM_T.intKIKAKCD1 = gobjSYOHN.mudtSYOHN(i_userkey).mintKIKAKCD1
                    udtM_T.intKIKAKCD2 = gobjSYOHN.mudtSYOHN(i_userkey).mintKIKAKCD2
                    udtM_T.intKIKAKCD3 = gobjSYOHN.mudtSYOHN(i_userkey).mintKIKAKCD3
                    udtM_T.intKIKAKCD4 = gobjSYOHN.mudtSYOHN(i_userkey).mintKIKAKCD4
                    udtM_T.intKIKAKCD5 = gobjSYOHN.mudtSYOHN(i_userkey).mintKIKAKCD5
                    udtM_T.intKIKAKCD6 = gobjSYOHN.mudtSYOHN(i_userkey).mintKIKAKCD6
                    udtM_T.intHINKUBN1 = gobjSYOHN.mudtSYOHN(i_userkey).mintHINKUBN1
                    udtM_T.intHINKUBN2 = gobjSYOHN.mudtSYOHN(i_userkey).mintHINKUBN2
                    udtM_T.intGENKA = gobjSYOHN.mudtSYOHN(i_userkey).mintGENKA
                    udtM_T.intPRES = gobjSYOHN.mudtSYOHN(i_userkey).mintPRES
                    udtM_T.intJAN_Flag = 0
                    udtM_T.strNAME = "" & gobjSYOHN.mudtSYOHN(i_userkey).mstrNM
                    '課税区分が９(内外税マスター参照)の場合
                    If udtM_T.intTAXKUBN = 9 Then
                        '部門マスターを読んで課税区分を取得する
                        gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
                        ' When the department read fails, the tax class stays at 9.
                        gobjBumon.mudtBUMON(0).mintCD = udtM_T.intBUMON
                        If gobjBumon.fnc部門_get() = True Then
                            udtM_T.intTAXKUBN = gobjBumon.mudtBUMON(0).mintURITAX
                        End If
                    End If
                    udtM_T.strNAME = "" & gobjSYOHN.mudtSYOHN(i_userkey).mstrNM
                    '名称コードの場合
                    If gintIniMATE <> 1 Then
                        '色
                        udtM_T.strCOLONAME = ""
                        If gblnColorNameType Then
                            udtM_T.strCOLONAME = "" & gobjSYOHN.mudtSYOHN(i_userkey).mstrCOLOR
                        Else
                            gobjSName.subその他名_Clear_All()
                            With gobjSName
                                .mintKaisya = gintNowKaisya
                                .mintMain = 8
                                .mlngSub = gobjSYOHN.mudtSYOHN(i_userkey).mintCOLONO
                            End With
                            blnret = gobjSName.fncSname_Check()
                            If blnret = True Then
                                udtM_T.strCOLONAME = "" & gobjSName.mstrSname_Name
                            End If
                        End If
                        'サイズ
                        udtM_T.strSIZENAME = ""
                        If gblnSizeNameType Then
                            udtM_T.strSIZENAME = "" & gobjSYOHN.mudtSYOHN(i_userkey).mstrSSIZE
                        Else
                            gobjSName.subその他名_Clear_All()
                            With gobjSName
                                .mintKaisya = gintNowKaisya
                                .mintMain = 6
                                .mlngSub = gobjSYOHN.mudtSYOHN(i_userkey).mintSIZENO
                            End With
                            blnret = gobjSName.fncSname_Check()
                            If blnret = True Then
                                udtM_T.strSIZENAME = "" & gobjSName.mstrSname_Name
                            End If
                        End If
                    End If
                    '売上時課税区分
                    udtM_T.intSIRTAX = gobjSYOHN.mudtSYOHN(i_userkey).mintSIRTAX

                    ' Components that were added before a later failure stay in lstBara.
                    lstBara.Add(udtM_T)

                Else
                    ' A component missing from the item master stops the expansion and reports -1.
                    fncAddバラ_MA = -1
                    Exit For
                End If
            Next
        End If

    End Function

    '合計データのセット(前受残)
    Public Sub subSetGoukeiData_MA(ByVal strFields() As String, _
                              ByVal lstT As List(Of clsTRTZ.ClsTRTZ.Data_T))

        ' Fields 9 to 25 map straight onto the total row.
        Dim udtT As New clsTRTZ.ClsTRTZ.Data_T

        '合計データのセット
        udtT.intGYO = lstT.Count

        udtT.lngTANTO = CType(strFields(9), Long)

        udtT.intKYKSO = CType(strFields(10), Integer)
        '売上時間(時)
        udtT.intUTIME = CType(strFields(11), Integer)
        '特殊区分
        udtT.intDKUBN = CType(strFields(12), Integer)

        ' The thirteen amount fields come from record fields 13 to 25, in order.
        udtT.DecDATA1 = CType(strFields(13), Decimal)
        udtT.DecDATA2 = CType(strFields(14), Decimal)
        udtT.DecDATA3 = CType(strFields(15), Decimal)
        udtT.DecDATA4 = CType(strFields(16), Decimal)
        udtT.DecDATA5 = CType(strFields(17), Decimal)
        udtT.DecDATA6 = CType(strFields(18), Decimal)
        udtT.DecDATA7 = CType(strFields(19), Decimal)
        udtT.DecDATA8 = CType(strFields(20), Decimal)
        udtT.DecDATA9 = CType(strFields(21), Decimal)
        udtT.DecDATA10 = CType(strFields(22), Decimal)
        udtT.DecDATA11 = CType(strFields(23), Decimal)
        udtT.DecDATA12 = CType(strFields(24), Decimal)
        udtT.DecDATA13 = CType(strFields(25), Decimal)

        ' Both memo fields are set to a single space, not left empty.
        udtT.strMEMO1 = " "
        udtT.strMEMO2 = " "

        ' Rows with type 29 are read but never added to the list.
        If udtT.intDKUBN = 29 Then ' 伝票訂正
        Else
            lstT.Add(udtT)
        End If

        ' The slip key is filled only when the list holds exactly one row after the add. Because a
        ' skipped type-29 row does not grow the list, such a row can also refill the key while one
        ' row is held.
        If lstT.Count = 1 Then
            '20000819 EDPでも横線を入れることがあるので修正
            With gobjTRTZ
                .mudtKey.intS_DATE = CType(strFields(1), Integer)   '売上日
                .mudtKey.intTENPO = CType(strFields(2), Integer)    '店舗コード
                .mudtKey.intREGNO = CType(strFields(3), Integer)    'レジ番号
                .mudtKey.intKUBN = CType(strFields(4), Integer)     '区分
                .mudtKey.lngCCD = CType(strFields(5), Long)         '顧客コード
                gobjKmf.mintKaisya = gintNowKaisya
                ' A positive customer code is mapped to the customer master's code when found;
                ' otherwise, or for zero or negative codes, the raw code is used.
                If 0 < .mudtKey.lngCCD Then
                    If gobjKmf.fncGetByCCD(.mudtKey.lngCCD) Then
                        .mudtKey.lngKYAKU = gobjKmf.mudtKMF(0).mlngCD
                    Else
                        .mudtKey.lngKYAKU = .mudtKey.lngCCD
                    End If
                Else
                    .mudtKey.lngKYAKU = .mudtKey.lngCCD
                End If

                ' Fields 6 and 7 complete the slip key used by the existence check and the insert.
                .mudtKey.intDDATE = CType(strFields(6), Integer)    '伝票日付
                .mudtKey.intDENP = CType(strFields(7), Integer)     '伝票番号

            End With
        End If
    End Sub

    '売上明細データのInsert(前受残マスター)
    Public Function fncCheckExistsInsert_MA(ByVal strFileForLog As String, _
                                            ByVal lstM As List(Of clsTRTZ.ClsTRTZ.Data_M), _
                                            ByVal lstBara As List(Of clsTRTZ.ClsTRTZ.Data_M), _
                                            ByVal lstT As List(Of clsTRTZ.ClsTRTZ.Data_T)) As Integer

        Dim blnret As Boolean
        Dim i As Integer

        Dim strMsg1 As String
        Dim strMsg2 As String


        Dim blncreatefg As Boolean
        Dim blnChk_Nmf As Boolean
        Dim udtM_chk As New clsTRTZ.ClsTRTZ.Data_M
        Dim intKUBN As Integer
        Dim blnExecute As Boolean

        strMsg1 = ""
        strMsg2 = ""

        ''前受残マスター 取消チェックフラグ初期化
        blnChk_Nmf = False
        'インサート件数を初期化
        fncCheckExistsInsert_MA = -1

        ' The arrays are one longer than the lists and filled from index 1, so index 0 stays
        ' unused and each Max equals the list count. Example: 3 detail rows give length 4 and Max
        ' 3.
        gobjTRTZ.mudtM = New clsTRTZ.ClsTRTZ.Data_M(lstM.Count) {}
        gobjTRTZ.mudtMB = New clsTRTZ.ClsTRTZ.Data_M(lstBara.Count) {}
        gobjTRTZ.mudtT = New clsTRTZ.ClsTRTZ.Data_T(lstT.Count) {}
        lstM.CopyTo(gobjTRTZ.mudtM, 1)
        lstBara.CopyTo(gobjTRTZ.mudtMB, 1)
        lstT.CopyTo(gobjTRTZ.mudtT, 1)

        With gobjTRTZ
            .mintTNMTNO = gintIni端末
            ' The operator code comes from the last total row.
            .mlngTANTO = gobjTRTZ.mudtT(lstT.Count).lngTANTO
            .mintKaisya = gintNowKaisya
            .mstrPGMID = gstrPGMID
            .mintM_udt_Max = gobjTRTZ.mudtM.GetLength(0) - 1
            .mintMB_udt_Max = gobjTRTZ.mudtMB.GetLength(0) - 1
            .mintT_udt_Max = gobjTRTZ.mudtT.GetLength(0) - 1
            .mintM_Raed_Max = 0
        End With

        '前受で振替作成するのかのフラグのチェック
        blncreatefg = gbln前受で振替作成
        ' When gbln前受で振替作成 is set, the existence check runs with type 0. Any detail row with a
        ' negative quantity cancels both the transfer creation and the insert.
        blnExecute = True
        intKUBN = gobjTRTZ.mudtKey.intKUBN
        If gbln前受で振替作成 Then
            gobjTRTZ.mudtKey.intKUBN = 0
            For Each udtM_chk In lstM
                If udtM_chk.decKOSU < 0D Then
                    blncreatefg = False
                    blnExecute = False
                    Exit For
                End If
            Next
        End If

        '前受残マスター既存チェック
        If 0 = gobjTRTZ.FncTRTZ_Check(blnChk_Nmf) Then
            ' The original type is restored after the check on both paths, so the key and the log
            ' show the incoming value.
            gobjTRTZ.mudtKey.intKUBN = intKUBN
            If blnExecute = False Then
                ' A skipped slip returns 0, the same as a slip that already exists.
                fncCheckExistsInsert_MA = 0
                strMsg2 = "○前受 数量ﾏｲﾅｽの為 作成せず。"
                strMsg1 = "    伝票番号=" & gobjTRTZ.mudtKey.intDENP.ToString & _
                          "    レジ番号=" & gobjTRTZ.mudtKey.intREGNO.ToString & _
                          "    ﾌｧｲﾙ名=" & strFileForLog
            Else
                ' The insert uses the arrays and Max values prepared above, and is told whether to
                ' create the transfer.
                blnret = gobjTRTZ.FncTRTZ_Insert_Syori(blncreatefg)
                If blnret = True Then
                    '成功時のメッセージ
                    fncCheckExistsInsert_MA = lstM.Count
                    strMsg2 = "○前受 書込成功。"
                    strMsg1 = "    伝票番号=" & gobjTRTZ.mudtKey.intDENP.ToString & _
                              "    レジ番号=" & gobjTRTZ.mudtKey.intREGNO.ToString & _
                              "    ﾌｧｲﾙ名=" & strFileForLog
                Else
                    '失敗時のメッセージ
                    strMsg2 = "■前受 書込失敗。"
                    strMsg1 = "    伝票番号=" & gobjTRTZ.mudtKey.intDENP.ToString & _
                              "    レジ番号=" & gobjTRTZ.mudtKey.intREGNO.ToString & _
                              "    ﾌｧｲﾙ名=" & strFileForLog
                End If
            End If
        Else
            gobjTRTZ.mudtKey.intKUBN = intKUBN
            '前受残マスターに既に存在するとき
            fncCheckExistsInsert_MA = 0
            strMsg2 = "■前受 既に存在。"
            strMsg1 = "    伝票番号=" & gobjTRTZ.mudtKey.intDENP.ToString & _
                      "    レジ番号=" & gobjTRTZ.mudtKey.intREGNO.ToString & _
                      "    ﾌｧｲﾙ名=" & strFileForLog
        End If

        ' One log line is written per slip, whichever path was taken.
        Write_Log("fncCheckExistsInsert_MA", strMsg2 & strMsg1)

        ' The form labels show the slip number, register number, file name and outcome of the last
        ' processed slip.
        With My.Forms.frmH0103MT
            .lblDenp.Text = gobjTRTZ.mudtKey.intDENP.ToString           'ADD 12.03.27
            .lblRegNo.Text = gobjTRTZ.mudtKey.intREGNO.ToString         'ADD 12.03.27
            .lblUriFile.Text = strFileForLog                            'ADD 12.03.27
            .lblUriResult.Text = strMsg2                                'ADD 12.03.27
        End With


        ' All three lists are emptied on every path, so the caller can reuse them for the next
        ' slip.
        lstM.Clear()
        lstBara.Clear()
        lstT.Clear()

    End Function

End Module
