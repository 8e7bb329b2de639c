' Shows a dialog listing the messages of one category for one company and returns the row the user
' picks through read-only properties. The caller sets ConnectionString, 会社CD and 有効区分, then MSG区分,
' before showing the form. The MSG区分 setter queries the database at once to show the category
' heading, so the connection string must be set before it. On load the grid is filled from
' M_95_MSG. Choosing a row stores its code and text and sets 確定; closing clears them instead.
Option Explicit On


Imports Microsoft.VisualBasic
Imports System.Data.SqlClient

Public Class Dia_MSG検索

    ''' <summary>メッセージ区分</summary>
    Public Enum EN_MSG区分
        ''' <summary>
        ''' Each value is used both as M_95_MSG.MSG区分 in the list query and as M_02_ITEM.ITEMCD when
        ''' looking up the heading name.
        ''' </summary>
        EN納品書備考 = 1
        EN請求書備考 = 2
        EN領収書備考 = 3
        EN商品名 = 4
        EN取引条件 = 5
        EN納入場所 = 6
        EN見積備考 = 7
        EN受注備考 = 8
        EN得意先備考 = 9
        ENMAIL件名 = 10
        ENMAIL本文 = 11
        ENMAIL署名 = 12
        ENMAIL自動生成 = 13
        EN見積納入日 = 14
        EN伝票コメント = 15
        EN伝達事項 = 16
    End Enum

    Private Structure STRUCT_LOCAL
        Dim strConnectionString As String    'DB接続用文字列
        Dim strAppTitle As String
        Dim int会社CD As Integer
        Dim intMSG区分 As Integer           'MSG区分(M_95_MSG.MSG区分に対応)
        Dim int有効区分 As Integer          '0:指定なし, 1:有効分のみ
        Dim intMSGCD As Integer             'M_95_MSG.MSGCD
        Dim strMSG As String                'M_95_MSG.MSG
        Dim isChangeFlg As Boolean          '一覧再表示フラグ（初期値:false,再表示で：true）
        Dim bln確定 As Boolean              '確定フラグ
    End Structure

    Private m_clsICF As New cls_PelnotraCommonFunction

    ''' <summary>
    ''' Holds the caller's inputs and, after the dialog closes, the selection results read back
    ''' through MSGCD, MSG名 and 確定.
    ''' </summary>
    Private m_Local As STRUCT_LOCAL
    '------------------------------------
    '   変数値設定・取得
    '------------------------------------
    Public WriteOnly Property ConnectionString() As String
        Set(ByVal Value As String)
            m_Local.strConnectionString = Value
        End Set
    End Property
    Public WriteOnly Property AppTitle() As String
        Set(ByVal Value As String)
            m_Local.strAppTitle = Value
        End Set
    End Property

    Public WriteOnly Property 有効区分() As Integer
        Set(ByVal Value As Integer)
            m_Local.int有効区分 = Value
        End Set
    End Property
    Public WriteOnly Property 会社CD() As Integer
        Set(ByVal Value As Integer)
            m_Local.int会社CD = Value
        End Set
    End Property
    Public WriteOnly Property MSG区分() As EN_MSG区分
        Set(ByVal Value As EN_MSG区分)
            ' The code is stored before the query runs because the query reads it from m_Local.
            m_Local.intMSG区分 = Value

            ' 区分名（見出項目名称）を表示
            Dim strSQL As String = ""
            strSQL += " SELECT 名称 FROM M_02_ITEM"
            strSQL += " WHERE "
            strSQL += "     ITEM区分='CRM_MSG'"
            strSQL += " AND 見出区分=0"
            strSQL += " AND ITEMCD=@ITEMCD"
            ' Only heading items whose flags are 0 or NULL match. If no row matches, txt_MSG区分
            ' keeps whatever text it had.
            strSQL += " AND ISNULL(有効FLG,0)=0"
            strSQL += " AND ISNULL(削除済FLG,0)=0"
            Dim objCn As New SqlConnection(m_Local.strConnectionString)
            Dim objCmd As New SqlCommand(strSQL, objCn)
            objCmd.Parameters.Add(New SqlParameter("@ITEMCD", m_Local.intMSG区分))

            ' Any exception, including one from an empty connection string, is swallowed here. The
            ' heading then stays unchanged and the setter still completes.
            Try
                objCn.Open()
                Dim objDR As SqlDataReader = objCmd.ExecuteReader
                If objDR.Read Then
                    txt_MSG区分.Text = objDR("名称").ToString
                End If
                objDR.Close()

            Catch ex As Exception

            Finally
                objCmd.Dispose()

                objCn.Close()
                objCn.Dispose()
            End Try

        End Set
    End Property
    ''' <summary>
    ''' Stays 0 unless a row was confirmed with the select button. The close path resets it to 0.
    ''' </summary>
    Public ReadOnly Property MSGCD() As Integer
        Get
            MSGCD = m_Local.intMSGCD
        End Get
    End Property
    Public ReadOnly Property MSG名() As String
        Get
            MSG名 = m_Local.strMSG
        End Get
    End Property
    ''' <summary>
    ''' Becomes True only on the select path and False on the close path. If the form is closed any
    ''' other way, it keeps its prior value, which is False by default.
    ''' </summary>
    Public ReadOnly Property 確定() As Boolean
        Get
            確定 = m_Local.bln確定
        End Get
    End Property
    '-------------------------------
    '   一覧再表示準備
    '-------------------------------
    Private Sub Init_Form()

        ' メッセージを設定
        m_clsICF.SetRegionToLabel(lbl_Message)
        lbl_Message.Text = "メッセージを選択して、【選択(F1)】ボタンをクリックしてください"

        ' 一覧のクリア
        dgv_一覧.Rows.Clear()
        dgv_一覧.ClearSelection()

    End Sub
    '-------------------------------
    '   一覧再表示
    '-------------------------------
    Private Sub Set_List()
        Dim strSQL As String = String.Empty
        Dim objCn As SqlConnection
        Dim objCmd As SqlCommand
        Dim objDR As SqlDataReader
        Dim objParam1 As SqlParameter '会社Cd
        Dim objParam2 As SqlParameter 'MSG区分
        Dim objRowVal() As String
        Dim blnEOF As Boolean

        dgv_一覧.Rows.Clear()
        '
        strSQL = "SELECT MSGCD, MSG, 有効FLG"
        strSQL += " FROM M_95_MSG"
        strSQL += " WHERE 会社CD = @会社CD"
        strSQL += " AND MSG区分=@MSG区分"
        strSQL += " AND ISNULL(削除済FLG, 0) = 0"
        ' With 1 (the constructor default), only rows whose 有効FLG is NULL or 0 are listed. Any
        ' other value also lists rows flagged as inactive.
        If m_Local.int有効区分 = 1 Then
            strSQL += " AND ISNULL(有効FLG,0) = 0"
        End If
        strSQL += " ORDER BY MSGCD"

        objCn = New SqlConnection(m_Local.strConnectionString)
        objCmd = New SqlCommand(strSQL, objCn)
        '
        objParam1 = New SqlParameter("@会社CD", m_Local.int会社CD)
        objParam2 = New SqlParameter("@MSG区分", m_Local.intMSG区分)
        objCmd.Parameters.Add(objParam1)
        objCmd.Parameters.Add(objParam2)
        '
        Try
            objCn.Open()
            objDR = objCmd.ExecuteReader
            '
            ReDim objRowVal(3)
            blnEOF = False
            Do While objDR.Read
                objRowVal(0) = objDR("MSGCD").ToString
                objRowVal(1) = objDR("MSG").ToString
                ' Val turns the flag into a number, stored back as a string. A NULL flag becomes
                ' "" then 0, so it shows "◎"; 1 shows "×"; a value such as 2 shows an empty cell.
                objRowVal(2) = Val(objDR("有効FLG").ToString)

                Select Case objRowVal(2)
                    Case "0"
                        objRowVal(2) = "◎"
                    Case "1"
                        objRowVal(2) = "×"
                    Case Else
                        objRowVal(2) = String.Empty
                End Select
                dgv_一覧.Rows.Add(objRowVal)
            Loop
            '
            objDR.Close()
        Finally
            objCmd.Dispose()
            '
            objCn.Close()
            objCn.Dispose()
        End Try

        objParam1 = Nothing
        objCmd = Nothing
        '
        dgv_一覧.ClearSelection()
        '
        lbl_登録件数.Text = String.Format("登録件数　{0,3:##0}　件", dgv_一覧.RowCount)
        '
        m_Local.isChangeFlg = False
        '
        If dgv_一覧.RowCount > 0 Then
            ' Selecting the first row and focusing the grid lets Enter, F1 or the select button
            ' pick it without a click. The select path checks that the current cell is selected.
            With dgv_一覧
                .Rows(0).Selected = True
                .Focus()
            End With
        End If
    End Sub

    Private Sub Dia_MSG検索_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        Dim fwdFlg As Boolean = False
        Select Case e.KeyCode
            Case Keys.Enter
                ' Enterキーの押下げで次の項目に移動
                If e.Modifiers = Keys.Shift Then
                    fwdFlg = False
                Else
                    fwdFlg = True
                End If
                ' Moves focus through tab-stop controls, wrapping around at the ends. Shift+Enter
                ' moves backward.
                Me.SelectNextControl(Me.ActiveControl, fwdFlg, True, True, True)

            Case Keys.F1
                'ファンクションキーボタンの呼出し
                btn_選択.PerformClick()

            Case Keys.F12
                btn_閉じる.PerformClick()

            Case Keys.Escape
                btn_閉じる.PerformClick()

        End Select

    End Sub

    Private Sub Dia_MSG検索_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        Select Case e.KeyChar
            ' Marks the Enter character as handled so it gets no further character processing
            ' after the KeyDown navigation.
            Case Chr(Keys.Return)
                'Enterキーの動作無効
                e.Handled = True
        End Select

    End Sub

    Private Sub Dia_MSG検索_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '画面初期化
        Init_Form()

        'フォーム値クリア
        Clear_Form()

        'リスト再表示
        Set_List()

    End Sub

    Private Sub Clear_Form()


        'データチェンジフラグクリア
        m_Local.isChangeFlg = False
    End Sub

    Private Sub btnFunction_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_閉じる.Click, btn_選択.Click
        Dim intRow As Integer = 0

        ' Dispatches on the late-bound Name of the sender, so renaming either button stops its
        ' branch from running.
        Select Case sender.name
            Case "btn_選択"
                'データグリッド属性が０件の時
                If dgv_一覧.RowCount = 0 Then
                    Exit Sub
                End If
                'データグリッド属性で現在の行が選択されている場合
                If dgv_一覧.CurrentCell.Selected Then
                    intRow = dgv_一覧.CurrentCell.RowIndex
                    ' Val parses the displayed code; for example "12" becomes 12.
                    m_Local.intMSGCD = Val(dgv_一覧(0, intRow).Value.ToString())
                    m_Local.strMSG = dgv_一覧(1, intRow).Value
                    '
                    m_Local.bln確定 = True
                    Me.Close()

                Else
                    MessageBox.Show("有効な行が選択されていません。", "確認 - " & m_Local.strAppTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            Case "btn_閉じる"
                ' Cancelling resets the results so the caller sees code 0, empty text and 確定
                ' False.
                m_Local.intMSGCD = 0
                m_Local.strMSG = ""
                '
                m_Local.bln確定 = False
                Me.Close()
        End Select
    End Sub

    ''' <summary>
    ''' Reuses the select button's logic, which reads the grid's current cell rather than the
    ''' event's row index.
    ''' </summary>
    Private Sub dgv_一覧_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv_一覧.CellDoubleClick
        '
        btn_選択.PerformClick()

    End Sub

    ''' <summary>
    ''' Enter inside the grid confirms the selection instead of moving focus to the next control.
    ''' </summary>
    Private Sub dgv_一覧_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dgv_一覧.KeyDown
        '
        If e.KeyCode = Keys.Enter Then
            '
            btn_選択.PerformClick()
        End If
    End Sub

    ''' <summary>
    ''' Sets defaults so an unconfigured dialog filters to active messages only (有効区分 = 1) and
    ''' returns code 0 with empty text.
    ''' </summary>
    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        With m_Local
            .strConnectionString = String.Empty
            .strAppTitle = String.Empty
            .int会社CD = 0
            .int有効区分 = 1    '0:指定なし, 1:有効分のみ
            .intMSGCD = 0
            .strMSG = String.Empty
        End With
    End Sub

End Class
