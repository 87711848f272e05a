' Keeps module-wide lookup tables of code and name pairs, fills them through shared data objects
' for the current company, and can bind them to combo boxes. Each loader creates its table once,
' with an Integer primary key CD and a String NM column. It then passes the table to a data object
' on every call, so repeated calls reuse the same table instance. The name lookup relies on that
' primary key, because Rows.Find needs one.
Option Strict On
Option Explicit On

Imports clsBUMON.clsBUMONConst

Module modMyMF_IndexGet
  ''' <summary>
  ''' Returned by fncGetNM_MyTable when a table exists but has no row for the code; a table that is
  ''' Nothing gives an empty string instead.
  ''' </summary>
  Public Const C_NM_NG As String = "未登録"
  Public gdtbTENPO As DataTable
  Public gdtbSIIRE As DataTable
  Public gdtbTANTO As DataTable
  Public gdtbBUMON As DataTable
  Public gdtbCOLOR As DataTable
  Public gdtbSIZE As DataTable
  Public gdtb季節 As DataTable

  ''' <summary>
  ''' 店舗コンボボックスにデータセット処理
  ''' </summary>
  ''' <param name="ctrl">表示させるコントロール名</param>
  Public Sub subMF_Index_Get_Tenpo(Optional ByRef ctrl As ComboBox = Nothing)


    Dim mKeyArray(0) As DataColumn

    ' The schema is created only on the first call; later calls keep the same instance, so a combo
    ' already bound to it still points at it.
    If gdtbTENPO Is Nothing Then

      gdtbTENPO = New DataTable

      mKeyArray(0) = gdtbTENPO.Columns.Add("CD", GetType(Integer))
      gdtbTENPO.PrimaryKey = mKeyArray
      gdtbTENPO.Columns.Add("NM", GetType(String))
    End If

    With gobjTENPO
      ' The company number is set before the index-get call, which receives the cached table.
      .mintKAISYA = gintNowKaisya
      .fncSQL_DataTable_Index_Get(gdtbTENPO)
    End With

    If ctrl IsNot Nothing Then
      With ctrl
        .DataSource = gdtbTENPO
        ' Only DisplayMember is set and no ValueMember is assigned, so SelectedValue returns the
        ' bound row item rather than CD.
        .DisplayMember = "NM"
      End With
    End If

  End Sub

  ''' <summary>
  ''' 部門コンボボックスにデータセット処理
  ''' </summary>
  ''' <param name="ctrl">表示させるコントロール名</param>
  Public Sub subMF_Index_Get_Bumon(Optional ByRef ctrl As ComboBox = Nothing)

    Dim mKeyArray(0) As DataColumn

    If gdtbBUMON Is Nothing Then

      gdtbBUMON = New DataTable

      mKeyArray(0) = gdtbBUMON.Columns.Add("CD", GetType(Integer))
      gdtbBUMON.PrimaryKey = mKeyArray
      gdtbBUMON.Columns.Add("NM", GetType(String))
    End If


    With gobjBumon
      .mintKaisya = gintNowKaisya
      .fncSQL_DataTable_Index_Get(gdtbBUMON)
    End With

    If ctrl IsNot Nothing Then
      With ctrl
        .DataSource = gdtbBUMON
        .DisplayMember = "NM"
      End With
    End If

  End Sub


  ''' <summary>
  ''' その他名称コンボボックスにデータセット処理
  ''' </summary>
  ''' <param name="ctrl">表示させるコントロール名</param>
  Public Sub subMF_Index_Get_その他名(ByRef dtb As DataTable, intMainKey As Integer, Optional ByRef ctrl As ComboBox = Nothing)

    Dim mKeyArray(0) As DataColumn
    Dim mlngMainKey As Long = 1
    Dim mlngSubKey As Long = 0

    ' dtb is ByRef, so a Nothing argument is replaced by a new table, and the caller's variable
    ' receives that table.
    If dtb Is Nothing Then

      dtb = New DataTable

      mKeyArray(0) = dtb.Columns.Add("CD", GetType(Integer))
      dtb.PrimaryKey = mKeyArray
      dtb.Columns.Add("NM", GetType(String))
    End If


    With gobjSName
      .mintKaisya = gintNowKaisya
      ' The main and sub keys are fixed at 1 and 0 here; only intMainKey comes from the caller.
      .fncMainDBTable(dtb, intMainKey, mlngMainKey, mlngSubKey)
    End With

    If ctrl IsNot Nothing Then
      With ctrl
        .DataSource = dtb
        .DisplayMember = "NM"
      End With
    End If

  End Sub

  ''' <summary>
  ''' 指定されたデータテーブルとキーコードより、該当する名称を戻す
  ''' </summary>
  ''' <param name="dtb">検索するテーブル</param>
  ''' <param name="objCD">検索するキーコード</param>
  ''' <returns>該当する名称</returns>
  Public Function fncGetNM_MyTable(dtb As DataTable, objCD As Object) As String

    Dim mstrNM As String = C_NM_NG
    Dim mRow As DataRow
    Dim mobjKEY(0) As Object

    If dtb Is Nothing Then
      Return ""
    End If

    mobjKEY(0) = objCD
    ' Find matches on the primary key and throws if the table has none; with a row CD=3, NM="A",
    ' code 3 returns "A" and code 7 returns C_NM_NG.
    mRow = dtb.Rows.Find(mobjKEY)

    If mRow IsNot Nothing Then
      mstrNM = mRow.Item("NM").ToString
    End If

    Return mstrNM

  End Function

End Module
