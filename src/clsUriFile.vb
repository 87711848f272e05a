' Builds a CSV from sales rows in a database, one line per row, appending each line to a dated
' file under a fixed folder, and copies that file under another dated name into a chosen folder.
' The constructor fixes both file names from one date number and creates both folders. Either
' public Write overload then runs SelectUriData with key or time criteria. The private Write turns
' each row into columns and queries SelectTenderData per row for a payment column. Copy is a
' separate step for after writing. Errors are logged, and callers see only False.
Imports System.IO
Imports System.Text

Public Class clsUriFile
    ''' <summary>
    ''' The {0} slot takes the constructor's ymd as plain digits, so ymd 5 gives "MOTO5.CSV".
    ''' </summary>
    Public Const MotoFileFormat As String = "MOTO{0}.CSV"
    Public Const UriFileFormat As String = "URI{0}.CSV"

    Private motoFile As String
    ''' <summary>
    ''' Fixed source folder for the written file; only the copy target comes from the constructor.
    ''' </summary>
    Private motoDirectry As String = "C:\MATE\CSV"
    Private uriFile As String
    Private uriDirectry As String = "C:\CSV"

    ''' <summary>
    ''' Carries one of two filters for SelectUriData: type picks whether urtzKey or ymd and hms is
    ''' read; the other fields are ignored.
    ''' </summary>
    Public Class Criteria
        Public type As CriteriaType = CriteriaType.Key
        Public urtzKey As clsURTZ.ClsURTZ.Data_Key
        Public ymd As Integer
        Public hms As Integer
    End Class

    Public Enum CriteriaType
        Key
        Ymdhms
    End Enum

    Public Sub New(ymd As Integer, copyDirectry As String)
        ' Assigned before the Try, so the argument replaces the default folder even when folder
        ' creation later fails.
        uriDirectry = copyDirectry
        Try
            motoFile = String.Format(MotoFileFormat, ymd)
            uriFile = String.Format(UriFileFormat, ymd)

            ' Both folders are created up front so the later writes and the copy do not fail on a
            ' missing directory.
            If Not Directory.Exists(motoDirectry) Then
                Directory.CreateDirectory(motoDirectry)
            End If

            If Not Directory.Exists(uriDirectry) Then
                Directory.CreateDirectory(uriDirectry)
            End If
        Catch ex As Exception
            Write_Log("clsUriFile.New", "★Error : " & ex.Message)
        End Try
    End Sub

    Public Function Copy() As Boolean
        Dim ret As Boolean = False

        Try
            ' The third argument True lets the copy replace an existing target file; a missing
            ' source file lands in the Catch and returns False.
            File.Copy(Path.Combine(motoDirectry, motoFile), Path.Combine(uriDirectry, uriFile), True)
            ret = True
        Catch ex As Exception
            Write_Log("clsUriFile.Copy", "★Error : " & ex.Message)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Selects the rows of one slip identified by urtzKey. If an exception is caught, the function
    ''' ends without a Return, so it yields the Boolean default False.
    ''' </summary>
    Public Function Write(urtzKey As clsURTZ.ClsURTZ.Data_Key, Optional overwrite As Boolean = False) As Boolean
        Try
            Dim criteria As New Criteria With {
                .type = CriteriaType.Key,
                .urtzKey = urtzKey
            }

            Return Write(SelectUriData(criteria), overwrite)
        Catch ex As Exception
            Write_Log("clsUriFile.Write", "★Error : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Selects every row whose SETDATE is after ymd, or equal to ymd with KOSTIME at or after hms.
    ''' If an exception is caught, the function yields False.
    ''' </summary>
    Public Function Write(ymd As Integer, hms As Integer, Optional overwrite As Boolean = False) As Boolean
        Try
            Dim criteria As New Criteria With {
                .type = CriteriaType.Ymdhms,
                .ymd = ymd,
                .hms = hms
            }

            Return Write(SelectUriData(criteria), overwrite)
        Catch ex As Exception
            Write_Log("clsUriFile.Write", "★Error : " & ex.Message)
        End Try
    End Function

    Private Function Write(uriData As DataTable, Optional overwrite As Boolean = False) As Boolean
        Try
            If (overwrite) Then
                ' Truncation happens before the null check, so overwrite empties the file even
                ' when the query failed and nothing is written.
                File.WriteAllText(Path.Combine(motoDirectry, motoFile), "", Encoding.Default)
            End If

            If (uriData Is Nothing) Then
                Return False
            End If

            Dim lines As New List(Of String)
            ' Column order here is the file layout, and the optional columns below shift every
            ' later column.
            For Each row As DataRow In uriData.Rows
                Dim items As New List(Of Object)
                items.Add(row("TENPO"))
                items.Add(row("TENPO_NM"))
                items.Add(row("DDATE"))
                items.Add(row("UTIME"))
                items.Add(row("REGNO"))
                items.Add(row("DENP"))
                items.Add(row("KUBN_NM"))
                items.Add(row("KYAKU"))
                items.Add(row("TANTO"))
                items.Add(row("GYO"))
                items.Add(row("JAN"))
                ' gintEOSCD of 1 adds EOSCD and 2 adds CLASS; any other value adds neither, so the
                ' line is one column shorter.
                If gintEOSCD = 1 Then items.Add(row("EOSCD"))
                If gintEOSCD = 2 Then items.Add(row("CLASS"))
                items.Add(row("SIIRE"))
                items.Add(row("BUMON"))
                items.Add(row("JAN_NM"))
                items.Add(row("KOSU"))
                ' When gintIni下代表示 is 0, the column is still written blank rather than dropped, so
                ' the width does not depend on this setting.
                If gintIni下代表示 = 0 Then
                    items.Add(String.Empty)
                Else
                    items.Add(row("DKINS"))
                End If
                items.Add(row("UKINS"))
                items.Add(row("NEBKS"))
                items.Add(row("URKEIS"))
                items.Add(row("URKEI"))
                If gintIni下代表示 = 0 Then
                    items.Add(String.Empty)
                Else
                    items.Add(row("DKEI"))
                End If

                ' A key is rebuilt from the row so tender rows can be looked up for the same slip.
                Dim urtzKey As New clsURTZ.ClsURTZ.Data_Key
                urtzKey.intKAISYA = row("KAISYA")
                urtzKey.intS_DATE = row("S_DATE")
                urtzKey.intTENPO = row("TENPO")
                urtzKey.intREGNO = row("REGNO")
                urtzKey.intKUBN = row("KUBN")
                urtzKey.intDENP = row("DENP")

                Dim tenderData As DataTable = SelectTenderData(urtzKey)
                ' A failed tender query, or a slip without tender rows, still writes three blank
                ' columns to keep the line width.
                If (tenderData Is Nothing) OrElse tenderData.Rows.Count = 0 Then
                    items.Add(String.Empty)
                    items.Add(String.Empty)
                    items.Add(String.Empty)
                Else
                    ' Rows are ordered by TENDER_CD, so only the lowest-coded payment method is
                    ' written.
                    For Each tenderRow As DataRow In tenderData.Rows
                        items.Add(tenderRow("TENDER_CD"))
                        items.Add(tenderRow("TENDER_NM"))
                        items.Add(String.Empty)
                        Exit For
                    Next
                End If
                ' Each value is passed through fncCsvItem before joining, so embedded commas do
                ' not split columns.
                lines.Add(String.Join(",", items.Select(AddressOf fncCsvItem)))

                ' Each line is appended as soon as it is built. If a later row throws, the lines
                ' already written stay in the file and the method returns False. The list is
                ' cleared so the next append does not repeat the line.
                File.AppendAllLines(Path.Combine(motoDirectry, motoFile), lines, Encoding.Default)
                lines.Clear()
                ' Lets the UI message loop run between rows during a long export.
                Application.DoEvents()
            Next

            Return True
        Catch ex As Exception
            Write_Log("clsUriFile.Write", "★Error : " & ex.Message)
        End Try
    End Function

    ''' <summary>A value with a comma, quote or line break is quoted, so it stays one column.</summary>
    Private Shared Function fncCsvItem(item As Object) As String
        Dim strItem As String = item.ToString
        ' A value with none of the four characters is returned unchanged.
        If strItem.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return strItem
        ' Inner quotes are doubled and the whole value is wrapped, so a"b becomes "a""b".
        Return """" & strItem.Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' Returns Nothing when the query helper reports -1, and the private Write treats that as
    ''' failure.
    ''' </summary>
    Private Function SelectUriData(criteria As Criteria) As DataTable
        Dim tbl As New DataTable
        Dim sql As New StringBuilder

        sql.Append("SELECT ")
        sql.Append("    NVL(um.KAISYA, 0) AS KAISYA, ")
        sql.Append("    NVL(um.S_DATE, 0) AS S_DATE, ")
        sql.Append("    NVL(um.TENPO, 0) AS TENPO, ")
        sql.Append("    NVL(tp.NM, '') AS TENPO_NM, ")
        sql.Append("    NVL(um.DDATE, 0) AS DDATE, ")
        sql.Append("    NVL(um.UTIME, 0) AS UTIME, ")
        sql.Append("    NVL(um.REGNO, 0) AS REGNO, ")
        sql.Append("    NVL(um.DENP, 0) AS DENP, ")
        sql.Append("    NVL(um.KUBN, 0) AS KUBN, ")
        ' Maps KUBN 1 and 2 to fixed labels and any other code to an empty string. The WHERE
        ' clause also admits 11 and 12, which therefore get an empty KUBN_NM.
        sql.Append("    DECODE(um.KUBN, 1, '売上', 2, '返品', '') AS KUBN_NM, ")
        sql.Append("    NVL(um.KYAKU, 0) AS KYAKU, ")
        sql.Append("    NVL(um.TANTO, 0) AS TANTO, ")
        sql.Append("    NVL(um.GYO, 0) AS GYO, ")
        sql.Append("    NVL(um.JAN, 0) AS JAN, ")
        sql.Append("    NVL(ec.EOSCD, 0) AS EOSCD, ")
        sql.Append("    NVL(um.CLASS, 0) AS CLASS, ")
        sql.Append("    NVL(um.SIIRE, 0) AS SIIRE, ")
        sql.Append("    NVL(um.BUMON, 0) AS BUMON, ")
        ' JAN 0 takes the department name from BUMON; any other JAN takes the product name, with a
        ' fixed fallback label when no SYOHN row matches.
        sql.Append("    CASE WHEN um.JAN=0 THEN NVL(bm.NM, '') ELSE NVL(sh.NM, '未登録') END JAN_NM, ")
        sql.Append("    NVL(um.KOSU, 0) AS KOSU, ")
        sql.Append("    NVL(um.DKINS, 0) AS DKINS, ")
        sql.Append("    NVL(um.UKINS, 0) AS UKINS, ")
        sql.Append("    NVL(um.NEBKS, 0) AS NEBKS, ")
        sql.Append("    NVL(um.URKEIS, 0) AS URKEIS, ")
        sql.Append("    NVL(um.URKEI, 0) AS URKEI, ")
        sql.Append("    NVL(um.DKEI, 0) AS DKEI, ")
        sql.Append("    NVL(ut.KYKSO, 0) AS KYKSO, ")
        sql.Append("    NVL(sn.NM, '') AS KYKSO_NM ")
        sql.Append("FROM ")
        sql.Append("    URTZM um, ")
        sql.Append("    TENPO tp, ")
        ' Grouping on all four columns removes duplicate EOSCD rows, so the outer join adds one
        ' row per distinct code rather than repeating identical ones.
        sql.Append("    (SELECT ")
        sql.Append("        KAISYA,TENPO,JAN,EOSCD ")
        sql.Append("    FROM ")
        sql.Append("        EOSCD ")
        sql.Append("    GROUP BY ")
        sql.Append("        KAISYA,TENPO,JAN,EOSCD ")
        sql.Append("    ) ec, ")
        sql.Append("    BUMON bm, ")
        sql.Append("    SYOHN sh, ")
        sql.Append("    URTZT ut, ")
        sql.Append("    SNAME sn ")
        sql.Append("WHERE ")
        If (criteria.type = CriteriaType.Key) Then
            ' The company filter uses gintNowKaisya, not the key's intKAISYA field.
            sql.Append("    um.KAISYA=" & gintNowKaisya & " AND ")
            sql.Append("    um.S_DATE=" & criteria.urtzKey.intS_DATE & " AND ")
            sql.Append("    um.TENPO=" & criteria.urtzKey.intTENPO & " AND ")
            sql.Append("    um.REGNO=" & criteria.urtzKey.intREGNO & " AND ")
            sql.Append("    um.KUBN=" & criteria.urtzKey.intKUBN & " AND ")
            sql.Append("    um.KYAKU=" & criteria.urtzKey.lngKYAKU & " AND ")
            sql.Append("    um.DDATE=" & criteria.urtzKey.intDDATE & " AND ")
            sql.Append("    um.DENP=" & criteria.urtzKey.intDENP & " AND ")
        Else
            ' The parentheses keep the OR inside this condition, so the following AND filters
            ' apply to both branches.
            sql.Append("    ((um.SETDATE=" & criteria.ymd & " AND um.KOSTIME>=" & criteria.hms & ") OR ")
            sql.Append("    um.SETDATE>" & criteria.ymd & ") AND ")
        End If
        sql.Append("    um.DELDATE = 0 AND ")
        sql.Append("    um.KUBN  IN ( 1 , 11 , 2 , 12 ) AND ")
        sql.Append("    um.MKUBN IN ( 0 , 1 ) AND ")
        ' The (+) marks Oracle outer joins, so missing TENPO, EOSCD, BUMON, SYOHN or SNAME rows
        ' keep the sales row, and NVL fills the defaults.
        sql.Append("    tp.KAISYA(+)=um.KAISYA AND ")
        sql.Append("    tp.CD(+)=um.TENPO AND ")
        sql.Append("    ec.KAISYA(+)=um.KAISYA AND ")
        sql.Append("    ec.TENPO(+)=um.TENPO AND ")
        sql.Append("    ec.JAN(+)=um.JAN AND ")
        sql.Append("    bm.KAISYA(+)=um.KAISYA AND ")
        sql.Append("    bm.CD(+)=um.BUMON AND ")
        sql.Append("    sh.KAISYA(+)=um.KAISYA AND ")
        sql.Append("    sh.TENPO(+)=um.TENPO AND ")
        sql.Append("    sh.CD(+)=um.JAN AND ")
        ' URTZT is joined without (+), so a sales row is dropped unless a matching URTZT row
        ' exists with GYO 1 and DKUBN 0.
        sql.Append("    ut.KAISYA=um.KAISYA AND ")
        sql.Append("    ut.S_DATE=um.S_DATE AND ")
        sql.Append("    ut.TENPO=um.TENPO AND ")
        sql.Append("    ut.REGNO=um.REGNO AND ")
        sql.Append("    ut.KUBN=um.KUBN AND ")
        sql.Append("    ut.KYAKU=um.KYAKU AND ")
        sql.Append("    ut.DDATE=um.DDATE AND ")
        sql.Append("    ut.DENP=um.DENP AND ")
        sql.Append("    ut.GYO=1 AND ")
        sql.Append("    ut.DKUBN=0 AND ")
        sql.Append("    sn.KAISYA(+)=ut.KAISYA AND ")
        sql.Append("    sn.MAIN(+)=20 AND ")
        sql.Append("    sn.SUB(+)=ut.KYKSO AND ")
        sql.Append("    sn.SUB(+)<>0 ")
        sql.Append("ORDER BY ")
        ' Ordering by SETDATE and KOSTIME first lists rows in the order the time criteria scan
        ' them; GYO last keeps each slip's lines in sequence.
        sql.Append("    um.SETDATE, ")
        sql.Append("    um.KOSTIME, ")
        sql.Append("    um.S_DATE, ")
        sql.Append("    um.UTIME, ")
        sql.Append("    um.TENPO, ")
        sql.Append("    um.REGNO, ")
        sql.Append("    um.DENP, ")
        sql.Append("    um.GYO ")
        If (gobjURTZ.FncSQL_DataTable_EXEC(sql.ToString, tbl) = -1) Then
            Return Nothing
        End If

        Return tbl
    End Function

    ''' <summary>
    ''' Returns payment codes 1 to 20 for one slip, one row per code and name, with amounts summed.
    ''' KINGAKU is computed, but Write does not output it.
    ''' </summary>
    Private Function SelectTenderData(urtzKey As clsURTZ.ClsURTZ.Data_Key) As DataTable
        Dim tbl As New DataTable
        Dim sql As New StringBuilder

        sql.Append("SELECT ")
        sql.Append("    NVL(ut.DKUBN, 0) AS TENDER_CD, ")
        sql.Append("    NVL(sn.NM, '') AS TENDER_NM, ")
        sql.Append("    SUM(NVL(ut.DATA1, 0)) AS KINGAKU ")
        sql.Append("FROM ")
        sql.Append("    URTZT ut, ")
        sql.Append("    SNAME sn ")
        sql.Append("WHERE ")
        sql.Append("    ut.KAISYA=" & urtzKey.intKAISYA & " AND ")
        sql.Append("    ut.S_DATE=" & urtzKey.intS_DATE & " AND ")
        sql.Append("    ut.TENPO=" & urtzKey.intTENPO & " AND ")
        sql.Append("    ut.REGNO=" & urtzKey.intREGNO & " AND ")
        sql.Append("    ut.KUBN=" & urtzKey.intKUBN & " AND ")
        sql.Append("    ut.DENP=" & urtzKey.intDENP & " AND ")
        ' Code 0 is excluded here; SelectUriData uses the DKUBN 0 row as its header join.
        sql.Append("    ut.DKUBN BETWEEN 1 AND 20 AND ")
        sql.Append("    ut.DELDATE = 0 AND ")
        sql.Append("    sn.KAISYA(+)=ut.KAISYA AND ")
        sql.Append("    sn.MAIN(+)=7 AND ")
        sql.Append("    sn.SUB(+)=ut.DKUBN ")
        sql.Append("GROUP BY ")
        sql.Append("    ut.DKUBN, sn.NM ")
        sql.Append("ORDER BY ")
        ' Ordering ascending lets Write take the lowest payment code by reading only the first
        ' row.
        sql.Append("    TENDER_CD ")
        If (gobjURTZ.FncSQL_DataTable_EXEC(sql.ToString, tbl) = -1) Then
            Return Nothing
        End If

        Return tbl
    End Function
End Class
