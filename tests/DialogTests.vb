Public Class DialogTests

    Public Sub New()
        Reset()
    End Sub

    ''' <summary>Sets the dialog up as a caller does and shows it, which lists the messages.</summary>
    Private Shared Function Opened(ByVal 有効区分 As Integer?, Optional ByVal 会社CD As Integer = 1) As Dia_MSG検索
        Dim dlg As New Dia_MSG検索
        dlg.ConnectionString = ConnectionString
        dlg.AppTitle = "試験"
        dlg.会社CD = 会社CD
        If 有効区分.HasValue Then dlg.有効区分 = 有効区分.Value
        dlg.MSG区分 = Dia_MSG検索.EN_MSG区分.EN請求書備考
        dlg.Show()
        Return dlg
    End Function

    <Fact>
    Public Sub MSG区分_shows_the_valid_category_name_and_otherwise_keeps_the_text()
        Using dlg As New Dia_MSG検索
            dlg.ConnectionString = ConnectionString
            dlg.MSG区分 = Dia_MSG検索.EN_MSG区分.EN請求書備考
            Assert.Equal("請求書備考", dlg.txt_MSG区分.Text)
            dlg.MSG区分 = Dia_MSG検索.EN_MSG区分.EN領収書備考
            dlg.MSG区分 = Dia_MSG検索.EN_MSG区分.EN商品名
            dlg.MSG区分 = Dia_MSG検索.EN_MSG区分.EN取引条件
            Assert.Equal("請求書備考", dlg.txt_MSG区分.Text)
            dlg.ConnectionString = "Data Source=127.0.0.1,1;Connect Timeout=1"
            dlg.MSG区分 = Dia_MSG検索.EN_MSG区分.EN納品書備考
            Assert.Equal("請求書備考", dlg.txt_MSG区分.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Opening_lists_the_valid_undeleted_messages_of_the_company_and_category_by_code()
        Using dlg As Dia_MSG検索 = Opened(Nothing)
            Assert.Equal({"1 有効 ◎", "3 NULL は有効 ◎"}, Rows(dlg))
            Assert.Equal("登録件数　  2　件", dlg.lbl_登録件数.Text)
            Assert.True(dlg.dgv_一覧.Rows(0).Selected)
            Assert.False(dlg.lbl_Message.Region.IsVisible(0, 0))
        End Using
        Using dlg As Dia_MSG検索 = Opened(0)
            Assert.Equal({"1 有効 ◎", "2 無効 ×", "3 NULL は有効 ◎", "4 区分外の値 "}, Rows(dlg))
        End Using
    End Sub

    Private Shared Function Rows(ByVal dlg As Dia_MSG検索) As String()
        Return dlg.dgv_一覧.Rows.Cast(Of DataGridViewRow)().Select(
            Function(r) String.Join(" ", dlg.dgv_一覧.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) r.Cells(c.Index).Value))).ToArray()
    End Function

    <Fact>
    Public Sub Choosing_gives_the_selected_row_and_closes()
        Using dlg As Dia_MSG検索 = Opened(Nothing)
            dlg.dgv_一覧.ClearSelection()
            Assert.Equal({"確認 - 試験"}, Closing(Sub() dlg.btn_選択.PerformClick()))
            Assert.False(dlg.確定)

            dlg.dgv_一覧.CurrentCell = dlg.dgv_一覧(0, 1)
            dlg.btn_選択.PerformClick()
            Assert.True(dlg.確定)
            Assert.Equal(3, dlg.MSGCD)
            Assert.Equal("NULL は有効", dlg.MSG名)
            Assert.False(dlg.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Choosing_from_an_empty_list_does_nothing()
        Using dlg As Dia_MSG検索 = Opened(Nothing, 9)
            Assert.Empty(Closing(Sub() dlg.btn_選択.PerformClick()))
            Assert.False(dlg.確定)
            Assert.True(dlg.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Closing_gives_no_choice_and_closes()
        Using dlg As Dia_MSG検索 = Opened(Nothing)
            dlg.btn_閉じる.PerformClick()
            Assert.False(dlg.確定)
            Assert.Equal(0, dlg.MSGCD)
            Assert.Equal("", dlg.MSG名)
            Assert.False(dlg.Visible)
        End Using
    End Sub

End Class
