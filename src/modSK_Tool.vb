' Helper functions that issue or look up product data through shared global data objects. Each one
' sets the current company number and its keys on an object before calling that object's check
' method. New label JAN codes come from a sequence, product existence is mapped to 1 or 2, and
' size and item-category names are read from the SName object.
Option Strict On
Option Explicit On


Imports clsSNAME.clsSNAMEConst
Imports clsBUMON.clsBUMONConst

Module modSK_Tool

  Public Function fncGetNewJAN() As Long
    Dim mlng新JAN As Long = 0

    'Label用999シーケンス発番処理(0～999で)
    gobjCommDB.pfcGetLabelSEQ_999()

    ''登録済みチェック
    gobj共通JAN.mlngInJAN = 210000000000 + gobjCommDB.mintLabelSEQ_999
    ' The candidate is 210000000000 plus the sequence, so sequence 42 gives 210000000042;
    ' mlngOutJAN is taken only when the check succeeds, and otherwise 0 is returned.
    If gobj共通JAN.fncＪＡＮ_Chk_Add = True Then
      mlng新JAN = gobj共通JAN.mlngOutJAN
    End If

    ''新しい商品CDが取得できない場合は、各種不備があるためメニューに戻す
    fncGetNewJAN = mlng新JAN

  End Function

  ''' <summary>
  ''' JAN存在チェック
  ''' </summary>
  ''' <param name="intTenpo">店舗コード</param>
  ''' <param name="lngJAN">チェックするJANコード</param>
  ''' <returns>1:存在する
  ''' 2:存在しない
  ''' </returns>
  Public Function fncGetJAN_Flag(ByVal intTenpo As Integer, ByVal lngJAN As Long) As Integer

    gobjSYOHN.mintKaisya = gintNowKaisya
    gobjSYOHN.mintTenpo = intTenpo
    gobjSYOHN.mlngCd = lngJAN

    ' Any result other than True, including not found, maps to 2.
    If gobjSYOHN.fncSyohn_Check = True Then
      Return 1
    Else
      Return 2
    End If

  End Function

  ''' <summary>
  ''' サイズ名称の戻し
  ''' </summary>
  Public Function fncGetSIZE_NM(ByVal intSIZEKUBN As Integer, ByVal intSIZENO As Integer, _
                   Optional intBUMON As Integer = 0) As String


    'Sname
    Dim mintSIZEKUBN As Integer = intSIZEKUBN

    ''//	Sname.bytSize_Name(-12 FROM 1 TO 3)
    ''//　Snameに応じたサイズキー先頭NO
    Dim mintSIZEMAX As Integer = 10

    ' A positive department code replaces intSIZEKUBN with that department's size category; an
    ' unknown department ends the lookup with an empty string.
    If 0 < intBUMON Then

      ' ReDim without Preserve leaves one fresh element to hold the department lookup key.
      ReDim gobjBumon.mudtBUMON(0)
      gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
      gobjBumon.mudtBUMON(0).mintCD = intBUMON
      If gobjBumon.fnc部門_get = True Then
        mintSIZEKUBN = gobjBumon.mudtBUMON(0).mintSIZEKUBN
      Else
        'データが無い場合""
        Return ""
      End If

    End If

    With gobjSName
      .mintKaisya = gintNowKaisya
      .mintMain = mintSIZEKUBN
      .mlngSub = intSIZENO
    End With

    ' A match returns the name cut by fncTrimByteSize to the limit of 10 held in mintSIZEMAX.
    If gobjSName.fncSname_Check = True Then
      'データがキーに一致した時
      Return fncTrimByteSize(gobjSName.mstrSname_Name, mintSIZEMAX)

    Else
      'データが無い場合""
      Return ""
    End If

  End Function

  ''' <summary>得意先タグの部門の名称を返す </summary>
  Public Function fncGetBumonNMForTag(ByVal intBUMON As Integer, _
                                      ByVal intKIKAKMEISAI As Integer) As String

    Return ""

  End Function

  ''' <summary>企画明細の品番区分名称を返す </summary>
  Public Function fncGet品番区分名称(ByVal intHINKUBN1 As Integer, _
                                     ByVal intHINKUBN2 As Integer) As String


    '//	Sname.bytSize_Name(-12 FROM 1 TO 3)
    With gobjSName
      .mintKaisya = gintNowKaisya
      .mintMain = intHINKUBN1
      .mlngSub = intHINKUBN2
    End With

    '中身がない場合、初期値の"未定義"が表示
    gobjSName.fncSname_Check()
    ' The check's result is not used, so the name field is returned whether or not a record
    ' matched.
    Return gobjSName.mstrSname_Name
  End Function

End Module
