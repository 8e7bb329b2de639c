' Gathers helpers shared by Windows Forms screens: message dialogs, number and date parsing,
' Japanese-era formatting, file and folder checks with copying, database access, consumption-tax
' arithmetic, age calculation, null conversions, combo box lookup and ending processes. The
' database methods and the tax lookup read one connection string held in m_Local, so
' ConectionString must be set on the instance before any of them runs. Calc_消費税 fetches the rate
' through Get_税率 and passes the raw tax to Calc_端数処理 for rounding. Several helpers report failures
' in a MsgBox and return False, 0 or an empty value, whereas ExecQuery and GetQueryDataSet rethrow
' database exceptions after closing the connection.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Drawing
Imports System.Windows.Forms


Class cls_PelnotraCommonFunction

    ''' <summary>
    ''' Lists, as display text, the characters that CheckStringRestricted rejects.
    ''' </summary>
    Public RestrictedMsg As String = "※"" , ' ; ="

    ''' <summary>
    ''' Per-instance settings; strConnectionString is the value read by Get_SqlConnecttion,
    ''' ExecQuery, GetQueryDataSet and Get_税率.
    ''' </summary>
    Private Structure STRUCT_LOCAL
        Public int基本開始時間 As Integer
        Public int基本終了時間 As Integer
        Public strConnectionString As String
    End Structure
    Private m_Local As STRUCT_LOCAL
    ''' <summary>
    ''' No validation happens here; each database method reads the stored value when it is called,
    ''' so a change affects only later calls, and ExecQuery, GetQueryDataSet and Get_税率 check it for
    ''' emptiness themselves.
    ''' </summary>
    Public WriteOnly Property ConectionString() As String
        Set(ByVal value As String)
            m_Local.strConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Resolves the folder of the executing assembly file, which does not depend on the process's
    ''' current working directory.
    ''' </summary>
    Public ReadOnly Property AppPath() As String
        Get
            Return System.IO.Path.GetDirectoryName( _
                       System.Reflection.Assembly.GetExecutingAssembly().Location)
        End Get
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The exception text goes in square brackets on a new line under strMsg; with only an OK
    ''' button the result is DialogResult.OK.
    ''' </summary>
    Public Function ShowErrMsg( _
        ByVal ex As Exception, ByVal strMsg As String, ByVal strTitle As String _
    ) As System.Windows.Forms.DialogResult
        Return MessageBox.Show(strMsg & vbCrLf & "[" & ex.Message & "]", _
                        strTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Function
    '----------------------------------------------------
    '説明: Labelの四隅を丸くする
    '戻値:
    '作成: 2008-12-16
    '----------------------------------------------------
    Public Sub SetRegionToLabel(ByVal lbl As Label)

        '   publicのMeでは「現在のフォームインスタンス」の指定はできない
        Dim path1 As New System.Drawing.Drawing2D.GraphicsPath
        Dim rect As System.Drawing.Rectangle

        ' Builds the outline clockwise from four 10 by 10 arcs, one per corner, giving each corner
        ' a radius of 5 pixels; for a 100 by 30 label the arc boxes sit at (0,0), (90,0), (90,20)
        ' and (0,20). Positions come from the label's size at call time, so the region must be
        ' rebuilt after a resize; outside it nothing is drawn or hit-tested.
        path1.StartFigure()
        rect = New Rectangle(0, 0, 10, 10)
        path1.AddArc(rect, 180, 90)
        rect = New Rectangle(lbl.Width - 10, 0, 10, 10)
        path1.AddArc(rect, -90, 90)
        rect = New Rectangle(lbl.Width - 10, lbl.Height - 5 - 5, 10, 10)
        path1.AddArc(rect, 0, 90)
        rect = New Rectangle(0, lbl.Height - 5 - 5, 10, 10)
        path1.AddArc(rect, 90, 90)
        path1.CloseFigure()
        lbl.Region = New Region(path1)
    End Sub
    '----------------------------------------------------
    '説明: 文字列をdoubleに変換します。
    '戻値: 変換に失敗の場合は、[0]を返す。
    '作成: 2011-04-09
    '----------------------------------------------------
    Public Function ValEx(ByVal Value As String) As Double

        Dim dbl As Double = 0.0

        ' Parses with the current culture; any failure, such as empty, null or non-numeric text,
        ' leaves the result at 0, so a return of 0 cannot tell "0" from bad input. IsNumericEx
        ' reports the difference.
        Try
            dbl = Double.Parse(Value)
        Catch ex As Exception
            '- NO CODE -
        End Try

        Return dbl
    End Function
    '----------------------------------------------------
    '説明: 数値変換チェック
    '戻値:
    '作成: 2011-04-20
    '----------------------------------------------------
    Public Function IsNumericEx(ByVal Value As String, ByRef ret As Double) As Boolean
        ' Unlike ValEx this uses the invariant culture with NumberStyles.Any, so thousands
        ' separators, parentheses and leading or trailing signs are accepted: "1,234" gives 1234
        ' and "(5)" gives -5. On failure ret becomes 0 and False is returned.
        Return Double.TryParse(Value, Globalization.NumberStyles.Any, NumberFormatInfo.InvariantInfo, ret)
    End Function
    '----------------------------------------------------
    '説明: 日付変換チエック
    '戻値:
    '作成: 2011-04-20
    '----------------------------------------------------
    Public Function IsDateEx(ByVal Value As String, ByRef ret As Date) As Boolean
        ' Uses invariant-culture formats whatever the machine's settings; when parsing fails ret
        ' is set to Date.MinValue and False is returned.
        Return Date.TryParse(Value, DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None, ret)
    End Function
    '----------------------------------------------------
    '説明: 和暦出力
    '戻値:
    '作成: 2011-04-20
    '----------------------------------------------------
    Public Function WarekiFormat(ByVal tday As Date, ByVal FormatStr As String) As String

        ' A fresh ja-JP culture is built on each call and its calendar replaced by
        ' JapaneseCalendar, so format codes such as "gg" produce the era name and "yy" the year
        ' within the era instead of the Gregorian year.
        Dim ci As CultureInfo = New CultureInfo("ja-JP")
        ci.DateTimeFormat.Calendar = New JapaneseCalendar()

        Return (tday.ToString(FormatStr, ci))

    End Function
    '----------------------------------------------------
    '説明: ファイルをコピーする
    '戻値:
    '作成: 2011-04-20
    '----------------------------------------------------
    Public Function FileCopy(ByVal strPathFrom As String, ByVal strPathTo As String) As Boolean

        ' The result stays False unless File.Copy completes; each earlier refusal shows a message
        ' and reaches the return without copying.
        Dim blnRst As Boolean = False

        ' An empty file name makes IsFileExists test the path exactly as given. The second branch
        ' refuses an existing target, so this method never overwrites a file.
        If Not Me.IsFileExists(strPathFrom, "") Then
            MsgBox("コピー元ファイルが見つかりません" & _
                   vbCrLf & _
                   "FILE:" & strPathFrom _
                   )
        ElseIf Me.IsFileExists(strPathTo, "") Then
            MsgBox("既にファイルが存在します" & _
                   vbCrLf & _
                   "FILE:" & strPathTo _
                   )
        Else

            Try
                Dim strDir As String = System.IO.Path.GetDirectoryName(strPathTo)
                ' With True, IsFileFolder creates a missing destination folder, so copying into a
                ' new folder works. A bare file name yields an empty folder string, which
                ' IsFileFolder rejects.
                If Not Me.IsFileFolder(strDir, True) Then
                    MsgBox("コピー先フォルダーが不正です" & _
                           vbCrLf & _
                           "DIR:" & strDir _
                           )
                    GoTo L_Exit
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            Try
                ' File.Copy is called without overwrite, so a target created after the earlier
                ' check makes it throw; that and any other I/O error end in the generic message
                ' and a False result.
                System.IO.File.Copy(strPathFrom, strPathTo)
                blnRst = True
            Catch ex As Exception
                MsgBox("コピーに失敗しました")
            End Try
        End If

L_Exit:
        Return (blnRst)
    End Function
    '----------------------------------------------------
    '説明: ディレクトリーの存在チェック、必要に応じ作成する。
    '戻値:
    '作成: 2008-12-26
    '----------------------------------------------------
    Public Function IsFileFolder(ByVal strPath As String, _
                                  Optional ByVal blnCreate As Boolean = True) _
                                       As Boolean
        ' An empty path returns False with no message; a failed existence check jumps to the exit,
        ' while a failed create only reports and leaves the result False.
        Dim blnRST As Boolean = False

        If strPath.Length > 0 Then
            Try
                blnRST = System.IO.Directory.Exists(strPath)
            Catch ex As Exception
                MsgBox(ex.Message)
                GoTo L_Exit
            End Try


            If Not blnRST Then
                If blnCreate Then
                    Try
                        System.IO.Directory.CreateDirectory(strPath)
                        ' The folder is checked again after CreateDirectory so the result reflects
                        ' the disk; with blnCreate False a missing folder simply returns False.
                        blnRST = System.IO.Directory.Exists(strPath)
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                End If
            End If

        End If


L_Exit:
        Return blnRST
    End Function
    '----------------------------------------------------
    '説明: ファイルの存在チェック
    '戻値:
    '作成: 2008-12-26
    '----------------------------------------------------
    Public Function IsFileExists(ByVal strPath As String, ByVal strFileNm As String) As Boolean

        Dim strFile As String = ""
        Dim blnRST As Boolean = False

        ' The parts are joined without a separator, so strPath must end in one, as in "C:\data\"
        ' plus "a.txt", or hold the full path with an empty name. Both empty gives False without
        ' touching the file system.
        strFile = strPath & strFileNm
        If strFile.Length > 0 Then
            Try
                blnRST = System.IO.File.Exists(strFile)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If

        Return blnRST

    End Function

    ''' <summary>
    ''' SQL接続オープン処理
    ''' </summary>
    ''' <param name="cn"></param>
    ''' <returns>成功 -True:失敗 -False</returns>
    ''' <remarks></remarks>
    Public Function Get_SqlConnecttion(ByVal cn As SqlConnection) As Boolean

        ' The caller creates and owns the connection: on True it is open and the caller must close
        ' it. Any ConnectionString already on it is replaced, and a failure, including opening an
        ' already open connection, shows a critical message and returns False.
        Dim blnRST As Boolean = False

        Try
            cn.ConnectionString = m_Local.strConnectionString
            cn.Open()
            blnRST = True

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "DB接続エラー")
        End Try

        Return (blnRST)

    End Function
    '----------------------------------------------------
    '説明: 日付の書式を変換する
    '戻値: yyyymmdd→yyyy/mm/dd
    '作成: 2011-04-20
    '----------------------------------------------------
    Public Function LongToDate(ByVal FromDate As String) As String

        ' Only the length is checked, not the characters, so "12345678" gives "1234/56/78" and
        ' input of any other length gives an empty string.
        Dim strDay As String = ""

        '- 日付種類、yyyymmddのみ有効処理
        If FromDate.Length = 8 Then
            strDay = FromDate.Substring(0, 4) & "/" & _
                     FromDate.Substring(4, 2) & "/" & _
                     FromDate.Substring(6, 2)
        End If

        Return strDay
    End Function
    '----------------------------------------------------
    '説明: SQL文の実行
    '戻値: 成功時、[True]を返す。
    '作成: 2010-01-15
    '----------------------------------------------------
    Public Function ExecQuery(ByVal strSQL As String) As Boolean

        ' Concatenating "" turns Nothing into an empty string so both are caught; Exit Function
        ' then returns the default False without touching the database.
        If (m_Local.strConnectionString & "") = "" Then
            MsgBox("接続文字列が設定されていません")
            Exit Function
        End If

        Dim strProvider As String = String.Empty
        ' The provider is picked by a case-sensitive search for "OLEDB" anywhere in the connection
        ' string; a string without it is treated as SqlClient. GetFactory throws if the chosen
        ' invariant name isn't registered.
        If m_Local.strConnectionString.IndexOf("OLEDB") < 0 Then
            '--- SqlClient
            strProvider = ("System.Data.SqlClient")
        Else
            '--- OLEDB
            strProvider = ("System.Data.OleDb")
        End If

        Dim dbFactory As DbProviderFactory = _
                DbProviderFactories.GetFactory(strProvider)
        Dim dbConnect As DbConnection = dbFactory.CreateConnection()
        Dim dbTran As DbTransaction
        Dim blnRST As Boolean = False

        Try
            dbConnect.ConnectionString = m_Local.strConnectionString
            dbConnect.Open()
            ' The statement runs in its own transaction and Commit is reached only after
            ' ExecuteNonQuery succeeds; a database error is thrown on rather than returned as
            ' False.
            dbTran = dbConnect.BeginTransaction

            '- コマンド生成
            Dim dbCmm As DbCommand = dbFactory.CreateCommand()
            With dbCmm
                .Connection = dbConnect
                .CommandText = strSQL
                .Transaction = dbTran
                .ExecuteNonQuery()
                .Dispose()
            End With

            dbTran.Commit()
            dbTran.Dispose()
            blnRST = True

        Catch E As Exception

            ' dbTran is still Nothing when Open or BeginTransaction failed, so rollback is
            ' attempted only when a transaction exists; the exception then goes to the caller.
            If Not IsNothing(dbTran) Then
                dbTran.Rollback()
            End If
            Throw E

        Finally
            ' Runs on success and on error alike, so the connection is closed either way.
            dbConnect.Close()
            dbTran = Nothing
            dbConnect = Nothing
        End Try

        Return (blnRST)

    End Function
    '----------------------------------------------------
    '説明: Select結果:DataSet
    '戻値: DataSet
    '作成: 2010-01-15
    '----------------------------------------------------
    Public Function GetQueryDataSet( _
                        ByVal strSQL As String, _
                        Optional ByVal strTableName As String = "t_Tmp") As DataSet

        ' With no connection string a message is shown and Nothing is returned, so callers must
        ' check for Nothing before using the result.
        Dim ds As DataSet

        If (m_Local.strConnectionString & "") = "" Then
            MsgBox("接続文字列が設定されていません")
            Exit Function
        End If

        Dim strProvider As String = String.Empty
        If m_Local.strConnectionString.IndexOf("OLEDB") < 0 Then
            '--- SqlClient
            strProvider = ("System.Data.SqlClient")
        Else
            '--- OLEDB
            strProvider = ("System.Data.OleDb")
        End If

        Dim dbFactory As DbProviderFactory = _
                DbProviderFactories.GetFactory(strProvider)
        Dim dbConnect As DbConnection = dbFactory.CreateConnection()
        ds = New DataSet

        Try
            dbConnect.ConnectionString = m_Local.strConnectionString
            dbConnect.Open()

            '---　接続情報アダプターの生成
            Dim dbAdapter As DbDataAdapter = dbFactory.CreateDataAdapter()
            Dim dbCmm As DbCommand = dbFactory.CreateCommand()
            ' The DataSet and the table the first result set lands in are both named strTableName,
            ' "t_Tmp" by default, so callers can read ds.Tables(strTableName).
            Dim dsTmp As DataSet = New DataSet(strTableName)
            ' コマンド、接続情報の設定
            dbCmm.Connection = dbConnect
            dbCmm.CommandText = strSQL
            dbAdapter.SelectCommand = dbCmm
            dbAdapter.Fill(dsTmp, strTableName)

            ' ds takes the same object as dsTmp; disposing a DataSet does not remove its tables,
            ' so the rows stay readable through the returned reference.
            ds = dsTmp

            dbAdapter.Dispose()
            dsTmp.Dispose()

        Catch E As Exception
            ' Errors from Open or Fill reach the caller after the Finally block closes the
            ' connection.
            Throw E

        Finally
            dbConnect.Close()

        End Try

        Return ds

    End Function
    '----------------------------------------------------
    '説明: 使用禁止文字 ※"';=　チェック
    '戻値  True問題なし:False使用禁止文字あり
    '作成: 2011-04-20
    '----------------------------------------------------
    Public Function CheckStringRestricted(ByVal TargetStr As String) As Boolean

        Dim WordChk As String

        ' Narrowing first turns full-width characters such as "＝" or "；" into half-width, so "Ａ＝１"
        ' becomes "A=1" and is rejected; empty text passes.
        WordChk = StrConv(TargetStr, VbStrConv.Narrow)

        '    半角  ※"'; か = が含まれていなければ OK
        If InStr(WordChk, "※") > 0 Then Return (False)
        ' A comma is rejected too, beyond the characters in the header; order does not matter
        ' because any single hit returns False.
        If InStr(WordChk, """") > 0 Then Return (False)
        If InStr(WordChk, ",") > 0 Then Return (False)
        If InStr(WordChk, "'") > 0 Then Return (False)
        If InStr(WordChk, ";") > 0 Then Return (False)
        If InStr(WordChk, "=") > 0 Then Return (False)

        Return (True)

    End Function


#Region "患者"

    '----------------------------------------------------
    '説明: 生年月日から年齢を算出します。
    '戻値: 
    '作成: 2011-04-09
    '----------------------------------------------------
    Public Enum EN_年齢
        年齢_歳のみ
        年齢_月のみ
    End Enum
    ''' <summary>
    ''' Today's date comes from the local clock with the time removed; a mode outside the enum
    ''' leaves the result empty.
    ''' </summary>
    Public Function Get_年齢(ByVal dt生年月日 As Date, ByVal intMode As EN_年齢) As String

        Dim dt本日 As Date = Date.Now.Date
        Dim intAge As Integer
        Dim strAge As String = String.Empty

        Select Case intMode
            Case EN_年齢.年齢_歳のみ
                ' DateDiff counts year boundaries crossed, not whole years, hence the MMdd
                ' correction: born on 1115 and checked on 1110 ten boundaries later gives 10, then
                ' 9. A 29 February birthday counts as reached on 1 March in other years.
                intAge = DateDiff(DateInterval.Year, dt生年月日, dt本日)
                ' 誕生日が来ていなかったら1歳減じる 
                If CInt(dt本日.ToString("MMdd")) < CInt(dt生年月日.ToString("MMdd")) Then
                    intAge -= 1
                End If
                strAge = intAge.ToString

            Case EN_年齢.年齢_月のみ
                ' Gives the months beyond whole years: 14 month boundaries with today's day 10 and
                ' birth day 20 gives 14 Mod 12 = 2, then 1. When the count is a whole number of
                ' years but the day is not yet reached, 0 wraps to 11.
                intAge = DateDiff(DateInterval.Month, dt生年月日, dt本日) Mod 12
                '誕生月が来ていなかったら月から１を減じる
                If CInt(dt本日.ToString("dd")) < CInt(dt生年月日.ToString("dd")) Then
                    If intAge = 0 Then
                        intAge = 11
                    Else
                        intAge -= 1
                    End If
                End If
                strAge = intAge.ToString

        End Select

        Return strAge

    End Function

#End Region

#Region ""
    Public Enum 税込区分
        外消費税 = 1
        内消費税 = 2
    End Enum
    Public Enum 端数処理
        四捨五入 = 1
        切捨 = 2
        切上 = 3
    End Enum

    ''' <summary>
    ''' int計算日 is compared with 消費税改定日 in the tax table, so it must use the same numeric form as
    ''' that column. The rate is looked up before the zero check, so a zero amount still queries the
    ''' database.
    ''' </summary>
    Public Function Calc_消費税(ByVal int計算日 As Integer, ByVal dbl金額 As Double, _
                                Optional ByVal int税込区分 As 税込区分 = 税込区分.内消費税, _
                                Optional ByVal int端数処理 As 端数処理 = 端数処理.切捨) As Integer

        Dim dbl税率 As Double = Me.Get_税率(int計算日)
        Dim dbl消費税 As Double
        Dim int消費税 As Integer

        If dbl金額 = 0 Then
            dbl消費税 = 0
        Else
            '-  計算式、税別金額 ＊ 税率
            '-  計算式、税込金額 ＊ 税率 / (1 ＋ 税率)
            Select Case int税込区分
                Case 税込区分.外消費税
                    ' Tax added on top: 1000 at rate 0.10 gives 100. An int税込区分 outside the two
                    ' cases leaves the tax at 0.
                    dbl消費税 = dbl金額 * dbl税率
                Case 税込区分.内消費税
                    ' Tax already inside the amount. For example, 1100 at rate 0.10 is 1100 × 0.10
                    ' / 1.10 = 100. In Double it came out 99.99999999999999, so Decimal does the sum.
                    dbl消費税 = CDec(dbl金額) * CDec(dbl税率) / (1 + CDec(dbl税率))
            End Select
        End If

        ' Rounding is applied once to the whole tax figure, truncating by default.
        dbl消費税 = Calc_端数処理(dbl消費税, int端数処理)

        ' The value is already whole, so this conversion only changes type; a tax beyond the
        ' Integer range throws an OverflowException.
        int消費税 = dbl消費税

        Return int消費税

    End Function

    '----------------------------------------------------
    '説明: 数値の端数処理をする
    '戻値: 
    '作成: 2011-04-09
    '----------------------------------------------------
    Public Function Calc_端数処理(ByVal dbl数値 As Double, ByVal int端数処理 As 端数処理) As Double

        ' Zero and positives take the first branch, negatives the second, so each mode is
        ' symmetric about zero.
        Dim dbl計算値 As Double

        If dbl数値 >= 0 Then
            '--- ０または正の数の場合
            Select Case int端数処理
                Case cls_PelnotraCommonFunction.端数処理.切捨
                    ' Fix drops the fraction toward zero: 1.7 gives 1 and, in the negative branch,
                    ' -1.7 gives -1.
                    dbl計算値 = Fix(dbl数値)

                Case cls_PelnotraCommonFunction.端数処理.切上
                    '--- 正の数の場合、小数があれば１を加算
                    ' CDec keeps 15 significant digits, so noise such as 1.1 × 100 = 110.00000000000001
                    ' isn't taken for a fraction, while 100.05 still gives 101.
                    dbl計算値 = Math.Ceiling(CDec(dbl数値))

                Case Else   '--- 四捨五入
                    ' Adding 0.5 then truncating rounds halves away from zero: 2.5 gives 3, 2.4
                    ' gives 2, and below -2.5 gives -3. Any mode other than the two named ones
                    ' rounds this way.
                    dbl計算値 = Fix(dbl数値 + 0.5)

            End Select
        Else
            '--- 負の数の場合
            Select Case int端数処理
                Case cls_PelnotraCommonFunction.端数処理.切捨
                    dbl計算値 = Fix(dbl数値)

                Case cls_PelnotraCommonFunction.端数処理.切上
                    ' For negatives 切上 uses Floor, moving away from zero as the positive branch
                    ' does: -1.2 gives -2.
                    dbl計算値 = Math.Floor(CDec(dbl数値))

                Case Else   '--- 四捨五入
                    dbl計算値 = Fix(dbl数値 - 0.5)

            End Select
        End If

        Return dbl計算値

    End Function

    ''' <summary>
    ''' Returns the rate as a fraction, or 0 when the connection string is blank or no row matches.
    ''' </summary>
    Private Function Get_税率(ByVal lng計算日 As Long) As Double

        Dim cmd As SqlCommand
        Dim cn As SqlConnection
        Dim dbl税率 As Double
        Dim sdr As SqlDataReader
        Dim sql As String = ""

        If Me.m_Local.strConnectionString.Trim = "" Then
            MsgBox("DBへの接続文字列エラーです", MsgBoxStyle.Critical, "Class_ICF:Get_税率()")
            Exit Function
        End If

        '取得クエリ
        sql += " SELECT TOP 1 税No1"
        sql += " FROM "
        sql += " M_90_消費税"
        sql += " WHERE"
        sql += " 消費税改定日<=@CalcDate"
        sql += " ORDER BY 消費税改定日 DESC"

        '接続オブジェクト生成
        cn = New SqlConnection(Me.m_Local.strConnectionString)

        'コマンドオブジェクト生成
        cmd = New SqlCommand(sql, cn)
        ' The day is sent as a parameter, not spliced into the SQL text; AddWithValue infers the
        ' SQL type from the Long value.
        cmd.Parameters.AddWithValue("@CalcDate", lng計算日)

        ' There is no Catch, so connection and query errors reach the caller of Calc_消費税; Finally
        ' still closes and releases the connection.
        Try
            'データベースオープン
            cn.Open()

            'データリーダーオブジェクトを取得
            sdr = cmd.ExecuteReader
            ' 税No1 holds a percentage, so 10 becomes 0.10. With no matching row a message appears
            ' and the rate 0 makes the tax 0.
            If sdr.Read Then
                '消費税率読み込み
                dbl税率 = sdr("税No1") / 100
            Else
                '消費税率がない場合
                MsgBox("税率が見つかりません[計算日=" & lng計算日, _
                       MsgBoxStyle.Information, "エラー")
                dbl税率 = 0
            End If

            'データリーダーオブジェクトを解放
            sdr.Close()

            '後処理
            'コマンドオブジェクトを解放
            cmd.Dispose()

        Finally
            'データベースをクローズ
            cn.Close()
            'データベースを解放
            cn.Dispose()
        End Try

        Return (dbl税率)

    End Function
#End Region

#Region "Convert"

    Friend Function ConvertDBNull(ByVal target As Object, _
                       Optional ByVal defaultvalue As String = "") As String

        Dim rst As String
        ' Only DBNull gets the default; other values go through VB's string conversion, so an
        ' Integer 5 becomes "5" and Nothing comes back as Nothing.
        If IsDBNull(target) Then
            '- DBNullの場合、初期値変換
            rst = defaultvalue
        Else
            rst = CType(target, String)
        End If
        Return rst

    End Function
    Friend Function ConvertNothing(ByVal target As Object, _
                       Optional ByVal defaultvalue As String = "") As String

        Dim rst As String
        ' Counterpart of ConvertDBNull that substitutes the default only for Nothing.
        If target Is Nothing Then
            '- Nothingの場合、初期値変換
            rst = defaultvalue
        Else
            rst = CType(target, String)
        End If
        Return rst

    End Function

    Friend Function ConvertLongDate(ByVal target As Long) As Date

        Dim rst As String = ""
        Dim rstDt As Date = Nothing

        ' The number is padded with zeros, cut to 8 characters and split as year/month/day: 12345
        ' becomes "12345000", then "1234/50/00", which fails to parse. A failure, as with 0,
        ' returns Date.MinValue.
        rst = (ConvertDBNull(target) & "00000000").Substring(0, 8)
        rst = rst.Substring(0, 4) & "/" & rst.Substring(4, 2) & "/" & rst.Substring(6, 2)
        Date.TryParse(rst, rstDt)

        Return rstDt

    End Function

    Friend Function ConvertZero2Null(ByVal value As String) As Object

        Dim rst As Object = Nothing
        Dim result As Double

        ' Parses with the current culture; nonzero numbers come back boxed as Double, while zero,
        ' empty or non-numeric text yields Nothing.
        If Double.TryParse(value, result) Then
            If result <> 0 Then
                rst = result
            End If
        End If

        Return rst

    End Function

    Friend Function SelectComboItem(ByVal cbotarget As ComboBox, ByVal value As String) As Integer

        Dim rst As Integer = -1
        Dim result As Integer

        ' Returns the index of the first item whose Value equals the parsed integer, or -1 when
        ' value is not an integer or nothing matches; -1 is also the SelectedIndex meaning no
        ' selection. Each item must be a ListItem, since DirectCast throws on other types.
        If Int32.TryParse(value, result) Then
            Dim i As Integer
            For i = 0 To cbotarget.Items.Count - 1
                If DirectCast(cbotarget.Items(i), ListItem).Value = result Then
                    rst = i
                    Exit For
                End If
            Next
        End If

        Return rst

    End Function

#Region "ComboItem"

    ''' <summary>
    ''' Pairs display text with an integer key for combo boxes; SelectComboItem matches on Value.
    ''' </summary>
    Friend Class ListItem

        Private m_Text As String = ""
        Private m_Value As Integer = 0

        Public Sub New()

        End Sub

        Public Sub New(ByVal Text As String, ByVal Value As Integer)

            Me.m_Text = Text
            Me.m_Value = Value

        End Sub

        Public Property Text() As String
            Get
                Return Me.m_Text
            End Get
            Set(ByVal value As String)
                Me.m_Text = value
            End Set
        End Property

        Public Property Value() As Integer
            Get
                Return Me.m_Value
            End Get
            Set(ByVal value As Integer)
                Me.m_Value = value
            End Set
        End Property

        ''' <summary>
        ''' Returning the text makes a ComboBox without a DisplayMember show Text in its list.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.m_Text
        End Function

    End Class

#End Region

#End Region

#Region "Process"

    ''' <summary>
    ''' プロセス強制終了処理
    ''' </summary>
    ''' <param name="processname">対象のプロセス名</param>
    Public Sub KillProcess(ByVal processname As String)

        '対象のプロセス格納用変数
        Dim obj As System.Diagnostics.Process
        ' GetProcessesByName expects the name without its ".exe" extension; no match means nothing
        ' happens.
        Dim proc As System.Diagnostics.Process

        '対象のオブジェクトを取得
        Dim ProcAry() As System.Diagnostics.Process = _
        System.Diagnostics.Process.GetProcessesByName( _
                processname)

        '全てのオブジェクトを閉じる
        For Each obj In ProcAry

            ' Each match is fetched again by Id before Kill; if one has already exited or cannot
            ' be killed, the exception leaves this method and later matches are not killed. Kill
            ' does not wait for the process to end.
            proc = System.Diagnostics.Process.GetProcessById(obj.Id)

            proc.Kill()

        Next

    End Sub

#End Region


End Class
