' Declares the designer-managed half of a Windows Forms window and the settings and size constants
' kept beside it. The form shows processed counts, a progress bar, a log list and a grid whose
' columns hold the receive, end-of-day and send date, time, status and count. The Dispose override
' frees the designer's component container before the base form tears down its window. Option
' Strict is on, so the Long and Integer constants below mix with other numeric types only through
' explicit conversions.
Option Strict On
Option Explicit On


Imports JBF = cls共通処理.JPBF
Imports cls共通処理.getMessage
Imports H0101MT.Msg
Imports cls共通処理.getError
Imports cls共通処理.SystemUtil
Imports H0101MT.Err
Imports clsTRTZ

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmH0103MT
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are freed only on an explicit Dispose, when disposing is True; from a
        ' finalizer other managed objects may already be collected. The Nothing check covers a
        ' form with no container-owned components.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base call runs on both paths so the form always releases its window handle and child
        ' controls.
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Each control is declared WithEvents, so assigning a new instance to one of these fields
    ''' moves any Handles-bound handlers to that instance.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents lblCircle As System.Windows.Forms.Label
    Friend WithEvents btnQuit As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lblResultMsg As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lbl対象件数 As System.Windows.Forms.Label
    Friend WithEvents lbl書込失敗件数 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lbl内容不正件数 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lbl正常件数 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents lblDataKeta As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblTenpo As System.Windows.Forms.Label
    Friend WithEvents lblAccess1 As System.Windows.Forms.Label
    Friend WithEvents lblReg As System.Windows.Forms.Label
    Friend WithEvents lblAccess2 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents lblUriResult As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents lblDenp As System.Windows.Forms.Label
    Friend WithEvents lblUriFile As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents lblRegNo As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents lstLog As System.Windows.Forms.ListBox
    Friend WithEvents btnLog As System.Windows.Forms.Button
    Friend WithEvents dgvRegMf As System.Windows.Forms.DataGridView
    Friend WithEvents lblErrOK As System.Windows.Forms.Label
    Friend WithEvents pnlStatus As System.Windows.Forms.Panel
    ''' <summary>
    ''' The grid columns run in groups of four (date, time, status, count) for receive, end-of-day
    ''' and send, in that order, after the KAISYA, TENPO and CD key columns.
    ''' </summary>
    Friend WithEvents KAISYA As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TENPO As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents CD As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents RECVDATE As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents RECVTIME As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents RECV As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents RECV_CNT As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents EODDATE As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents EODTIME As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents EOD As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents EOD_CNT As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SENDDATE As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SENDTIME As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SEND As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SEND_CNT As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents lblKaisya As System.Windows.Forms.Label
    Friend WithEvents lblAccessK As System.Windows.Forms.Label
    Friend WithEvents lblQuitGuid As System.Windows.Forms.Label

    ''' <summary>
    ''' This is a public field that other code can assign; its strings are Nothing until ReadRestIni sets it.
    ''' </summary>
    Public gudtRestXmlIni As RestXmlData '共通初期設定ファイル

#Region "変数定義"
    ''' <summary>
    ''' Unlike gudtRestXmlIni, this per-form settings structure is private, so only this class can
    ''' replace it.
    ''' </summary>
    Private mudtXmlIni As XmlData '個別初期設定ファイル


#Region "定数定義"

    ''' <summary>
    ''' The sizes come in normal and detail pairs: the detail layout is 120 wider (620 against 500)
    ''' and 475 taller (540 against 65).
    ''' </summary>
    Private Const C_WIDTH_NORMAL As Integer = 500
    Private Const C_WIDTH_DETAIL As Integer = 620
    Private Const C_HEIGHT_NORMAL As Integer = 65
    Private Const C_HEIGHT_DETAIL As Integer = 540
    ''' <summary>
    ''' At 63, this height is 2 less than C_HEIGHT_NORMAL.
    ''' </summary>
    Private Const C_HEIGHT_NORMAL_3 As Integer = 63

    ''' <summary>
    ''' Both file names are fixed constants, so every path built from them points to the same two
    ''' names whatever folder they are joined to.
    ''' </summary>
    Private Const C_FILE_SEND As String = "HSEND.CSV"
    Private Const C_FILE_PSEND As String = "PSEND.CSV"

    ''' <summary>
    ''' This is Nothing until it is allocated.
    ''' </summary>
    Private mlngKey() As Long           'LISTの入力チェック用
    ''' <summary>
    ''' Whole records fill a multiple of 77 bytes. For example, 10 records take 770 bytes, so
    ''' dividing a file's length by 77 gives its record count. Declaring the size as Long lets it be
    ''' multiplied with Long file lengths without a conversion under Option Strict.
    ''' </summary>
    Private Const C_RecSize_JANAL As Long = 77 'JANAL１レコード長 +LF(0A)

#End Region

#End Region

#Region "初期処理"
#End Region


End Class
