' Does a host program's part: opens Dia_MSG検索 and prints what the user chose.
' Usage: PelnotraDialog.Example.exe CONNECTION-STRING 会社CD MSG区分 [有効区分]
Module Program

    <STAThread>
    Sub Main(ByVal args As String())
        Using dlg As New Dia_MSG検索
            dlg.ConnectionString = args(0)
            dlg.AppTitle = "PelnotraDialog Example"
            dlg.会社CD = CInt(args(1))
            If args.Length > 3 Then dlg.有効区分 = CInt(args(3))
            dlg.MSG区分 = CType(CInt(args(2)), Dia_MSG検索.EN_MSG区分)
            dlg.ShowDialog()
            Console.WriteLine("確定: " & dlg.確定)
            Console.WriteLine("MSGCD: " & dlg.MSGCD)
            Console.WriteLine("MSG名: " & dlg.MSG名)
        End Using
    End Sub

End Module
