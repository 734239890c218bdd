Imports System.Windows.Forms
Imports ZenvaVex
Imports ZenvaVex.Database

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit builds a new instance, folder and timer for each test. Parallel runs are off because
''' Environment.CurrentDirectory and Application.OpenForms are process-wide.
''' </summary>
Public Class CronReaderTests
    Implements IDisposable

    ''' <summary>
    ''' Schedule files and Error.log are written and read in this encoding.
    ''' </summary>
    Private Shared ReadOnly SJIS As Text.Encoding = Text.Encoding.GetEncoding("shift_jis")
    ''' <summary>
    ''' A GUID in N format gives each instance its own unnamed temp folder.
    ''' </summary>
    Private ReadOnly m_strDirectory As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Private ReadOnly m_lstTitles As New List(Of String)
    ''' <summary>
    ''' A Windows Forms timer ticks only while a message loop runs. A modal message box runs one, so
    ''' the tick can close the box that blocks the call.
    ''' </summary>
    Private ReadOnly m_objTimer As New Timer With {.Interval = 100}

    ' Each test works in a fresh folder holding its own copy of CronReader.db, while a timer
    ' closes each message box that a call shows, keeping its title.
    Public Sub New()
        Directory.CreateDirectory(m_strDirectory)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CronReader.db"), Path.Combine(m_strDirectory, "CronReader.db"))
        ' The Error.log assertion reads this folder, so the reader's relative files are expected
        ' to resolve here.
        Environment.CurrentDirectory = m_strDirectory
        AddHandler m_objTimer.Tick, Sub()
                                        ' ToList takes a snapshot, because closing a form removes
                                        ' it from OpenForms during the loop.
                                        For Each objForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                            m_lstTitles.Add(objForm.Text)
                                            objForm.Close()
                                        Next
                                    End Sub
        m_objTimer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_objTimer.Dispose()
        Directory.Delete(m_strDirectory, True)
    End Sub

    ''' <summary>
    ''' Today plus intDays as yyyy/MM/dd, e.g. Day(1) is tomorrow.
    ''' </summary>
    Private Shared Function Day(ByVal intDays As Integer) As String
        Return Date.Today.AddDays(intDays).ToString("yyyy/MM/dd")
    End Function

    Private Shared Function Rows(ByVal dtbData As DataTable) As String()
        ' Each row becomes its values joined by "|", e.g. date|09:30|command.
        Return dtbData.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
    End Function

    <Fact>
    Public Sub ExpandsShiftJisFileUpToDefaultMaxDate()
        ' A yearly line for tomorrow's day and month. The single expected row shows the default
        ' range stops before that date comes round again.
        Dim datTomorrow As Date = Date.Today.AddDays(1)
        Dim strFile As String = Path.Combine(m_strDirectory, "schedule.txt")
        ' The comment and the blank line yield no rows. The double spaces collapse, giving the
        ' expected single space in the command.
        File.WriteAllText(strFile, "# 毎年の処理" & vbCrLf & vbCrLf &
                          $"30  9 {datTomorrow.Day} {datTomorrow.Month} * バックアップ  実行.bat" & vbCrLf, SJIS)

        Dim dtbData As DataTable = New clsCronReader().gfnc_objDataTable(strFile)

        Assert.Equal({"WORK_DATE", "WORK_TIME", "COMMAND"}, dtbData.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({Day(1) & "|09:30|バックアップ 実行.bat"}, Rows(dtbData))
    End Sub

    <Fact>
    Public Sub ExpandsLinesInMemoryOrderedUpToMaxDate()
        ' Lines come in as b, a, c, but the rows must come out by date, then time, then command.
        Dim dtbData As DataTable = New clsCronReader().gfnc_objDataTable({"0 12 * * * b", "0 12 * * * a", "15 8 * * * c"}, Day(3))

        Dim lstExpected As New List(Of String)
        For intDay As Integer = 0 To 3
            For Each strRun As String In {"08:15|c", "12:00|a", "12:00|b"}
                ' Runs today count only if later than now; zero-padded HH:mm strings compare in
                ' time order. At 10:00, today's 08:15 is dropped and both 12:00 runs stay.
                If intDay > 0 OrElse strRun.Substring(0, 5) > Now.ToString("HH:mm") Then lstExpected.Add(Day(intDay) & "|" & strRun)
            Next
        Next
        Assert.Equal(lstExpected, Rows(dtbData))
        ' Valid input shows no message box.
        Assert.Empty(m_lstTitles)
    End Sub

    <Fact>
    Public Sub RefusesFileWithBadFieldAndLogsIt()
        Dim strFile As String = Path.Combine(m_strDirectory, "schedule.txt")
        ' LF line endings. The second line has the non-numeric minute field 9x.
        File.WriteAllText(strFile, "30 9 * * * ok" & vbLf & "9x 9 * * * 悪い" & vbLf, SJIS)
        Dim objReader As New clsCronReader()

        ' One bad field refuses the whole file, even though the first line is valid.
        Assert.Null(objReader.gfnc_objDataTable(strFile, Day(3)))
        ' ErrorLog ends each entry with vbCrLf, while Error.log holds the same text without one.
        ' The timer records one box title.
        Assert.Equal("9x 9 * * * 悪い のデータ形式が不正です。" & vbCrLf, objReader.ErrorLog)
        Assert.Equal("9x 9 * * * 悪い のデータ形式が不正です。", File.ReadAllText(Path.Combine(m_strDirectory, "Error.log"), SJIS))
        Assert.Equal({"クーロン リーダー"}, m_lstTitles)
    End Sub

    <Fact>
    Public Sub ReportsLineWithoutCommandAndKeepsOtherRuns()
        Dim objReader As New clsCronReader()

        ' The first line has no command, so it is logged and skipped. The second fires on Mondays
        ' only, and days 0 to 7 hold exactly one Monday midnight that has not yet passed.
        Dim dtbData As DataTable = objReader.gfnc_objDataTable({"30 9 * * *", "0 0 0 * 1 ok"}, Day(7))

        Assert.Single(Rows(dtbData))
        Assert.Equal("30 9 * * * コマンドの指定がありません" & vbCrLf, objReader.ErrorLog)
        Assert.Equal({"クーロン リーダー"}, m_lstTitles)
    End Sub

    <Fact>
    Public Sub GrowsCalendarAndPrunesPastDaysOnlyWhenGrowing()
        ' Opens the test copy directly, read-write, to arrange W_DATE.
        Dim conDatabase As New conSQLite(Path.Combine(m_strDirectory, "CronReader.db"), "YOUR_DB_PASSWORD", False)
        Dim strCalendar As Func(Of String) = Function() Rows(conDatabase.gfnc_getDataTable("SELECT MIN(DATE), MAX(DATE), COUNT(*) FROM W_DATE"))(0)
        ' Expected calendar after growth: today through datMax plus one year, one row per day.
        ' E.g. datMax = today+10 in a 365-day year gives 375+1 = 376 rows.
        Dim strGrown As Func(Of Date, String) = Function(datMax) $"{Day(0)}|{datMax.AddYears(1):yyyy/MM/dd}|{(datMax.AddYears(1) - Date.Today).Days + 1}"

        conDatabase.gfnc_blnBeginTransaction()
        ' An empty calendar forces growth on the next call.
        conDatabase.gfnc_blnExecute("DELETE FROM W_DATE")
        conDatabase.gfnc_blnEndTransaction(True)
        Call New clsCronReader().gfnc_objDataTable({"0 0 * * * a"}, Day(10))
        Assert.Equal(strGrown(Date.Today.AddDays(10)), strCalendar())

        conDatabase.gfnc_blnBeginTransaction()
        conDatabase.gfnc_blnExecute("INSERT INTO W_DATE VALUES ('2000/01/01', 6)")
        conDatabase.gfnc_blnEndTransaction(True)
        Dim datLastDay As Date = Date.Today.AddDays(10).AddYears(1)
        ' The last date equals the calendar's end, so it does not grow, and the inserted past row
        ' survives: days +1 plus that row gives +2.
        Call New clsCronReader().gfnc_objDataTable({"0 0 * * * a"}, datLastDay.ToString("yyyy/MM/dd"))
        Assert.Equal($"2000/01/01|{datLastDay:yyyy/MM/dd}|{(datLastDay - Date.Today).Days + 2}", strCalendar())

        ' One day past the end triggers growth. That drops the 2000/01/01 row and extends to a
        ' year beyond.
        Call New clsCronReader().gfnc_objDataTable({"0 0 * * * a"}, datLastDay.AddDays(1).ToString("yyyy/MM/dd"))
        Assert.Equal(strGrown(datLastDay.AddDays(1)), strCalendar())
    End Sub

    <Theory>
    <InlineData("0,30 9", "09:00 09:30")>
    <InlineData("0 20-30", "20:00 21:00 22:00 23:00")>
    <InlineData("0-30/10 9", "09:00 09:10 09:20 09:30")>
    <InlineData("*/20 9", "09:00 09:20 09:40")>
    <InlineData("50/5 9", "09:50 09:55")>
    <InlineData("0 *-1", "00:00 01:00 02:00 03:00 04:00 05:00 06:00 07:00 08:00 09:00 10:00 11:00 12:00 13:00 14:00 15:00 16:00 17:00 18:00 19:00 20:00 21:00 22:00 23:00")>
    Public Sub ExpandsMinuteAndHourFields(ByVal strFields As String, ByVal strTimes As String)
        ' Only tomorrow's rows are compared, so the cutoff for today does not matter.
        Dim dtbData As DataTable = New clsCronReader().gfnc_objDataTable({strFields & " * * * c"}, Day(1))

        Assert.Equal(strTimes, String.Join(" ", dtbData.Rows.Cast(Of DataRow).Where(Function(r) r(0).ToString = Day(1)).Select(Function(r) r(1))))
    End Sub

    <Theory>
    <InlineData("0 0 0 * 1", "Monday")>
    <InlineData("0 0 0 * 0,6", "Sunday Saturday")>
    <InlineData("0 0 * * 1", "Sunday Monday Tuesday Wednesday Thursday Friday Saturday")>
    <InlineData("0 0 0 * *", "none")>
    Public Sub ExpandsDayAndWeekdayFields(ByVal strFields As String, ByVal strWeekdays As String)
        Dim dtbData As DataTable = New clsCronReader().gfnc_objDataTable({strFields & " c"}, Day(14))

        ' Days 1 to 14, since today's 00:00 has already passed. "none" matches no weekday name, so
        ' no rows are expected.
        Dim strExpected = Enumerable.Range(1, 14).Where(Function(i) strWeekdays.Contains(Date.Today.AddDays(i).DayOfWeek.ToString)).Select(Function(i) Day(i))
        ' Day 0 with weekday 1 gives Mondays only, while * with weekday 1 gives every day.
        Assert.Equal(strExpected, dtbData.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
    End Sub

    <Theory>
    <InlineData("1-2-3 9 * * * c")>
    <InlineData("a-5 9 * * * c")>
    <InlineData("70/5 9 * * * c")>
    <InlineData("1/2/3 9 * * * c")>
    <InlineData("*/0 9 * * * c")>
    <InlineData("0-30/0 9 * * * c")>
    Public Sub RefusesBadFieldForms(ByVal strLine As String)
        Dim objReader As New clsCronReader()

        Assert.Null(objReader.gfnc_objDataTable({strLine}, Day(3)))
        Assert.Equal(strLine & " のデータ形式が不正です。" & vbCrLf, objReader.ErrorLog)
    End Sub

    <Fact>
    Public Sub FailedExpansionReturnsNothingAndReleasesDatabase()
        Dim objReader As New clsCronReader()

        ' a/5 passes the format check but fails during expansion. That gives a different two-part
        ' message, and Nothing is returned for the whole input.
        Assert.Null(objReader.gfnc_objDataTable({"30 9 * * * ok", "a/5 9 * * * bad"}, Day(3)))
        Assert.Equal("a/5 9 * * * bad にてデータの展開に失敗しました。" & vbCrLf & "処理を中断します。", objReader.ErrorLog)

        ' Reusing the reader checks that the failed run left the database usable.
        Dim dtbData As DataTable = objReader.gfnc_objDataTable({"0 0 * * * good"}, Day(3))
        Assert.Equal({Day(1) & "|00:00|good", Day(2) & "|00:00|good", Day(3) & "|00:00|good"}, Rows(dtbData))
    End Sub
End Class
