' Turns the split fields of incoming sales lines into slip records and writes each finished slip.
' fncSetMeisaiData builds one detail row per line, fncAdd売上バラ expands a set item into part rows,
' and subSetGoukeiData builds the total rows and, on the first one, fills the slip key in
' gobjURTZ.mudtKey. fncCheckExistsInsert then copies the three lists into gobjURTZ's 1-based
' arrays and checks whether the slip already exists. It applies the point, staff, receivable and
' loan side updates, writes the slip and clears the lists for the next one. The helpers share
' global objects such as gobjSYOHN, gobjBumon and gobjKmf, whose working record sits at index 0,
' so each lookup overwrites what the previous one left and the lines of one slip must be built in
' order.
Option Explicit On

Imports Oracle.DataAccess.Client

''' <summary>
''' All state lives in shared globals. The arrays handed to gobjURTZ are 1-based with element 0
''' unused, while the List objects passed between these methods are 0-based.
''' </summary>
Module mod売上共通

    '------------------------------------------------------------------------------------------------
    '   【 明細データをｵﾌﾞｼﾞｪｸﾄにｾｯﾄ 】
    Public Function fncSetMeisaiData(ByVal strFields() As String, _
                                     ByVal lstM As List(Of clsURTZ.ClsURTZ.Data_M), _
                                     ByVal blnFromPos As Boolean) _
                    As Boolean

        ' Holds the result of the most recent lookup in this function. Later color, size and
        ' unit-name lookups overwrite it, so the returned value reflects the last lookup
        ' performed, not the item lookup alone.
        Dim blnReturn As Boolean
        ' Starts as field 1 but is replaced by the item record's department after the item lookup;
        ' only that replaced value is used, in the department override near the end.
        Dim intBumon As Integer

        ' A new row per call, filled field by field and appended to lstM at the end, so rows
        ' already in lstM are not touched.
        Dim udtM As New clsURTZ.ClsURTZ.Data_M
        Dim lngJan As Long
        Dim intTaxYmd As Integer

        ' Field 12 is the item code. Zero selects the department-only path, which synthesizes an
        ' item record from the department; any other value loads the stored item.
        lngJan = CLng(strFields(12))
        ' intTaxYmd stays 0, so every tax-rate lookup in this function uses the system date.
        intTaxYmd = 0

        ' Replaces the department array with a single fresh element, so element 0 holds no data
        ' from a previous line until a department lookup in this call fills it.
        gobjBumon.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}

        intBumon = CInt(strFields(1))

        ' Field 46 exists only in longer layouts. Shorter lines keep intTAXSWITCHFLAG at its
        ' default and take the tax number 1 branch further down.
        If strFields.Length > 46 Then
            '　売上更新時に各テーブルを切り替える行の場合
            udtM.intTAXSWITCHFLAG = CInt(strFields(46))

        End If

        If lngJan = 0 Then

            '   商品を登録

            gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
            ' The department code comes from field 10; blnReturn records whether it was found and
            ' gates the cost-rate fallback below.
            gobjBumon.mudtBUMON(0).mintCD = CInt(strFields(10))
            blnReturn = gobjBumon.fnc部門_get()

            '   部門更新時の原価率は、ムシする

            Dim decGenkaritu As Decimal
            Dim objTax As cls共通.mclsTAX

            decGenkaritu = gobjBumon.mudtBUMON(0).mdecGENKARITU
            ' A zero rate on a found department falls back to Get原価率, the cost-to-sales ratio of
            ' that department's recent sales in the line's store (field 2). A department that is
            ' not found keeps rate 0, so the derived cost is 0.
            If decGenkaritu = 0 And blnReturn = True Then
                decGenkaritu = Get原価率(gobjBumon.mudtBUMON(0).mintCD, strFields(2))
            End If


            '   Deltaより入力
            gobjSYOHN.sub商品_Clear_All()

            ' The working item record is filled from the department, so the common code after this
            ' branch can read gobjSYOHN.mudtSYOHN(0) the same way for both kinds of line.
            With gobjSYOHN.mudtSYOHN(0)
                .mintURITAX = gobjBumon.mudtBUMON(0).mintURITAX

                .mintBUMON = gobjBumon.mudtBUMON(0).mintCD           'H20.09.10 帳票部門修正対応 

                .mintITAK = gobjBumon.mudtBUMON(0).mintIKUBN
                ' Prices come from fields 17 and 18. With gblnPosUKIN and more than 31 fields they
                ' are replaced by fields 30 and 31; on this path blnFromPos is not checked.
                .mdecUKIN = CDec(strFields(17))
                .mdecUKINS = CDec(strFields(18))

                If gblnPosUKIN AndAlso strFields.Length > 31 Then
                    .mdecUKIN = CDec(strFields(30))
                    .mdecUKINS = CDec(strFields(31))
                End If

                ' The second price pair is set equal to the first, so a tax-switch line
                ' (intTAXSWITCHFLAG = 1) gets the same prices as a normal one.
                .mdecUKIN_K2 = .mdecUKIN
                .mdecUKINS_K2 = .mdecUKINS

                ' Cost is field 17 times the rate as a percentage, even when the POS override
                ' above replaced mdecUKIN. For example, 1080 at rate 70 gives 756, which is then
                ' rounded to 0 decimals with gint端数処理.
                .mdecDKIN = CDec(strFields(17)) * decGenkaritu / 100
                .mdecDKIN = fncRound(.mdecDKIN, 0, gint端数処理)

                .EffectiveTaxNo1 = gobjBumon.mudtBUMON(0).EffectiveTaxNo1
                .EffectiveTaxNo2 = gobjBumon.mudtBUMON(0).EffectiveTaxNo2
                .EffectiveTaxNoD = gobjBumon.mudtBUMON(0).EffectiveTaxNoD


                ' udtM keeps the D tax number and its rate; that rate is reused for every
                ' cost-with-tax calculation later in this call.
                udtM.intTAXNO_D = .EffectiveTaxNoD

                Dim taxInfo As clsTAXMF.TaxInfo = gobjTaxmf.GetTaxInfo(.EffectiveTaxNoD, intTaxYmd)
                ' A missing tax entry is logged and leaves the rate at 0 instead of stopping the
                ' line.
                If taxInfo Is Nothing Then
                    udtM.decTAXRATE_D = 0
                    Write_Log("fncGet税込額", "▲税率の取得失敗。 税率 = 0")
                Else
                    udtM.decTAXRATE_D = taxInfo.RITU
                End If

                objTax = New cls共通.mclsTAX

                ' mdecDKINS is derived from the pre-tax cost and the D rate. When the department's
                ' SIRTAX is 2, the taxed cost is overwritten with the pre-tax value.
                .mdecDKINS = objTax.GetPriceWithTax(.mdecDKIN, udtM.decTAXRATE_D, 0, gint端数処理)

                If gobjBumon.mudtBUMON(0).mintSIRTAX = 2 Then       '非課税（仕入）
                    .mdecDKINS = .mdecDKIN
                End If

                ' Only POS lines with the matching global switch and enough fields take the
                ' supplier from field 40 and the part number from field 42. When the part number
                ' is set, mintHINBAN_N is reset to 0 with it.
                If gblnPosSIIRE AndAlso strFields.Length > 40 AndAlso blnFromPos Then
                    gobjSYOHN.mudtSYOHN(0).mintSIIRE = CInt(strFields(40))
                End If

                If gblnPosHINBAN AndAlso strFields.Length > 42 AndAlso blnFromPos Then
                    gobjSYOHN.mudtSYOHN(0).mstrHINBAN = strFields(42)
                    gobjSYOHN.mudtSYOHN(0).mintHINBAN_N = 0
                End If

            End With

        Else

            '   商品ﾏｽﾀｰを読込

            gobjSYOHN.sub商品_Clear_All()

            '>>V.2.22 単独商品作成区分が条件に含まれていないため機能追加。 
            '商品単独ロック作成
            '　商品コード登録区分(gintSyohnTenpoLock)が「1:単独」の場合は
            '　商品マスタを読み込む際でも常に店舗コードを 0 として読み込む
            If gintSyohnTenpoLock = 1 Then
                gobjSYOHN.mudtSYOHN(0).mintTENPO = 0
            Else
                gobjSYOHN.mudtSYOHN(0).mintTENPO = CInt(strFields(2))
                '<<
            End If
            With gobjSYOHN.mudtSYOHN(0)
                .mintKAISYA = gintNowKaisya
                .mlngCD = lngJan
            End With

            ' Looks up by company, store and item code. The result, together with a non-zero
            ' mintDELDATE, decides whether the item has to be created.
            blnReturn = gobjSYOHN.fnc商品_get()

            ' Taken even if the lookup failed, so it may be whatever the cleared record holds; it
            ' only overrides udtM.intBUMON when it is positive.
            intBumon = gobjSYOHN.mudtSYOHN(0).mintBUMON

            ' A missing or deleted item is rebuilt only when gblnCreateFlagSyohn is set. Otherwise
            ' the line continues with the values of the cleared record.
            If blnReturn = False Or gobjSYOHN.mudtSYOHN(0).mintDELDATE <> 0 Then

                If gblnCreateFlagSyohn Then
                    ' 店舗コード0で検索

                    With gobjSYOHN.mudtSYOHN(0)
                        .mintKAISYA = gintNowKaisya
                        .mintTENPO = 0
                        .mlngCD = lngJan
                    End With
                    ' Retries with store 0. When found, CreateSyohn(…, True) re-registers the
                    ' loaded record under the store CreateSyohn sets from field 2 (or 0 under the
                    ' store lock). When not found, CreateSyohn(…, False) builds a new record from
                    ' the department.
                    blnReturn = gobjSYOHN.fnc商品_get()

                    If blnReturn Then
                        CreateSyohn(strFields, True)       ' 店舗コード0の商品ﾏｽﾀｰを更新
                    Else
                        CreateSyohn(strFields, False)      ' 店舗コード0の商品がなければ作成
                        ' A newly built record takes its effective tax numbers and second price
                        ' pair from its own tax number and prices, so the later branches that read
                        ' them see consistent values.
                        gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1 = gobjSYOHN.mudtSYOHN(0).mintTAXNO
                        gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo2 = gobjSYOHN.mudtSYOHN(0).mintTAXNO
                        gobjSYOHN.mudtSYOHN(0).mdecUKIN_K2 = gobjSYOHN.mudtSYOHN(0).mdecUKIN
                        gobjSYOHN.mudtSYOHN(0).mdecUKINS_K2 = gobjSYOHN.mudtSYOHN(0).mdecUKINS
                    End If

                End If

            End If

            ' A positive field 14 selects a special-sale cost from TOKBI. That cost may overwrite
            ' both cost fields of the working record before they are copied to udtM.
            If CInt(strFields(14)) > 0 Then Set_特売原価(strFields, gobjSYOHN.mudtSYOHN(0))

            '   特売の場合、売上金額をマスターから取得

            Dim decUriage As Decimal
            Dim intBMN As Integer
            ' decUriage is the selling price used by the cost fallback below: the record's price,
            ' or field 30 under the POS price switch.
            decUriage = gobjSYOHN.mudtSYOHN(0).mdecUKIN
            intBMN = gobjSYOHN.mudtSYOHN(0).mintBUMON
            If gblnPosUKIN AndAlso strFields.Length > 31 Then
                decUriage = CDec(strFields(30))
            End If

            ' A record without a department falls back to field 10 for the cost-rate lookup.
            If intBMN = 0 Then intBMN = CInt(strFields(10))

            udtM.intTAXNO_D = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD

            Dim objTaxInfo As clsTAXMF.TaxInfo = gobjTaxmf.GetTaxInfo(gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD, intTaxYmd)
            If objTaxInfo Is Nothing Then
                udtM.decTAXRATE_D = 0
                Write_Log("fncGet税込額", "▲税率の取得失敗。 税率 = 0")
            Else
                udtM.decTAXRATE_D = objTaxInfo.RITU
            End If

            ' Under the POS price switch, a POS line whose record has no cost gets one from the
            ' department rate times decUriage. A missing taxed cost is then derived from the
            ' pre-tax cost at the D rate.
            If gblnPosUKIN And blnFromPos Then

                With gobjSYOHN.mudtSYOHN(0)

                    If .mdecDKIN = 0 Then
                        gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
                        gobjBumon.mudtBUMON(0).mintCD = intBMN
                        ' This lookup changes gobjBumon.mudtBUMON(0), which the SIRTAX test below
                        ' reads. When the cost was already non-zero, that element still holds the
                        ' fresh one from the top of the function or whatever CreateSyohn fetched.
                        blnReturn = gobjBumon.fnc部門_get()

                        Dim decGenkaritu As Decimal
                        decGenkaritu = gobjBumon.mudtBUMON(0).mdecGENKARITU
                        ' For example, decUriage 2000 at rate 65 gives 1300; a rate of 0 leaves
                        ' the cost at 0.
                        .mdecDKIN = decUriage * decGenkaritu / 100
                        .mdecDKIN = fncRound(.mdecDKIN, 0, gint端数処理)
                    End If

                    If .mdecDKINS = 0 Then
                        Dim cTax As cls共通.mclsTAX
                        cTax = New cls共通.mclsTAX
                        .mdecDKINS = cTax.GetPriceWithTax(.mdecDKIN, udtM.decTAXRATE_D, 0, gint端数処理)
                    End If

                    If gobjBumon.mudtBUMON(0).mintSIRTAX = 2 Then       '非課税（仕入）
                        .mdecDKINS = .mdecDKIN
                    End If

                End With

            End If

            ' On this path the supplier override from field 40 also needs a positive value, so a 0
            ' in the file keeps the stored supplier.
            If gblnPosSIIRE2 AndAlso strFields.Length > 40 Then
                If blnFromPos AndAlso CInt(strFields(40)) > 0 Then
                    gobjSYOHN.mudtSYOHN(0).mintSIIRE = CInt(strFields(40))
                End If
            End If

        End If

        ' Line numbers are 1-based within the slip and follow the order in which lines are added.
        ' fncAdd売上バラ copies this number into the part rows of a set.
        udtM.intLine = lstM.Count + 1

        ' A UBound of 29 or more means field 29, the pack flag, is present. Older layouts take
        ' Case Else and get zeros.
        Select Case UBound(strFields)
            Case Is >= 29
                ' Flag 0 takes MKUBN from the record's set kind. Flags 3 and 4 map to MKUBN 1 and
                ' 2 and keep field 28 in intBGYO; for example, flag 4 with field 28 = 3 gives
                ' MKUBN 2, BGYO 3, PACKFLAG 4. Other flag values set none of the three.
                Select Case CInt(strFields(29))
                    Case 0   ' 通常
                        udtM.intMKUBN = gobjSYOHN.mudtSYOHN(0).mintSETKUB
                        udtM.intBGYO = 0
                        udtM.intPACKFLAG = 0

                    Case 3, 4    ' 分割の子孫505(外数),515(外数)
                        If CInt(strFields(29)) = 3 Then    '505
                            udtM.intMKUBN = 1
                        Else    '515
                            udtM.intMKUBN = 2
                        End If
                        udtM.intBGYO = CInt(strFields(28))
                        udtM.intPACKFLAG = CInt(strFields(29))

                End Select
            Case Else   ' 旧形式のデータ
                udtM.intMKUBN = 0
                udtM.intBGYO = 0
                udtM.intPACKFLAG = 0
        End Select

        ' Fields 8, 9 and 10 give the source line number, the staff code and the department. For
        ' item lines, a positive department from the item record replaces field 10.
        udtM.intGYO = CInt(strFields(8))
        udtM.lngTANTO = CLng(strFields(9))
        udtM.intSIIRE = gobjSYOHN.mudtSYOHN(0).mintSIIRE
        udtM.intMAKER = gobjSYOHN.mudtSYOHN(0).mintMAKER
        udtM.intBUMON = CInt(strFields(10))
        If lngJan > 0 AndAlso intBumon > 0 Then udtM.intBUMON = intBumon

        '2019/10/02
        '       部門と仕入先が同じ場合、部門コードを入れる
        If gint仕入先は部門と同じ = 1 AndAlso lngJan = 0 Then
            ' Only department lines, and only departments 7000 to 8999 inclusive, copy the
            ' department into the supplier. For example, 7100 sets supplier 7100, while 6999 keeps
            ' the record's supplier.
            If udtM.intBUMON >= 7000 And udtM.intBUMON <= 8999 Then
                udtM.intSIIRE = udtM.intBUMON
            End If
        End If

        udtM.intKYKSU = CInt(strFields(11))
        ' The _Old fields are zeroed for a new row; DeleteOldDenp fills them only on rows it loads
        ' from a stored slip.
        udtM.lngJan_Old = 0
        udtM.decZKOSU_Old = 0
        udtM.decZDKEI_Old = 0
        udtM.decZUKEI_Old = 0
        udtM.lngJAN = CLng(strFields(12))
        udtM.intMIX = CInt(strFields(13))
        udtM.intITAK = gobjSYOHN.mudtSYOHN(0).mintITAK
        udtM.intTOKUBAI = CInt(strFields(14))

        udtM.intTAXKUBN = gobjSYOHN.mudtSYOHN(0).mintURITAX

        ' The quantity from field 16 multiplies every unit price into the line totals below.
        udtM.decKOSU = CDec(strFields(16))
        udtM.decDKIN = gobjSYOHN.mudtSYOHN(0).mdecDKIN
        udtM.decDKINS = gobjSYOHN.mudtSYOHN(0).mdecDKINS
        ' A POS line under the cost switch takes its cost from field 41 instead of the record.
        ' When field 39 is not blank and gblnPosDKIN_RightToLeft is set, the text is left-padded
        ' with zeros to 6 characters and reversed before parsing: "123" becomes "000123", then
        ' "321000".
        If gblnPosDKIN AndAlso strFields.Length > 41 AndAlso blnFromPos Then
            Dim decDKIN As Decimal
            If Trim(strFields(39)) <> "" Then
                If gblnPosDKIN_RightToLeft Then
                    Dim strNumber As String = strFields(41).PadLeft(6, "0"c)
                    Dim Number() As Char = strNumber.ToCharArray()
                    Array.Reverse(Number)
                    decDKIN = CDec(New String(Number))
                Else
                    decDKIN = CDec(strFields(41))
                End If
            Else
                decDKIN = CDec(strFields(41))
            End If

            Dim cTax As New cls共通.mclsTAX
            ' gintPosDKIN_TAXKUBN decides how the value is read. 0 stores it as the pre-tax cost
            ' and derives the taxed cost with GetPriceWithTax at the D rate. 1 stores it as the
            ' taxed cost and derives the pre-tax cost with GetPriceWithoutTax. 2 stores it in
            ' both. Any other value leaves the costs taken from the record.
            Select Case gintPosDKIN_TAXKUBN
                Case 0    '出力データは税込み額なので必要なし
                    udtM.decDKIN = decDKIN
                    udtM.decDKINS = cTax.GetPriceWithTax(decDKIN, udtM.decTAXRATE_D, 0, gint端数処理)

                Case 1    '出力データは税抜き額なので税込み額を再計算する
                    udtM.decDKIN = cTax.GetPriceWithoutTax(decDKIN, udtM.decTAXRATE_D, 0, gint端数処理)
                    udtM.decDKINS = decDKIN

                Case 2    '原価はすべて同額
                    udtM.decDKIN = decDKIN
                    udtM.decDKINS = decDKIN
            End Select
        End If

        ' Flag 1 from field 46 picks tax number 2 and the second price pair. Any other value,
        ' including an absent field, picks tax number 1 and the main prices.
        If udtM.intTAXSWITCHFLAG = 1 Then
            '　T01=税率1  T02=税率2に更新
            udtM.intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo2
            udtM.decUKIN = gobjSYOHN.mudtSYOHN(0).mdecUKIN_K2
            udtM.decUKINS = gobjSYOHN.mudtSYOHN(0).mdecUKINS_K2
        Else
            '　T01=税率1  T02=税率3に更新（デフォルト）
            udtM.intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
            udtM.decUKIN = gobjSYOHN.mudtSYOHN(0).mdecUKIN
            udtM.decUKINS = gobjSYOHN.mudtSYOHN(0).mdecUKINS
        End If


        ' POS prices override whatever the tax-switch choice picked, so for POS lines with enough
        ' fields the file's prices win.
        If gblnPosUKIN AndAlso strFields.Length > 31 AndAlso blnFromPos Then
            udtM.decUKIN = CDec(strFields(30))
            udtM.decUKINS = CDec(strFields(31))
        End If

        ' URKIN and URKINS are the sold unit prices from the file, kept separate from the list
        ' prices in UKIN and UKINS.
        udtM.decURKIN = CDec(strFields(17))
        udtM.decURKINS = CDec(strFields(18))
        ' Each total is unit price times quantity, rounded to 0 decimals. Cost totals use
        ' gintRound売上_原価 and selling totals use gintRound売上_売価; for example, cost 756 for 2 pieces
        ' gives 1512.
        udtM.decDKEI = fncRound(udtM.decDKIN * udtM.decKOSU, 0, gintRound売上_原価)
        udtM.decDKEIS = fncRound(udtM.decDKINS * udtM.decKOSU, 0, gintRound売上_原価)
        udtM.decUKEI = fncRound(udtM.decUKIN * udtM.decKOSU, 0, gintRound売上_売価)
        udtM.decUKEIS = fncRound(udtM.decUKINS * udtM.decKOSU, 0, gintRound売上_売価)
        ' URKEN and URKES are the line amounts as given in the file, not recomputed from the unit
        ' prices.
        udtM.decURKEN = CDec(strFields(19))
        udtM.decURKES = CDec(strFields(20))

        ' With gint特殊原価率 = 1, a department line's cost and selling totals both become the sold
        ' amount URKEN; the taxed totals stay as computed.
        If gint特殊原価率 = 1 And udtM.lngJAN = 0 Then
            udtM.decDKEI = udtM.decURKEN
            udtM.decUKEI = udtM.decURKEN
        End If

        udtM.intNKUBN = CInt(strFields(21))

        ' With gint売価符号調整 = 0, the sold amounts take the sign of the quantity. Quantity -1 with
        ' amount 500 becomes -500, and quantity 2 with -500 becomes 500. A zero quantity or a zero
        ' amount is left unchanged.
        If gint売価符号調整 = 0 Then
            '　金額プラス×数量マイナスは金額マイナスに変換
            If udtM.decKOSU > 0 And udtM.decURKEN < 0 Then
                udtM.decURKEN = udtM.decURKEN * -1
            ElseIf udtM.decKOSU < 0 And udtM.decURKEN > 0 Then
                udtM.decURKEN = udtM.decURKEN * -1
            End If

            '　金額プラス×数量マイナスは金額マイナスに変換
            If udtM.decKOSU > 0 And udtM.decURKES < 0 Then
                udtM.decURKES = udtM.decURKES * -1
            ElseIf udtM.decKOSU < 0 And udtM.decURKES > 0 Then
                udtM.decURKES = udtM.decURKES * -1
            End If
        End If

        ' With gbln値引計算 set, the discount comes from field 22 and follows the sign of URKES.
        ' Otherwise a non-zero field 22 only signals a discount, and the amount is recomputed as
        ' list total minus sold amount; for example, UKEI 2000 and URKEN 1800 give 200.
        If gbln値引計算 Then
            '　プラスマイナスを元データに合わせる
            udtM.decNEBK = CDec(strFields(22))
            If udtM.decURKES > 0 And udtM.decNEBK < 0 Then
                udtM.decNEBK = udtM.decNEBK * -1
            ElseIf udtM.decURKES < 0 And udtM.decNEBK > 0 Then
                udtM.decNEBK = udtM.decNEBK * -1
            End If
        Else
            '　業コードで処理 商品情報がない場合は値引額に値を入れない
            If CDec(strFields(22)) = 0 Then
                udtM.decNEBK = CDec(0)
            Else
                udtM.decNEBK = udtM.decUKEI - udtM.decURKEN
            End If
        End If

        ' The taxed discount always comes from field 23 and follows the sign of URKES. A zero
        ' URKES leaves it as read.
        udtM.decNEBKS = CDec(strFields(23))
        '　プラスマイナスを元データに合わせる
        If udtM.decURKES > 0 And udtM.decNEBKS < 0 Then
            udtM.decNEBKS = udtM.decNEBKS * -1
        ElseIf udtM.decURKES < 0 And udtM.decNEBKS > 0 Then
            udtM.decNEBKS = udtM.decNEBKS * -1
        End If

        ' Fields 24 to 27 map straight across. The tax share intTAXANBN is 0 for every row built
        ' here.
        udtM.decSKEIANBN = CDec(strFields(24))
        udtM.decMIXANBN = CDec(strFields(25))
        udtM.decTAXANBN = CDec(0)
        udtM.intKYKSO = CDec(strFields(26))
        udtM.intKYKSO1 = strFields(26)
        udtM.intUTIME = CDec(strFields(27))
        udtM.intZKOSIN = 0                                    '個数変更

        ' Descriptive attributes come from the working record; on a department line it holds only
        ' what the department branch set.
        udtM.strHINBAN = gobjSYOHN.mudtSYOHN(0).mstrHINBAN
        udtM.intCOLONO = gobjSYOHN.mudtSYOHN(0).mintCOLONO
        udtM.intSIZENO = gobjSYOHN.mudtSYOHN(0).mintSIZENO
        udtM.intKISETU = gobjSYOHN.mudtSYOHN(0).mintKISETU
        udtM.intKIKAKCD1 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD1
        udtM.intKIKAKCD2 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD2
        udtM.intKIKAKCD3 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD3
        udtM.intKIKAKCD4 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD4
        udtM.intKIKAKCD5 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD5
        udtM.intKIKAKCD6 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD6
        udtM.intHINKUBN1 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN1
        udtM.intHINKUBN2 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN2
        udtM.intGENKA = gobjSYOHN.mudtSYOHN(0).mintGENKA
        udtM.intPRES = gobjSYOHN.mudtSYOHN(0).mintPRES
        udtM.intJAN_Flag = 0
        udtM.strNAME = "" & gobjSYOHN.mudtSYOHN(0).mstrNM

        ' Color and size names are filled only when gintIniMATE is not 1. Each comes from the
        ' record's own text when its type switch is set, otherwise from gobjSName with main key 8
        ' for the color number or 6 for the size number as sub key. A failed lookup leaves an
        ' empty name.
        If gintIniMATE <> 1 Then
            udtM.strCOLONAME = ""
            If gblnColorNameType Then
                udtM.strCOLONAME = "" & gobjSYOHN.mudtSYOHN(0).mstrCOLOR
            Else
                gobjSName.subその他名_Clear_All()
                With gobjSName
                    .mintKaisya = gintNowKaisya
                    .mintMain = 8
                    .mlngSub = gobjSYOHN.mudtSYOHN(0).mintCOLONO
                End With
                ' These lookups overwrite blnReturn, which becomes the function's result unless
                ' the unit-name lookup further down runs.
                blnReturn = gobjSName.fncSname_Check()
                If blnReturn Then
                    udtM.strCOLONAME = "" & gobjSName.mstrSname_Name
                End If
            End If

            udtM.strSIZENAME = ""
            If gblnSizeNameType Then
                udtM.strSIZENAME = "" & gobjSYOHN.mudtSYOHN(0).mstrSSIZE
            Else
                gobjSName.subその他名_Clear_All()
                With gobjSName
                    .mintKaisya = gintNowKaisya
                    .mintMain = 6
                    .mlngSub = gobjSYOHN.mudtSYOHN(0).mintSIZENO
                End With
                blnReturn = gobjSName.fncSname_Check()
                If blnReturn Then
                    udtM.strSIZENAME = "" & gobjSName.mstrSname_Name
                End If
            End If

        End If

        udtM.intSIRTAX = gobjSYOHN.mudtSYOHN(0).mintSIRTAX

        '   備考欄のための項目

        udtM.intCLASS = gobjSYOHN.mudtSYOHN(0).mintCLASS
        udtM.intHINBAN_N = gobjSYOHN.mudtSYOHN(0).mintHINBAN_N
        udtM.intCOLOR_N = gobjSYOHN.mudtSYOHN(0).mintCOLOR_N

        ' A POS item line with gblnUpdateFlagSyohn set and no discount or apportioned amounts
        ' writes its file prices back to the stored item through UpdateSyohnUKIN. The result of
        ' that call is not used.
        If 0 < lngJan AndAlso _
            gblnUpdateFlagSyohn AndAlso udtM.decNEBKS = 0 AndAlso _
            udtM.decNEBK = 0 AndAlso udtM.decSKEIANBN = 0 AndAlso udtM.decMIXANBN = 0 AndAlso _
            blnFromPos = True Then

            '   216:金額(単価が出てこない場合)があれば単価を更新
            '   商品ﾏｽﾀｰ更新あり、その他すべてが0の場合
            UpdateSyohnUKIN(strFields)

        End If

        ' Fields 32 and 33 are read whenever gblnPosURKEI is set and the layout has more than 33
        ' fields, whether or not the line comes from POS.
        If gblnPosURKEI AndAlso strFields.Length > 33 Then

            udtM.intDATEPAIED = CInt(strFields(32))    '支払期限
            udtM.intAPPLYPOINT = CInt(strFields(33))   '付与ポイント

        End If

        ' POS lines of the longer layouts add the tax-free fields. The state text is cut to 3
        ' bytes by fncTrimByteSize, then mapped to a code through Get国籍Code, which gives 0 when no
        ' entry matches.
        If strFields.Length > 34 And blnFromPos = True Then
            udtM.intMENKUBN = CInt(strFields(34))        '免税区分
            udtM.intMEN_KIN = CInt(strFields(35))        '免税金額
            udtM.strMEN_STATE = fncTrimByteSize(Trim(strFields(36)), 3) '2009.01.28 3桁までにCUT                '国籍
            udtM.intMEN_STATE_CD = Get国籍Code(udtM.strMEN_STATE)        '国籍コード
        End If

        If strFields.Length > 37 And blnFromPos = True Then
            udtM.intBAIHENFLAG = CInt(strFields(37))     '倍返し
        End If
        If strFields.Length > 38 And blnFromPos = True Then
            udtM.strBARCD1 = strFields(38)               '旧バーコード
            udtM.strBARCD2 = strFields(39)               '新バーコード
        End If
        '商品の税区分を採用する場合、税CD、税率を取得し直し
        If strFields.Length > 45 And blnFromPos = True Then
            ' A POS line with more than 45 fields takes its tax number from field 45, replacing
            ' the one chosen by the tax-switch flag.
            udtM.intTAXNO = CInt(strFields(45))
        End If

        '>>> 20181108 単品で明細に税番が設定されてない場合(Length>45)でも、部門より税番が取得できない対応
        '--------------------------------------------------------------------------
        Dim taxInfoM As clsTAXMF.TaxInfo = gobjTaxmf.GetTaxInfo(udtM.intTAXNO, intTaxYmd)
        ' The rate follows whichever tax number stands now. If the lookup returns Nothing,
        ' decTAXRATE keeps its value and no log entry is written, unlike the D-rate lookups above.
        If Not taxInfoM Is Nothing Then
            udtM.decTAXRATE = taxInfoM.RITU
        End If
        '<<<

        '>>> 20181109 商品ポス取込定数より税率を適用する場合
        '--------------------------------------------------------------------------
        If strFields.Length > 47 Then
            ' Field 47, when present, overrides the looked-up rate with a literal value, for POS
            ' and non-POS lines alike.
            udtM.decTAXRATE = CDec(strFields(47))
        End If
        '<<<

        '商品名称優先対応 [H20.02.27]
        If gblnWriteJUTZT AndAlso (strFields.Length > 44) AndAlso blnFromPos Then
            ' A non-empty name in field 44 replaces the record's name on POS lines when
            ' gblnWriteJUTZT is set, so the JUTZT rows written later carry the file's name.
            If Not String.IsNullOrEmpty(strFields(44)) Then
                udtM.strNAME = strFields(44)
            End If
        End If

        '単位、入数、定価、オープンコードの追加
        udtM.decIRISUU = gobjSYOHN.mudtSYOHN(0).mdecIRISUU
        udtM.intTANI = gobjSYOHN.mudtSYOHN(0).mintTANI
        udtM.decTEIKA = gobjSYOHN.mudtSYOHN(0).mdecTEIKA
        udtM.strOPEN1 = gobjSYOHN.mudtSYOHN(0).mstrOPEN1

        ' The unit name is looked up only for a positive unit code, under main key 18. When this
        ' lookup runs, its result becomes the return value.
        udtM.strTANINM = ""
        If 0 < udtM.intTANI Then
            gobjSName.subその他名_Clear_All()
            With gobjSName
                .mintKaisya = gintNowKaisya
                .mintMain = 18
                .mlngSub = gobjSYOHN.mudtSYOHN(0).mintTANI
            End With

            blnReturn = gobjSName.fncSname_Check()
            If blnReturn Then
                udtM.strTANINM = "" & gobjSName.mstrSname_Name
            End If
        End If

        ' The row is appended even when lookups failed; the caller learns of a failure only
        ' through the Boolean result.
        lstM.Add(udtM)

        ' Returns the last lookup result, so True may mean only that the last name lookup
        ' succeeded.
        Return blnReturn

    End Function

    '------------------------------------------------------------------------------------------------
    '   【 セット商品の構成明細をｵﾌﾞｼﾞｪｸﾄにｾｯﾄ 】
    Public Function fncAdd売上バラ(ByVal udtM As clsURTZ.ClsURTZ.Data_M, ByRef lstBara As List(Of clsURTZ.ClsURTZ.Data_M), ByVal intTenpo As Integer) As Integer

        'BB用の関数 H1001と同じ

        Dim blnReturn As Boolean
        ' intCnt marks where this call's part rows begin in lstBara, so only the rows added now
        ' take part in the discount spread.
        Dim intCnt As Integer = lstBara.Count

        ' One row variable is reused for every part, and each of its fields is assigned again
        ' before every Add.
        Dim udtMB As New clsURTZ.ClsURTZ.Data_M

        Dim intRecordCOUNT As Integer
        Dim intSETProduct As Integer

        Dim decSETKinU As Decimal               '構成明細の金額計 ※URKEN
        Dim decSETKinUS As Decimal              '構成明細の金額計 ※URKES


        decSETKinU = 0
        decSETKinUS = 0

        ' Set rows are read for the header's item code in the given store, or in store 0 under the
        ' store lock.
        With gobjSETMF
            .mintKaisya = gintNowKaisya
            .mintTenpo = intTenpo

            .mlngCd = udtM.lngJAN '自動セット 20140530 追加
            If gintSyohnTenpoLock = 1 Then .mintTenpo = 0      '商品単独登録：セットマスタへは0で登録
        End With

        ' fncGetAll returns the number of set rows, stored 1-based in mudtSETMF. Zero or a
        ' negative value is returned to the caller unchanged, with no row added.
        intSETProduct = gobjSETMF.fncGetAll()
        If 0 >= intSETProduct Then
            Return intSETProduct
        End If

        '   商品ﾏｽﾀｰの検索

        For intRecordCOUNT = 1 To intSETProduct
            ' Each part is looked up in intTenpo itself; the store-0 rule used for the set rows
            ' above does not apply here.
            gobjSYOHN.sub商品_Clear_All()
            With gobjSYOHN.mudtSYOHN(0)
                .mintKAISYA = gintNowKaisya
                .mintTENPO = intTenpo
                .mlngCD = gobjSETMF.mudtSETMF(intRecordCOUNT).mlngJAN
            End With

            blnReturn = gobjSYOHN.fnc商品_get()

            If blnReturn = True Then
                'セットマスター＝商品マスターへの移送
                '部門解析
                udtMB.intLine = udtM.intLine                            'ヘッダの行番号を内部参照用にセット
                udtMB.intMKUBN = gobjSYOHN.mudtSYOHN(0).mintSETKUB
                udtMB.intBGYO = gobjSETMF.mudtSETMF(intRecordCOUNT).mintGYO
                udtMB.lngTANTO = udtM.lngTANTO
                udtMB.intSIIRE = gobjSYOHN.mudtSYOHN(0).mintSIIRE
                udtMB.intMAKER = gobjSYOHN.mudtSYOHN(0).mintMAKER
                udtMB.intBUMON = gobjSYOHN.mudtSYOHN(0).mintBUMON       'H20.09.10 帳票部門変更対応
                udtMB.intKYKSU = 1                                      '明細の業数量は1固定
                udtMB.lngJAN = gobjSETMF.mudtSETMF(intRecordCOUNT).mlngJAN
                udtMB.intMIX = 0                                        '0を充てる
                udtMB.intITAK = gobjSYOHN.mudtSYOHN(0).mintITAK
                udtMB.intTOKUBAI = 0
                udtMB.intTAXKUBN = gobjSYOHN.mudtSYOHN(0).mintURITAX    '19/11/13
                ' Part quantity is the per-set quantity times the header quantity; for example, 2
                ' per set with 3 sets sold gives 6.
                udtMB.decKOSU = gobjSETMF.mudtSETMF(intRecordCOUNT).mdecKOSU * udtM.decKOSU
                ' Unit prices come from the set row, not from the part's record. The sold unit
                ' prices equal the list unit prices until the spread below adjusts the totals.
                udtMB.decDKIN = gobjSETMF.mudtSETMF(intRecordCOUNT).mdecDKIN             '20141010 原価額を復活
                udtMB.decDKINS = gobjSETMF.mudtSETMF(intRecordCOUNT).mdecDKINS           '20141010 原価額を復活
                udtMB.decUKIN = gobjSETMF.mudtSETMF(intRecordCOUNT).mdecUKIN
                udtMB.decUKINS = gobjSETMF.mudtSETMF(intRecordCOUNT).mdecUKINS
                udtMB.decURKIN = udtMB.decUKIN
                udtMB.decURKINS = udtMB.decUKINS

                udtMB.decDKEI = fncRound(udtMB.decDKIN * udtMB.decKOSU, 0, gintRound売上_原価)     'H20.09.18
                udtMB.decDKEIS = fncRound(udtMB.decDKINS * udtMB.decKOSU, 0, gintRound売上_原価)    'H20.09.18
                udtMB.decUKEI = fncRound(udtMB.decUKIN * udtMB.decKOSU, 0, gintRound売上_売価)      'H20.09.18
                udtMB.decUKEIS = fncRound(udtMB.decUKINS * udtMB.decKOSU, 0, gintRound売上_売価)    'H20.09.18
                ' Sold totals use the selling rounding mode and are summed into decSETKinU and
                ' decSETKinUS, the bases for spreading the difference from the header.
                udtMB.decURKEN = fncRound(udtMB.decURKIN * udtMB.decKOSU, 0, gintRound売上_売価)    'H20.09.18
                udtMB.decURKES = fncRound(udtMB.decURKINS * udtMB.decKOSU, 0, gintRound売上_売価)   'H20.09.18

                decSETKinU = decSETKinU + udtMB.decURKEN
                decSETKinUS = decSETKinUS + udtMB.decURKES

                ' Discount fields start at zero; the spread below sets them, together with NKUBN,
                ' on rows that take a share.
                udtMB.intNKUBN = 0
                udtMB.decNEBK = 0                    '（社情対応）H20.03.25
                udtMB.decNEBKS = 0                   '（社情対応）H20.03.25
                udtMB.decSKEIANBN = 0
                udtMB.decMIXANBN = 0
                udtMB.decTAXANBN = 0                 '1999.02.15追加
                udtMB.intKYKSO = 0                    '既存サーバ参照KEY
                udtMB.intKYKSO1 = 0
                udtMB.intUTIME = udtM.intUTIME
                udtMB.intZKOSIN = 0                '個数変更
                udtMB.intchkDelete = 0                  '削除チェックボックス値

                udtMB.strHINBAN = gobjSYOHN.mudtSYOHN(0).mstrHINBAN
                udtMB.intCOLONO = gobjSYOHN.mudtSYOHN(0).mintCOLONO
                udtMB.intSIZENO = gobjSYOHN.mudtSYOHN(0).mintSIZENO
                udtMB.intKISETU = gobjSYOHN.mudtSYOHN(0).mintKISETU
                udtMB.intKIKAKCD1 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD1
                udtMB.intKIKAKCD2 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD2
                udtMB.intKIKAKCD3 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD3
                udtMB.intKIKAKCD4 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD4
                udtMB.intKIKAKCD5 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD5
                udtMB.intKIKAKCD6 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD6
                udtMB.intHINKUBN1 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN1
                udtMB.intHINKUBN2 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN2
                udtMB.intGENKA = gobjSYOHN.mudtSYOHN(0).mintGENKA
                udtMB.intPRES = gobjSYOHN.mudtSYOHN(0).mintPRES
                udtMB.intJAN_Flag = 0
                udtMB.strNAME = "" & gobjSYOHN.mudtSYOHN(0).mstrNM
                ' A part with tax kind 9 takes its department's tax kind instead; when the
                ' department is not found, the part keeps 9.
                If udtMB.intTAXKUBN = 9 Then
                    gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
                    gobjBumon.mudtBUMON(0).mintCD = udtMB.intBUMON
                    blnReturn = gobjBumon.fnc部門_get()
                    If blnReturn Then
                        udtMB.intTAXKUBN = gobjBumon.mudtBUMON(0).mintURITAX
                    End If
                End If

                ' Color and size names follow the same rules as in fncSetMeisaiData, with main
                ' keys 8 and 6.
                If gintIniMATE <> 1 Then
                    udtMB.strCOLONAME = ""
                    If gblnColorNameType Then
                        udtMB.strCOLONAME = "" & gobjSYOHN.mudtSYOHN(0).mstrCOLOR
                    Else
                        gobjSName.subその他名_Clear_All()
                        With gobjSName
                            .mintKaisya = gintNowKaisya
                            .mintMain = 8
                            .mlngSub = gobjSYOHN.mudtSYOHN(0).mintCOLONO
                        End With
                        blnReturn = gobjSName.fncSname_Check()
                        If blnReturn Then
                            udtMB.strCOLONAME = "" & gobjSName.mstrSname_Name
                        End If
                    End If

                    udtMB.strSIZENAME = ""
                    If gblnSizeNameType Then
                        udtMB.strSIZENAME = "" & gobjSYOHN.mudtSYOHN(0).mstrSSIZE
                    Else
                        gobjSName.subその他名_Clear_All()
                        With gobjSName
                            .mintKaisya = gintNowKaisya
                            .mintMain = 6
                            .mlngSub = gobjSYOHN.mudtSYOHN(0).mintSIZENO
                        End With
                        blnReturn = gobjSName.fncSname_Check()
                        If blnReturn Then
                            udtMB.strSIZENAME = "" & gobjSName.mstrSname_Name
                        End If
                    End If

                End If

                udtMB.intSIRTAX = gobjSYOHN.mudtSYOHN(0).mintSIRTAX
                udtMB.intCLASS = gobjSYOHN.mudtSYOHN(0).mintCLASS
                udtMB.intHINBAN_N = gobjSYOHN.mudtSYOHN(0).mintHINBAN_N
                udtMB.intCOLOR_N = gobjSYOHN.mudtSYOHN(0).mintCOLOR_N

                lstBara.Add(udtMB)

            Else        'セット先がない場合
                ' A missing part stops the expansion with -1. Parts already added stay in lstBara
                ' and still go through the spread below.
                intSETProduct = -1
                Exit For
            End If
        Next
        ' With no part added there is nothing to spread the gap over.
        If lstBara.Count = intCnt Then Return intSETProduct

        ' The gap is the parts total minus the header amount, spread over the new parts in
        ' proportion to each part's sold total and truncated with Int. For example, parts of 334,
        ' 333 and 333 (total 1000) under a header of 900 give a gap of 100 and shares of 33, 33
        ' and 33; the missing 1 goes to one row afterwards.
        Dim decSakiSA As Decimal = decSETKinU - udtM.decURKEN
        Dim decSakiSAs As Decimal = decSETKinUS - udtM.decURKES
        Dim decSaki As Decimal = 0
        Dim decSakis As Decimal = 0
        Dim decMAX As Decimal = 0
        Dim intL, intM As Integer

        Dim udtSakiK As clsURTZ.ClsURTZ.Data_M

        ' intL is the row that takes the rounding remainder: the new part with the largest
        ' positive URKES, or the first new part when none is positive.
        intL = intCnt
        For intM = intCnt To lstBara.Count - 1
            udtSakiK = lstBara(intM)
            ' A zero gap or a zero base skips the spread for that amount, leaving its discount at
            ' 0 on every new row.
            If decSakiSA <> 0 AndAlso decSETKinU <> 0 Then
                ' Int rounds down, so with a negative gap the shares round away from zero and the
                ' remainder becomes negative.
                udtSakiK.decNEBK = Int((decSakiSA * udtSakiK.decURKEN) / decSETKinU)
                udtSakiK.decURKEN = udtSakiK.decURKEN - udtSakiK.decNEBK
                udtSakiK.intNKUBN = 1
                decSaki = decSaki + udtSakiK.decNEBK
            End If

            If decSakiSAs <> 0 AndAlso decSETKinUS <> 0 Then
                udtSakiK.decNEBKS = Int((decSakiSAs * udtSakiK.decURKES) / decSETKinUS)
                udtSakiK.decURKES = udtSakiK.decURKES - udtSakiK.decNEBKS
                udtSakiK.intNKUBN = 1
                decSakis = decSakis + udtSakiK.decNEBKS
            End If

            lstBara(intM) = udtSakiK

            If decMAX < udtSakiK.decURKES Then
                decMAX = udtSakiK.decURKES
                intL = intM
            End If
        Next intM

        ' The remainders of the pre-tax and the taxed amount both go to intL, which is chosen by
        ' URKES even for the pre-tax amount. After this, the new parts' discounts add up exactly
        ' to the gap.
        If decSaki <> decSakiSA Then

            udtSakiK = lstBara(intL)
            udtSakiK.decNEBK = udtSakiK.decNEBK + (decSakiSA - decSaki)
            udtSakiK.decURKEN = udtSakiK.decURKEN - (decSakiSA - decSaki)
            lstBara(intL) = udtSakiK
        End If

        If decSakis <> decSakiSAs Then
            udtSakiK = lstBara(intL)
            udtSakiK.decNEBKS = udtSakiK.decNEBKS + (decSakiSAs - decSakis)
            udtSakiK.decURKES = udtSakiK.decURKES - (decSakiSAs - decSakis)
            lstBara(intL) = udtSakiK
        End If

        ' Returns the set row count, or -1 when a part was missing.
        Return intSETProduct
    End Function

    '------------------------------------------------------------------------------------------------
    '   【 大項目データをｵﾌﾞｼﾞｪｸﾄにｾｯﾄ 】
    Public Sub subSetGoukeiData(ByVal strFields() As String, ByVal lstT As List(Of clsURTZ.ClsURTZ.Data_T))

        Dim udtT As New clsURTZ.ClsURTZ.Data_T

        '大項目情報をｾｯﾄ


        udtT.intGYO = lstT.Count

        ' Total rows are numbered from 0 in the order they are added, unlike the 1-based detail
        ' rows. Fields 9 to 25 map straight across to staff, the two time fields, the kind and the
        ' thirteen amounts.
        udtT.lngTANTO = CLng(strFields(9))
        udtT.intKYKSO = CInt(strFields(10))
        udtT.intUTIME = CInt(strFields(11))
        udtT.intDKUBN = CInt(strFields(12))
        udtT.DecDATA1 = CDec(strFields(13))
        udtT.DecDATA2 = CDec(strFields(14))
        udtT.DecDATA3 = CDec(strFields(15))
        udtT.DecDATA4 = CDec(strFields(16))
        udtT.DecDATA5 = CDec(strFields(17))
        udtT.DecDATA6 = CDec(strFields(18))
        udtT.DecDATA7 = CDec(strFields(19))
        udtT.DecDATA8 = CDec(strFields(20))
        udtT.DecDATA9 = CDec(strFields(21))
        udtT.DecDATA10 = CDec(strFields(22))
        udtT.DecDATA11 = CDec(strFields(23))
        udtT.DecDATA12 = CDec(strFields(24))
        udtT.DecDATA13 = CDec(strFields(25))

        ' MEMO1 comes from field 30 only when the layout has more than 30 fields. Otherwise it is
        ' set to a single space rather than left empty, as MEMO2 always is.
        If strFields.Length > 30 Then
            udtT.strMEMO1 = strFields(30)
        Else
            udtT.strMEMO1 = " "
        End If

        udtT.strMEMO2 = " "

        ' For a kind-28 row whose DATA13 is not 1, DATA5 is recomputed as the customer's stored
        ' point plus DATA2 and DATA4; for example, stored 100, DATA2 20 and DATA4 -5 give 115. A
        ' failed customer lookup is logged and keeps the file's DATA5.
        If udtT.intDKUBN = 28 And udtT.DecDATA13 <> 1 Then
            'ポイントのデータサイズを追加(2014.06.30)
            gobjKmf.mudtKMF(0).mintKAISYA = gintNowKaisya
            gobjKmf.mudtKMF(0).mlngCCD = CLng(strFields(5))

            If gobjKmf.fnc顧客_get2() = True Then
                udtT.DecDATA5 = gobjKmf.mudtKMF(0).mintPOINT + udtT.DecDATA2 + udtT.DecDATA4
            Else
                '2015.09.09 顧客取得失敗ログ
                Write_Log("subSetGoukeiData", "■顧客ﾏｽﾀｰ取得失敗 CCD=" & strFields(5))
            End If

        End If

        '//-2020.12.3-- 追記
        If strFields(2) = gstrRestTenpo AndAlso udtT.intDKUBN = 2 Then
            '休日店と同一で券売釣銭の場合
            'strFields(2)  = 店ｺｰﾄﾞ
            Dim strBookNo As String
            ' On the rest store, a kind-2 row uses DATA3 as text to look up gditRestTender. A
            ' positive mapped value replaces the kind and clears DATA3; a missing key or a value
            ' that is not positive leaves the row unchanged.
            strBookNo = CStr(udtT.DecDATA3)

            'dicKey(CIndex)   : BookNo
            'dicValue(CIndex) : 手段 
            Dim intTender As Integer
            If gditRestTender.ContainsKey(strBookNo) Then
                intTender = CInt(gditRestTender(strBookNo))
                If 0 < intTender Then
                    udtT.intDKUBN = CInt(gditRestTender(strBookNo))
                    udtT.DecDATA3 = 0
                End If
            End If
        End If
        '//--2020.12.3-- end

        lstT.Add(udtT)

        ' Only the first total row of a slip sets the key, which is why the lists must be empty
        ' when a slip starts; fncCheckExistsInsert clears them at its end.
        If lstT.Count = 1 Then

            '   最初の大項目だったら内部参照キーに値をセット

            With gobjURTZ.mudtKey
                .intS_DATE = CInt(strFields(1))
                .intTENPO = CInt(strFields(2))
                .intREGNO = CInt(strFields(3))
                .intKUBN = CInt(strFields(4))
                .lngCCD = CLng(strFields(5))

                gobjKmf.mintKaisya = gintNowKaisya

                ' A positive customer code is resolved to the stored customer number. When none is
                ' found, the code itself becomes the number and Make_Kyaku creates a placeholder
                ' record. A zero or negative code is copied as is.
                If 0 < .lngCCD Then
                    If gobjKmf.fncGetByCCD(.lngCCD) Then
                        .lngKYAKU = gobjKmf.mudtKMF(0).mlngCD
                    Else
                        .lngKYAKU = .lngCCD
                        Make_Kyaku(gobjURTZ.mudtKey, udtT)
                    End If
                Else
                    .lngKYAKU = .lngCCD
                End If

                .intDDATE = CInt(strFields(6))
                .intDENP = CInt(strFields(7))
            End With

        End If

    End Sub

    '------------------------------------------------------------------------------------------------
    '   【 顧客をﾏｽﾀｰに作成 】
    Public Sub Make_Kyaku(ByVal udtKey As clsURTZ.ClsURTZ.Data_Key, ByVal udtT As clsURTZ.ClsURTZ.Data_T)

        ' gint顧客作成しない = 1 never creates, 2 skips slips of kind 91 or 92, and any other value
        ' always creates.
        Select Case gint顧客作成しない
            Case 1
                Exit Sub
            Case 2
                If udtKey.intKUBN = 91 Or udtKey.intKUBN = 92 Then Exit Sub
        End Select

        gobjKmf.sub顧客_Clear_All()

        With gobjKmf.mudtKMF(0)
            .mintKAISYA = gintNowKaisya
            ' The customer number and the customer code are both the incoming code, matching the
            ' fallback in subSetGoukeiData where KYAKU is set to CCD.
            .mlngCD = udtKey.lngCCD
            .mlngCCD = udtKey.lngCCD

            '顧客マスタを作成の項目は、固定値とする(基本設定はしない)
            .mstrNM = "？？？？？？？？？？"
            .mstrKANA = "??????????"
            .mintTENPO = udtKey.intTENPO
            ' The record gets fixed placeholder names, the slip's store, and the slip's business
            ' date as its join date.
            .mintNYUKAI = udtKey.intS_DATE
            .mintMARR = gintMARR
            .mintTNMTNO = gintIni端末
            .mstrPGMID = gstrPGMID
            .mintTAXKUBN = gintKmfTaxKubn

        End With

        gobjKmf.fnc顧客_新規()

    End Sub

    '------------------------------------------------------------------------------------------------
    '   【 （新規）売上ﾃｰﾌﾞﾙの書込 】
    Public Function fncCheckExistsInsert(ByVal strFileForLog As String, ByVal lstM As List(Of clsURTZ.ClsURTZ.Data_M) _
                                         , ByVal lstBara As List(Of clsURTZ.ClsURTZ.Data_M) _
                                         , ByVal lstT As List(Of clsURTZ.ClsURTZ.Data_T)) _
                                         As Integer
        ' intRecCount carries the existence check: greater than 0 means the slip exists, 0 means
        ' it may be written, below 0 means the check failed.
        Dim intRecCount As Integer
        Dim strResult As String = ""
        Dim strLogMsg As String = ""
        Dim blnOldDenpDeleted As Boolean = False
        Dim blnUpdatePoint As Boolean = False
        Dim strSQL As String

        Dim blnFlag As Boolean
        ' intRecordCount is the return value. It stays -1 unless the slip is written (detail line
        ' count) or found already present (0).
        Dim intRecordCount As Integer
        Dim blnSITZMins As Boolean

        blnFlag = False

        '   見出し情報セット
        intRecordCount = -1

        blnSITZMins = False

        intRecCount = -1

        ' Arrays are sized Count + 1 and filled from index 1, leaving element 0 unused, which is
        ' the 1-based layout gobjURTZ works with; the *_udt_Max values therefore equal the list
        ' counts.
        gobjURTZ.mudtM = New clsURTZ.ClsURTZ.Data_M(lstM.Count) {}
        gobjURTZ.mudtMB = New clsURTZ.ClsURTZ.Data_M(lstBara.Count) {}
        gobjURTZ.mudtT = New clsURTZ.ClsURTZ.Data_T(lstT.Count) {}

        lstM.CopyTo(gobjURTZ.mudtM, 1)
        lstBara.CopyTo(gobjURTZ.mudtMB, 1)
        lstT.CopyTo(gobjURTZ.mudtT, 1)

        With gobjURTZ

            .mintTNMTNO = gintIni端末
            ' Staff is taken from the last total row; with no total rows this reads the unused
            ' element 0.
            .mlngTANTO = gobjURTZ.mudtT(lstT.Count).lngTANTO


            .mintKaisya = gintNowKaisya
            .mstrPGMID = gstrPGMID

            .mintM_udt_Max = gobjURTZ.mudtM.Length - 1
            .mintMB_udt_Max = gobjURTZ.mudtMB.Length - 1
            .mintT_udt_Max = gobjURTZ.mudtT.Length - 1
            .mintM_Raed_Max = 0

            blnOldDenpDeleted = False
            Dim lngKyakuWk As Long
            ' With gint顧客番号除く = 1, the existence check ignores the customer number; the real
            ' number is restored right afterwards so the insert keeps it.
            lngKyakuWk = gobjURTZ.mudtKey.lngKYAKU
            If gint顧客番号除く = 1 Then
                gobjURTZ.mudtKey.lngKYAKU = 0
            End If

            intRecCount = gobjURTZ.FncURTZ_Check(False)

            gobjURTZ.mudtKey.lngKYAKU = lngKyakuWk

            ' When the register matches gintUpdateRegNo and the slip exists, the old slip is
            ' deleted and the new one written in its place. A failed delete turns into a check
            ' failure (-1).
            If gintUpdateRegNo > 0 AndAlso gintUpdateRegNo = gobjURTZ.mudtKey.intREGNO AndAlso intRecCount > 0 Then
                strLogMsg = "    伝票番号=" & gobjURTZ.mudtKey.intDENP.ToString & "    レジ番号=" & gobjURTZ.mudtKey.intREGNO.ToString & "    ﾌｧｲﾙ名=" & strFileForLog
                If DeleteOldDenp(gobjURTZ.mudtKey) Then
                    intRecCount = 0
                    strResult = "○既存伝票削除 成功。"
                    ' blnOldDenpDeleted marks a rewrite, and a rewrite skips the point update
                    ' below.
                    blnOldDenpDeleted = True    'H23.02.15 チェック
                Else
                    strResult = "■既存伝票削除 失敗。"
                    intRecCount = -1
                End If
                Write_Log("CheckExistsInsert", strResult & strLogMsg)
            End If

            If intRecCount = 0 Then
                ' For kind 30, a slip that looks new is still skipped when a deleted kind-99 row
                ' with the same key exists, because the count from this query then takes the
                ' already-exists branch.
                If 30 = gobjURTZ.mudtKey.intKUBN Then
                    strSQL = "select count(*) from urtzt where kaisya={0} and s_date={1} and tenpo={2} and regno={3} and kubn=99 and kyaku={4} and ddate={5} and denp={6} and deldate>0"
                    strSQL = String.Format(strSQL, gintNowKaisya, .mudtKey.intS_DATE, .mudtKey.intTENPO, .mudtKey.intREGNO, .mudtKey.lngKYAKU, .mudtKey.intDDATE, .mudtKey.intDENP)
                    intRecCount = fncExecuteRead(strSQL)
                End If
            End If
        End With


        If intRecCount = 0 Then

            ' KMF updates through gobjURTZ are blocked for every slip written on this path.
            gobjURTZ.mblnKmfUpdate禁止 = True ' 20090905
            '   ポイントを更新することになったよう

            If blnOldDenpDeleted = False Then
                ' Points are applied once, from the first kind-28 total row; DATA13 = 1 skips the
                ' update. A failed update jumps to WRITE_FINISH before the slip is written.
                For Each udtT As clsURTZ.ClsURTZ.Data_T In lstT
                    If udtT.intDKUBN = 28 Then
                        If udtT.DecDATA13 = 1 Then
                            gobjURTZ.mblnKmfUpdate禁止 = True
                        Else
                            blnUpdatePoint = True
                            If Update_KmfPoint(udtT, gobjURTZ.mudtKey) < 0 Then
                                blnFlag = False
                                strResult = "■顧客ﾎﾟｲﾝﾄの更新 失敗。"
                                strLogMsg = "    伝票番号=" & gobjURTZ.mudtKey.intDENP.ToString & "    レジ番号=" & gobjURTZ.mudtKey.intREGNO.ToString & "    ﾌｧｲﾙ名=" & strFileForLog
                                GoTo WRITE_FINISH
                            End If
                        End If
                        Exit For
                    End If
                Next
            End If

            '   ポイント更新

            If gintUserダケシタ = 1 And gobjURTZ.mudtKey.lngKYAKU > 0 Then
                ' With gintUserダケシタ = 1 and a customer, the staff of the first kind-0 total row is
                ' written to the customer record. A failure here also skips the slip write.
                For Each udtT As clsURTZ.ClsURTZ.Data_T In lstT
                    'ユーザーダケシタ用担当者更新
                    If udtT.intDKUBN = 0 Then
                        If Update_KmfTanto(udtT, gobjURTZ.mudtKey) < 0 Then
                            blnFlag = False
                            strResult = "■顧客担当者の更新 失敗。"
                            strLogMsg = "    伝票番号=" & gobjURTZ.mudtKey.intDENP.ToString & "    レジ番号=" & gobjURTZ.mudtKey.intREGNO.ToString & "    ﾌｧｲﾙ名=" & strFileForLog
                            GoTo WRITE_FINISH
                        End If
                        Exit For
                    End If
                Next
            End If

            ' A slip with no detail lines is still written; blnSITZMins tells the insert routine
            ' that there are none.
            If lstM.Count = 0 Then
                ' 明細0件
                blnSITZMins = True
            End If

            blnFlag = gobjURTZ.FncURTZ_Insert_Syori(blnSITZMins)
            ' After a successful write, JUTZT rows are added only for slips of kind 1 or 2. Each
            ' detail row becomes one JUTZT row unless it is skipped below.
            If blnFlag AndAlso gblnWriteJUTZT Then
                Dim udtJUTZT As clsJUTZ.mclsJUTZ.JUTZT
                Dim i As Integer

                Try
                    ' 受注売上共通へ更新
                    For i = 1 To gobjURTZ.mintM_udt_Max

                        udtJUTZT = New clsJUTZ.mclsJUTZ.JUTZT

                        If gobjURTZ.mudtKey.intKUBN = 1 OrElse gobjURTZ.mudtKey.intKUBN = 2 Then      '売上の場合

                            udtJUTZT.intKAISYA = gobjURTZ.mintKaisya            '会社コード
                            udtJUTZT.intS_DATE = gobjURTZ.mudtKey.intS_DATE     '営業年月日
                            udtJUTZT.intTENPO = gobjURTZ.mudtKey.intTENPO       '店舗コード
                            udtJUTZT.intREGNO = gobjURTZ.mudtKey.intREGNO       'レジ台数
                            udtJUTZT.intSEQ = gobjURTZ.mudtKey.intDENP          'シーケンス

                            ' Kind 1 becomes 11 and kind 2 becomes 12 in JUTZT.
                            udtJUTZT.intKUBN = gobjURTZ.mudtKey.intKUBN + 10    '区分     売上=1 -> 11  金銭過不足=2 -> 12

                        Else
                            Continue For

                        End If

                        ' Item lines become kind 1, lines of the gintNebikiBumon department kind
                        ' 4, and lines of the gintUnchinBumon department kind 5. Any other
                        ' department line is not written.
                        If gobjURTZ.mudtM(i).lngJAN > 0 Then
                            udtJUTZT.intMKUBN = 1   '通常商品
                        ElseIf gobjURTZ.mudtM(i).intBUMON = gintNebikiBumon Then
                            udtJUTZT.intMKUBN = 4   '値引
                        ElseIf gobjURTZ.mudtM(i).intBUMON = gintUnchinBumon Then
                            udtJUTZT.intMKUBN = 5   '運賃
                        Else
                            Continue For
                        End If

                        udtJUTZT.lngKYAKU = gobjURTZ.mudtKey.lngKYAKU       '顧客番号
                        udtJUTZT.lngCCD = gobjURTZ.mudtKey.lngCCD           '顧客コード
                        udtJUTZT.intDDATE = gobjURTZ.mudtKey.intDDATE       '伝票日付
                        udtJUTZT.lngDENP = gobjURTZ.mudtKey.intDENP         '伝票番号
                        udtJUTZT.intGYO = gobjURTZ.mudtM(i).intGYO           '業番号
                        udtJUTZT.intBGYO = gobjURTZ.mudtM(i).intBGYO         '分類の場合の業番号
                        udtJUTZT.strSNM = gobjURTZ.mudtM(i).strNAME          '商品名

                        ' Tax and pre-tax sum are slip-level values from the first total row,
                        ' copied into every JUTZT row. For example, DATA3 1100 and DATA10 100 give
                        ' ZEI 100 and KEI 1000.
                        udtJUTZT.decZEI = gobjURTZ.mudtT(1).DecDATA10            '消費税(A)
                        udtJUTZT.decKEI = gobjURTZ.mudtT(1).DecDATA3 - udtJUTZT.decZEI   '税抜計（A)

                        udtJUTZT.intDIKUBN = 0          '伝票区分
                        udtJUTZT.intHSKUBN = 0          '返品売上区分
                        udtJUTZT.strKTANTO = String.Empty
                        udtJUTZT.strMEMO1 = String.Empty
                        udtJUTZT.strMEMO2 = String.Empty
                        udtJUTZT.strMEMO3 = String.Empty
                        udtJUTZT.strMEMO4 = String.Empty

                        '納品先関連項目
                        udtJUTZT.lngNH_KYAKU = 0
                        udtJUTZT.strNH_NM = String.Empty
                        udtJUTZT.strNH_TEL = String.Empty
                        udtJUTZT.strNH_ZIPCD = String.Empty
                        udtJUTZT.strNH_ADDR1 = String.Empty

                        '21.07.15 納品考慮対応
                        udtJUTZT.strNH_ADDR2 = String.Empty
                        udtJUTZT.strNH_ADDR3 = String.Empty

                        '依頼主関連項目
                        udtJUTZT.lngIR_KYAKU = 0
                        udtJUTZT.strIR_NM = String.Empty
                        udtJUTZT.strIR_TEL = String.Empty
                        udtJUTZT.strIR_ZIPCD = String.Empty
                        udtJUTZT.strIR_ADDR1 = String.Empty

                        '21.07.15 納品考慮対応
                        udtJUTZT.strIR_ADDR2 = String.Empty
                        udtJUTZT.strIR_ADDR3 = String.Empty

                        gobjJUTZ.Insert(udtJUTZT)

                    Next

                Catch ex As Exception
                    ' Any exception ends the JUTZT loop and marks the call failed. URTZ rows
                    ' already written by FncURTZ_Insert_Syori are not removed here.
                    blnFlag = False
                    Write_Log("CheckExistsInsert", "受注売上共通TR書込 失敗  " & ex.Message & "  伝票=" & gobjURTZ.mudtKey.intDENP)

                    Exit Try

                End Try

            End If

            If blnFlag Then
                ' On success the return value is the number of detail lines, which is 0 for a slip
                ' without details.
                intRecordCount = lstM.Count

                strResult = "○売上 書込成功。"
                If gobjURTZ.mintM_udt_Max = 0 Then
                    strResult = "★明細ｾﾞﾛ書込成功。"
                End If
                strLogMsg = "    伝票番号=" & gobjURTZ.mudtKey.intDENP.ToString & "    レジ番号=" & gobjURTZ.mudtKey.intREGNO.ToString & "    件数=" & intRecordCount.ToString & "(" & gobjURTZ.mintM_udt_Max.ToString & ")    ﾌｧｲﾙ名=" & strFileForLog

                '顧客マスタの売掛残を更新する商品(売上:mintURI=1、値引:mintNEBIKI=9にS_DATE or 0をセット)(6)   '1999.01.05
                If gblnKMF売掛残 And gobjURTZ.mudtKey.lngKYAKU > 0 Then
                    '売上、値引の取引区分の場合のみ、売掛残を更新。
                    Select Case gobjURTZ.mudtKey.intKUBN
                        ' For a customer slip of kind 1, 2, 11, 12 or 30, the receivable balance
                        ' is recomputed with cls売掛.Get売掛残 and written back. mbln有効 is cleared so
                        ' that only slot 59 is flagged for fnc顧客_変更. Success also sets
                        ' blnUpdatePoint, so fncMakeSKMF runs at the end.
                        Case 1, 2, 11, 12, 30
                            '売掛残
                            '   売上・値引・入金・値引調整よりﾏｽﾀｰ付加情報の売上・入金日を更新。
                            Dim cls売掛 As New Frm売掛.cls売掛(gobjCommDB.mcnnMate)

                            For intI As Integer = 0 To gobjKmf.mbln有効.Length - 1
                                gobjKmf.mbln有効(intI) = False
                            Next

                            gobjKmf.mbln有効(59) = True
                            ''------------------------------------------------------------------------------------------------
                            With gobjKmf.mudtKMF(0)             '顧客マスタ出力ワーク
                                .mintKAISYA = gintNowKaisya
                                .mlngCCD = gobjURTZ.mudtKey.lngCCD
                                .mintTNMTNO = gintIni端末
                                .mstrPGMID = gstrPGMID

                                .mdecURIZAN = cls売掛.Get売掛残(gobjURTZ.mudtKey.lngKYAKU, gobjURTZ.mudtKey.lngCCD, 0)

                            End With

                            If gobjKmf.fnc顧客_変更() Then
                                blnUpdatePoint = True
                                strResult = "○顧客ﾏｽﾀｰ売掛残 更新成功  \" & gobjKmf.mudtKMF(0).mdecURIZAN
                            Else
                                strResult = "■顧客ﾏｽﾀｰ売掛残の更新失敗  "
                            End If

                            Write_Log("CheckExistsInsert", strResult & strLogMsg)

                    End Select

                End If

                '顧客SUBへの売上回数の集計の追加
                If gblnKMFSUB And gobjURTZ.mudtKey.lngCCD > 0 Then

                    ' The customer sub-record is updated by customer code for kinds 1, 2, 11 and
                    ' 12; the outcome is only logged.
                    Select Case gobjURTZ.mudtKey.intKUBN
                        Case 1, 2, 11, 12

                            If gobjKmfSub.fncUpdateVALUE1(gobjURTZ, 0) Then
                                strResult = "○顧客SUBﾏｽﾀｰ 売上個数 更新成功"
                            Else
                                strResult = "■顧客SUBﾏｽﾀｰ 売上個数の更新失敗  "
                            End If

                            Write_Log("CheckExistsInsert", strResult & strLogMsg)
                    End Select

                End If

                ' A loan record is written once, when no URLOAN rows exist for the key and at
                ' least one total row uses a tender in gintUrLoantenderList. Its outcome is only
                ' logged.
                If gintUrLoan = 1 And intRecordCount > 0 Then
                    If CheckExsistUrLoan(gobjURTZ.mudtKey) = 0 Then
                        For Each udtT As clsURTZ.ClsURTZ.Data_T In lstT
                            If gintUrLoantenderList.Contains(udtT.intDKUBN) Then

                                If Insert_UrLoan(lstM, lstT) = 1 Then
                                    gobjCommDB.psbログ出力("○ローン書込成功 伝票番号=" & gobjURTZ.mudtKey.intDENP)
                                Else
                                    gobjCommDB.psbログ出力("■ローン書込失敗 伝票番号=" & gobjURTZ.mudtKey.intDENP)
                                End If

                                Exit For
                            End If
                        Next
                    Else
                        gobjCommDB.psbログ出力("▲ローン 既に存在 伝票番号=" & gobjURTZ.mudtKey.intDENP)
                    End If
                End If

            Else
                strResult = "■売上 書込失敗。"
                strLogMsg = "    伝票番号=" & gobjURTZ.mudtKey.intDENP.ToString & "    レジ番号=" & gobjURTZ.mudtKey.intREGNO.ToString & "    ﾌｧｲﾙ名=" & strFileForLog
            End If
        ElseIf intRecCount < 0 Then
            strResult = "■売上有無ﾁｪｯｸ 失敗。"
            strLogMsg = "    伝票番号=" & gobjURTZ.mudtKey.intDENP.ToString & "    レジ番号=" & gobjURTZ.mudtKey.intREGNO.ToString & "    ﾌｧｲﾙ名=" & strFileForLog
        Else
            intRecordCount = 0
            strResult = "▲売上 既に存在。"
            strLogMsg = "    伝票番号=" & gobjURTZ.mudtKey.intDENP.ToString & "    レジ番号=" & gobjURTZ.mudtKey.intREGNO.ToString & "    ﾌｧｲﾙ名=" & strFileForLog

            If gintUrLoan = 1 And lstM.Count > 0 Then
                If CheckExsistUrLoan(gobjURTZ.mudtKey) = 0 Then
                    For Each udtT As clsURTZ.ClsURTZ.Data_T In lstT
                        If gintUrLoantenderList.Contains(udtT.intDKUBN) Then

                            If Insert_UrLoan(lstM, lstT) = 1 Then
                                gobjCommDB.psbログ出力("○ローン書込成功 伝票番号=" & gobjURTZ.mudtKey.intDENP)
                            Else
                                gobjCommDB.psbログ出力("■ローン書込失敗 伝票番号=" & gobjURTZ.mudtKey.intDENP)
                            End If

                            Exit For
                        End If
                    Next
                Else
                    gobjCommDB.psbログ出力("▲ローン 既に存在 伝票番号=" & gobjURTZ.mudtKey.intDENP)
                End If
            End If
        End If

WRITE_FINISH:
        ' Every path, including the early jumps, writes one result line to the log here.
        Write_Log("CheckExistsInsert", strResult & strLogMsg)

        ' The customer send record is made only after a successful write that also changed points
        ' or the receivable balance.
        If blnFlag And blnUpdatePoint = True Then
            fncMakeSKMF(gobjURTZ.mudtKey)
        End If

        ' The result is shown on the default instance of frmH0103MT.
        With My.Forms.frmH0103MT
            .lblDenp.Text = gobjURTZ.mudtKey.intDENP.ToString
            .lblRegNo.Text = gobjURTZ.mudtKey.intREGNO.ToString
            .lblUriFile.Text = strFileForLog
            .lblUriResult.Text = strResult
        End With

        ' Clearing the caller's lists lets the next slip's first total row set a fresh key.
        lstM.Clear()
        lstBara.Clear()
        lstT.Clear()
        Return (intRecordCount)
    End Function

    '------------------------------------------------------------------------------------------------
    '   【 売上Ｔ SQL作成 】
    Private Function fncMakeInsertSQL(ByVal lstT As List(Of clsURTZ.ClsURTZ.Data_T)) As String

        ' Builds an INSERT for one URTZT row from gobjURTZ's key and the first total row, so lstT
        ' must hold at least one row. GYO is always 1.
        Dim strSQL As String
        strSQL = ""

        '   売上ﾃｰﾌﾞﾙWRITE文作成 
        strSQL = strSQL & " INSERT   INTO  URTZT  ( "
        strSQL = strSQL & "  KAISYA  "
        strSQL = strSQL & " ,S_DATE  "
        strSQL = strSQL & " ,TENPO   "
        strSQL = strSQL & " ,REGNO   "
        strSQL = strSQL & " ,KUBN    "
        strSQL = strSQL & " ,KYAKU   "
        strSQL = strSQL & " ,CCD     "
        strSQL = strSQL & " ,DDATE   "
        strSQL = strSQL & " ,DENP    "
        strSQL = strSQL & " ,GYO     "
        strSQL = strSQL & " ,TANTO   "
        strSQL = strSQL & " ,KYKSO   "
        strSQL = strSQL & " ,UTIME   "
        strSQL = strSQL & " ,DKUBN   "
        strSQL = strSQL & " ,DATA1   "
        strSQL = strSQL & " ,DATA2   "
        strSQL = strSQL & " ,DATA3   "
        strSQL = strSQL & " ,DATA4   "
        strSQL = strSQL & " ,DATA5   "
        strSQL = strSQL & " ,DATA6   "
        strSQL = strSQL & " ,DATA7   "
        strSQL = strSQL & " ,DATA8   "
        strSQL = strSQL & " ,DATA9   "
        strSQL = strSQL & " ,DATA10  "
        strSQL = strSQL & " ,DATA11  "
        strSQL = strSQL & " ,DATA12  "
        strSQL = strSQL & " ,DATA13  "
        strSQL = strSQL & " ,MEMO1         "
        strSQL = strSQL & " ,MEMO2         "
        strSQL = strSQL & " ,SETDATE       "
        strSQL = strSQL & " ,HENDATE       "
        strSQL = strSQL & " ,DELDATE       "
        strSQL = strSQL & " ,KOSDATE       "
        strSQL = strSQL & " ,KOSTIME       "
        strSQL = strSQL & " ,TNMTNO        "
        strSQL = strSQL & " ,PGMID         "

        '   値部分セット
        strSQL = strSQL & "     )  Values (  "

        With gobjURTZ
            strSQL = strSQL & "   " & gintNowKaisya
            strSQL = strSQL & " , " & .mudtKey.intS_DATE.ToString
            strSQL = strSQL & " , " & .mudtKey.intTENPO.ToString
            strSQL = strSQL & " , " & .mudtKey.intREGNO.ToString
            strSQL = strSQL & " , " & .mudtKey.intKUBN.ToString
            strSQL = strSQL & " , " & .mudtKey.lngKYAKU.ToString
            strSQL = strSQL & " , " & .mudtKey.lngCCD.ToString
            strSQL = strSQL & " , " & .mudtKey.intDDATE.ToString
            strSQL = strSQL & " , " & .mudtKey.intDENP.ToString
            strSQL = strSQL & " , 1"
        End With

        With lstT(0)
            strSQL = strSQL & " , " & .lngTANTO.ToString
            strSQL = strSQL & " , " & .intKYKSO.ToString

            strSQL = strSQL & " , " & .intUTIME.ToString
            strSQL = strSQL & " , " & .intDKUBN.ToString
            strSQL = strSQL & " , " & .DecDATA1.ToString
            strSQL = strSQL & " , " & .DecDATA2.ToString
            strSQL = strSQL & " , " & .DecDATA3.ToString
            strSQL = strSQL & " , " & .DecDATA4.ToString
            strSQL = strSQL & " , " & .DecDATA5.ToString
            strSQL = strSQL & " , " & .DecDATA6.ToString
            strSQL = strSQL & " , " & .DecDATA7.ToString
            strSQL = strSQL & " , " & .DecDATA8.ToString
            strSQL = strSQL & " , " & .DecDATA9.ToString
            strSQL = strSQL & " , " & .DecDATA10.ToString
            strSQL = strSQL & " , " & .DecDATA11.ToString
            strSQL = strSQL & " , " & .DecDATA12.ToString
            strSQL = strSQL & " , " & .DecDATA13.ToString
            ' Single quotes in the memos are doubled so the text stays inside its SQL literal.
            strSQL = strSQL & " , '" & Replace(.strMEMO1, "'", "''") & "'"
            strSQL = strSQL & " , '" & Replace(.strMEMO2, "'", "''") & "'"
            ' SETDATE and KOSDATE are today's date as yyyyMMdd digits and KOSTIME is the current
            ' time as HHmmss; HENDATE and DELDATE start at 0.
            strSQL = strSQL & " , " & Format(Today, "yyyyMMdd")
            strSQL = strSQL & " , 0 "
            strSQL = strSQL & " , 0 "
            strSQL = strSQL & " , " & Format(Today, "yyyyMMdd")
            strSQL = strSQL & " , " & Format(Now, "HHmmss")
            strSQL = strSQL & " , " & gintIni端末.ToString
            strSQL = strSQL & " , '" & gstrPGMID & "'"

            strSQL = strSQL & "     ) "
        End With

        Return (strSQL)

    End Function

    '------------------------------------------------------------------------------------------------
    '   【 売上Ｔ 書込 】
    Private Function fncInsertT(ByVal strSQL As String) As Integer

        Dim oraCommand As New OracleCommand()
        Dim lngResult As Integer

        ' Returns -1 when execution throws, after logging the SQL; otherwise returns the row count
        ' from ExecuteNonQuery.
        fncInsertT = -1

        Try
            With oraCommand
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = gobjCommDB.mcnnMate
            End With

            lngResult = oraCommand.ExecuteNonQuery()

        Catch excExcept As Exception
            gobjCommDB.psbログ出力ERR(gstrPGMID, strSQL, Nothing)
            Exit Function

        End Try

        Return (lngResult)

    End Function

    ''' <summary>
    ''' Builds and registers an item record for the code in field 12. With blnFlag False, the record
    ''' is filled from the department in field 10. With True, the record already in
    ''' gobjSYOHN.mudtSYOHN(0) is kept, and only the store, terminal and program fields are set
    ''' before it is registered again.
    ''' </summary>
    Public Function CreateSyohn(ByVal strFields() As String, ByVal blnFlag As Boolean) As Boolean

        Dim blnBumonFind As Boolean
        ' These defaults apply when the department is not found: placeholder names, tax kind 1,
        ' cost rate 0, and tax numbers 1.
        Dim strHINNAME As String = "未登録"
        Dim strHINNM_K As String = "ﾐﾄｳﾛｸ"
        Dim intURITAX As Integer = 1
        Dim intSIRTAX As Integer = 0
        Dim decGENKARITU As Decimal = 0
        Dim intPBAISU As Integer = 1
        Dim intMENKUBN As Integer = 9
        Dim intTAXNO As Integer = 1
        Dim intTAXNO_D As Integer = 1

        ' The business date from field 1 is used as the tax-rate date here, whereas
        ' fncSetMeisaiData passes 0.
        Dim intSDate As Integer = CInt(strFields(1))     '   営業年月日から店舗に変更 97/06/30
        gobjSYOHN.mudtSYOHN(0).mintTENPO = CInt(strFields(2))
        If gintSyohnTenpoLock = 1 Then                                           '>>V.2.26
            gobjSYOHN.mudtSYOHN(0).mintTENPO = 0
        End If

        Dim objTax As cls共通.mclsTAX
        If blnFlag = False Then
            '   部門をマスターから検索。

            '   仮販売：部門情報を上書きへ変更

            gobjBumon.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
            gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
            gobjBumon.mudtBUMON(0).mintCD = CInt(strFields(10))
            blnBumonFind = gobjBumon.fnc部門_get()
            If blnBumonFind Then

                '   ０６：部門ﾏｽﾀｰ
                strHINNAME = gobjBumon.mudtBUMON(0).mstrNM
                strHINNM_K = gobjBumon.mudtBUMON(0).mstrKANA
                ' With gint緊急登録商品の税区分設定元 = 0, the tax kind comes from the department; any other
                ' value takes field 15. When the department is missing, only the value 1 takes
                ' field 15, and the others keep the default 1.
                If gint緊急登録商品の税区分設定元 = 0 Then
                    intURITAX = gobjBumon.mudtBUMON(0).mintURITAX
                Else
                    intURITAX = CInt(strFields(15))
                End If

                intSIRTAX = gobjBumon.mudtBUMON(0).mintSIRTAX

                decGENKARITU = gobjBumon.mudtBUMON(0).mdecGENKARITU
                ' The same fallback as in fncSetMeisaiData: a zero department rate is replaced by
                ' the recent cost ratio from Get原価率.
                If decGENKARITU = 0 Then
                    decGENKARITU = Get原価率(gobjBumon.mudtBUMON(0).mintCD, strFields(2))
                End If
                intPBAISU = gobjBumon.mudtBUMON(0).mintPBAISU
                intMENKUBN = gobjBumon.mudtBUMON(0).mintMENKUBN
                intTAXNO = gobjBumon.mudtBUMON(0).EffectiveTaxNo1
                intTAXNO_D = gobjBumon.mudtBUMON(0).EffectiveTaxNoD
            Else
                If gint緊急登録商品の税区分設定元 = 1 Then
                    intURITAX = CInt(strFields(15))
                End If
            End If

            With gobjSYOHN.mudtSYOHN(0)
                .mintKAISYA = gintNowKaisya
                .mlngCD = CLng(strFields(12))
                .mlngSCD = .mlngCD
                .mstrNM = strHINNAME             '   １２：商品名（漢字）
                .mstrKANA = strHINNM_K           '   １２：商品名（ｶﾅ）
                .mintBUMON = CInt(strFields(10)) '   １２：部門1
                ' The maker code is derived from the item code by GetMakerFromJan.
                .mintMAKER = GetMakerFromJan(.mlngCD) '   １２：部門1 H20.08.29
                .mintURITAX = intURITAX          '   １３：課税区分？
                .mintSIRTAX = intSIRTAX          '   １３：課税区分？
                .mintPBAISU = intPBAISU
                .mintMIX = CInt(strFields(13))   '   １４：M区分
                .mlngTANTO = CLng(strFields(9))  '   ？１５：担当者
                .mintTAXNO = intTAXNO
                ' More than 45 fields lets field 45 override the department's tax number.
                If 45 < strFields.Length Then
                    .mintTAXNO = CInt(strFields(45))
                End If
                .mdecUKIN = CDec(strFields(17))
                .mdecUKINS = CDec(strFields(18))

                If gblnPosUKIN AndAlso strFields.Length > 31 Then
                    .mdecUKIN = CDec(strFields(30))
                    .mdecUKINS = CDec(strFields(31))
                End If

                ' Cost uses the price after the POS override; for example, 1000 at rate 65 gives
                ' 650, rounded with gint端数処理.
                .mdecDKIN = .mdecUKIN * decGENKARITU / 100
                .mdecDKIN = fncRound(.mdecDKIN, 0, gint端数処理)
                .mintTAXNO_D = intTAXNO_D

                Dim taxInfo As clsTAXMF.TaxInfo = gobjTaxmf.GetTaxInfo(intTAXNO_D, intSDate)
                Dim decTAXRATE As Decimal = 0
                If taxInfo Is Nothing Then
                    Write_Log("fncGet税込額", "▲税率の取得失敗。 税率 = 0")
                Else
                    decTAXRATE = taxInfo.RITU
                End If
                objTax = New cls共通.mclsTAX
                .mdecDKINS = objTax.GetPriceWithTax(.mdecDKIN, decTAXRATE, 0, gint端数処理)

                If intSIRTAX = 2 Then       '非課税（仕入）
                    .mdecDKINS = .mdecDKIN
                End If

                ' The POS cost override here needs neither blnFromPos nor a field 39 check. The
                ' reversal under gblnPosDKIN_RightToLeft works as in fncSetMeisaiData.
                If gblnPosDKIN AndAlso strFields.Length > 41 Then
                    Dim decDKIN As Decimal
                    If gblnPosDKIN_RightToLeft Then
                        Dim strNumber As String = strFields(41).PadLeft(6, "0"c)
                        Dim Number() As Char = strNumber.ToCharArray()
                        Array.Reverse(Number)
                        decDKIN = CDec(New String(Number))
                    Else
                        decDKIN = CDec(strFields(41))
                    End If

                    Select Case gintPosDKIN_TAXKUBN
                        Case 0    '出力データは税込み額なので必要なし
                            .mdecDKIN = decDKIN
                            .mdecDKINS = objTax.GetPriceWithTax(decDKIN, decTAXRATE, 0, gint端数処理)

                        Case 1    '出力データは税抜き額なので税込み額を再計算する
                            .mdecDKIN = objTax.GetPriceWithoutTax(decDKIN, decTAXRATE, 0, gint端数処理)
                            .mdecDKINS = decDKIN

                        Case 2    '原価はすべて同額
                            .mdecDKIN = decDKIN
                            .mdecDKINS = decDKIN
                    End Select
                End If

                .mintMENKUBN = intMENKUBN
            End With

        End If

        gobjSYOHN.mudtSYOHN(0).mintTNMTNO = gintIni端末
        gobjSYOHN.mudtSYOHN(0).mstrPGMID = gstrPGMID
        ' Every record registered here gets mintKINKYU 4, along with the terminal and program
        ' stamps.
        gobjSYOHN.mudtSYOHN(0).mintKINKYU = 4
        With gobjSYOHN
            .mintKaisya = gintNowKaisya
            .mintTenpo = gobjSYOHN.mudtSYOHN(0).mintTENPO
            .mlngCd = gobjSYOHN.mudtSYOHN(0).mlngCD

            '   以下仮対応  98.01.19
            .mlngSyohnPR_TANTO = CLng(strFields(9))    'P-R担当者
            .mintSyohnPR_Mode = 3                      '0」：削除、仮削除、「1」：取消、「2」：変更、「3」新規
            '   また、削除の場合にも送信処理を行います。
            '   「3」は変更(新規)するために必要な仮対応
            '   (以前は削除を一旦行い、その後変更(新規)）
        End With

        ' Any existing record with the same key is deleted first, and the delete result is not
        ' checked, so a missing record does not stop the insert. The item send step runs only when
        ' the insert succeeds, and its result becomes the return value.
        gobjSYOHN.fnc商品_削除()
        gobjSYOHN.mintSyohnPR_Mode = 1      ' 新規
        CreateSyohn = gobjSYOHN.fnc商品_新規()
        If CreateSyohn Then
            CreateSyohn = gobjSYOHN.Fnc送信商品ファイル処理(1)
        End If

    End Function

    Public Function GetMakerFromJan(ByVal lngJan As Long) As Integer

        '   メーカーを商品コードから作成

        Dim intMAKER As Integer = 0

        ' Four code ranges, each with an exclusive lower bound, map to a maker number by dropping
        ' trailing digits and a leading prefix. 49123456 gives Int(491234.56) = 491234, Mod 490000
        ' = 1234. 4901234567894 gives 4901234 Mod 4900000 = 1234. 4501234567890 gives 4501234 Mod
        ' 4500000 = 1234.
        If lngJan > 49000000 And lngJan <= 49999999 Then            '13桁書式対応 H20.08.29
            intMAKER = Int(lngJan / 100) Mod 490000
        ElseIf lngJan > 4900000000000 And lngJan <= 4999999999999 Then
            intMAKER = Int(lngJan / 1000000) Mod 4900000
        ElseIf lngJan > 4500000000000 And lngJan <= 4559999999999 Then
            intMAKER = Int(lngJan / 1000000) Mod 4500000
        ElseIf lngJan > 4560000000000 And lngJan <= 4599999999999 Then
            ' The last range keeps more digits: 4569876543210 gives Int(456987654.321) =
            ' 456987654, Mod 450000000 = 6987654. Codes outside all four ranges give 0.
            intMAKER = Int(lngJan / 10000) Mod 450000000

        End If

        Return (intMAKER)

    End Function

    Public Function Get原価率(ByVal intBumon As Integer, _
                               ByVal strTenpo As String) As Decimal

        '   特定の部門の前月度の原価率を抽出(ﾒﾆｭｰや部門ﾏｽﾀｰで設定されない場合)

        Dim rec As OracleDataReader
        Dim oraCommand As New OracleCommand()
        Dim decSUM_DEKI As Decimal = 0
        Dim decSUM_UEKI As Decimal = 0
        Dim strSQL As String = ""
        ' The configured default rate is returned when no sales are found or the query fails.
        Dim decGENKA As Decimal = gdec原価率初期値
        Dim strDateFrom As String

        '   ２ヶ月前の日付を求める

        strDateFrom = Today.AddMonths(-2).ToString("yyyyMMdd")


        ' Sums the cost and selling totals of one department and store, from two months before
        ' today up to today. Only kind-1 rows with MKUBN 0, BGYO 0, TOKUBAI 0 and DELDATE 0 count.
        ' Dates compare as yyyyMMdd numbers.
        strSQL = strSQL & " select"
        strSQL = strSQL & " NVL(SUM(DKEI), 0 ) as SUM_DEKI"
        strSQL = strSQL & ",NVL(SUM(UKEI), 0 ) as SUM_UEKI"
        strSQL = strSQL & " from SITZM"
        strSQL = strSQL & " where KAISYA = " & gintNowKaisya.ToString
        strSQL = strSQL & "  and TENPO = :TENPO"
        strSQL = strSQL & "  and BUMON = " & intBumon.ToString
        strSQL = strSQL & "  and S_DATE between " & strDateFrom & " and " & Format(Today, "yyyyMMdd")
        strSQL = strSQL & "  and KUBN = 1"
        strSQL = strSQL & "  and MKUBN = 0"
        strSQL = strSQL & "  and BGYO = 0"
        strSQL = strSQL & "  and TOKUBAI = 0"
        strSQL = strSQL & "  and DELDATE = 0"

        With oraCommand
            .CommandType = CommandType.Text
            .CommandText = strSQL
            .Connection = gobjCommDB.mcnnMate
            ' Only the store is bound as a parameter; company and department are written into the
            ' SQL text.
            .Parameters.Add("TENPO", strTenpo)
        End With

        rec = Nothing

        Try

            rec = oraCommand.ExecuteReader

            With rec
                If .Read() Then
                    decSUM_DEKI = CDec(.Item(0))     '(DKEI)の集計値
                    decSUM_UEKI = CDec(.Item(1))     '(UKEI)の集計値
                Else
                End If
            End With

        Catch excExcept As Exception
            Write_Log("Get原価率", "■SqlRead Failure  SQL = " & strSQL & "  " & excExcept.Message)
            Exit Try
        End Try

        If Not rec Is Nothing Then
            rec.Close()
            rec.Dispose()
        End If

        oraCommand.Dispose()

        If decSUM_UEKI <> 0 Then
            ' The rate is cost over sales as a percentage, rounded to 2 places; for example, 70000
            ' cost on 100000 sales gives 70.00.
            decGENKA = fncRound((decSUM_DEKI / decSUM_UEKI) * 100, 2, 0)
        End If

        Get原価率 = decGENKA

    End Function

    Public Function CheckCreateFlagSyohn() As Boolean

        '商品を作成する場合 False         20140326 Ver xx.xx
        '       30: 商品を登録する（商品ｺﾝﾄﾛｰﾙ）
        '       43: 送信商品ファイルにより商品作成

        Dim blnReturn As Boolean = True

        ' Defaults to True. Only an entry under main 999, sub 43 for gintIni会社 with VALUE1 equal
        ' to 1 turns it False; a missing entry keeps True.
        CheckCreateFlagSyohn = True

        With gobjSName.mudtSNAME(0)
            .mintKAISYA = gintIni会社
            .mintMAIN = 999
            .mlngSUB = 43
        End With
        blnReturn = gobjSName.fncその他名_get()

        If blnReturn And CInt(gobjSName.mudtSNAME(0).mdecVALUE1) = 1 Then
            CheckCreateFlagSyohn = False
        End If

    End Function

    Public Function CheckUpdateFlagSyohn() As Boolean

        '商品を作成する場合 True         20140326 Ver xx.xx
        '       29: まだ存在しないコードは商品ﾏｽﾀｰに追加・更新する

        Dim blnReturn As Boolean = False

        ' The opposite default: the result is False unless the entry under main 999, sub 29 exists
        ' with VALUE1 equal to 1.
        With gobjSName.mudtSNAME(0)
            .mintKAISYA = gintIni会社
            .mintMAIN = 999
            .mlngSUB = 29
        End With
        blnReturn = gobjSName.fncその他名_get()

        If blnReturn And CInt(gobjSName.mudtSNAME(0).mdecVALUE1) = 1 Then
            CheckUpdateFlagSyohn = True
        End If

    End Function

    Private Function fncMakeSKMF(ByVal udtKey As clsURTZ.ClsURTZ.Data_Key) As Boolean

        Dim blnFlag As Boolean

        ' Keys the customer record by the slip's customer number, then calls Fnc送信顧客ファイル処理 with
        ' argument 1; the result is logged and returned.
        With gobjKmf.mudtKMF(0)
            .mintKAISYA = gintNowKaisya
            .mlngCD = udtKey.lngKYAKU
        End With

        blnFlag = gobjKmf.Fnc送信顧客ファイル処理(1)
        If blnFlag Then
            Write_Log("fncMakeSKMF", "○SKMF Insert Success 顧客CD=" & udtKey.lngKYAKU.ToString)
        Else
            Write_Log("fncMakeSKMF", "■SKMF Insert Failure 顧客CD=" & udtKey.lngKYAKU.ToString)
        End If

        Return (blnFlag)

    End Function

    Private Function UpdateSyohnUKIN(ByVal strFields() As String) As Boolean

        Dim blnFlag As Boolean
        Dim intI As Integer

        With gobjSYOHN
            ' Clears every update flag and sets only slots 33 and 34, so fnc商品_変更 receives just
            ' the two selling prices as flagged.
            For intI = 0 To .mbln有効.Length - 1
                .mbln有効(intI) = False
            Next
            .mbln有効(33) = True    '売単価更新
            .mbln有効(34) = True    '売単価（税抜）更新
        End With


        '   商品金額更新
        With gobjSYOHN.mudtSYOHN(0)     '商品基本情報ﾜｰｸへのｾｯﾄ
            .mintKAISYA = gintNowKaisya     '会社コ-ドセット
            ' The key uses field 2 as the store and field 12 as the code. Prices follow the same
            ' field 17/18 or 30/31 rule as the detail row.
            .mintTENPO = CInt(strFields(2)) '店舗コードセット(特売時登録の見易さの為)
            .mlngCD = CLng(strFields(12))    '明細商品ｺｰﾄﾞ
            .mintTNMTNO = gintIni端末
            .mstrPGMID = gstrPGMID

            '   売単価・原単価更新
            .mdecUKINS = CDec(strFields(18))         '  売単価(税抜)ｾｯﾄ
            .mdecUKIN = CDec(strFields(17))          '  売単価セット

            If gblnPosUKIN AndAlso 31 < strFields.Length Then
                .mdecUKIN = CDec(strFields(30))
                .mdecUKINS = CDec(strFields(31))
            End If
        End With

        gobjSYOHN.mlngSyohnPR_TANTO = CLng(strFields(9))  'P-R担当者
        gobjSYOHN.mintSyohnPR_Mode = 2                  '「2」：変更
        ' A failed update is logged with the item code and returned as False.
        blnFlag = gobjSYOHN.fnc商品_変更()

        If blnFlag = False Then
            Write_Log("UpdateSyohnUKIN", "■SYOHN UPDATE Failure CD=" & strFields(12))
        End If

        Return blnFlag

    End Function

    Private Function Get国籍Code(ByVal strMEM_STATE As String) As Integer

        Dim rec As OracleDataReader
        Dim oraCommand As New OracleCommand()
        Dim intCODE As Integer = 0
        Dim strSQL As String = ""

        ' Reads the sub code of the main-57 entry whose name equals the given text. No row, a read
        ' failure or a null sub all give 0.
        strSQL = strSQL & " select nvl(SUB, 0) as MEN_STATE_CD from SNAME"
        strSQL = strSQL & " where KAISYA = " & gintNowKaisya.ToString
        strSQL = strSQL & "   and MAIN = 57"
        strSQL = strSQL & "   and NM = :NM"

        With oraCommand
            .CommandType = CommandType.Text
            .CommandText = strSQL
            .Connection = gobjCommDB.mcnnMate
            .Parameters.Add("NM", strMEM_STATE)
        End With

        rec = Nothing

        Try

            rec = oraCommand.ExecuteReader

            With rec
                If .Read() Then
                    intCODE = CInt(.Item(0))
                Else
                End If
            End With

        Catch excExcept As Exception
            Write_Log("Get国籍Code", "■SqlRead Failure  SQL = " & strSQL & "  " & excExcept.Message)
            Exit Try
        End Try

        If Not rec Is Nothing Then
            rec.Close()
            rec.Dispose()
        End If

        oraCommand.Dispose()

        Return (intCODE)

    End Function

    Private Function DeleteOldDenp(ByVal udtKey As clsURTZ.ClsURTZ.Data_Key) As Boolean

        ' A separate clsURTZ instance loads and deletes the old slip, so gobjURTZ keeps the new
        ' slip that is about to be written.
        Dim Wk As New clsURTZ.ClsURTZ
        Wk.mcnnMate = gobjCommDB.mcnnMate
        Wk.mobjcommDB = gobjCommDB
        Wk.mintKaisya = gintNowKaisya

        With Wk
            .mudtKey.intS_DATE = udtKey.intS_DATE     '   営業年月日
            .mudtKey.intTENPO = udtKey.intTENPO       '   店舗
            .mudtKey.intREGNO = udtKey.intREGNO       '   レジＮＯ（台数）
            .mudtKey.intKUBN = udtKey.intKUBN         '   取引区分
            .mudtKey.lngKYAKU = udtKey.lngKYAKU       '   客コード
            .mudtKey.intDDATE = udtKey.intDDATE       '   伝票日付
            .mudtKey.intDENP = udtKey.intDENP         '   伝票番号
        End With

        ' The stored slip is loaded first; if loading fails, nothing is deleted and False is
        ' returned.
        DeleteOldDenp = Wk.FncURTZ_DATA_Get()

        If DeleteOldDenp Then
            Dim i As Integer
            ' Each loaded row's current item, quantity and totals are copied into its _Old fields
            ' before the delete call receives the rows.
            For i = 0 To Wk.mudtM.Length - 1
                With Wk.mudtM(i)
                    .lngJan_Old = .lngJAN
                    .decZKOSU_Old = .decKOSU
                    .decZDKEI_Old = .decDKEI
                    .decZUKEI_Old = .decUKEI
                End With
            Next
            With Wk
                .mintTNMTNO = gintIni端末
                .mintKaisya = gintNowKaisya
                .mstrPGMID = gstrPGMID

                .mintM_udt_Max = .mudtM.Length - 1
                .mintT_udt_Max = .mudtT.Length - 1
                .mintM_Raed_Max = .mintM_udt_Max
            End With

            DeleteOldDenp = Wk.FncURTZ_Delete_Syori(True)

        End If

        ' When JUTZT writing is on, the JUTZT rows of a kind 1 or 2 slip are deleted too. An
        ' exception there turns the result False, which fncCheckExistsInsert treats as a failed
        ' check.
        If DeleteOldDenp AndAlso gblnWriteJUTZT Then
            Try
                Select Case udtKey.intKUBN
                    Case 1, 2
                        gobjJUTZ.Delete(gintNowKaisya, udtKey.intS_DATE, udtKey.intTENPO, udtKey.intREGNO, udtKey.intDENP)

                End Select

            Catch ex As Exception
                DeleteOldDenp = False
                Write_Log("DeleteOldDenp", "既存受注売上共通TR削除 失敗  " & ex.Message & "  伝票=" & udtKey.intDENP)

                Exit Try
            End Try
        End If

        Wk = Nothing

    End Function

    Private Sub Set_特売原価(ByVal strFields() As String, ByRef udtSyohn As clsSYOHN.mclsSYOHN.Data)

        Dim rec As OracleDataReader
        Dim oraCommand As New OracleCommand()
        Dim strSQL As New System.Text.StringBuilder
        Dim intBumon As Integer

        rec = Nothing

        ' Reads the special-sale cost pair for the line's store, its special-sale code (field 14)
        ' and its item code. With no row, the record keeps its costs.
        strSQL.AppendLine(" select ")
        strSQL.AppendLine("   nvl(DKIN,  0) as DKINN ")
        strSQL.AppendLine("  ,nvl(DKINS, 0) as DKINS ")
        strSQL.AppendLine(" from TOKBI ")
        strSQL.AppendLine(" where KAISYA = " & gintNowKaisya)
        strSQL.AppendLine("   and TENPO  = " & CInt(strFields(2)))
        strSQL.AppendLine("   and CD    = " & CInt(strFields(14)))
        strSQL.AppendLine("   and JAN    = " & CLng(strFields(12)))

        Try

            With oraCommand
                .CommandType = CommandType.Text
                .CommandText = strSQL.ToString
                .Connection = gobjCommDB.mcnnMate
            End With

            rec = oraCommand.ExecuteReader

            With rec
                If .Read() Then
                    udtSyohn.mdecDKIN = CDec(.Item("DKINN"))
                    udtSyohn.mdecDKINS = CDec(.Item("DKINS"))

                    ' Unless field 15 is 2, equal costs are taken as a taxed value and the pre-tax
                    ' cost is recomputed with fncGet税抜額, using the record's department or field 10
                    ' when that is 0. For example, with both costs at 1100, only DKIN changes.
                    If CInt(strFields(15)) <> 2 Then                '非課税（販売）
                        If udtSyohn.mdecDKIN = udtSyohn.mdecDKINS Then
                            intBumon = udtSyohn.mintBUMON            '[H20.02.13] 特売時商品の部門を参照させる
                            If intBumon = 0 Then
                                intBumon = CInt(strFields(10))
                            End If
                            udtSyohn.mdecDKIN = fncGet税抜額(udtSyohn.mdecDKINS, gint端数処理, intBumon)
                        End If
                    End If
                Else
                End If
            End With

        Catch excExcept As Exception
            Write_Log("Set_特売原価", "■SqlRead Failure  SQL = " & strSQL.ToString & "  " & excExcept.Message)
            Exit Try
        End Try

        ' The reader and the command are released whether or not the read failed.
        If Not IsNothing(rec) Then
            rec.Close()
            rec.Dispose()
        End If

        oraCommand.Dispose()

    End Sub

    Private Function Update_KmfPoint(ByVal udtT As clsURTZ.ClsURTZ.Data_T, ByVal udtKey As clsURTZ.ClsURTZ.Data_Key) As Integer

        Dim decPoint As Decimal
        Dim strUPDATE As String = ""

        ' The change is DATA2 + DATA3 + DATA4 and is written as arithmetic in the SQL text. For
        ' example, 10, 0 and -15 give -5 and the text "POINT = POINT -5", while 5 gives "POINT =
        ' POINT + 5".
        decPoint = udtT.DecDATA2 + udtT.DecDATA3 + udtT.DecDATA4

        strUPDATE = " update KMF set"

        ' ポイントの加減算
        If decPoint < 0 Then
            '数値にマイナスがついている場合加算となる
            strUPDATE = strUPDATE & "   POINT = POINT " & decPoint.ToString
        Else
            strUPDATE = strUPDATE & "   POINT = POINT + " & decPoint.ToString
        End If

        strUPDATE = strUPDATE & " ,HENDATE = " & Format(Today, "yyyyMMdd")
        strUPDATE = strUPDATE & " ,KOSDATE = " & Format(Today, "yyyyMMdd")
        strUPDATE = strUPDATE & " ,KOSTIME = " & Format(Now, "HHmmss")

        strUPDATE = strUPDATE & " ,PGMID = 'H0103MT'"

        strUPDATE = strUPDATE & " where KAISYA = " & gintNowKaisya
        ' Rows are matched by company and customer code. The fncExecuteNonQuery result goes back
        ' to the caller, which treats a value below 0 as failure.
        strUPDATE = strUPDATE & "  and CCD = " & udtKey.lngCCD

        Update_KmfPoint = fncExecuteNonQuery(strUPDATE)

    End Function

    Private Function Update_KmfTanto(ByVal udtT As clsURTZ.ClsURTZ.Data_T, ByVal udtKey As clsURTZ.ClsURTZ.Data_Key) As Integer
        Dim strUPDATE As String = ""

        strUPDATE = " update KMF set"

        ' Sets the customer's staff to the total row's staff, matched by company and customer
        ' code, with the same date, time and program stamps as the point update.
        strUPDATE = strUPDATE & "  TANTO = " & udtT.lngTANTO.ToString
        strUPDATE = strUPDATE & " ,HENDATE = " & Format(Today, "yyyyMMdd")
        strUPDATE = strUPDATE & " ,KOSDATE = " & Format(Today, "yyyyMMdd")
        strUPDATE = strUPDATE & " ,KOSTIME = " & Format(Now, "HHmmss")
        strUPDATE = strUPDATE & " ,PGMID = 'H0103MT'"

        strUPDATE = strUPDATE & " where KAISYA = " & gintNowKaisya
        strUPDATE = strUPDATE & "  and CCD = " & udtKey.lngCCD

        Update_KmfTanto = fncExecuteNonQuery(strUPDATE)

    End Function

    Public Function Insert_UrLoan(ByVal lstM As List(Of clsURTZ.ClsURTZ.Data_M) _
                                  , ByVal lstT As List(Of clsURTZ.ClsURTZ.Data_T)) _
                                  As Integer

        ' Starts at -1, so an empty lstM writes nothing, skips the tender rows, and ends in a
        ' rollback that returns -1.
        Dim intINSERTRet As Integer = -1

        Dim udtURLOAN As New clsURLOAN(gobjCommDB)

        Dim udtItem As New clsURLOAN.Item

        udtItem.udtKey.intKAISYA = gintNowKaisya
        udtItem.udtKey.intS_DATE = gobjURTZ.mudtKey.intS_DATE
        udtItem.udtKey.intTENPO = gobjURTZ.mudtKey.intTENPO
        udtItem.udtKey.intREGNO = gobjURTZ.mudtKey.intREGNO
        udtItem.udtKey.intKUBN = gobjURTZ.mudtKey.intKUBN
        udtItem.udtKey.lngKYAKU = gobjURTZ.mudtKey.lngKYAKU
        udtItem.udtKey.intDENP = gobjURTZ.mudtKey.intDENP

        gobjCommDB.pfcGetSysdate()

        ' All rows go into one transaction, which is committed only when the last insert returned
        ' 1.
        Dim objTran As OracleTransaction = gobjCommDB.mcnnMate.BeginTransaction()

        ' 書込み処理
        For Each udtM As clsURTZ.ClsURTZ.Data_M In lstM

            udtItem.intGYO = udtM.intGYO
            udtItem.intBUMON = udtM.intBUMON
            udtItem.strBUMON_NM = fncGetNM_MyTable(gdtbBUMON, udtItem.intBUMON)
            udtItem.lngJAN = udtM.lngJAN
            ' Item lines use their own name; department lines use the department name from
            ' gdtbBUMON.
            udtItem.strSYOHN_NM = If(udtItem.lngJAN > 0, udtM.strNAME, udtItem.strBUMON_NM)
            udtItem.strMEMO1 = ""
            udtItem.strMEMO2 = ""
            udtItem.intSTRDATE = udtItem.udtKey.intS_DATE
            udtItem.intENDDATE = 0

            ' Both amounts are the taxed sold amount converted by CInt, which rounds halves to
            ' even, so 100.5 becomes 100.
            udtItem.intURKEI = CInt(udtM.decURKES)
            udtItem.intLKEI = CInt(udtM.decURKES)
            udtItem.intMKEI = 0
            udtItem.intMKAI = 0
            udtItem.intBKEI = 0
            udtItem.intBKAI = 0
            udtItem.intTNMTNO = gintIni端末
            udtItem.strPGMID = gstrPGMID

            intINSERTRet = udtURLOAN.Insert(udtItem, objTran)
            If intINSERTRet <> 1 Then
                Exit For
            End If

        Next

        ' 支払手段の書込み
        If intINSERTRet = 1 Then
            For Each udtT As clsURTZ.ClsURTZ.Data_T In lstT
                If gintUrLoantenderList.Contains(udtT.intDKUBN) Then
                    ' Tender rows reuse the key with kind 99, put the tender code in GYO and the
                    ' tender amount DATA1 in URKEI; the first failed insert stops the loop.
                    udtItem.udtKey.intKUBN = 99
                    udtItem.intGYO = udtT.intDKUBN  '-- 申し送りより
                    udtItem.intBUMON = 0
                    udtItem.strBUMON_NM = ""
                    udtItem.lngJAN = 0
                    udtItem.strSYOHN_NM = ""
                    udtItem.strMEMO1 = ""
                    udtItem.strMEMO2 = ""
                    udtItem.intSTRDATE = 0
                    udtItem.intENDDATE = 0
                    udtItem.intURKEI = CInt(udtT.DecDATA1)
                    udtItem.intLKEI = 0
                    udtItem.intMKEI = 0
                    udtItem.intMKAI = 0
                    udtItem.intBKEI = 0
                    udtItem.intBKAI = 0
                    udtItem.intTNMTNO = gintIni端末
                    udtItem.strPGMID = gstrPGMID

                    intINSERTRet = udtURLOAN.Insert(udtItem, objTran)
                    If intINSERTRet <> 1 Then
                        Exit For
                    End If
                End If
            Next
        End If

        ' 実行結果に応じてコミットしたり、ロールバックしたり
        If intINSERTRet = 1 Then
            objTran.Commit()
        Else
            objTran.Rollback()
        End If

        Return intINSERTRet

    End Function

    Private Function CheckExsistUrLoan(ByVal udtKey As clsURTZ.ClsURTZ.Data_Key) As Integer

        Dim rec As OracleDataReader
        Dim oraCommand As OracleCommand
        Dim intCount As Integer = 0
        ' Counts URLOAN rows for the slip key. A read failure is logged and leaves the count at 0,
        ' which callers read as no rows.
        Dim strSQL As String = "select count(*) from URLOAN"

        strSQL = strSQL & " where KAISYA = " & gintNowKaisya.ToString
        strSQL = strSQL & "  and S_DATE = " & udtKey.intS_DATE.ToString
        strSQL = strSQL & "  and TENPO = " & udtKey.intTENPO
        strSQL = strSQL & "  and REGNO = " & udtKey.intREGNO.ToString
        strSQL = strSQL & "  and KUBN = " & udtKey.intKUBN
        strSQL = strSQL & "  and KYAKU = " & udtKey.lngKYAKU
        strSQL = strSQL & "  and DENP = " & udtKey.intDENP.ToString

        oraCommand = New OracleCommand()
        rec = Nothing

        Try

            With oraCommand
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = gobjCommDB.mcnnMate
            End With

            rec = oraCommand.ExecuteReader

            With rec
                If .Read() Then
                    intCount = CInt(.Item(0))
                End If
            End With

        Catch excExcept As Exception
            Write_Log("CheckGYO_UrLoan", "■SqlRead Failure  SQL = " & strSQL & "  " & excExcept.Message)
        End Try

        If Not rec Is Nothing Then
            rec.Close()
            rec.Dispose()
        End If

        oraCommand.Dispose()

        Return (intCount)

    End Function

End Module
