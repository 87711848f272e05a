' Builds Oracle SELECT statements as plain strings for a set of master tables; nothing here runs
' SQL. Each builder filters by the company number intKaisya, some also by the store number
' intTenpo, and every statement also requires PGMID = 'H0103MT'. Most builders return one shared
' row shape: a constant KUBUN, DELFLAG, CD_01/CD_02, NUM_01 to NUM_20 and CHR_xx, with 0 or blanks
' in unused slots, so KUBUN tells which table a row came from. The SFSCKEY, SPKEY and SADVERT
' builders use a second shape of REGNO/PATTERN/RECCNT/KUBN/COLxx with a joined group count. The
' only outside state read is modH0103MT.gblnFPOINT, in the SSYOHN_2 builder.
Option Explicit On
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Partial Public Class frmH0103MT
    Inherits System.Windows.Forms.Form

    '2015/04/06 H27.4改訂対応 ADD Start-----------------------------------------------
    Structure XmlData
        ''' <summary>
        ''' Every member is a String, so a holder of this Structure keeps each value as text and
        ''' must convert it before using it as a number. Because it is a value type, assigning it to
        ''' another variable copies every field.
        ''' </summary>
        Dim XmlRadioHandy As String    '03_ハンディータイプ
        Dim XmlPos As String
        Dim XmlFtpRoot As String
        Dim XmlKaisya As String
        Dim XmlShow As String
        Dim XmlTenpoTitle As String
        Dim XmlKmfCreate As String
        Dim XmlH0120Dir As String
        Dim XmlH0120Time As String
        Dim XmlUpdateRegNo As String    '20
        Dim XmlExceptKyaku As String    '21
        Dim XmlKmfTaxKubn As String     '22
        Dim XmlSSYOHN51 As String       '23
    End Structure
    ''' <summary>
    ''' Holds XmlTenpo plus twenty numbered XmlKubn string fields, all in one value type. Code that
    ''' walks the KUBN values has to name each field, since they are separate members and not an
    ''' array.
    ''' </summary>
    Structure RestXmlData
        Dim XmlTenpo As String
        Dim XmlKubn1 As String
        Dim XmlKubn2 As String
        Dim XmlKubn3 As String
        Dim XmlKubn4 As String
        Dim XmlKubn5 As String
        Dim XmlKubn6 As String
        Dim XmlKubn7 As String
        Dim XmlKubn8 As String
        Dim XmlKubn9 As String
        Dim XmlKubn10 As String
        Dim XmlKubn11 As String
        Dim XmlKubn12 As String
        Dim XmlKubn13 As String
        Dim XmlKubn14 As String
        Dim XmlKubn15 As String
        Dim XmlKubn16 As String
        Dim XmlKubn17 As String
        Dim XmlKubn18 As String
        Dim XmlKubn19 As String
        Dim XmlKubn20 As String
    End Structure
    '2015/04/06 H27.4改訂対応 ADD End-------------------------------------------------

    Private Function fncMakeSQL_SSNAME(ByVal intKaisya As Integer) _
    As String
        '********************************************************************************
        '*  処理概要　：　SSNAMEのSELECT文を作成する
        '*  返  り  値：　String型　作成した文字列
        '*  機　　　能：　KUBUN                    を出す
        '*  　          DELFLAG                   
        '*  　          CD_01        = MAIN    
        '*  　          CD_02        = SUB    
        '*  　          NUM_01       = VALUE1
        '*  　          NUM_02       = VALUE2
        '*  　          NUM_xx       = '0'
        '*  　          NM CHR_01    = NM     
        '*  　          KANA CHR_02  = KANA   
        '*  　          CHR_xx       = ' '
        '********************************************************************************
        Dim strSQL As String = ""
        ' Every fragment starts with a space, so adjacent pieces never run together when
        ' concatenated, for example "AS KUBUN" followed by ",NVL". Dropping a leading space can
        ' merge two tokens into invalid SQL.
        strSQL = strSQL & " SELECT "
        ' KUBUN is the literal 4 on every row and is the only way to tell SSNAME rows apart from
        ' the other builders' rows, which use 5, 8, 30, 14, 15, 19 and 51.
        strSQL = strSQL & "                4   AS KUBUN"
        ' NVL swaps a NULL DELFLAG for 0, so the column is never NULL. A row with no flag set
        ' reads the same as one explicitly set to 0.
        strSQL = strSQL & " ,NVL(DELFLAG  ,0 ) AS DELFLAG"
        strSQL = strSQL & " ,NVL(MAIN     ,0 ) AS CD_01"
        strSQL = strSQL & " ,NVL(SUB      ,0 ) AS CD_02"
        ' Only VALUE1 and VALUE2 carry numeric data here. They fill the first two of the twenty
        ' NUM slots.
        strSQL = strSQL & " ,NVL(VALUE1   ,0 ) AS NUM_01"
        strSQL = strSQL & " ,NVL(VALUE2   ,0 ) AS NUM_02"
        ' NUM_03 to NUM_20 are constant zeros that pad the row to the shared width of twenty
        ' numeric slots. Removing one would shift every later column by one position.
        strSQL = strSQL & " ,              0   AS NUM_03"
        strSQL = strSQL & " ,              0   AS NUM_04"
        strSQL = strSQL & " ,              0   AS NUM_05"
        strSQL = strSQL & " ,              0   AS NUM_06"
        strSQL = strSQL & " ,              0   AS NUM_07"
        strSQL = strSQL & " ,              0   AS NUM_08"
        strSQL = strSQL & " ,              0   AS NUM_09"
        strSQL = strSQL & " ,              0   AS NUM_10"
        strSQL = strSQL & " ,              0   AS NUM_11"
        strSQL = strSQL & " ,              0   AS NUM_12"
        strSQL = strSQL & " ,              0   AS NUM_13"
        strSQL = strSQL & " ,              0   AS NUM_14"
        strSQL = strSQL & " ,              0   AS NUM_15"
        strSQL = strSQL & " ,              0   AS NUM_16"
        strSQL = strSQL & " ,              0   AS NUM_17"
        strSQL = strSQL & " ,              0   AS NUM_18"
        strSQL = strSQL & " ,              0   AS NUM_19"
        strSQL = strSQL & " ,              0   AS NUM_20"
        ' NM and KANA default to a single space when NULL, so CHR_01 and CHR_02 always hold a
        ' string.
        strSQL = strSQL & " ,NVL(NM     ,' ' ) AS CHR_01"
        strSQL = strSQL & " ,NVL(KANA   ,' ' ) AS CHR_02"
        ' CHR_03 to CHR_08 here are literals of several spaces, while the other builders pad with
        ' a single space. A reader that trims or compares these columns will see different lengths
        ' depending on KUBUN.
        strSQL = strSQL & " ,       '      '   AS CHR_03"
        strSQL = strSQL & " ,       '      '   AS CHR_04"
        strSQL = strSQL & " ,       '      '   AS CHR_05"
        strSQL = strSQL & " ,       '      '   AS CHR_06"
        strSQL = strSQL & " ,       '      '   AS CHR_07"
        strSQL = strSQL & " ,       '      '   AS CHR_08"
        strSQL = strSQL & " FROM SSNAME "
        ' Because intKaisya is an Integer, its digits go straight into the text. For example,
        ' intKaisya = 12 produces " WHERE KAISYA = 12". No store filter is applied, so every store
        ' of the company is returned.
        strSQL = strSQL & " WHERE KAISYA = " & intKaisya.ToString
        ' This restricts the result to rows whose PGMID equals the fixed program id. Rows stored
        ' under any other id are never read, even for the same company.
        strSQL = strSQL & "   AND PGMID = 'H0103MT'"
        '****************************
        fncMakeSQL_SSNAME = strSQL   '
        '****************************
    End Function
    ''' <summary>
    ''' Builds the SKMF select in the shared row shape with KUBUN 5. Unlike most builders, it fills
    ''' eleven NUM slots from real columns plus NUM_19 and NUM_20, and all eight CHR slots. It
    ''' filters by company only.
    ''' </summary>
    Private Function fncMakeSQL_SKMF(ByVal intKaisya As Integer) _
    As String
        '********************************************************************************
        '*  処理概要　：　SKMFのSELECT文を作成する
        '*  返  り  値：　String型　作成した文字列
        '*  機　　　能：　KUBUN                    を出す
        '*  　          DELFLAG                   
        '*  　          CD_01        = CD    
        '*  　          CD_02        = '1'  
        '*  　          CHIKU      
        '*  　          TENPO_Z    
        '*  　          TANTO      
        '*  　          NYUKAI     
        '*  　          RANK_Z     
        '*  　          MEIFLG     
        '*  　          POINT      
        '*  　          UDATE      
        '*  　          PRANK     
        '*  　          YUKODATE  
        '*  　          DMFLG           
        '*  　          NUM_xx       = '0'
        '*  　          TYMD         
        '*  　          SKUBN3        
        '*  　          CHR_01       = KANA   
        '*  　          CHR_02       = TEL
        '*  　          CHR_03       = NM     
        '*  　          CHR_04       = ZIPCD  
        '*  　          CHR_05       = ADDR1  
        '*  　          CHR_06       = ADDR2 
        '*  　          CHR_07       = KEITAI 
        '*  　          CHR_08       = MEMO 
        '********************************************************************************
        Dim strSQL As String = ""
        ' The result of this builder has the same column count and order as the SSNAME query, but
        ' the meaning of each slot depends on KUBUN 5.
        strSQL = strSQL & " SELECT "
        strSQL = strSQL & "                5   AS KUBUN"
        strSQL = strSQL & " ,NVL(DELFLAG  ,0 ) AS DELFLAG"
        strSQL = strSQL & " ,NVL(CD       ,0 ) AS CD_01"
        ' CD_02 is the constant 1 on every row, because SKMF supplies only one code column (CD).
        strSQL = strSQL & " ,              1   AS CD_02"
        ' NUM_01 to NUM_11 come from CHIKU, TENPO, TANTO, NYUKAI, RANK, MEIFLG, POINT, UDATE,
        ' PRANK, YUKODATE and DMFLG in that order, each forced to 0 when NULL. A NULL date-like
        ' value such as UDATE therefore reads as 0.
        strSQL = strSQL & " ,NVL(CHIKU    ,0 ) AS NUM_01"
        ' The store column TENPO is returned as data in NUM_02 rather than used as a filter. Rows
        ' of every store of the company come back together.
        strSQL = strSQL & " ,NVL(TENPO    ,0 ) AS NUM_02"
        strSQL = strSQL & " ,NVL(TANTO    ,0 ) AS NUM_03"
        strSQL = strSQL & " ,NVL(NYUKAI   ,0 ) AS NUM_04"
        strSQL = strSQL & " ,NVL(RANK     ,0 ) AS NUM_05"
        strSQL = strSQL & " ,NVL(MEIFLG   ,0 ) AS NUM_06"
        strSQL = strSQL & " ,NVL(POINT    ,0 ) AS NUM_07"
        strSQL = strSQL & " ,NVL(UDATE    ,0 ) AS NUM_08"
        strSQL = strSQL & " ,NVL(PRANK    ,0 ) AS NUM_09"
        strSQL = strSQL & " ,NVL(YUKODATE ,0 ) AS NUM_10"
        strSQL = strSQL & " ,NVL(DMFLG    ,0 ) AS NUM_11"
        ' NUM_12 to NUM_18 are zero padding. TYMD and SKUBN3 sit after the padding in NUM_19 and
        ' NUM_20, so inserting a new field means replacing a zero slot to keep later positions
        ' fixed.
        strSQL = strSQL & " ,              0   AS NUM_12"
        strSQL = strSQL & " ,              0   AS NUM_13"
        strSQL = strSQL & " ,              0   AS NUM_14"
        strSQL = strSQL & " ,              0   AS NUM_15"
        strSQL = strSQL & " ,              0   AS NUM_16"
        strSQL = strSQL & " ,              0   AS NUM_17"
        strSQL = strSQL & " ,              0   AS NUM_18"
        strSQL = strSQL & " ,NVL(TYMD   ,  0 ) AS NUM_19"
        strSQL = strSQL & " ,NVL(SKUBN3   ,0 ) AS NUM_20"
        ' The text order here is KANA first, then TEL, NM and so on. In SSNAME, by contrast,
        ' CHR_01 is NM, so the same CHR position means different data under different KUBUN
        ' values.
        strSQL = strSQL & " ,NVL(KANA   ,' ' ) AS CHR_01"
        strSQL = strSQL & " ,NVL(TEL    ,' ' ) AS CHR_02"
        strSQL = strSQL & " ,NVL(NM     ,' ' ) AS CHR_03"
        strSQL = strSQL & " ,NVL(ZIPCD  ,' ' ) AS CHR_04"
        strSQL = strSQL & " ,NVL(ADDR1  ,' ' ) AS CHR_05"
        strSQL = strSQL & " ,NVL(ADDR2  ,' ' ) AS CHR_06"
        strSQL = strSQL & " ,NVL(KEITAI ,' ' ) AS CHR_07"
        strSQL = strSQL & " ,NVL(MEMO   ,' ' ) AS CHR_08"
        strSQL = strSQL & " FROM SKMF "
        ' Only the company number filters SKMF rows, so one call returns every matching customer
        ' row across stores.
        strSQL = strSQL & " WHERE KAISYA = " & intKaisya.ToString
        strSQL = strSQL & "   AND PGMID = 'H0103MT'"
        '****************************
        fncMakeSQL_SKMF = strSQL     '
        '****************************
    End Function
    ''' <summary>
    ''' Builds the SBUNRI select in the shared row shape with KUBUN 8. Only CD and NM carry data;
    ''' every other slot is a constant.
    ''' </summary>
    Private Function fncMakeSQL_SBUNRI(ByVal intKaisya As Integer) _
    As String
        '********************************************************************************
        '*  処理概要　：　SBUNRIのSELECT文を作成する
        '*  返  り  値：　String型　作成した文字列
        '*  機　　　能：　KUBUN                    を出す
        '*  　          DELFLAG                   
        '*  　          CD_01        = CD    
        '*  　          CD_02        = '0'  
        '*  　          NUM_xx       = '0'
        '*  　          NM CHR_01    = NM     
        '*  　          CHR_xx       = ' '
        '********************************************************************************
        Dim strSQL As String = ""
        ' This statement is written fragment by fragment, each starting with a space, like the
        ' other shared-shape builders.
        strSQL = strSQL & " SELECT "
        strSQL = strSQL & "                8   AS KUBUN"
        strSQL = strSQL & " ,NVL(DELFLAG  ,0 ) AS DELFLAG"
        strSQL = strSQL & " ,NVL(CD       ,0 ) AS CD_01"
        ' CD_02 is a constant 0 because SBUNRI contributes a single code. Readers keying on CD_01
        ' plus CD_02 therefore see CD_02 = 0 on every SBUNRI row.
        strSQL = strSQL & " ,              0   AS CD_02"
        ' All twenty NUM slots are zero, so rows with KUBUN 8 carry no numeric data beyond DELFLAG
        ' and CD_01.
        strSQL = strSQL & " ,              0   AS NUM_01"
        strSQL = strSQL & " ,              0   AS NUM_02"
        strSQL = strSQL & " ,              0   AS NUM_03"
        strSQL = strSQL & " ,              0   AS NUM_04"
        strSQL = strSQL & " ,              0   AS NUM_05"
        strSQL = strSQL & " ,              0   AS NUM_06"
        strSQL = strSQL & " ,              0   AS NUM_07"
        strSQL = strSQL & " ,              0   AS NUM_08"
        strSQL = strSQL & " ,              0   AS NUM_09"
        strSQL = strSQL & " ,              0   AS NUM_10"
        strSQL = strSQL & " ,              0   AS NUM_11"
        strSQL = strSQL & " ,              0   AS NUM_12"
        strSQL = strSQL & " ,              0   AS NUM_13"
        strSQL = strSQL & " ,              0   AS NUM_14"
        strSQL = strSQL & " ,              0   AS NUM_15"
        strSQL = strSQL & " ,              0   AS NUM_16"
        strSQL = strSQL & " ,              0   AS NUM_17"
        strSQL = strSQL & " ,              0   AS NUM_18"
        strSQL = strSQL & " ,              0   AS NUM_19"
        strSQL = strSQL & " ,              0   AS NUM_20"
        ' NM goes to CHR_01 with a single-space default, and CHR_02 to CHR_08 are single-space
        ' literals.
        strSQL = strSQL & " ,NVL(NM     ,' ' ) AS CHR_01"
        strSQL = strSQL & " ,            ' '   AS CHR_02"
        strSQL = strSQL & " ,            ' '   AS CHR_03"
        strSQL = strSQL & " ,            ' '   AS CHR_04"
        strSQL = strSQL & " ,            ' '   AS CHR_05"
        strSQL = strSQL & " ,            ' '   AS CHR_06"
        strSQL = strSQL & " ,            ' '   AS CHR_07"
        strSQL = strSQL & " ,            ' '   AS CHR_08"
        strSQL = strSQL & " FROM SBUNRI "
        ' The filter uses the company number only, with no store condition.
        strSQL = strSQL & " WHERE KAISYA = " & intKaisya.ToString
        strSQL = strSQL & "   AND PGMID = 'H0103MT'"
        '****************************
        fncMakeSQL_SBUNRI = strSQL     '
        '****************************
    End Function
    ''' <summary>
    ''' Builds the SSYOHN select with KUBUN 30 for one company and one store. Whether NUM_01 reads
    ''' the FPOINT column is decided at build time by modH0103MT.gblnFPOINT, so the text can differ
    ''' between calls with the same arguments.
    ''' </summary>
    Private Function fncMakeSQL_SSYOHN_2(ByVal intKaisya As Integer, ByVal intTenpo As Integer) _
    As String
        '********************************************************************************
        '*  処理概要　：　SSYOHNのSELECT文を作成する
        '*  返  り  値：　String型　作成した文字列
        '*  機　　　能：　KUBUN                     を出す
        '*  　          DELFLAG     
        '*  　          CD_01        = CD    
        '*  　          CD_02        = SCD    
        '*  　          FPOINT    
        '*  　          TANI      
        '*  　          IRISUU     
        '*  　          COLONO     
        '*  　          SIZENO      
        '*  　          NUM_xx       = '0'
        '*  　          CHR_xx       = ' '
        '********************************************************************************
        Dim strSQL As String = ""
        ' The row shape matches the other shared-shape builders: two codes, twenty NUM slots and
        ' eight CHR slots.
        strSQL = strSQL & " SELECT "
        strSQL = strSQL & "               30   AS KUBUN"
        strSQL = strSQL & " ,NVL(DELFLAG  ,0 ) AS DELFLAG"
        strSQL = strSQL & " ,NVL(CD       ,0 ) AS CD_01"
        ' CD_02 takes SCD, so each row is identified by the pair CD and SCD rather than by CD
        ' alone.
        strSQL = strSQL & " ,NVL(SCD      ,0 ) AS CD_02"
        '******* PLUS4対応 ADD Start
        If modH0103MT.gblnFPOINT = True Then
            ' When modH0103MT.gblnFPOINT is True, NUM_01 reads FPOINT. Otherwise the next branch
            ' emits a literal 0 under the same alias, so FPOINT is not named in the statement at
            ' all and the column layout is unchanged.
            strSQL = strSQL & " ,NVL(FPOINT   ,0 ) AS NUM_01"
        Else
            ' This zero keeps NUM_01 present so that TANI and the following columns keep their
            ' positions regardless of the flag.
            strSQL = strSQL & " ,              0   AS NUM_01"
        End If
        '******* PLUS4対応 ADD End
        strSQL = strSQL & " ,NVL(TANI     ,0 ) AS NUM_02"
        ' NUM_03 to NUM_05 are IRISUU, COLONO and SIZENO, each 0 when NULL. NUM_02 is TANI from
        ' the previous fragment.
        strSQL = strSQL & " ,NVL(IRISUU   ,0 ) AS NUM_03"
        strSQL = strSQL & " ,NVL(COLONO   ,0 ) AS NUM_04"
        strSQL = strSQL & " ,NVL(SIZENO   ,0 ) AS NUM_05"
        strSQL = strSQL & " ,              0   AS NUM_06"
        strSQL = strSQL & " ,              0   AS NUM_07"
        strSQL = strSQL & " ,              0   AS NUM_08"
        strSQL = strSQL & " ,              0   AS NUM_09"
        strSQL = strSQL & " ,              0   AS NUM_10"
        strSQL = strSQL & " ,              0   AS NUM_11"
        strSQL = strSQL & " ,              0   AS NUM_12"
        strSQL = strSQL & " ,              0   AS NUM_13"
        strSQL = strSQL & " ,              0   AS NUM_14"
        strSQL = strSQL & " ,              0   AS NUM_15"
        strSQL = strSQL & " ,              0   AS NUM_16"
        strSQL = strSQL & " ,              0   AS NUM_17"
        strSQL = strSQL & " ,              0   AS NUM_18"
        strSQL = strSQL & " ,              0   AS NUM_19"
        strSQL = strSQL & " ,              0   AS NUM_20"
        ' No text column of SSYOHN is returned by this builder; all eight CHR slots are single
        ' spaces.
        strSQL = strSQL & " ,            ' '   AS CHR_01"
        strSQL = strSQL & " ,            ' '   AS CHR_02"
        strSQL = strSQL & " ,            ' '   AS CHR_03"
        strSQL = strSQL & " ,            ' '   AS CHR_04"
        strSQL = strSQL & " ,            ' '   AS CHR_05"
        strSQL = strSQL & " ,            ' '   AS CHR_06"
        strSQL = strSQL & " ,            ' '   AS CHR_07"
        strSQL = strSQL & " ,            ' '   AS CHR_08"
        strSQL = strSQL & " FROM SSYOHN "
        strSQL = strSQL & " WHERE KAISYA = " & intKaisya.ToString
        ' The store filter is added after the company filter. For example, intKaisya = 12 and
        ' intTenpo = 3 produce "WHERE KAISYA = 12 AND TENPO = 3".
        strSQL = strSQL & "   AND TENPO = " & intTenpo.ToString
        strSQL = strSQL & "   AND PGMID = 'H0103MT'"
        '******************************
        fncMakeSQL_SSYOHN_2 = strSQL '
        '******************************
    End Function
    ''' <summary>
    ''' Builds the SSYRITU select with KUBUN 14 for one company and store. MAIN and SUB form the two
    ''' codes, RITU, UKIN and UKINS fill NUM_01 to NUM_03, and NM fills CHR_01.
    ''' </summary>
    Private Function fncMakeSQL_SSYRITU(ByVal intKaisya As Integer, ByVal intTenpo As Integer) _
    As String
        '********************************************************************************
        '*  処理概要　：　SSYRITUのSELECT文を作成する
        '*  返  り  値：　String型　作成した文字列
        '*  機　　　能：　KUBUN                     を出す
        '*  　          DELFLAG                    
        '*  　          CD_01        = MAIN     
        '*  　          CD_02        = SUB      
        '*  　          NUM_01       = RITU      
        '*  　          NUM_02       = UKIN      
        '*  　          NUM_03       = UKINS      
        '*  　          NUM_xx       = '0'
        '*  　          NM CHR_01    = NM    
        '*  　          CHR_xx       = ' '
        '********************************************************************************
        Dim strSQL As String = ""
        ' The statement follows the same fragment-per-column pattern and column order as the other
        ' shared-shape builders.
        strSQL = strSQL & " SELECT "
        strSQL = strSQL & "               14   AS KUBUN"
        strSQL = strSQL & " ,NVL(DELFLAG  ,0 ) AS DELFLAG"
        strSQL = strSQL & " ,NVL(MAIN     ,0 ) AS CD_01"
        strSQL = strSQL & " ,NVL(SUB      ,0 ) AS CD_02"
        ' Each numeric column defaults to 0 when NULL, so a missing rate reads as a zero rate.
        strSQL = strSQL & " ,NVL(RITU     ,0 ) AS NUM_01"
        strSQL = strSQL & " ,NVL(UKIN     ,0 ) AS NUM_02"
        strSQL = strSQL & " ,NVL(UKINS    ,0 ) AS NUM_03"
        ' NUM_04 to NUM_20 are zero padding that keeps the width at twenty numeric slots.
        strSQL = strSQL & " ,              0   AS NUM_04"
        strSQL = strSQL & " ,              0   AS NUM_05"
        strSQL = strSQL & " ,              0   AS NUM_06"
        strSQL = strSQL & " ,              0   AS NUM_07"
        strSQL = strSQL & " ,              0   AS NUM_08"
        strSQL = strSQL & " ,              0   AS NUM_09"
        strSQL = strSQL & " ,              0   AS NUM_10"
        strSQL = strSQL & " ,              0   AS NUM_11"
        strSQL = strSQL & " ,              0   AS NUM_12"
        strSQL = strSQL & " ,              0   AS NUM_13"
        strSQL = strSQL & " ,              0   AS NUM_14"
        strSQL = strSQL & " ,              0   AS NUM_15"
        strSQL = strSQL & " ,              0   AS NUM_16"
        strSQL = strSQL & " ,              0   AS NUM_17"
        strSQL = strSQL & " ,              0   AS NUM_18"
        strSQL = strSQL & " ,              0   AS NUM_19"
        strSQL = strSQL & " ,              0   AS NUM_20"
        ' NM fills CHR_01, and CHR_02 to CHR_08 are single-space literals.
        strSQL = strSQL & " ,NVL(NM     ,' ' ) AS CHR_01"
        strSQL = strSQL & " ,            ' '   AS CHR_02"
        strSQL = strSQL & " ,            ' '   AS CHR_03"
        strSQL = strSQL & " ,            ' '   AS CHR_04"
        strSQL = strSQL & " ,            ' '   AS CHR_05"
        strSQL = strSQL & " ,            ' '   AS CHR_06"
        strSQL = strSQL & " ,            ' '   AS CHR_07"
        strSQL = strSQL & " ,            ' '   AS CHR_08"
        strSQL = strSQL & " FROM SSYRITU "
        strSQL = strSQL & " WHERE KAISYA = " & intKaisya.ToString
        ' The statement is limited to the requested store as well as the company.
        strSQL = strSQL & "   AND TENPO = " & intTenpo.ToString
        strSQL = strSQL & "   AND PGMID = 'H0103MT'"
        '********************************
        fncMakeSQL_SSYRITU = strSQL  '
        '********************************
    End Function
    ''' <summary>
    ''' Builds the SFSCKEY select in the second row shape. Each key row is joined to a per-group
    ''' count, so every row carries how many rows share its REGNO and PATTERN. The result is ordered
    ''' so that each group's rows are contiguous.
    ''' </summary>
    Private Function fncMakeSQL_SFSCKEY(ByVal intKaisya As Integer, ByVal intTenpo As Integer) _
    As String
        '********************************************************************************
        '*  処理概要　：　SFSCKEYのSELECT文を作成する
        '*  返  り  値：　String型　作成した文字列
        '*  機　　　能：　KUBUN                     を出す
        '********************************************************************************
        Dim strSQL As String = ""
        ' Most fragments end with vbNewLine. Those that don't, such as the FROM line and the
        ' KAISYA and TENPO conditions, depend on the next fragment's leading space, so both
        ' separators matter when editing.
        strSQL = strSQL & " SELECT " & vbNewLine
        ' REGNO, PATTERN and RECCNT are taken from the grouped subquery B, not from table A, which
        ' is why they are prefixed B.
        strSQL = strSQL & "  NVL(B.REGNO ,0 )  AS REGNO" & vbNewLine
        strSQL = strSQL & " ,NVL(B.PATTERN,0 ) AS PATTERN" & vbNewLine
        strSQL = strSQL & " ,NVL(B.RECCNT ,0 ) AS RECCNT" & vbNewLine
        ' KUBN is the literal 60 on every row. Note the alias is KUBN here, not the KUBUN of the
        ' shared shape.
        strSQL = strSQL & " ,              60  AS KUBN" & vbNewLine
        ' COL01 is always 0. The key data starts at COL02 with PAGE, followed by KEY_NO, KEY_TYPE,
        ' KEY_CD and KEY_VALUE.
        strSQL = strSQL & " ,              0   AS COL01" & vbNewLine
        strSQL = strSQL & " ,NVL(A.PAGE     ,0 ) AS COL02" & vbNewLine
        strSQL = strSQL & " ,NVL(A.KEY_NO   ,0 ) AS COL03" & vbNewLine
        strSQL = strSQL & " ,NVL(A.KEY_TYPE ,0 ) AS COL04" & vbNewLine
        strSQL = strSQL & " ,NVL(A.KEY_CD   ,0 ) AS COL05" & vbNewLine
        strSQL = strSQL & " ,NVL(A.KEY_VALUE,0 ) AS COL06" & vbNewLine
        ' The colour and preset columns default to an empty literal instead of the single space
        ' the shared-shape builders use.
        strSQL = strSQL & " ,NVL(A.BACKCOLOR,'') AS COL07" & vbNewLine
        strSQL = strSQL & " ,NVL(A.FORECOLOR,'') AS COL08" & vbNewLine
        strSQL = strSQL & " ,NVL(A.PRISET1  ,'') AS COL09" & vbNewLine
        strSQL = strSQL & " ,NVL(A.PRISET2  ,'') AS COL10" & vbNewLine
        ' KEY_VALUE2 is appended last as COL11, after the text columns, so existing COL positions
        ' stay as they are.
        strSQL = strSQL & " ,NVL(A.KEY_VALUE2,0 ) AS COL11" & vbNewLine
        strSQL = strSQL & " FROM SFSCKEY A"
        strSQL = strSQL & " INNER JOIN" & vbNewLine
        ' Subquery B counts SFSCKEY rows per REGNO and PATTERN under the same company, store and
        ' PGMID filter. For example, if REGNO 1 with PATTERN 2 has 40 rows, each of those 40 rows
        ' gets RECCNT = 40.
        strSQL = strSQL & "(SELECT" & vbNewLine
        strSQL = strSQL & "  NVL(C.REGNO ,0 ) AS REGNO" & vbNewLine
        strSQL = strSQL & " ,NVL(C.PATTERN  ,0 ) AS PATTERN" & vbNewLine
        ' COUNT(*) counts every row in the group, including rows whose other columns are NULL.
        strSQL = strSQL & " ,COUNT(*) AS RECCNT" & vbNewLine
        strSQL = strSQL & " FROM  SFSCKEY C" & vbNewLine
        strSQL = strSQL & " WHERE C.KAISYA = " & intKaisya.ToString
        strSQL = strSQL & "   AND C.TENPO  = " & intTenpo.ToString
        strSQL = strSQL & "   AND C.PGMID   = 'H0103MT'" & vbNewLine
        ' The grouping keys are the raw C.REGNO and C.PATTERN, while the selected values are
        ' wrapped in NVL. NULL keys are therefore reported as 0 in B.
        strSQL = strSQL & " GROUP BY C.REGNO, C.PATTERN" & vbNewLine
        strSQL = strSQL & ") B" & vbNewLine
        ' The inner join attaches the group count to each A row with the same PATTERN and REGNO. A
        ' rows with no partner in B are left out of the result.
        strSQL = strSQL & " ON   (A.PATTERN = B.PATTERN" & vbNewLine
        strSQL = strSQL & "   AND A.REGNO = B.REGNO)" & vbNewLine
        ' The outer filter repeats the subquery's company, store and PGMID conditions, so counts
        ' and rows describe the same set.
        strSQL = strSQL & " WHERE A.KAISYA  = " & intKaisya.ToString
        strSQL = strSQL & "   AND A.TENPO   = " & intTenpo.ToString
        strSQL = strSQL & "   AND A.PGMID   = 'H0103MT'" & vbNewLine
        ' Ordering by REGNO, PATTERN, PAGE and KEY_NO keeps each group together in key order. A
        ' reader can take RECCNT rows from the first row of a group to consume exactly that group.
        strSQL = strSQL & " ORDER BY B.REGNO, B.PATTERN, A.PAGE, A.KEY_NO"
        '********************************
        fncMakeSQL_SFSCKEY = strSQL  '
        '********************************
    End Function
    ''' <summary>
    ''' Builds the SPKEY select in the same grouped shape as the SFSCKEY builder, with KUBN 58 and
    ''' no PAGE column. COL02 is therefore KEY_NO and the row ends at COL07.
    ''' </summary>
    Private Function fncMakeSQL_SPKEY(ByVal intKaisya As Integer, ByVal intTenpo As Integer) _
    As String
        '********************************************************************************
        '*  処理概要　：　SPKEYのSELECT文を作成する
        '*  返  り  値：　String型　作成した文字列
        '*  機　　　能：　KUBUN                     を出す
        '********************************************************************************
        Dim strSQL As String = ""
        ' The fragment layout, separators and join structure mirror the SFSCKEY builder, so the
        ' same editing cautions apply.
        strSQL = strSQL & " SELECT " & vbNewLine
        strSQL = strSQL & "  NVL(B.REGNO ,0 )  AS REGNO" & vbNewLine
        strSQL = strSQL & " ,NVL(B.PATTERN,0 ) AS PATTERN" & vbNewLine
        strSQL = strSQL & " ,NVL(B.RECCNT ,0 ) AS RECCNT" & vbNewLine
        ' KUBN 58 distinguishes these rows from SFSCKEY rows, which use 60.
        strSQL = strSQL & " ,              58  AS KUBN" & vbNewLine
        strSQL = strSQL & " ,              0   AS COL01" & vbNewLine
        ' Without a PAGE column, KEY_NO moves up to COL02. The same COL index means different
        ' fields here than in the SFSCKEY result.
        strSQL = strSQL & " ,NVL(A.KEY_NO   ,0 ) AS COL02" & vbNewLine
        strSQL = strSQL & " ,NVL(A.KEY_TYPE ,0 ) AS COL03" & vbNewLine
        strSQL = strSQL & " ,NVL(A.KEY_CD   ,0 ) AS COL04" & vbNewLine
        strSQL = strSQL & " ,NVL(A.KEY_VALUE,0 ) AS COL05" & vbNewLine
        ' KEY_LABEL is the only text column and defaults to an empty literal.
        strSQL = strSQL & " ,NVL(A.KEY_LABEL,'') AS COL06" & vbNewLine
        strSQL = strSQL & " ,NVL(A.KEY_VALUE2,0 ) AS COL07" & vbNewLine
        strSQL = strSQL & " FROM SPKEY A"
        strSQL = strSQL & " INNER JOIN" & vbNewLine
        ' Subquery B counts SPKEY rows per REGNO and PATTERN for the same company, store and
        ' PGMID, giving RECCNT for each group.
        strSQL = strSQL & "(SELECT" & vbNewLine
        strSQL = strSQL & "  NVL(C.REGNO ,0 ) AS REGNO" & vbNewLine
        strSQL = strSQL & " ,NVL(C.PATTERN  ,0 ) AS PATTERN" & vbNewLine
        strSQL = strSQL & " ,COUNT(*) AS RECCNT" & vbNewLine
        strSQL = strSQL & " FROM  SPKEY C" & vbNewLine
        strSQL = strSQL & " WHERE C.KAISYA = " & intKaisya.ToString
        strSQL = strSQL & "   AND C.TENPO  = " & intTenpo.ToString
        strSQL = strSQL & "   AND C.PGMID   = 'H0103MT'" & vbNewLine
        strSQL = strSQL & " GROUP BY C.REGNO, C.PATTERN" & vbNewLine
        strSQL = strSQL & ") B" & vbNewLine
        ' The join on PATTERN and REGNO copies the group's count onto every row of that group.
        strSQL = strSQL & " ON   (A.PATTERN = B.PATTERN" & vbNewLine
        strSQL = strSQL & "   AND A.REGNO = B.REGNO)" & vbNewLine
        strSQL = strSQL & " WHERE A.KAISYA  = " & intKaisya.ToString
        strSQL = strSQL & "   AND A.TENPO   = " & intTenpo.ToString
        strSQL = strSQL & "   AND A.PGMID   = 'H0103MT'" & vbNewLine
        ' There is no page level, so ordering by REGNO, PATTERN and KEY_NO is enough to keep
        ' groups contiguous and keys in order.
        strSQL = strSQL & " ORDER BY B.REGNO, B.PATTERN, A.KEY_NO"
        '********************************
        fncMakeSQL_SPKEY = strSQL  '
        '********************************
    End Function
    ''' <summary>
    ''' Builds the SADVERT select in the grouped shape with KUBN 57. REGNO and PATTERN are fixed at
    ''' 0, and the count is taken per store, so RECCNT is the number of SADVERT rows for the store.
    ''' Five message pairs fill COL03 to COL12.
    ''' </summary>
    Private Function fncMakeSQL_SADVERT(ByVal intKaisya As Integer, ByVal intTenpo As Integer) _
    As String
        '********************************************************************************
        '*  処理概要　：　SADVERTのSELECT文を作成する
        '*  返  り  値：　String型　作成した文字列
        '*  機　　　能：　KUBUN                     を出す
        '********************************************************************************
        Dim strSQL As String = ""
        ' The same separator conventions apply as in the other grouped builders: a trailing
        ' vbNewLine or the next fragment's leading space.
        strSQL = strSQL & " SELECT " & vbNewLine
        ' REGNO and PATTERN are constant 0 because SADVERT has no such grouping. Every row of the
        ' result belongs to one group.
        strSQL = strSQL & "                0   AS REGNO" & vbNewLine
        strSQL = strSQL & " ,              0   AS PATTERN" & vbNewLine
        strSQL = strSQL & " ,NVL(B.RECCNT ,0 ) AS RECCNT" & vbNewLine
        ' KUBN 57 marks advertising rows, and COL02 is the constant 1 on each of them.
        strSQL = strSQL & " ,              57  AS KUBN" & vbNewLine
        strSQL = strSQL & " ,              0   AS COL01" & vbNewLine
        strSQL = strSQL & " ,              1   AS COL02" & vbNewLine
        ' Columns CM1 to CM5 each contribute a numeric KUBN (default 0) and a text MONGON (default
        ' empty) in alternating COL slots. For example, CM3 lands in COL07 and COL08.
        strSQL = strSQL & " ,NVL(A.CM1_KUBN  ,0 ) AS COL03" & vbNewLine
        strSQL = strSQL & " ,NVL(A.CM1_MONGON,'') AS COL04" & vbNewLine
        strSQL = strSQL & " ,NVL(A.CM2_KUBN  ,0 ) AS COL05" & vbNewLine
        strSQL = strSQL & " ,NVL(A.CM2_MONGON,'') AS COL06" & vbNewLine
        strSQL = strSQL & " ,NVL(A.CM3_KUBN  ,0 ) AS COL07" & vbNewLine
        strSQL = strSQL & " ,NVL(A.CM3_MONGON,'') AS COL08" & vbNewLine
        strSQL = strSQL & " ,NVL(A.CM4_KUBN  ,0 ) AS COL09" & vbNewLine
        strSQL = strSQL & " ,NVL(A.CM4_MONGON,'') AS COL10" & vbNewLine
        strSQL = strSQL & " ,NVL(A.CM5_KUBN  ,0 ) AS COL11" & vbNewLine
        strSQL = strSQL & " ,NVL(A.CM5_MONGON,'') AS COL12" & vbNewLine
        strSQL = strSQL & " FROM SADVERT A"
        strSQL = strSQL & " INNER JOIN" & vbNewLine
        strSQL = strSQL & "(SELECT" & vbNewLine
        ' Subquery B groups by TENPO alone. With the store filter already applied, it yields one
        ' row whose RECCNT is the store's total SADVERT row count.
        strSQL = strSQL & "  NVL(C.TENPO ,0 ) AS TENPO" & vbNewLine
        strSQL = strSQL & " ,COUNT(*) AS RECCNT" & vbNewLine
        strSQL = strSQL & " FROM  SADVERT C" & vbNewLine
        strSQL = strSQL & " WHERE C.KAISYA = " & intKaisya.ToString
        strSQL = strSQL & "   AND C.TENPO  = " & intTenpo.ToString
        strSQL = strSQL & "   AND C.PGMID   = 'H0103MT'" & vbNewLine
        strSQL = strSQL & " GROUP BY C.TENPO" & vbNewLine
        strSQL = strSQL & ") B" & vbNewLine
        ' Joining on TENPO copies that single count onto every advertising row of the store.
        strSQL = strSQL & " ON   (A.TENPO = B.TENPO)" & vbNewLine
        strSQL = strSQL & " WHERE A.KAISYA  = " & intKaisya.ToString
        strSQL = strSQL & "   AND A.TENPO   = " & intTenpo.ToString
        strSQL = strSQL & "   AND A.PGMID   = 'H0103MT'" & vbNewLine
        ' Rows come out in GYO order, which is the only ordering this builder sets.
        strSQL = strSQL & " ORDER BY A.GYO"
        '********************************
        fncMakeSQL_SADVERT = strSQL  '
        '********************************
    End Function
    ''' <summary>
    ''' Builds the STAXMF select with KUBUN 15 as a UNION ALL of two reads of the same rows. One
    ''' branch carries ZDATE with RITU2 and the _Z columns; the other carries a fixed code date with
    ''' RITU1 and the M columns. Each tax code therefore yields two rows.
    ''' </summary>
    Private Function fncMakeSQL_STAXMF(ByVal intKaisya As Integer) As String
        '********************************************************************************
        '*  処理概要　：　STAXMFのSELECT文を作成する
        '*  返  り  値：　String型　作成した文字列
        '*  機　　　能：　KUBUN                    を出す
        '*  　          DELFLAG                   
        '*  　          CD_01        = CD    
        '*  　          CD_02        = ZDATE  
        '*  　          NUM_xx       = '0'
        '*  　          NM CHR_01    = NM     
        '********************************************************************************
        '* STAXMFの同じコードの税率が新税率,旧税率の２レコード登録されているため，切替日付に基づき
        '　旧税率の場合は切替日付を'20000101'に置き換えてSELECTする
        '********************************************************************************
        Dim strSQL As String = ""
        ' The rows of this builder carry eleven CHR columns instead of the usual eight, so a
        ' consumer sized for CHR_08 will not see CHR_09 to CHR_11.
        strSQL = strSQL & " SELECT "
        strSQL = strSQL & "                15       AS KUBUN"
        strSQL = strSQL & " ,NVL(DELFLAG  ,0 ) AS DELFLAG"
        strSQL = strSQL & " ,NVL(CD       ,0 ) AS CD_01"
        ' CD_02 here is ZDATE, defaulted to 0 when NULL, so a code with no ZDATE sorts before the
        ' fixed value used in the second branch.
        strSQL = strSQL & " ,NVL(ZDATE    ,0 ) AS CD_02"
        ' NUM_01 takes RITU2 in this branch and RITU1 in the second. Which rate a row holds is
        ' told only by its CD_02.
        strSQL = strSQL & " ,NVL(RITU2    ,0 ) AS NUM_01"
        strSQL = strSQL & " ,                   0   AS NUM_02"
        strSQL = strSQL & " ,                   0   AS NUM_03"
        strSQL = strSQL & " ,                   0   AS NUM_04"
        strSQL = strSQL & " ,                   0   AS NUM_05"
        strSQL = strSQL & " ,                   0   AS NUM_06"
        strSQL = strSQL & " ,                   0   AS NUM_07"
        strSQL = strSQL & " ,                   0   AS NUM_08"
        strSQL = strSQL & " ,                   0   AS NUM_09"
        strSQL = strSQL & " ,                   0   AS NUM_10"
        strSQL = strSQL & " ,                   0   AS NUM_11"
        strSQL = strSQL & " ,                   0   AS NUM_12"
        strSQL = strSQL & " ,                   0   AS NUM_13"
        strSQL = strSQL & " ,                   0   AS NUM_14"
        strSQL = strSQL & " ,                   0   AS NUM_15"
        strSQL = strSQL & " ,                   0   AS NUM_16"
        strSQL = strSQL & " ,                   0   AS NUM_17"
        strSQL = strSQL & " ,                   0   AS NUM_18"
        strSQL = strSQL & " ,                   0   AS NUM_19"
        strSQL = strSQL & " ,                   0   AS NUM_20"
        strSQL = strSQL & " ,NVL(NM         ,' ' ) AS CHR_01"
        strSQL = strSQL & " ,NVL(REC_MARK_Z ,' ' ) AS CHR_02"    ' 2トランレコード記号
        strSQL = strSQL & " ,NVL(SETUMEI_Z  ,' ' ) AS CHR_03"    ' 2説明必要記号
        strSQL = strSQL & " ,NVL(DIS_TITLE_Z,' ' ) AS CHR_04"    ' 2トランタイトル
        strSQL = strSQL & " ,NVL(DIS_MARK_Z ,' ' ) AS CHR_05"    ' 2トランマーク
        strSQL = strSQL & " ,NVL(TAXTAI_ZS  ,' ' ) AS CHR_06"    ' 2税対象（借方）
        strSQL = strSQL & " ,NVL(TAXTAI_ZO  ,' ' ) AS CHR_07"    ' 2税対象（貸方）
        strSQL = strSQL & " ,NVL(TAXTAI_ZI  ,' ' ) AS CHR_08"    ' 2税込内表示
        strSQL = strSQL & " ,NVL(TAX_ZS     ,' ' ) AS CHR_09"    ' 2常に税拔
        strSQL = strSQL & " ,NVL(TAX_ZO     ,' ' ) AS CHR_10"    ' 2常に外税
        strSQL = strSQL & " ,NVL(TAX_ZI     ,' ' ) AS CHR_11"    ' 2常に内税
        strSQL = strSQL & " FROM STAXMF "
        strSQL = strSQL & " WHERE KAISYA = " & intKaisya.ToString
        strSQL = strSQL & "   AND PGMID = 'H0103MT'"
        ' UNION ALL keeps both branches' rows even if they are identical, so the two-rows-per-code
        ' count always holds for each matching STAXMF row.
        strSQL = strSQL & " UNION ALL "
        strSQL = strSQL & " SELECT "
        strSQL = strSQL & "                15       AS KUBUN"
        strSQL = strSQL & " ,NVL(DELFLAG  ,0 ) AS DELFLAG"
        strSQL = strSQL & " ,NVL(CD       ,0 ) AS CD_01"
        ' Every row from this branch gets the same fixed literal in CD_02. For example, code 3
        ' with a ZDATE greater than that literal gives two rows, (3, literal, RITU1) then (3,
        ' ZDATE, RITU2), once sorted.
        strSQL = strSQL & " ,20000101               AS CD_02"
        ' RITU1 is read here, paired with the M-suffixed text columns below.
        strSQL = strSQL & " ,NVL(RITU1    ,0 ) AS NUM_01"
        strSQL = strSQL & " ,                   0   AS NUM_02"
        strSQL = strSQL & " ,                   0   AS NUM_03"
        strSQL = strSQL & " ,                   0   AS NUM_04"
        strSQL = strSQL & " ,                   0   AS NUM_05"
        strSQL = strSQL & " ,                   0   AS NUM_06"
        strSQL = strSQL & " ,                   0   AS NUM_07"
        strSQL = strSQL & " ,                   0   AS NUM_08"
        strSQL = strSQL & " ,                   0   AS NUM_09"
        strSQL = strSQL & " ,                   0   AS NUM_10"
        strSQL = strSQL & " ,                   0   AS NUM_11"
        strSQL = strSQL & " ,                   0   AS NUM_12"
        strSQL = strSQL & " ,                   0   AS NUM_13"
        strSQL = strSQL & " ,                   0   AS NUM_14"
        strSQL = strSQL & " ,                   0   AS NUM_15"
        strSQL = strSQL & " ,                   0   AS NUM_16"
        strSQL = strSQL & " ,                   0   AS NUM_17"
        strSQL = strSQL & " ,                   0   AS NUM_18"
        strSQL = strSQL & " ,                   0   AS NUM_19"
        strSQL = strSQL & " ,                   0   AS NUM_20"
        strSQL = strSQL & " ,NVL(NM          ,' ' ) AS CHR_01"
        strSQL = strSQL & " ,NVL(REC_MARK    ,' ' ) AS CHR_02"   ' 1トランレコード記号
        strSQL = strSQL & " ,NVL(SETUMEI_M   ,' ' ) AS CHR_03"   ' 1説明必要記号
        strSQL = strSQL & " ,NVL(DIS_TITLE   ,' ' ) AS CHR_04"   ' 1トランタイトル
        strSQL = strSQL & " ,NVL(DIS_MARK    ,' ' ) AS CHR_05"   ' 1トランマーク
        strSQL = strSQL & " ,NVL(TAXTAI_MS   ,' ' ) AS CHR_06"   ' 1税対象（借方）
        strSQL = strSQL & " ,NVL(TAXTAI_MO   ,' ' ) AS CHR_07"   ' 1税対象（貸方）
        strSQL = strSQL & " ,NVL(TAXTAI_MI   ,' ' ) AS CHR_08"   ' 1税込内表示
        strSQL = strSQL & " ,NVL(TAX_MS      ,' ' ) AS CHR_09"   ' 1常に税拔
        strSQL = strSQL & " ,NVL(TAX_MO      ,' ' ) AS CHR_10"   ' 1常に外税
        strSQL = strSQL & " ,NVL(TAX_MI      ,' ' ) AS CHR_11"   ' 1常に内税
        strSQL = strSQL & " FROM STAXMF "
        strSQL = strSQL & " WHERE KAISYA = " & intKaisya.ToString
        ' Both branches use identical WHERE conditions, so they read exactly the same set of
        ' STAXMF rows.
        strSQL = strSQL & "   AND PGMID = 'H0103MT'"
        ' This ORDER BY sorts the whole union, not just the second branch, using the aliases both
        ' branches share. Each code's rows are therefore adjacent and ordered by CD_02.
        strSQL = strSQL & " ORDER BY CD_01, CD_02 "
        '********************************
        fncMakeSQL_STAXMF = strSQL  '
        '********************************
    End Function
    ''' <summary>
    ''' Builds a second SSYOHN select for one company and store with KUBUN 51. Its aliases do not
    ''' follow the shared shape: it has no CD_02, and names such as TAXNO, KUKIN1 and CHR_25 appear.
    ''' A consumer of these rows cannot reuse the shared-shape column mapping.
    ''' </summary>
    Private Function fncMakeSQL_SSYOHN_51(ByVal intKaisya As Integer, ByVal intTenpo As Integer) _
    As String
        '********************************************************************************
        '*  処理概要　：　SSYOHNのSELECT文を作成する
        '*  返  り  値：　String型　作成した文字列
        '*  機　　　能：　KUBUN                     を出す
        '********************************************************************************
        Dim strSQL As String = ""
        ' Unlike the KUBUN 30 builder for the same table, this one returns pricing and tax fields
        ' instead of unit and size fields.
        strSQL = strSQL & " SELECT "
        strSQL = strSQL & "               51   AS KUBUN"
        strSQL = strSQL & " ,NVL(DELFLAG  ,0 ) AS DELFLAG"
        strSQL = strSQL & " ,NVL(CD       ,0 ) AS CD_01"
        ' The first numeric alias is NUM_04, a constant 0. Numbering starts there, so alias
        ' numbers here don't match those in other builders.
        strSQL = strSQL & " ,0                 AS NUM_04"
        ' BUMON through MKUBN fill NUM_05 to NUM_10, each 0 when NULL.
        strSQL = strSQL & " ,NVL(BUMON    ,0 ) AS NUM_05"
        strSQL = strSQL & " ,NVL(URITAX   ,0 ) AS NUM_06"
        strSQL = strSQL & " ,NVL(MENKUBN  ,0 ) AS NUM_07"
        strSQL = strSQL & " ,NVL(MIX      ,0 ) AS NUM_08"
        strSQL = strSQL & " ,NVL(PBAISU   ,0 ) AS NUM_09"
        strSQL = strSQL & " ,NVL(MKUBN    ,0 ) AS NUM_10"
        ' TRUNC cuts DKIN toward zero. For example, 12.7 becomes 12 and -12.7 becomes -12. The
        ' untruncated value is also returned later as NUM_27.
        strSQL = strSQL & " ,TRUNC(NVL(DKIN ,0 )) AS NUM_11"
        strSQL = strSQL & " ,NVL(TAXNO    ,0 ) AS TAXNO"
        ' TRUNC with 0 places gives the same result as plain TRUNC, so UKIN and UKINS arrive as
        ' whole numbers.
        strSQL = strSQL & " ,TRUNC(NVL(UKIN  ,0), 0) AS NUM_13"
        strSQL = strSQL & " ,TRUNC(NVL(UKINS ,0), 0) AS NUM_14"
        strSQL = strSQL & " ,NVL(KUKIN1   ,0 ) AS KUKIN1"
        strSQL = strSQL & " ,NVL(KUKIN1   ,0 ) AS KUKINS1"
        ' TAXNO2 and the UKIN_K2 and UKINS_K2 pair fill NUM_17 to NUM_19 as a second set next to
        ' TAXNO, UKIN and UKINS.
        strSQL = strSQL & " ,NVL(TAXNO2   ,0 ) AS NUM_17"
        strSQL = strSQL & " ,NVL(UKIN_K2  ,0 ) AS NUM_18"
        strSQL = strSQL & " ,NVL(UKINS_K2 ,0 ) AS NUM_19"
        ' NUM_20 to NUM_24 are zero placeholders.
        strSQL = strSQL & " ,0                 AS NUM_20"
        strSQL = strSQL & " ,0                 AS NUM_21"
        strSQL = strSQL & " ,0                 AS NUM_22"
        strSQL = strSQL & " ,0                 AS NUM_23"
        strSQL = strSQL & " ,0                 AS NUM_24"
        ' NM and KANA default to a single space. DKIN follows as NUM_27, then five single-space
        ' placeholders.
        strSQL = strSQL & " ,NVL(NM     ,' ' ) AS CHR_25"
        strSQL = strSQL & " ,NVL(KANA   ,' ' ) AS CHR_02"
        strSQL = strSQL & " ,NVL(DKIN     ,0 ) AS NUM_27"
        strSQL = strSQL & " ,' '               AS CHR_28"
        strSQL = strSQL & " ,' '               AS CHR_29"
        strSQL = strSQL & " ,' '               AS CHR_30"
        strSQL = strSQL & " ,' '               AS CHR_31"
        strSQL = strSQL & " ,' '               AS CHR_32"
        strSQL = strSQL & " FROM SSYOHN "
        strSQL = strSQL & " WHERE KAISYA = " & intKaisya.ToString
        ' The company, store and PGMID filters match those of the KUBUN 30 SSYOHN builder, so both
        ' read the same SSYOHN rows.
        strSQL = strSQL & "   AND TENPO = " & intTenpo.ToString
        strSQL = strSQL & "   AND PGMID = 'H0103MT'"
        '******************************
        fncMakeSQL_SSYOHN_51 = strSQL '
        '******************************
    End Function

    ''' <summary>
    ''' Builds the STRANS select in the shared row shape with KUBUN 19. Only DELFLAG, CD and NM
    ''' carry data; CD_02, all NUM slots and CHR_02 to CHR_08 are constants.
    ''' </summary>
    Private Function fncMakeSQL_STRANS(ByVal intKaisya As Integer) _
    As String
        '********************************************************************************
        '*  処理概要　：　STRANSのSELECT文を作成する
        '*  返  り  値：　String型　作成した文字列
        '*  機　　　能：　KUBUN                    を出す
        '*  　          DELFLAG                   
        '*  　          CD_01        = CD    
        '*  　          CD_02        = '0'  
        '*  　          NUM_xx       = '0'
        '*  　          NM CHR_01    = NM     
        '*  　          CHR_xx       = ' '
        '********************************************************************************
        Dim strSQL As String = ""
        ' The column list is the same as the SBUNRI builder's apart from KUBUN and the source
        ' table.
        strSQL = strSQL & " SELECT "
        ' KUBUN 19 is the only value that separates STRANS rows from SBUNRI rows, which have the
        ' same column shape.
        strSQL = strSQL & "               19   AS KUBUN"
        strSQL = strSQL & " ,NVL(DELFLAG  ,0 ) AS DELFLAG"
        strSQL = strSQL & " ,NVL(CD       ,0 ) AS CD_01"
        ' CD_02 is a constant 0 because STRANS supplies one code, CD.
        strSQL = strSQL & " ,              0   AS CD_02"
        ' NUM_01 to NUM_20 are all zero padding, kept so the row width matches the other
        ' shared-shape builders.
        strSQL = strSQL & " ,              0   AS NUM_01"
        strSQL = strSQL & " ,              0   AS NUM_02"
        strSQL = strSQL & " ,              0   AS NUM_03"
        strSQL = strSQL & " ,              0   AS NUM_04"
        strSQL = strSQL & " ,              0   AS NUM_05"
        strSQL = strSQL & " ,              0   AS NUM_06"
        strSQL = strSQL & " ,              0   AS NUM_07"
        strSQL = strSQL & " ,              0   AS NUM_08"
        strSQL = strSQL & " ,              0   AS NUM_09"
        strSQL = strSQL & " ,              0   AS NUM_10"
        strSQL = strSQL & " ,              0   AS NUM_11"
        strSQL = strSQL & " ,              0   AS NUM_12"
        strSQL = strSQL & " ,              0   AS NUM_13"
        strSQL = strSQL & " ,              0   AS NUM_14"
        strSQL = strSQL & " ,              0   AS NUM_15"
        strSQL = strSQL & " ,              0   AS NUM_16"
        strSQL = strSQL & " ,              0   AS NUM_17"
        strSQL = strSQL & " ,              0   AS NUM_18"
        strSQL = strSQL & " ,              0   AS NUM_19"
        strSQL = strSQL & " ,              0   AS NUM_20"
        ' NM is the only text returned; a NULL name reads as a single space.
        strSQL = strSQL & " ,NVL(NM     ,' ' ) AS CHR_01"
        strSQL = strSQL & " ,            ' '   AS CHR_02"
        strSQL = strSQL & " ,            ' '   AS CHR_03"
        strSQL = strSQL & " ,            ' '   AS CHR_04"
        strSQL = strSQL & " ,            ' '   AS CHR_05"
        strSQL = strSQL & " ,            ' '   AS CHR_06"
        strSQL = strSQL & " ,            ' '   AS CHR_07"
        strSQL = strSQL & " ,            ' '   AS CHR_08"
        strSQL = strSQL & " FROM STRANS "
        ' Only company and PGMID filter STRANS, so rows are not limited to a store.
        strSQL = strSQL & " WHERE KAISYA = " & intKaisya.ToString
        strSQL = strSQL & "   AND PGMID = 'H0103MT'"
        '****************************
        fncMakeSQL_STRANS = strSQL   '
        '****************************
    End Function

End Class
