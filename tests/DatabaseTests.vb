Imports System.Data.SqlClient
Imports Pelnotra.Dialog.cls_PelnotraCommonFunction

Public Class DatabaseTests

    Private ReadOnly icf As New cls_PelnotraCommonFunction With {.ConectionString = ConnectionString}

    Public Sub New()
        Reset()
    End Sub

    <Fact>
    Public Sub Calc_消費税_takes_the_rate_in_force_on_the_day()
        Assert.Equal(100, icf.Calc_消費税(20191001, 1100))
        Assert.Equal(80, icf.Calc_消費税(20190930, 1000, 税込区分.外消費税))
        Assert.Equal(50, icf.Calc_消費税(20140331, 1050, 税込区分.内消費税))
        Assert.Equal(101, icf.Calc_消費税(20191001, 1005, 税込区分.外消費税, 端数処理.四捨五入))

        Dim tax As Integer = -1
        Assert.Equal({"エラー"}, Closing(Sub() tax = icf.Calc_消費税(19970331, 1000, 税込区分.外消費税)))
        Assert.Equal(0, tax)
    End Sub

    <Fact>
    Public Sub ExecQuery_commits_and_GetQueryDataSet_reads_into_the_named_table()
        Assert.True(icf.ExecQuery("UPDATE M_90_消費税 SET 税No1 = 12 WHERE 消費税改定日 = 20191001"))
        Dim ds As DataSet = icf.GetQueryDataSet("SELECT 消費税改定日, 税No1 FROM M_90_消費税 ORDER BY 消費税改定日")
        Assert.Equal({5, 8, 12}, ds.Tables("t_Tmp").Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("税No1"))))
        Assert.Equal(3, icf.GetQueryDataSet("SELECT * FROM M_90_消費税", "税").Tables("税").Rows.Count)
    End Sub

    <Fact>
    Public Sub ExecQuery_rolls_back_and_rethrows_a_failing_statement()
        Assert.Throws(Of SqlException)(Sub() icf.ExecQuery("INSERT INTO M_90_消費税 VALUES (20290101, 12), (20191001, 15)"))
        Assert.Equal(3, icf.GetQueryDataSet("SELECT * FROM M_90_消費税").Tables("t_Tmp").Rows.Count)
        Assert.Throws(Of SqlException)(Sub() icf.GetQueryDataSet("SELECT * FROM M_99_なし"))

        Dim result As Boolean = True
        Assert.Single(Closing(Sub() result = New cls_PelnotraCommonFunction().ExecQuery("DELETE FROM M_90_消費税")))
        Assert.False(result)
    End Sub

    <Fact>
    Public Sub Get_SqlConnecttion_opens_the_connection_or_shows_the_error()
        Using cn As New SqlConnection
            Assert.True(icf.Get_SqlConnecttion(cn))
            Assert.Equal(ConnectionState.Open, cn.State)
        End Using

        icf.ConectionString = "Data Source=127.0.0.1,1;Connect Timeout=1"
        Dim result As Boolean = True
        Using cn As New SqlConnection
            Assert.Equal({"DB接続エラー"}, Closing(Sub() result = icf.Get_SqlConnecttion(cn)))
        End Using
        Assert.False(result)
    End Sub

End Class
