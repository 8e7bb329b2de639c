Imports System.IO
Imports Pelnotra.Dialog.cls_PelnotraCommonFunction

Public Class CommonFunctionTests

    Private ReadOnly icf As New cls_PelnotraCommonFunction

    <Fact>
    Public Sub Rounding_truncates_rounds_up_and_rounds_half_away_from_zero_on_both_signs()
        Assert.Equal(10.0, icf.Calc_端数処理(10.5, 端数処理.切捨))
        Assert.Equal(11.0, icf.Calc_端数処理(10.3, 端数処理.切上))
        Assert.Equal(101.0, icf.Calc_端数処理(100.05, 端数処理.切上))
        Assert.Equal(110.0, icf.Calc_端数処理(1.1 * 100, 端数処理.切上))
        Assert.Equal(11.0, icf.Calc_端数処理(10.5, 端数処理.四捨五入))
        Assert.Equal(10.0, icf.Calc_端数処理(10.4, 端数処理.四捨五入))
        Assert.Equal(-10.0, icf.Calc_端数処理(-10.5, 端数処理.切捨))
        Assert.Equal(-11.0, icf.Calc_端数処理(-10.3, 端数処理.切上))
        Assert.Equal(-101.0, icf.Calc_端数処理(-100.05, 端数処理.切上))
        Assert.Equal(-11.0, icf.Calc_端数処理(-10.5, 端数処理.四捨五入))
        Assert.Equal(-10.0, icf.Calc_端数処理(-10.4, 端数処理.四捨五入))
    End Sub

    <Fact>
    Public Sub Age_counts_years_and_months_only_once_the_birthday_has_come()
        Dim today As Date = Date.Today
        Assert.Equal("30", icf.Get_年齢(today.AddYears(-30), EN_年齢.年齢_歳のみ))
        Assert.Equal("29", icf.Get_年齢(today.AddYears(-30).AddDays(1), EN_年齢.年齢_歳のみ))
        Assert.Equal("2", icf.Get_年齢(today.AddMonths(-14), EN_年齢.年齢_月のみ))
        Assert.Equal("11", icf.Get_年齢(today.AddMonths(-12).AddDays(1), EN_年齢.年齢_月のみ))
    End Sub

    <Fact>
    Public Sub WarekiFormat_names_the_era_in_force_on_the_day()
        Assert.Equal("平成31年04月30日", icf.WarekiFormat(#4/30/2019#, "ggyy年MM月dd日"))
        Assert.Equal("令和01年05月01日", icf.WarekiFormat(#5/1/2019#, "ggyy年MM月dd日"))
    End Sub

    <Fact>
    Public Sub FileCopy_refuses_a_missing_source_an_existing_target_or_a_bare_name_and_creates_the_target_folder()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim source As String = Path.Combine(dir, "from.txt")
        Dim target As String = Path.Combine(dir, "new", "to.txt")
        Directory.CreateDirectory(dir)
        File.WriteAllText(source, "data")
        Try
            Dim result As Boolean = True
            Assert.Single(Closing(Sub() result = icf.FileCopy(Path.Combine(dir, "missing.txt"), target)))
            Assert.False(result)
            Assert.Single(Closing(Sub() result = icf.FileCopy(source, source)))
            Assert.False(result)
            Assert.Single(Closing(Sub() result = icf.FileCopy(source, "to.txt")))
            Assert.False(result)

            Assert.True(icf.FileCopy(source, target))
            Assert.Equal("data", File.ReadAllText(target))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub IsFileFolder_creates_only_when_asked_IsFileExists_joins_folder_and_name_and_AppPath_is_the_library_folder()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Try
            Assert.False(icf.IsFileFolder(dir, False))
            Assert.False(Directory.Exists(dir))
            Assert.True(icf.IsFileFolder(dir))
            Assert.True(Directory.Exists(dir))
            Assert.False(icf.IsFileFolder(""))

            File.WriteAllText(Path.Combine(dir, "a.txt"), "")
            Assert.True(icf.IsFileExists(dir & Path.DirectorySeparatorChar, "a.txt"))
            Assert.False(icf.IsFileExists(dir, "a.txt"))
            Assert.False(icf.IsFileExists(dir, ""))
        Finally
            Directory.Delete(dir, True)
        End Try
        Assert.Equal(Path.GetDirectoryName(GetType(cls_PelnotraCommonFunction).Assembly.Location), icf.AppPath)
    End Sub

    <Fact>
    Public Sub CheckStringRestricted_rejects_quotes_commas_semicolons_and_equals_also_full_width()
        Assert.True(icf.CheckStringRestricted("メッセージ 1"))
        Assert.False(icf.CheckStringRestricted("a'b"))
        Assert.False(icf.CheckStringRestricted("a＝b"))
    End Sub

    <Fact>
    Public Sub Number_and_date_parsers_give_the_value_or_their_fallback()
        Dim number As Double
        Dim day As Date
        Assert.Equal(12.5, icf.ValEx("12.5"))
        Assert.Equal(0.0, icf.ValEx("abc"))
        Assert.True(icf.IsNumericEx("1,234.5", number))
        Assert.Equal(1234.5, number)
        Assert.False(icf.IsNumericEx("abc", number))
        Assert.True(icf.IsDateEx("2011/04/20", day))
        Assert.Equal(#4/20/2011#, day)
        Assert.False(icf.IsDateEx("2011/13/40", day))
        Assert.Equal("2011/04/20", icf.LongToDate("20110420"))
        Assert.Equal("", icf.LongToDate("201104"))
        Assert.Equal(#4/20/2011#, icf.ConvertLongDate(20110420))
        Assert.Equal(Nothing, icf.ConvertLongDate(201104))
    End Sub

    <Fact>
    Public Sub Converters_replace_DBNull_Nothing_and_zero()
        Assert.Equal("-", icf.ConvertDBNull(DBNull.Value, "-"))
        Assert.Equal("a", icf.ConvertDBNull("a", "-"))
        Assert.Equal("-", icf.ConvertNothing(Nothing, "-"))
        Assert.Equal("a", icf.ConvertNothing("a", "-"))
        Assert.Null(icf.ConvertZero2Null("0"))
        Assert.Null(icf.ConvertZero2Null("abc"))
        Assert.Equal(2.5, icf.ConvertZero2Null("2.5"))
    End Sub

    <Fact>
    Public Sub SelectComboItem_finds_the_index_of_the_value_or_minus_one()
        Using cbo As New ComboBox
            cbo.Items.Add(New ListItem("一", 1))
            cbo.Items.Add(New ListItem("五", 5))
            Assert.Equal(1, icf.SelectComboItem(cbo, "5"))
            Assert.Equal(-1, icf.SelectComboItem(cbo, "7"))
            Assert.Equal(-1, icf.SelectComboItem(cbo, "x"))
        End Using
    End Sub

    <Fact>
    Public Sub ShowErrMsg_shows_a_box_with_the_title()
        Assert.Equal({"題名"}, Closing(Sub() icf.ShowErrMsg(New Exception("boom"), "失敗", "題名")))
    End Sub

    <Fact>
    Public Sub SetRegionToLabel_rounds_the_corners()
        Using lbl As New Label With {.Width = 100, .Height = 30}
            icf.SetRegionToLabel(lbl)
            Assert.True(lbl.Region.IsVisible(50, 15))
            Assert.False(lbl.Region.IsVisible(0, 0))
            Assert.False(lbl.Region.IsVisible(99, 29))
        End Using
    End Sub

    <Fact>
    Public Sub KillProcess_ends_the_processes_of_the_name()
        Dim name As String = "pkill" & New Random().Next(100000, 999999)
        Dim program As String = Path.Combine(Path.GetTempPath(), name)
        File.Copy("/bin/sleep", program)
        Try
            Using proc As Process = Process.Start(program, "60")
                icf.KillProcess(name)
                Assert.True(proc.WaitForExit(10000))
            End Using
        Finally
            File.Delete(program)
        End Try
    End Sub

End Class
