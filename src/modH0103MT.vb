' Shared constants, field-order enums, configuration globals and master-table access objects for a
' POS sales data program, plus its startup, logging and SQL helpers. fncStartMain runs the common
' start and copies the XML initial settings into the gxxIni globals. fncInitDB then reads
' gintIni会社 and gintIni端末 from those globals. It opens the Oracle connection, hands that one
' connection and gobjCommDB to each access object, reads the system master, and turns many
' other-name master (SNAME) entries under main key 999 into flags and numbers. It also probes
' table columns. Write_Log writes to a dated file and to glstBoxLog, and the SQL helpers run on
' gobjCommDB.mcnnMate, so they need fncInitDB to have opened it.
Option Strict Off
Option Explicit On

Imports System.Text

Imports Oracle.DataAccess.Client

Module modH0103MT
    ''' <summary>
    ''' Wildcard pattern for register CSV files. The leading asterisk makes it a valid file search
    ''' pattern, and DeleteOldyyyyMMddFile strips asterisks from such a pattern to get the literal
    ''' suffix it looks for in each name.
    ''' </summary>
    Public Const C_FILE_REG As String = "*-SEND-TEN.CSV"            '売上集計　レジデータファイル
    ''' <summary>
    ''' Allocation codes come in pairs. The tens digit follows the source named in the trailing
    ''' comments (5x held items, 6x sales, 8x advance receipts), and a ones digit of 0 or 1 pairs a
    ''' detail-line value with its total-based value.
    ''' </summary>
    Public Const C_TORIOKI_MEISAI As String = "50"                  '取り置き明細より＿登録案分区分
    Public Const C_TORIOKI_GOUKEI As String = "51"                  '取り置き合計より＿登録案分区分
    Public Const C_URIAGE_MEISAI As String = "60"                   '売上明細より＿登録案分区分
    Public Const C_URIAGE_GOUKEI As String = "61"                   '売上合計より＿登録案分区分
    Public Const C_MAEUKE_MEISAI As String = "80"                   '前受より＿登録案分区分
    Public Const C_MAEUKE_GOUKEI As String = "81"                   '前受より＿登録案分区分

    Public Const C_MAX_HHT As Integer = 64                                              'ＣＳＶ一括取込み時のＨＨＴ同時最大台数
    ''' <summary>
    ''' Both folder names start with a backslash, so they can be appended straight to a base path
    ''' with no separator of their own.
    ''' </summary>
    Public Const C_DIR_HANDY As String = "\Handy"
    Public Const C_DIR_BACK As String = "\Data_Bak"

    ''' <summary>
    ''' Members have no explicit values, so they number from 0 in declaration order: D_KUBN is 0,
    ''' DATA1 is 13 and FLG_END is 31, the count of members before it. Inserting a member anywhere
    ''' but the end shifts the index of every member after it.
    ''' </summary>
    Public Enum Field_G                      'GTRANの項目
        D_KUBN                              'データーバンク
        S_DATE                              '送信日
        TENPO                               '店別
        REGNO                               'ＰＯＳ端末№
        KUBN
        CCD
        DDATE                               '伝票日付
        DENP                                '伝票番号
        GYO                                 '行番号
        TANTO
        KYKSO                               '客数
        UTIME                               '更新時間
        DKUBN
        DATA1                               '明細区分
        DATA2
        DATA3
        DATA4
        DATA5
        DATA6
        DATA7
        DATA8
        DATA9
        DATA10
        DATA11
        DATA12
        DATA13
        FIXED0_1
        FIXED0_2
        BGYO                                '明細行番号
        MKUBN                               '資材区分
        MEMO1
        FLG_END
    End Enum

    ''' <summary>
    ''' Numbered from 0 in declaration order, so JAN is 12 and TAXRATE, the last member, is 47.
    ''' Newer fields are appended at the end, which keeps the indices of the earlier members stable.
    ''' Unlike Field_G there is no end-marker member.
    ''' </summary>
    Public Enum Field_M                      'MTRANの項目
        D_KUBN                              'データーバンク
        S_DATE                              '送信日
        TENPO                               '店別
        REGNO                               'ＰＯＳ端末№
        KUBN
        KYAKU                               'お客
        DDATE                               '伝票日付
        DENP                                '伝票番号
        GYO                                 '行番号
        TANTO
        BUMON                               '部門
        KYKSU                               '客数
        JAN                                 'JANコード
        MIX                                 'ミックス
        TOKUBAI                             '特売区分
        TAXKUBN                             '消費税区分
        KOSU                                '個数
        URKIN
        URKINS
        URKEI
        URKEIS
        NKUBN
        NEBK
        NEBKS
        SKEIANBN
        MIXANBN
        KYKSO
        UTIME
        BGYO
        MKUBN
        UKIN
        UKINS
        URKEI_NT
        URKEIS_NT
        MENKUBN
        MEN_KIN
        MEN_STATE
        BAIHENFLAG
        BARCD1
        BARCD2          'RESERVはバーコードになるため
        SIIRE
        DKIN            '2018/11/13 連携 追加 ↓
        HINBAN
        OTCFLAG         '2023/04/06 OTC対応(R5.4)
        SYOHNNM
        TAXNO
        TAXSWITCHFLAG
        TAXRATE
    End Enum

    ''' <summary>
    ''' Unlike the access objects below, this one is not created at load; fncInitDB constructs it
    ''' with gobjCommDB, so it is Nothing until that point.
    ''' </summary>
    Public gobjJUTZ As clsJUTZ.mclsJUTZ                                                 '対象テーブル退避ファイルアクセス用
    ''' <summary>
    ''' The gxxIni fields from here on are filled once by fncStartMain from gobjCommDB.Xml初期設定, and
    ''' they hold their language defaults (0, False, Nothing) until then.
    ''' </summary>
    Public gintIni会社 As Integer                                                       'Xml会社初期値
    Public gintIni店舗 As Integer                                                       'Xml店舗初期値
    Public gstrIni名称 As String                                                        '会社名称初期値
    Public gintIni端末 As Integer                                                       'POS端末No初期値
    Public gstrIni端末名称 As String                                                    'POS端末名称初期値
    Public glngIni担当者 As Long                                                        '担当者初期値
    Public gintIni複数起動 As Integer                                                   '複数起動されたら１
    Public gstrIniオラクル As String                                                    'オラクルサーバー
    Public gstrIniCSV_READ_PATH As String                                               'CSV読み込み元フォルダー
    Public gstrIniCSV_READ_PATHLast As String                                           '最新日付のCSV読み込み元フォルダー
    Public gintIniCSV_READ_Last As Integer                                              '読み込み元フォルダー指定
    Public gstrIniCSV_WRITE_PATH As String                                              'CSV作成出力フォルダー
    Public gstrIniCSV_WRITE_PATHLast As String                                          '最新日付のCSV作成出力フォルダー
    Public gintIniCSV_WRITE_Last As Integer                                             '出力フォルダー指定
    Public gstrIniEXCEL_PATH As String                                                  'EXCEL出力フォルダー
    Public gstrIniPDF_PATH As String                                                    'PDF出力フォルダー
    Public gstrIniLOG_PATH As String                                                    'LOG出力フォルダー
    Public gstrIniLOG As String                                                         'LOG出力するか０しない１する
    Public gintIni端末Level As Integer                                                  '端末Level
    Public gintIni担当Level As Integer                                                  '担当Level
    Public gintIniメンテMode As Integer                                                 'メンテMode
    Public gblnIni実行chk As Boolean                                                    '実行ボタンのチェック
    Public gintIniSuperPassWord As Integer                                              'SuperPassWord
    Public gintIniPrintNo As Integer                                                    'A4レーザープリンターチェック
    Public gintIni検索 As Integer                                                       '検索可能かどうか 1=可能
    Public gintIni処理店舗 As Integer                                                   '処理対象とする店舗
    Public gintIni週開始曜日 As Integer                                                 '週の開始曜日
    Public gstrIniプリンター As String = ""                                             '詳細確認用
    Public gintIni合計検証 As Integer                                                   'On=1,Off=0
    Public gintIni複数実行 As Integer                                                   '1:複数実行可,else(0):複数実行不可
    Public gintIni履歴実行 As Integer                                                   '0:仮計算可,else(0):過去日計算不可
    Public gintIniMATE As Integer                                                       'if(1),EOS取引 Else(POS取引)
    Public gintIni発仕分配 As Integer                                                   '0=発仕分け参照　else　発行仕訳処理をする
    Public gintIni伝票変更Pass As Integer                                               '0=不要　else=必要
    Public gintIni伝票削除Pass As Integer                                               '0=不要　else=必要   
    Public gintIni下代表示 As Integer                                                   '下代表示=1          
    ''' <summary>
    ''' Set to the application startup folder in fncStartMain and copied into gobjCommDB.mstrPATH.
    ''' </summary>
    Public gstrAPL_PATH As String
    ''' <summary>
    ''' Both start values are taken from the database clock via pfcGetSysdate in fncInitDB, not from
    ''' the local machine clock.
    ''' </summary>
    Public gintSTART_Date As Integer                                                    '電算課処理日付(起動時)
    Public gintSTART_Time As Integer                                                    '電算課処理時刻(起動時)
    ''' <summary>
    ''' Copied from the system master's mintHASU when fncInitDB reads the company's system row.
    ''' </summary>
    Public gint端数処理 As Integer                                                        '0:４捨５入,1:５捨６入,2:切り上げ,3:切り捨て
    ''' <summary>
    ''' Packs yyyyMMdd and an HHmm time into one number as yyyyMMdd * 10000 + HHmm; fncInitDB
    ''' computes it from the system master's S_TIME.
    ''' </summary>
    Public glngQuitDateTime As Long
    Public gintNowKaisya As Integer
    Public gblnColorNameType As Boolean                                                 'SNAME（999,49)
    Public gblnSizeNameType As Boolean                                                  'SNAME（999,50)
    Public gblnWriteCsv As Boolean                                                      'SNAME（999,291)
    Public gstrRestTenpo As String
    ''' <summary>
    ''' Only 0 or 1 survive fncInitDB; any other stored value is reset to Nothing, which for a
    ''' Decimal is 0.
    ''' </summary>
    Public gdec外部呼出 As Decimal                                                      'SNAME（999,173)
    Public gdec呼出間隔 As Decimal
    Public gstr外部呼出プログラム As String

    ''' <summary>
    ''' All access objects are created when the module loads, but fncInitDB gives most of them the
    ''' shared connection and gobjCommDB; until then they have no connection of their own.
    ''' </summary>
    Public gobjCommDB As New clsCommDB.mclsCommDB                                       '古いOracle
    Public gobjURTZ As New clsURTZ.ClsURTZ                                              '売上取引データテーブルアクセス用
    Public gobjTRTZ As New clsTRTZ.ClsTRTZ                                              '対象テーブルCSVテンポラリーファイルアクセス用
    Public gobjTENPO As New clsTENPO.mclsTENPO                                          '店舗マスターアクセス用
    Public gobjRegMF As New clsREGMF.mclsREGMF                                          'レジマスターファイルアクセス用
    Public gobjBumon As New clsBUMON.mclsBUMON                                          '部門マスターファイルアクセス用
    Public gobjSYOHN As New clsSYOHN.mclsSYOHN                                          '商品マスターファイルアクセス用
    Public gobjSETMF As New clsSETMF.mclsSETMF                                          '戻り集計マスターファイルアクセス用
    Public gobjTaxmf As New clsTAXMF.mclsTAXMF                                          '消費税マスターファイルアクセス用
    Public gobjSystem As New clsSYSTM.mclsSYSTM                                         'システムマスターファイルアクセス用
    Public gobjSName As New clsSNAME.mclsSNAME                                          'その他マスターファイルアクセス用
    Public gobjKmf As New clsKMF.mclsKMF                                                '顧客マスターファイルアクセス用
    Public gobjKmfSub As New clsKMFSUB.mclsKMFSUB                                       '顧客マスターランクポイントファイルアクセス用
    Public gobj共通TAX As New cls共通.mclsTAX
    Public gobj共通JAN As New cls共通.mClsＪＡＮ管理

    Public gobj共通4Out5in As New cls共通.mcls4Out5in                                  '40 Out 50 in ファイルアクセス用

    Public gstrName As String = "WELVOLOR_MATE"                                              '開始ﾒｯｾｰｼﾞ用/タイトル表示用
    Public gstrVER As String = ""
    ''' <summary>
    ''' Passed to gobjSYOHN as its program id in fncInitDB and to gobjCommDB.psbログ出力ERR when
    ''' CheckExsist売変フラグ fails.
    ''' </summary>
    Public gstrPGMID As String = "H0103MT"                                              'LOG出力用

    Public gstrDirJanal As String = ""                                                  'ジャーナル出力ディレクトリー名

    ''' <summary>
    ''' Read from SNAME 999/40 VALUE1 and also pushed into gobjSYOHN.mintSyohnTenpoLock.
    ''' </summary>
    Public gintSyohnTenpoLock As Integer = 0                                            '商品マスター店舗毎かロックか
    Public gint原価率端数 As Integer = 0                                                 '原価率の端数処理
    ''' <summary>
    ''' Both Syohn flags are overwritten in fncInitDB by CheckCreateFlagSyohn and
    ''' CheckUpdateFlagSyohn, so the initial values hold only before that call.
    ''' </summary>
    Public gblnCreateFlagSyohn As Boolean = True                                        'True:作成しない。False:作成する。
    Public gblnUpdateFlagSyohn As Boolean = False                                       'Ture:更新しない。False:更新する。
    ''' <summary>
    ''' Write_Log adds every message to this list box. It must be assigned before any call that can
    ''' log, including CheckMakeDir, fncExecuteRead and fncExecuteNonQuery.
    ''' </summary>
    Public glstBoxLog As System.Windows.Forms.ListBox = Nothing                        'ログ出力へ
    Public gblnASP As Boolean = False                                                   'ASP CALL=True ServerOFF=open

    Public gintRound売上_原価 As Integer = 0                                            '四捨五入方法---原価（0：小数処理 1：整数処理）
    Public gintRound売上_売価 As Integer = 0                                            '四捨五入方法---売価（0：小数処理 1：整数処理）

    Public gbln値引計算 As Boolean = False                                              '値引計算（False：しない True：する）
    ''' <summary>
    ''' Taken from SNAME 999/190 only when VALUE1 is below 3; a stored 3 or more leaves it at 0.
    ''' </summary>
    Public gintMARR As Integer = 0                                                      '精算ＡＲＲ作成区分 0:しない 1：する 2:全て
    Public gblnKMF売掛残 As Boolean = False                                             '売掛残高をKMFに保持（False：しない True：する）
    Public gblnKMFSUB As Boolean = False                                                'SNAME（999,254)
    Public gblnPosUKIN As Boolean = False
    ''' <summary>
    ''' Read from SNAME 999/282 VALUE1 and clamped to 0..100, so a stored 120 becomes 100 and -5
    ''' becomes 0.
    ''' </summary>
    Public gdec原価率初期値 As Decimal = 50
    Public gblnPosURKEI As Boolean = False
    ''' <summary>
    ''' SNAME 999/230 replaces this default with its trimmed NM2 whenever the entry exists, even
    ''' when NM2 is blank.
    ''' </summary>
    Public gstrCsvCopyDirectry As String = "C:\CSV"                                     'CSVコピー先のディレクトリ
    Public gintEOSCD As Integer = 0
    Public gint特殊原価率 As Integer = 0                                                 '原価率が0の時100％とする
    Public gint顧客作成しない As Integer = 0                                             'TRUE：作成しない；False：作成する
    Public gintUpdateRegNo As Integer = 0                                               'SNAME（1100,100)
    ''' <summary>
    ''' fncInitDB only ever sets this to True, after a probe query on SSYOHN.MKUBN succeeds; it
    ''' never resets it to False.
    ''' </summary>
    Public gblnMKUBN As Boolean = False
    Public gblnFPOINT As Boolean = False
    ''' <summary>
    ''' From SNAME 999/341 VALUE1: 1 sets only gblnPosSIIRE, and 2 or more sets both this and
    ''' gblnPosSIIRE2.
    ''' </summary>
    Public gblnPosSIIRE As Boolean = False                                              'SNAME（999,341)SMF仕入先拡張
    Public gblnPosSIIRE2 As Boolean = False
    ''' <summary>
    ''' From SNAME 999/342: any positive VALUE1 turns this on, and exactly 2 also turns on
    ''' gblnPosDKIN_RightToLeft.
    ''' </summary>
    Public gblnPosDKIN As Boolean = False                                               'SNAME（999,342)追加項目セット
    Public gintPosDKIN_TAXKUBN As Integer = 0                                           'SNAME（999,342)追加項目セット　税区分上書き
    Public gblnPosHINBAN As Boolean = False                                             'SNAME（999,343)
    Public gbln前受で振替作成 As Boolean = False                                        'SNAME（999,349)※既存の仕様にて対応していた場合にはSname設定不要
    Public gblnPosDKIN_RightToLeft As Boolean = False                                   'SNAME（999,342)追加項目)処理の切り替え
    Public gint売価符号調整 As Integer = 0                                              'SNAME(999,358) 売価、原価の符号を取引区分によって設定するかいなか 
    Public gditRestTender As New Dictionary(Of String, String)                          'SNAME(999, 46) Rest取引区分がANかOLか
    Public gint顧客番号除く As Integer = 0                                              '顧客番号から0を除く
    Public gint取消区分の明細Mode As Integer = 0                                        'SNAME(999, 374)
    Public gint仕入先は部門と同じ As Integer = 0                                        'SNAME（999,371）
    Public gintUserダケシタ As Integer = 0                                              'SNAME(999,380)
    Public gint売上取消の客数符号を調整する As Integer = 0                              'SNAME(999,384) 売上取消の客数符号を調整する
    Public gblnWriteJUTZT As Boolean = False                                            'SNAME(999,389)対象テーブル退避ファイル
    Public gintNebikiBumon As Integer = 0                                               'SNAME(999, 387)               値引チェック
    Public gintUnchinBumon As Integer = 0                                               'SNAME(999, 387)
    Public gint緊急登録商品の税区分設定元 As Integer = 0                                'SNAME(999,400) 緊急登録商品の税区分設定元
    Public gintUrLoan As Integer = 0                                                    'SNAME(999,401) (Value1)
    Public gintUrLoantender As Integer = 0                                              'SNAME(999,401) (Value2)1～20=指定のtenderをを使用する、99=すべて使用する
    ''' <summary>
    ''' Nothing until fncInitDB runs. After that it is 1 to 20 when the tender value is 99, a single
    ''' item for 1 to 20, and empty otherwise.
    ''' </summary>
    Public gintUrLoantenderList As List(Of Integer)                                     'SNAME(999,401) 指定されたtenderのList
    Public gintKmfTaxKubn As Integer = 0                                                'KMFの課税区分計算の設定
    ''' <summary>
    ''' Copied from the system master's mintMULTI_TAX.
    ''' </summary>
    Public gintMultiTax As Integer = 0                                                  ' 1= Local-Tax , 2=MultiTax , 3=Intermix

    ''' <summary>
    ''' 開始処理
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fncStartMain() As Boolean
        Dim wstrMSG As String = ""

        ' The startup folder is handed to gobjCommDB before its common start is called.
        gstrAPL_PATH = Application.StartupPath
        gobjCommDB.mstrPATH = gstrAPL_PATH

        ' On failure the user gets a dialog and False is returned before any setting is copied, so
        ' every gxxIni global keeps its default.
        If gobjCommDB.pfc共通開始(True) = False Then                  '共通開始処理
            wstrMSG = "プログラム開始できませんでした。強制終了いたします。"
            MessageBox.Show(wstrMSG, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        ' CType converts each XML setting to the global's type. A value that cannot convert raises
        ' an exception, which this function does not catch, and any globals after it stay unset.
        gintIni会社 = CType(gobjCommDB.Xml初期設定.Xml会社, Integer)              'Xml初期設定
        gintIni店舗 = CType(gobjCommDB.Xml初期設定.Xml店舗, Integer)
        gstrIni名称 = gobjCommDB.Xml初期設定.Xml名称
        gintIni端末 = CType(gobjCommDB.Xml初期設定.Xml端末, Integer)
        gstrIni端末名称 = gobjCommDB.Xml初期設定.Xml端末名称
        glngIni担当者 = CType(gobjCommDB.Xml初期設定.Xml担当者, Long)
        gintIni複数起動 = CType(gobjCommDB.Xml初期設定.Xml複数起動, Integer)
        gstrIniオラクル = gobjCommDB.Xml初期設定.Xmlオラクル
        gstrIniCSV_READ_PATH = gobjCommDB.Xml初期設定.XmlCSV_READ_PATH
        gstrIniCSV_READ_PATHLast = gobjCommDB.Xml初期設定.XmlCSV_READ_PATHLast
        gintIniCSV_READ_Last = CType(gobjCommDB.Xml初期設定.XmlCSV_READ_Last, Integer)
        gstrIniCSV_WRITE_PATH = gobjCommDB.Xml初期設定.XmlCSV_WRITE_PATH
        gstrIniCSV_WRITE_PATHLast = gobjCommDB.Xml初期設定.XmlCSV_WRITE_PATHLast
        gintIniCSV_WRITE_Last = CType(gobjCommDB.Xml初期設定.XmlCSV_WRITE_Last, Integer)
        gstrIniEXCEL_PATH = gobjCommDB.Xml初期設定.XmlEXCEL_PATH
        gstrIniPDF_PATH = gobjCommDB.Xml初期設定.XmlPDF_PATH
        gstrIniLOG_PATH = gobjCommDB.Xml初期設定.XmlLOG_PATH
        gstrIniLOG = gobjCommDB.Xml初期設定.XmlLOG
        gintIni端末Level = CType(gobjCommDB.Xml初期設定.Xml端末Level, Integer)
        gintIni担当Level = CType(gobjCommDB.Xml初期設定.Xml担当Level, Integer)
        gintIniメンテMode = CType(gobjCommDB.Xml初期設定.XmlメンテMode, Integer)
        gblnIni実行chk = CType(gobjCommDB.Xml初期設定.Xml実行チェック, Boolean)
        gintIniSuperPassWord = CType(gobjCommDB.Xml初期設定.XmlSuperPassWord, Integer)
        gintIniPrintNo = CType(gobjCommDB.Xml初期設定.XmlPrintNo, Integer)
        gintIni検索 = CType(gobjCommDB.Xml初期設定.Xml検索, Integer)
        gintIni処理店舗 = CType(gobjCommDB.Xml初期設定.Xml処理店舗, Integer)
        gintIni週開始曜日 = CType(gobjCommDB.Xml初期設定.Xml週開始曜日, Integer)
        gstrIniプリンター = gobjCommDB.Xml初期設定.Xmlプリンター
        gintIni合計検証 = CType(gobjCommDB.Xml初期設定.Xml合計検証, Integer)
        gintIni複数実行 = CType(gobjCommDB.Xml初期設定.Xml複数実行, Integer)
        gintIni履歴実行 = CType(gobjCommDB.Xml初期設定.Xml履歴実行, Integer)
        gintIniMATE = CType(gobjCommDB.Xml初期設定.XmlMATE, Integer)
        gintIni発仕分配 = CType(gobjCommDB.Xml初期設定.Xml発仕分配, Integer)
        gintIni伝票変更Pass = CType(gobjCommDB.Xml初期設定.Xml伝票変更Pass, Integer)
        gintIni伝票削除Pass = CType(gobjCommDB.Xml初期設定.Xml伝票削除Pass, Integer)
        gintIni下代表示 = CType(gobjCommDB.Xml初期設定.Xml下代表示, Integer)


        ' True is returned only once every XML setting has been copied.
        Return True

    End Function
    ''' <summary>
    ''' DB初期設定
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fncInitDB() As String
        '初期処理
        Dim wstrMsg As String = ""

        ' Results come back as text: an empty string means success and any other text is the
        ' message to show before quitting. This first exit happens before any access object is
        ' wired.
        If gobjCommDB.pfcDBOpen() = False Then
            Return "データベースに接続できませんでした。強制終了いたします。"
        End If
        ' Set only once the connection is open, so it governs gobjCommDB calls from here on.
        gobjCommDB.mblnMsgBox禁止 = True
        '自システム共通クラス Misc
        gobjURTZ.mcnnMate = gobjCommDB.mcnnMate
        ' Every access object gets the same connection object, so they all run on the one session
        ' opened by pfcDBOpen.
        gobjTRTZ.mcnnMate = gobjCommDB.mcnnMate
        gobjRegMF.mcnnMate = gobjCommDB.mcnnMate
        gobjTENPO.mcnnMate = gobjCommDB.mcnnMate      '店舗マスター
        gobjBumon.mcnnMate = gobjCommDB.mcnnMate      '部門マスター
        gobjSYOHN.mcnnMate = gobjCommDB.mcnnMate      '商品マスター
        gobjSETMF.mcnnMate = gobjCommDB.mcnnMate      '戻り集計マスターファイル
        gobjTaxmf.mcnnMate = gobjCommDB.mcnnMate
        gobjSystem.mcnnMate = gobjCommDB.mcnnMate     'システムマスターファイル
        gobjSName.mcnnMate = gobjCommDB.mcnnMate      'その他マスターファイル
        gobjKmf.mcnnMate = gobjCommDB.mcnnMate        '顧客マスターファイル

        gobjURTZ.mobjcommDB = gobjCommDB
        gobjTRTZ.mobjcommDB = gobjCommDB
        ' The only access object created here rather than at module load; its constructor takes
        ' gobjCommDB directly.
        gobjJUTZ = New clsJUTZ.mclsJUTZ(gobjCommDB)
        gobjRegMF.mobjcommDB = gobjCommDB
        gobjTENPO.mobjcommDB = gobjCommDB             '店舗マスター
        gobjBumon.mobjcommDB = gobjCommDB             '部門マスター
        gobjSYOHN.mobjcommDB = gobjCommDB             '商品マスター
        gobjSETMF.mobjcommDB = gobjCommDB             '戻り集計マスターファイル
        gobjTaxmf.mobjcommDB = gobjCommDB
        gobjSystem.mobjcommDB = gobjCommDB            'システムマスターファイル
        gobjSName.mobjcommDB = gobjCommDB             'その他マスターファイル
        gobjKmf.mobjcommDB = gobjCommDB               '顧客マスターファイル
        gobjKmfSub.mobjcommDB = gobjCommDB            '顧客マスターランクポイントファイル

        ' pfcGetSysdate must run first, because the two start values are read from fields it
        ' fills.
        gobjCommDB.pfcGetSysdate()
        gintSTART_Date = gobjCommDB.mintSYSDATE               'ＤＢ開始時点の日付
        gintSTART_Time = gobjCommDB.mintSYSDATE_Time          'ＤＢ開始時点の時刻
        Dim wstrSQL As String                                 'SQL

        ' The local alias refers to the same object as gobjSYOHN. Setting the alias to Nothing
        ' afterwards only drops the local reference, and gobjSYOHN keeps the terminal number and
        ' program id.
        Dim wclsSYOHN As clsSYOHN.mclsSYOHN
        wclsSYOHN = gobjSYOHN
        wclsSYOHN.mintSyohnPR_TNMTNO = gintIni端末            '端末No.
        wclsSYOHN.mstrSyohnPR_PGMID = gstrPGMID
        wclsSYOHN = Nothing

        'システムマスター
        With gobjSystem
            ' Clearing first leaves only the company key in row 0, and fncシステム_get reads into that
            ' same row.
            .subシステム_Clear_All()
            .mudtSYSTM(0).mintKAISYA = gintIni会社
            If .fncシステム_get Then
                gint端数処理 = .mudtSYSTM(0).mintHASU
                ' S_TIME is an HHmm cut-off. With S_TIME 500, a start at 0330 gives today's
                ' yyyyMMdd followed by 0500, while a start at 1400 gives tomorrow's date followed
                ' by 0500.
                If CInt(Format(Now, "HHmm")) < .mudtSYSTM(0).mintS_TIME Then
                    glngQuitDateTime = CLng(Format(Today, "yyyyMMdd")) * 10000 + CLng(.mudtSYSTM(0).mintS_TIME)
                Else
                    glngQuitDateTime = CLng(Format(Today.AddDays(1), "yyyyMMdd")) * 10000 + CLng(.mudtSYSTM(0).mintS_TIME)
                End If
                gstrDirJanal = .mudtSYSTM(0).mstrJANALDIR       'ジャーナル出力ディレクトリー名取得
                ' The journal folder is created if absent. Failure aborts initialisation, and
                ' CheckMakeDir has already logged the path through Write_Log.
                If CheckMakeDir(gstrDirJanal) = False Then
                    wstrMsg = "ジャーナル保存ディレクトリーが不正です。強制終了します。"
                    Return wstrMsg
                End If
                gintMultiTax = .mudtSYSTM(0).mintMULTI_TAX    ' 1= Local-Tax , 2=MultiTax , 3=Intermix
            Else
                wstrMsg = "システムマスター情報の取得に失敗しました。強制終了します。"
                Return wstrMsg
            End If
        End With

        ' Each SNAME setting below follows one pattern. Reset the global to its default, write
        ' company, main key 999 and the sub key into row 0, call fncその他名_get, and read VALUE1,
        ' VALUE2 or NM2 only on success. A missing entry therefore leaves the default.
        With gobjSName
            .subその他名_Clear_All()
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 40
            gintSyohnTenpoLock = 0
            If gobjSName.fncその他名_get() = True Then
                gintSyohnTenpoLock = Convert.ToInt32(gobjSName.mudtSNAME(0).mdecVALUE1)
            End If
            ' The lock value reaches gobjSYOHN before CheckCreateFlagSyohn and
            ' CheckUpdateFlagSyohn run.
            gobjSYOHN.mintSyohnTenpoLock = gintSyohnTenpoLock
            gblnCreateFlagSyohn = CheckCreateFlagSyohn()
            gblnUpdateFlagSyohn = CheckUpdateFlagSyohn()
            ' Each entry rewrites all three key fields rather than relying on what an earlier
            ' lookup left in row 0.
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 49
            gblnColorNameType = False
            ' With Boolean operands, And evaluates both sides without short-circuiting. The flag
            ' still becomes True only when the get succeeded and VALUE1 is above zero.
            If .fncその他名_get() And 0 < .mudtSNAME(0).mdecVALUE1 Then gblnColorNameType = True
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 50
            gblnSizeNameType = False
            If .fncその他名_get() And 0 < .mudtSNAME(0).mdecVALUE1 Then gblnSizeNameType = True

            .mudtSNAME(0).mintKAISYA = gintIni会社                      '2019.04.04 スラッシュエラー対応
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 173
            ' Assigning Nothing to a Decimal sets it to 0, so the external call stays off unless
            ' the entry says otherwise.
            gdec外部呼出 = Nothing
            gstr外部呼出プログラム = ""
            If .fncその他名_get() Then
                gdec外部呼出 = .mudtSNAME(0).mdecVALUE1
                gdec呼出間隔 = .mudtSNAME(0).mdecVALUE2
                ' A stored interval of 0 is replaced by 10.
                If gdec呼出間隔 = 0 Then gdec呼出間隔 = 10

                gstr外部呼出プログラム = Trim(.mudtSNAME(0).mstrNM2)
                ' Mode 1 needs a non-blank NM2 naming an existing file, or initialisation aborts
                ' with a message. Mode 0 clears the program name, and any other value, for example
                ' 2, resets both the mode to 0 and the name to blank.
                Select Case gdec外部呼出
                    Case 1
                        If gstr外部呼出プログラム = "" Then
                            wstrMsg = "SNAME（999,173）　Value1=1　の場合は　NM2　は必須です。強制終了します。"
                            Return wstrMsg
                        End If
                        If IO.File.Exists(gstr外部呼出プログラム) = False Then
                            wstrMsg = "SNAME（999,173）　NM2(" & gstr外部呼出プログラム & ")が存在しません。強制終了します。"
                            Return wstrMsg
                        End If
                    Case 0
                        gstr外部呼出プログラム = ""
                    Case Else
                        gdec外部呼出 = Nothing
                        gstr外部呼出プログラム = ""
                End Select
            End If

            gintRound売上_原価 = 0
            gintRound売上_売価 = 0
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 304
            If .fncその他名_get() Then
                gintRound売上_原価 = Convert.ToInt32(.mudtSNAME(0).mdecVALUE1)
                gintRound売上_売価 = Convert.ToInt32(.mudtSNAME(0).mdecVALUE2)
            End If
            gbln値引計算 = False
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 308
            If .fncその他名_get() And 0 < .mudtSNAME(0).mdecVALUE1 Then gbln値引計算 = True

            ' This is the only full clear among the SNAME lookups after the first one; the other
            ' entries rely on rewriting the key fields.
            .subその他名_Clear_All()
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 190
            gintMARR = 0
            If .fncその他名_get() Then
                If Convert.ToInt32(.mudtSNAME(0).mdecVALUE1) < 3 Then
                    gintMARR = Convert.ToInt32(.mudtSNAME(0).mdecVALUE1)
                End If
            End If
            gblnKMF売掛残 = False
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 253
            ' This entry and 999/254 test VALUE2, not VALUE1, for the value 1.
            If .fncその他名_get() And 1 = .mudtSNAME(0).mdecVALUE2 Then gblnKMF売掛残 = True

            '2016/02/09 RSV_トリガー作成要望(フェーズ２)修正 ----------->>>>>
            gblnKMFSUB = False
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 254
            If .fncその他名_get() And 1 = .mudtSNAME(0).mdecVALUE2 Then gblnKMFSUB = True
            '2016/02/09 RSV_トリガー作成要望(フェーズ２)修正 <<<<<-----------

            gblnPosUKIN = False
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 273
            ' Only a VALUE1 of exactly 1 turns this on; 2 or more leaves it False.
            If .fncその他名_get() And 1 = .mudtSNAME(0).mdecVALUE1 Then gblnPosUKIN = True

            gdec原価率初期値 = 50
            gint特殊原価率 = 0
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 282
            ' VALUE1 is read without limits here, and the clamp below brings it into 0..100
            ' whether or not the entry existed.
            If .fncその他名_get() Then
                gdec原価率初期値 = .mudtSNAME(0).mdecVALUE1
                gint特殊原価率 = Convert.ToInt32(.mudtSNAME(0).mdecVALUE2)
            End If
            If gdec原価率初期値 > 100 Then gdec原価率初期値 = 100
            If gdec原価率初期値 < 0 Then gdec原価率初期値 = 0


            gblnPosURKEI = False
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 289
            If .fncその他名_get() And 1 = .mudtSNAME(0).mdecVALUE1 Then gblnPosURKEI = True

            gstrCsvCopyDirectry = "C:\CSV"
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 230
            If .fncその他名_get() Then
                gstrCsvCopyDirectry = .mudtSNAME(0).mstrNM2.Trim
            End If

            gintEOSCD = 0
            ' The nested With targets the same gobjSName object as the outer one, so the lookup
            ' behaves like its neighbours.
            With gobjSName
                .mudtSNAME(0).mintKAISYA = gintIni会社
                .mudtSNAME(0).mintMAIN = 999
                .mudtSNAME(0).mlngSUB = 73
                If .fncその他名_get() Then
                    gintEOSCD = Convert.ToInt32(.mudtSNAME(0).mdecVALUE1)
                End If
            End With

            gblnWriteCsv = False
            With gobjSName
                .mudtSNAME(0).mintKAISYA = gintIni会社
                .mudtSNAME(0).mintMAIN = 999
                .mudtSNAME(0).mlngSUB = 291
                If .fncその他名_get() Then
                    If Convert.ToInt32(.mudtSNAME(0).mdecVALUE1) = 1 Then gblnWriteCsv = True
                End If
            End With

            'gblnPosSIIRE---------------->>>>>
            gblnPosSIIRE = False
            gblnPosSIIRE2 = False
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 341
            If .fncその他名_get() Then
                If (.mudtSNAME(0).mdecVALUE1 >= 1) Then gblnPosSIIRE = True
                If (.mudtSNAME(0).mdecVALUE1 >= 2) Then gblnPosSIIRE2 = True
            End If
            'gblnPosSIIRE<<<<<-----------------

            '2018/11/29 追加 ↓ ---------------->>>>>
            gblnPosDKIN = False
            gblnPosDKIN_RightToLeft = False
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 342
            ' VALUE2 is read whenever the entry exists, whatever VALUE1 is. gintPosDKIN_TAXKUBN is
            ' not reset beforehand, so without the entry it keeps its current value.
            If .fncその他名_get() Then
                If (0 < .mudtSNAME(0).mdecVALUE1) Then
                    gblnPosDKIN = True
                    If (2 = .mudtSNAME(0).mdecVALUE1) Then gblnPosDKIN_RightToLeft = True
                End If
                gintPosDKIN_TAXKUBN = Convert.ToInt32(.mudtSNAME(0).mdecVALUE2)
            End If
            '2018/11/29 追加 ↑ -----------------<<<<<

            'gblnPosHINBAN チェック用
            '2017/08/14 URTZA値引率対応 add -------------------->>>>>
            gblnPosHINBAN = False
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 343
            If .fncその他名_get() And 1 = .mudtSNAME(0).mdecVALUE1 Then gblnPosHINBAN = True
            '2017/08/14 URTZA値引率対応 add --------------------<<<<<


            'SSYOHN項目　状態チェック
            '2014/09/02 品番追加対応
            wstrSQL = " SELECT nvl(MKUBN, 0) FROM SSYOHN WHERE ROWNUM = 1 "
            If fncExecuteRead(wstrSQL) >= 0 Then
                'MKUBNが存在する（True)
                gblnMKUBN = True
            End If
            'SSYOHN項目状態チェック
            If fncExecuteRead(" SELECT 1 FROM USER_TAB_COLUMNS WHERE TABLE_NAME='SSYOHN' AND COLUMN_NAME='FPOINT' ") > 0 Then
                gblnFPOINT = True
            End If
            'SSYOHN項目　状態チェック end
            'URTZM項目　状態チェック 2019.08.13
            wstrSQL = ""
            ' The count must be exactly 2, so a table with only one of BARCD1 and BARCD2 leaves
            ' mblnBARCD False.
            wstrSQL = " SELECT COUNT(*) FROM USER_TAB_COLUMNS WHERE TABLE_NAME='URTZM' AND COLUMN_NAME IN ('BARCD1', 'BARCD2')"
            If fncExecuteRead(wstrSQL) = 2 Then
                gobjURTZ.mblnBARCD = True
            Else
                gobjURTZ.mblnBARCD = False
            End If
            'URTZM項目　状態チェック end

            gbln前受で振替作成 = False
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 349
            If .fncその他名_get() And 1 = .mudtSNAME(0).mdecVALUE1 Then gbln前受で振替作成 = True
            'gbln前受で振替作成　end

            gint売価符号調整 = 0
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 358
            If .fncその他名_get() Then
                gint売価符号調整 = Convert.ToInt32(.mudtSNAME(0).mdecVALUE1)
            End If

            gint取消区分の明細Mode = 0
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 374
            If .fncその他名_get() Then
                gint取消区分の明細Mode = Convert.ToInt32(.mudtSNAME(0).mdecVALUE1)
            End If
            gint仕入先は部門と同じ = 0
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 371
            If .fncその他名_get() Then
                gint仕入先は部門と同じ = Convert.ToInt32(.mudtSNAME(0).mdecVALUE1)
            End If
            gintUserダケシタ = 0
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 380
            If .fncその他名_get() Then
                gintUserダケシタ = Convert.ToInt32(.mudtSNAME(0).mdecVALUE1)
            End If
            gint売上取消の客数符号を調整する = 0
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 384
            If .fncその他名_get() Then
                gint売上取消の客数符号を調整する = Convert.ToInt32(.mudtSNAME(0).mdecVALUE1)
            End If

            ' Only a VALUE1 of exactly 1 enables the JUTZ write; any other value keeps it off.
            gblnWriteJUTZT = False
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 389
            If .fncその他名_get() Then
                If 1 = .mudtSNAME(0).mdecVALUE1 Then
                    gblnWriteJUTZT = True
                End If
            End If

            ' One entry supplies two department numbers, VALUE1 and VALUE2.
            gintNebikiBumon = 0
            gintUnchinBumon = 0
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 387
            If .fncその他名_get() Then
                gintNebikiBumon = Convert.ToInt32(.mudtSNAME(0).mdecVALUE1)
                gintUnchinBumon = Convert.ToInt32(.mudtSNAME(0).mdecVALUE2)
            End If


            gint緊急登録商品の税区分設定元 = 0
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 400
            If .fncその他名_get() Then
                gint緊急登録商品の税区分設定元 = Convert.ToInt32(.mudtSNAME(0).mdecVALUE1)
            End If

            gintUrLoan = 0
            gintUrLoantender = 0
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 401
            If .fncその他名_get() Then
                gintUrLoan = Convert.ToInt32(.mudtSNAME(0).mdecVALUE1)
                gintUrLoantender = Convert.ToInt32(.mudtSNAME(0).mdecVALUE2)
            End If
            ' Example: VALUE2 of 5 gives the list {5}, 99 gives 1 through 20, and 0 or 21 gives an
            ' empty list. The list is rebuilt every time, so it is never Nothing after this point.
            If gintUrLoantender = 99 Then
                gintUrLoantenderList = Enumerable.Range(1, 20).ToList
            ElseIf 0 < gintUrLoantender AndAlso gintUrLoantender <= 20 Then
                Dim wintSub As New List(Of Integer)
                wintSub.Add(gintUrLoantender)
                gintUrLoantenderList = wintSub
            Else
                gintUrLoantenderList = New List(Of Integer)
            End If
        End With

        ' An empty string tells the caller that every step succeeded.
        Return ""
    End Function
    ''' <summary>
    ''' Returns True when the folder already exists or was just created; CreateDirectory also
    ''' creates any missing parent folders. Any exception, such as a bad path or denied access, is
    ''' logged through Write_Log and yields False.
    ''' </summary>
    Public Function CheckMakeDir(ByRef strDir As String) As Boolean

        CheckMakeDir = False
        Try
            If IO.Directory.Exists(strDir) = False Then                '存在するか？
                IO.Directory.CreateDirectory(strDir)                   '無ければ作成する。 
            End If
            Return True
        Catch ex As Exception
            Write_Log("MakeDir", "■ Failure  Dir = " & strDir)
        End Try
        Return False
    End Function
    Public Sub Write_Log(ByVal strFunction As String, ByVal strMessage As String)
        Dim strFILE As String                           '日付ログファイル名
        Dim strTEXT As String                           '追加するテキスト

        ' The file name takes the form <LOG_PATH>\yyyyMMdd_<AssemblyName>.LOG, so a new log file
        ' starts each calendar day and appends continue within the day.
        strFILE = gstrIniLOG_PATH & "\" & Today.ToString("yyyyMMdd_") & My.Application.Info.AssemblyName & ".LOG"
        ' Each line holds the timestamp, two spaces, the function name left-aligned in an
        ' 18-character field, the message and CRLF. For example, "MakeDir" is followed by 11
        ' spaces before the message.
        strTEXT = String.Format("{0:yyyy/MM/dd HH:mm:ss}  {1,-18}", Now, strFunction) & strMessage & vbCrLf

        Try
            ' The append uses the system default encoding, and any write error is swallowed so
            ' logging never stops the caller.
            My.Computer.FileSystem.WriteAllText(strFILE, strTEXT, True, Encoding.Default)
        Catch ex As Exception
        End Try
        ' Once the list holds more than 500 items it is emptied completely, not trimmed, before
        ' the new line is added. The on-screen line leaves out the function name.
        If glstBoxLog.Items.Count > 500 Then
            glstBoxLog.Items.Clear()
        End If
        glstBoxLog.Items.Add(Format(Now, "yyyy/MM/dd HH:mm:ss") & "  " & strMessage)
        glstBoxLog.Refresh()

    End Sub
    ''' <summary>
    ''' 指定日付よりも古いyyyyMMddの始まるファイル名のファイルにマッチングするファイルを消去する
    ''' </summary>
    ''' <param name="strSerchDir"></param>
    ''' <param name="strFileType"></param>
    ''' <remarks></remarks>
    Public Sub DeleteOldyyyyMMddFile(ByVal strSerchDir As String, ByVal strFileType As String, ByVal intOldyyyyMMdd As Integer)

        ' Every asterisk is removed to get the literal suffix, so "*-SEND-TEN.CSV" becomes
        ' "-SEND-TEN.CSV".
        Dim wstrFileTYpe As String = strFileType.Replace("*", "")

        ' A missing folder is treated as nothing to delete.
        If IO.Directory.Exists(strSerchDir) = False Then                '存在するか？
            Exit Sub
        End If

        Dim wintMatch As Integer
        Dim wobjFileInfo As System.IO.FileInfo

        ' The wildcard pattern picks candidates from the top folder only; subfolders are not
        ' searched.
        For Each strDelFileName As String In My.Computer.FileSystem.GetFiles(strSerchDir, FileIO.SearchOption.SearchTopLevelOnly, strFileType)
            wobjFileInfo = My.Computer.FileSystem.GetFileInfo(strDelFileName)
            ' IndexOf finds the first occurrence and is case-sensitive, so a name whose suffix
            ' differs in case from strFileType gives -1 and is kept.
            wintMatch = wobjFileInfo.Name.IndexOf(wstrFileTYpe)
            ' At least eight characters must come before the suffix. A name of eight digits
            ' followed by the suffix gives index 8, and the whole prefix must be numeric.
            If wintMatch >= 8 Then
                If IsNumeric(wobjFileInfo.Name.Substring(0, wintMatch)) Then
                    ' Only the first eight characters are compared with intOldyyyyMMdd, even when
                    ' the numeric prefix is longer. A file is deleted only when those eight digits
                    ' are strictly smaller, so a file dated exactly intOldyyyyMMdd is kept.
                    If CInt(Val(wobjFileInfo.Name.Substring(0, 8))) < intOldyyyyMMdd Then          '始めの8文字が数字かつ古いyyyyMMddなら
                        My.Computer.FileSystem.DeleteFile(strDelFileName)
                    End If
                End If
            End If
        Next
    End Sub
    'Ｓｑｌ（Insert,Update,Delete)実行
    'Ｓｑｌコマンドオブジェクト生成
    Public Function fncExecuteNonQuery(ByVal strSQL As String) As Integer
        ' Returns the affected row count, or -1 after logging the SQL and error text. The command
        ' runs on the shared connection and is disposed on every path.
        Dim wobjCommand As New OracleCommand
        fncExecuteNonQuery = 0
        Try
            With wobjCommand
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = gobjCommDB.mcnnMate
            End With
            fncExecuteNonQuery = wobjCommand.ExecuteNonQuery()
        Catch ex As Exception
            Write_Log("ExecuteNonQuery", "■SqlExecute Failure  SQL = " & strSQL & "  " & ex.Message)
            fncExecuteNonQuery = -1
        Finally
            wobjCommand.Dispose()
        End Try

    End Function

    'SQL(Select)実行 Return 1レコードの値　 -1:error
    'SQLコマンドオブジェクト生成
    Public Function fncExecuteRead(ByVal strSQL As String) As Integer
        ' Returns the first column of the first row converted with CInt, 0 when the query returns
        ' no row, and -1 after logging on any exception. A NULL first column fails the conversion
        ' and also gives -1.
        Dim wobjCommand As New OracleCommand
        Dim wobjOraReader As OracleDataReader = Nothing

        fncExecuteRead = 0
        Try
            With wobjCommand
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = gobjCommDB.mcnnMate
            End With
            wobjOraReader = wobjCommand.ExecuteReader()
            With wobjOraReader
                If .Read() Then
                    ' CInt rounds half to even, so a value of 2.5 comes back as 2 and 3.5 as 4.
                    fncExecuteRead = CInt(.Item(0))
                End If
            End With
        Catch ex As Exception
            fncExecuteRead = -1
            Write_Log("ExecuteRead", "■SqlRead Failure  SQL = " & strSQL & "  " & ex.Message)
        End Try

        ' The cleanup sits after the Try block, so it runs on both the success and the failure
        ' path.
        If wobjOraReader IsNot Nothing Then
            wobjOraReader.Close()
            wobjOraReader.Dispose()
        End If
        wobjCommand.Dispose()
    End Function

    ''' <summary>
    ''' Checks whether URTZM in the connected schema has a BAIHENFLAG column; any returned row means
    ''' True. Errors go to gobjCommDB.psbログ出力ERR rather than Write_Log and give False. The Finally
    ''' block closes the reader even after the Return statements.
    ''' </summary>
    Public Function CheckExsist売変フラグ() As Boolean
        Dim wobjCommand As New OracleCommand                                            'レジマスターデータリーダー
        Dim wobjOraRead As OracleDataReader = Nothing
        Dim sql As String = "SELECT 'X' FROM USER_TAB_COLUMNS WHERE TABLE_NAME='URTZM' AND COLUMN_NAME='BAIHENFLAG'"

        Try
            With wobjCommand
                .CommandText = sql
                .Connection = gobjCommDB.mcnnMate
            End With
            wobjOraRead = wobjCommand.ExecuteReader
            If wobjOraRead.HasRows Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            gobjCommDB.psbログ出力ERR(gstrPGMID, sql, Nothing)
            Return False
        Finally
            If wobjOraRead IsNot Nothing Then
                wobjOraRead.Close()
            End If
            wobjCommand.Dispose()
        End Try
    End Function

End Module
