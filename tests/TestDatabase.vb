Imports System.Data.SqlClient

''' <summary>The stand-in SQL Server that tests/run starts, and the rows the database tests start from.</summary>
Friend Module TestDatabase

    Friend ReadOnly ConnectionString As String = Environment.GetEnvironmentVariable("PELNOTRA_CONNECTION")

    Friend Sub Reset()
        Using cn As New SqlConnection(ConnectionString), cmd As New SqlCommand(
            "DELETE FROM M_02_ITEM; DELETE FROM M_95_MSG; DELETE FROM M_90_消費税;" &
            " INSERT INTO M_02_ITEM VALUES ('CRM_MSG', 0, 2, '請求書備考', 0, NULL), ('CRM_MSG', 0, 3, '領収書備考', 1, 0)," &
            "  ('CRM_MSG', 0, 4, '商品名', NULL, 1), ('CRM_MSG', 1, 5, '見出', 0, 0), ('OTHER', 0, 5, '他', 0, 0);" &
            " INSERT INTO M_95_MSG VALUES (1, 2, 3, 'NULL は有効', NULL, NULL), (1, 2, 1, '有効', 0, 0), (1, 2, 2, '無効', 1, 0)," &
            "  (1, 2, 4, '区分外の値', 2, NULL), (1, 2, 5, '削除済', 0, 1), (2, 2, 6, '他社', 0, 0), (1, 1, 7, '他区分', 0, 0);" &
            " INSERT INTO M_90_消費税 VALUES (19970401, 5), (20140401, 8), (20191001, 10);", cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Module
