' Expands crontab-style schedule lines into a table of concrete run dates and times, using a
' SQLite database file in the current directory as working storage. A gfnc_objDataTable call takes
' a file path or an array of lines, with an optional yyyy/MM/dd upper date. It stores that date,
' clears the previous W_SCHEDULE rows, makes sure the W_DATE calendar reaches far enough, then
' expands the lines inside one transaction. Each line's five time fields become value lists in the
' W_MINUTE, W_HOUR, W_DAY, W_MONTH and W_WEEK tables, and one INSERT ... SELECT joins them with
' W_DATE to append that line's future run times and command to W_SCHEDULE. The caller gets
' W_SCHEDULE sorted, or Nothing when expansion fails; messages are kept in ErrorLog, written to
' Error.log and shown in a message box.
Option Strict On
Imports ZenvaVex.Database


Public Class clsCronReader
    ''' <summary>
    ''' Every connection in this class opens this file, so results depend on the process's current
    ''' directory when the instance is constructed.
    ''' </summary>
    Private m_strDataBaseFileName As String = System.Environment.CurrentDirectory & "\CronReader.db"
    ''' <summary>
    ''' Default upper date: one year ahead minus one day, as yyyy/MM/dd. The two-argument
    ''' gfnc_objDataTable overwrites it before anything reads it.
    ''' </summary>
    Private m_strMaxDate As String = Format(DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Year, 1, Now())), "yyyy/MM/dd")
    ''' <summary>
    ''' Last date found in W_DATE, set by mfnc_blnOverLastDate and read by mfnc_blnInsCalendar to
    ''' know where to continue the calendar.
    ''' </summary>
    Private m_strCalendarMaxDate As String = ""
    Private Const mcst_strPassword As String = "YOUR_DB_PASSWORD"
    ''' <summary>
    ''' Messages from one expansion; cleared at its start, so ErrorLog only reflects the latest
    ''' call.
    ''' </summary>
    Private m_strErrorLog As String = ""

    ''' <summary>
    ''' The default is recomputed at call time, so a long-lived instance still gets a window ending
    ''' just under a year from now.
    ''' </summary>
    Public Function gfnc_objDataTable(ByVal strFileName As String) As DataTable
        Return gfnc_objDataTable(strFileName, Format(DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Year, 1, Now())), "yyyy/MM/dd"))
    End Function

    Public Function gfnc_objDataTable(ByVal strFileName As String, ByVal strMaxDate As String) As DataTable
        ' The file is decoded as Shift_JIS and split on LF only; a CR left at a line's end is
        ' removed per line during expansion.
        Dim objReader As New System.IO.StreamReader(strFileName, System.Text.Encoding.GetEncoding("shift_jis"))
        Dim strOneLine As String = objReader.ReadToEnd()
        Dim strScheduleData() As String = strOneLine.Split(Chr(10))

        objReader.Close()

        Return gfnc_objDataTable(strScheduleData, strMaxDate)
    End Function

    Public Function gfnc_objDataTable(ByVal strScheduleData() As String) As DataTable
        Return gfnc_objDataTable(strScheduleData, Format(DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Year, 1, Now())), "yyyy/MM/dd"))
    End Function

    Public Function gfnc_objDataTable(ByVal strScheduleData() As String, ByVal strMaxDate As String) As DataTable
        ' Opened before the expansion but only queried after it succeeds; on failure the method
        ' returns Nothing instead of a table.
        Dim conSQLite As New conSQLite(m_strDataBaseFileName, mcst_strPassword, False)
        Dim dtbData As DataTable = Nothing
        Dim blnOK As Boolean

        ' Must be set before expanding, because both the calendar check and the schedule INSERT
        ' read m_strMaxDate.
        m_strMaxDate = strMaxDate
        blnOK = mfnc_blnEntryWorkTable(strScheduleData)

        If blnOK = True Then
            dtbData = conSQLite.gfnc_getDataTable(mfnc_sqlGetSchedule())
        End If

        Return dtbData
    End Function

    ''' <summary>
    ''' Returns False when clearing or the calendar step fails, or at the first line with a bad time
    ''' field or failed insert, which stops all remaining lines and ends the transaction with False.
    ''' A line lacking a command only adds a message.
    ''' </summary>
    Private Function mfnc_blnEntryWorkTable(ByVal strScheduleData() As String) As Boolean
        Dim blnOK As Boolean = False
        Dim intIndex As Integer
        Dim intSubIndex As Integer
        Dim intSubIndex0 As Integer
        Dim intCount As Integer
        Dim intStart As Integer
        Dim intEnd As Integer
        Dim intFrom As Integer
        Dim intTo As Integer
        Dim intStep As Integer

        Dim strOneLine As String = ""
        Dim strSeparateLine0() As String = Nothing
        Dim strSeparateLine() As String = Nothing
        Dim strSeparateLine1() As String = Nothing
        Dim strSeparateLine2() As String = Nothing
        Dim strCommand As String = ""
        Dim strTable As String = ""
        Dim conSQLite As conSQLite = Nothing
        Dim sqlCommand As String = ""

        intSubIndex0 = Nothing
        intCount = 0
        intEnd = Nothing
        intFrom = 0
        intTo = 0
        intStep = Nothing
        strCommand = ""
        intStart = 0

        Try
            m_strErrorLog = ""

            ' The old schedule is cleared in its own transaction, so it stays cleared even when
            ' the expansion below fails.
            If mfnc_blnDeleteBeforeData() = False Then
                MsgBox("前回ワークデータの削除に失敗しました。" & vbCrLf &
                       "処理を中断します。", MsgBoxStyle.Critical, "クーロン リーダー")
                Exit Try
            End If

            ' A calendar failure returns False without a message of its own.
            If mfnc_blnInsCalendar() = False Then
                Exit Try
            End If

            conSQLite = New conSQLite(m_strDataBaseFileName, mcst_strPassword, False)

            ' All lines share this one transaction, so this call's rows are committed or discarded
            ' together by the EndTransaction call below.
            If strScheduleData IsNot Nothing AndAlso conSQLite.gfnc_blnBeginTransaction = True Then

                ' blnOK starts True so the field loop runs; each field resets it, and a False from
                ' any field ends the line and then the outer loop.
                blnOK = True
                For intIndex = 0 To strScheduleData.Length - 1
                    Dim blnDelResult As Boolean

                    ' The five value tables are emptied before every line so one line's values
                    ' never leak into the next line's join. If any delete fails, the line is
                    ' skipped without a message.
                    blnDelResult = conSQLite.gfnc_blnExecute(mfnc_sqlDelTable("W_MINUTE"))
                    blnDelResult = blnDelResult And conSQLite.gfnc_blnExecute(mfnc_sqlDelTable("W_HOUR"))
                    blnDelResult = blnDelResult And conSQLite.gfnc_blnExecute(mfnc_sqlDelTable("W_DAY"))
                    blnDelResult = blnDelResult And conSQLite.gfnc_blnExecute(mfnc_sqlDelTable("W_MONTH"))
                    blnDelResult = blnDelResult And conSQLite.gfnc_blnExecute(mfnc_sqlDelTable("W_WEEK"))
                    If blnDelResult = False Then
                        Continue For
                    End If

                    strOneLine = strScheduleData(intIndex).Replace(vbCr, "").Trim
                    ' Lines starting with # and blank lines are skipped, after the work tables
                    ' were already cleared.
                    If Mid(strOneLine, 1, 1) = "#"c Or strOneLine = "" Then Continue For
                    ' Runs of spaces collapse to one so Split gives one token per field; '0  9 * *
                    ' * job' yields six tokens. Tabs are not collapsed and stay inside a token.
                    While InStr(strOneLine, Space(2)) <> 0
                        strOneLine = strOneLine.Replace(Space(2), Space(1))
                    End While

                    strSeparateLine0 = strOneLine.Split(" "c)
                    strCommand = ""
                    For intSubIndex = 0 To strSeparateLine0.Length - 1
                        If blnOK = False Then Exit For

                        blnOK = True
                        ' Tokens 0 to 4 are minute, hour, day, month and weekday, each with its
                        ' valid range; any later token belongs to the command.
                        Select Case intSubIndex
                            Case 0
                                strTable = "W_MINUTE"
                                intStart = 0
                                intEnd = 59
                            Case 1
                                strTable = "W_HOUR"
                                intStart = 0
                                intEnd = 23
                            Case 2
                                strTable = "W_DAY"
                                intStart = 1
                                intEnd = 31
                            Case 3
                                strTable = "W_MONTH"
                                intStart = 1
                                intEnd = 12
                            Case 4
                                strTable = "W_WEEK"
                                intStart = 0
                                intEnd = 6
                            Case Else
                                strTable = ""
                        End Select

                        If strTable.Length > 0 Then
                            ' Comma lists are handled item by item, so '0,30' in the minute field
                            ' inserts 0 and 30 into W_MINUTE.
                            strSeparateLine = strSeparateLine0(intSubIndex).Split(","c)
                            For intSubIndex0 = 0 To strSeparateLine.Length - 1
                                If IsNumeric(strSeparateLine(intSubIndex0)) = True Then
                                    ' A minute or hour outside its bounds is refused. A day, month or
                                    ' weekday outside them, such as day 0, matches no date.
                                    If intSubIndex < 2 And (CInt(strSeparateLine(intSubIndex0)) < intStart Or intEnd < CInt(strSeparateLine(intSubIndex0))) Then
                                        blnOK = False
                                        Exit For
                                    End If
                                    sqlCommand = mfnc_sqlInsWork(strTable, CInt(strSeparateLine(intSubIndex0)))
                                    If conSQLite.gfnc_blnExecute(sqlCommand) = False Then
                                        blnOK = False
                                    End If

                                ElseIf strSeparateLine(intSubIndex0) = "*" Then
                                    ' A '*' weekday inserts nothing, leaving W_WEEK empty so the
                                    ' weekday half of the schedule query adds no rows; a '*' in
                                    ' any other field fills its whole range.
                                    If intSubIndex > 3 Then Continue For
                                    For intCount = intStart To intEnd
                                        sqlCommand = mfnc_sqlInsWork(strTable, intCount)
                                        If conSQLite.gfnc_blnExecute(sqlCommand) = False Then
                                            blnOK = False
                                            Exit For
                                        End If
                                    Next

                                ElseIf InStr(strSeparateLine(intSubIndex0), "-") > 0 And
                                       InStr(strSeparateLine(intSubIndex0), "/") > 0 And
                                       InStr(strSeparateLine(intSubIndex0), "-") < InStr(strSeparateLine(intSubIndex0), "/") Then
                                    ' Form 'a-b/n': '10-50/20' for minutes gives from 10, to 50,
                                    ' step 20, inserting 10, 30 and 50. The bounds are taken as
                                    ' written. A non-numeric part makes CInt throw, which the
                                    ' outer Catch turns into a failed call.
                                    intFrom = CInt(Mid(strSeparateLine(intSubIndex0), 1, InStr(strSeparateLine(intSubIndex0), "-") - 1))
                                    intTo = CInt(Mid(strSeparateLine(intSubIndex0), InStr(strSeparateLine(intSubIndex0), "-") + 1, InStr(strSeparateLine(intSubIndex0), "/") - InStr(strSeparateLine(intSubIndex0), "-") - 1))
                                    intStep = CInt(Mid(strSeparateLine(intSubIndex0), InStr(strSeparateLine(intSubIndex0), "/") + 1))
                                    ' A zero step would never advance the loop, so it fails the
                                    ' line instead.
                                    If intStep = 0 Then
                                        blnOK = False
                                        Exit For
                                    End If
                                    For intCount = intFrom To intTo Step intStep
                                        sqlCommand = mfnc_sqlInsWork(strTable, intCount)
                                        If conSQLite.gfnc_blnExecute(sqlCommand) = False Then
                                            blnOK = False
                                            Exit For
                                        End If
                                    Next

                                ElseIf InStr(strSeparateLine(intSubIndex0), "-") > 0 Then
                                    ' Form 'a-b': bounds are clamped to the field's range, so
                                    ' '0-40' in the day field inserts 1 through 31, and '*-x'
                                    ' takes the whole range. A reversed range such as '9-3'
                                    ' inserts nothing.
                                    strSeparateLine1 = strSeparateLine(intSubIndex0).Split("-"c)
                                    If strSeparateLine1.Length <> 2 Then
                                        blnOK = False
                                        Exit For
                                    End If
                                    If strSeparateLine1(0) = "*" Then
                                        intFrom = intStart
                                        intTo = intEnd
                                    ElseIf IsNumeric(strSeparateLine1(0)) = True And IsNumeric(strSeparateLine1(1)) = True Then
                                        If CInt(strSeparateLine1(0)) >= intStart Then
                                            intFrom = CInt(strSeparateLine1(0))
                                        Else
                                            intFrom = intStart
                                        End If
                                        If CInt(strSeparateLine1(1)) <= intEnd Then
                                            intTo = CInt(strSeparateLine1(1))
                                        Else
                                            intTo = intEnd
                                        End If
                                    Else
                                        blnOK = False
                                        Exit For
                                    End If

                                    For intCount = intFrom To intTo
                                        sqlCommand = mfnc_sqlInsWork(strTable, intCount)
                                        If conSQLite.gfnc_blnExecute(sqlCommand) = False Then
                                            blnOK = False
                                            Exit For
                                        End If
                                    Next

                                ElseIf InStr(strSeparateLine(intSubIndex0), "/") > 0 Then
                                    strSeparateLine2 = strSeparateLine(intSubIndex0).Split("/"c)
                                    If strSeparateLine2.Length <> 2 Then
                                        blnOK = False
                                        Exit For
                                    End If
                                    If strSeparateLine2(0) = "*" Then
                                        intFrom = intStart
                                    Else
                                        intFrom = CInt(strSeparateLine2(0))
                                    End If
                                    If (IsNumeric(strSeparateLine2(0)) = True Or
                                        strSeparateLine2(0) = "*") And
                                        IsNumeric(strSeparateLine2(1)) = True AndAlso CInt(strSeparateLine2(1)) <> 0 Then

                                        If intStart <= intFrom And intFrom <= intEnd Then
                                            For intCount = intFrom To intEnd Step CInt(strSeparateLine2(1))
                                                sqlCommand = mfnc_sqlInsWork(strTable, intCount)
                                                If conSQLite.gfnc_blnExecute(sqlCommand) = False Then
                                                    blnOK = False
                                                    Exit For
                                                End If
                                            Next
                                        Else
                                            blnOK = False
                                            Exit For
                                        End If

                                    Else
                                        blnOK = False
                                        Exit For
                                    End If

                                Else
                                    ' Any other token, such as a name like MON, fails the line.
                                    blnOK = False
                                    Exit For
                                End If

                                If blnOK = False Then
                                    Exit For
                                End If
                            Next

                        Else
                            ' Each command word is appended with a leading space, which is dropped
                            ' later; spaces collapsed earlier inside the command are not restored.
                            strCommand = strCommand & Space(1) & strSeparateLine0(intSubIndex)
                        End If

                        ' Logged once per bad line, because the next field iteration exits at once
                        ' while blnOK is False.
                        If blnOK = False Then
                            m_strErrorLog = m_strErrorLog & strOneLine & " のデータ形式が不正です。" & vbCrLf
                        End If
                    Next

                    ' A line with only time fields is reported but not treated as a failure, so
                    ' later lines still run.
                    If strCommand.Length = 0 Then
                        If blnOK = True Then
                            m_strErrorLog = m_strErrorLog & strOneLine & " コマンドの指定がありません" & vbCrLf
                        End If
                    Else
                        ' Starting at position 2 removes the leading space added by the first
                        ' append.
                        strCommand = Mid(strCommand, 2)
                        sqlCommand = mfnc_sqlInsSchedule(strCommand)
                        If conSQLite.gfnc_blnExecute(sqlCommand) = False Then
                            blnOK = False
                            Exit For
                        End If
                    End If

                    If blnOK = False Then
                        Exit For
                    End If
                Next
            End If

            ' Also reached when the array is Nothing or the transaction did not begin; blnOK is
            ' then False.
            If conSQLite.gfnc_blnEndTransaction(blnOK) = False Then
                blnOK = False
            End If

        Catch ex As Exception
            ' This replaces, rather than appends to, any messages gathered so far. It names the
            ' line being processed when the exception occurred. The call then fails, and the
            ' expansion's open transaction is rolled back.
            m_strErrorLog = strOneLine & " にてデータの展開に失敗しました。" & vbCrLf & "処理を中断します。"
            blnOK = False
            conSQLite?.gfnc_blnEndTransaction(False)

        Finally
            If m_strErrorLog.Trim.Length > 0 Then
                ' The log file is overwritten, not appended, on each call that produced messages,
                ' and the same text is then shown to the user.
                Dim objLog As New System.IO.StreamWriter(System.IO.Directory.GetCurrentDirectory & "\Error.log", False, System.Text.Encoding.GetEncoding("shift_jis"))

                objLog.Write(m_strErrorLog.Trim)
                objLog.Close()

                MsgBox(m_strErrorLog, MsgBoxStyle.Critical, "クーロン リーダー")
            End If
        End Try

        Return blnOK
    End Function

    ''' <summary>
    ''' Deletes every row of the table; callers in this class pass only literal table names.
    ''' </summary>
    Private Function mfnc_sqlDelTable(ByVal strTableName As String) As String
        Dim sqlCommand As String = ""

        sqlCommand &= "DELETE FROM " & strTableName

        Return sqlCommand
    End Function

    ''' <summary>
    ''' Takes one value per row. A duplicate such as '5,5' is inserted twice, but the UNION in the
    ''' schedule query removes the repeated result rows.
    ''' </summary>
    Private Function mfnc_sqlInsWork(ByVal strTableName As String, ByVal intValue As Integer) As String
        Dim sqlCommand As String = ""

        sqlCommand &= "INSERT INTO " & strTableName & _
                      " VALUES (" & CStr(intValue) & ")"

        Return sqlCommand
    End Function

    Private Function mfnc_sqlGetSchedule() As String
        Dim sqlCommand As String = ""

        ' Sorts by the first three columns of W_SCHEDULE, which mfnc_sqlInsSchedule fills as date,
        ' time and command.
        sqlCommand &= "SELECT * FROM W_SCHEDULE ORDER BY 1, 2, 3"

        Return sqlCommand
    End Function

    ''' <summary>
    ''' Unions two joins: dates whose MM/dd, taken from position 6 of yyyy/MM/dd, matches a W_MONTH
    ''' and W_DAY pair, and dates whose weekday is in W_WEEK. Each date is combined with every hour
    ''' and minute, and UNION drops duplicate rows.
    ''' </summary>
    Private Function mfnc_sqlInsSchedule(ByVal strCommand As String) As String
        Dim sqlCommand As String = ""

        ' SUBSTR('0' || n, LENGTH(n)) zero-pads to two digits: 5 gives '05' from start 1, and 12
        ' gives '12' from '012' at start 2. Only times strictly after the current minute and on or
        ' before m_strMaxDate are kept; string comparison works because yyyy/MM/dd_HH:mm sorts in
        ' time order.
        sqlCommand &= "INSERT INTO W_SCHEDULE" & vbCrLf & _
                      "SELECT   WORK_DATE" & vbCrLf & _
                      "        ,WORK_TIME" & vbCrLf & _
                      "        ,'" & strCommand.Replace("'", "''") & "'" & vbCrLf & _
                      "FROM    (" & vbCrLf & _
                      "        SELECT   DATE WORK_DATE" & vbCrLf & _
                      "                ,SUBSTR('0' || HOUR, 1 + LENGTH(HOUR) - 1) || ':' || SUBSTR('0' || MINUTE, 1 + LENGTH(MINUTE) - 1) WORK_TIME" & vbCrLf & _
                      "        FROM     W_DATE" & vbCrLf & _
                      "                ,W_MONTH" & vbCrLf & _
                      "                ,W_DAY" & vbCrLf & _
                      "                ,W_HOUR" & vbCrLf & _
                      "                ,W_MINUTE" & vbCrLf & _
                      "        WHERE    SUBSTR(W_DATE.DATE, 6) = SUBSTR('0' || MONTH, 1 + LENGTH(MONTH) - 1) || '/' || SUBSTR('0' || DAY, 1 + LENGTH(DAY) - 1)" & vbCrLf & _
                      "        UNION" & vbCrLf & _
                      "        SELECT   DATE WORK_DATE" & vbCrLf & _
                      "                ,SUBSTR('0' || HOUR, 1 + LENGTH(HOUR) - 1) || ':' || SUBSTR('0' || MINUTE, 1 + LENGTH(MINUTE) - 1) WORK_TIME" & vbCrLf & _
                      "        FROM     W_DATE" & vbCrLf & _
                      "                ,W_WEEK" & vbCrLf & _
                      "                ,W_HOUR" & vbCrLf & _
                      "                ,W_MINUTE" & vbCrLf & _
                      "        WHERE    W_DATE.WEEK = W_WEEK.WEEK" & vbCrLf & _
                      "        )" & vbCrLf & _
                      "WHERE    WORK_DATE || '_' || WORK_TIME > '" & Format(Now(), "yyyy/MM/dd_HH:mm") & "'" & vbCrLf & _
                      " AND     WORK_DATE <= '" & Replace(m_strMaxDate, "'", "''") & "'"

        Return sqlCommand
    End Function

    ''' <summary>
    ''' String comparison suffices because yyyy/MM/dd values sort in date order. It also stores the
    ''' calendar's last date, which mfnc_blnInsCalendar reads right after calling this.
    ''' </summary>
    Private Function mfnc_blnOverLastDate() As Boolean
        Dim blnOK As Boolean = False

        m_strCalendarMaxDate = mfnc_strLastDate()

        If m_strMaxDate <= m_strCalendarMaxDate Then
            blnOK = True
        End If

        Return blnOK
    End Function

    Private Function mfnc_strLastDate() As String
        Dim sqlCommand As String
        Dim conSQLite As conSQLite
        Dim dtbData As DataTable
        Dim strLastDate As String = ""

        sqlCommand = ""
        conSQLite = New conSQLite(m_strDataBaseFileName, mcst_strPassword, False)

        sqlCommand = mfnc_sqlGetLastDate()
        dtbData = conSQLite.gfnc_getDataTable(sqlCommand)

        If dtbData IsNot Nothing Then
            ' An aggregate without GROUP BY returns one row, so Rows(0) exists whenever a table
            ' comes back.
            strLastDate = dtbData.Rows(0).Item(0).ToString
        End If

        Return strLastDate
    End Function

    Private Function mfnc_sqlGetLastDate() As String
        Dim sqlCommand As String = ""

        sqlCommand &= "SELECT MAX(DATE) FROM W_DATE"

        Return sqlCommand
    End Function

    Private Function mfnc_blnDeleteBeforeData() As Boolean
        Dim blnOK As Boolean
        Dim conSQLite As conSQLite
        Dim sqlCommand As String

        conSQLite = New conSQLite(m_strDataBaseFileName, mcst_strPassword, False)
        sqlCommand = ""
        blnOK = False

        If conSQLite.gfnc_blnBeginTransaction() = True Then
            sqlCommand = mfnc_sqlDelTable("W_SCHEDULE")
            blnOK = conSQLite.gfnc_blnExecute(sqlCommand)

            If conSQLite.gfnc_blnEndTransaction(blnOK) = False Then
                blnOK = False
            End If
        End If

        Return blnOK
    End Function

    ''' <summary>
    ''' Returns True at once when the calendar already reaches m_strMaxDate. Otherwise it extends
    ''' the calendar and prunes past dates in one transaction.
    ''' </summary>
    Private Function mfnc_blnInsCalendar() As Boolean
        Dim blnOK As Boolean = mfnc_blnOverLastDate()

        If blnOK = False Then
            Dim conSQLite As conSQLite

            conSQLite = New conSQLite(m_strDataBaseFileName, mcst_strPassword, False)
            If conSQLite.gfnc_blnBeginTransaction() = True Then
                ' The calendar grows from the day after its current last date, or from today when
                ' it is empty, through one year past the requested max date. The day is advanced
                ' before each insert, so the existing last date is not inserted again and the end
                ' date is included.
                Dim datStartDate As Date = If(m_strCalendarMaxDate = "", DateAdd(DateInterval.Day, -1, Today), DateValue(m_strCalendarMaxDate))
                ' Extending a year beyond the requested date lets later calls with a similar max
                ' date skip this step; with the default max date the calendar reaches about two
                ' years ahead.
                Dim datEndDate As Date = DateAdd(DateInterval.Year, 1, DateValue(m_strMaxDate))
                Dim sqlCommand As String = ""

                blnOK = True
                Try
                    While datEndDate > datStartDate
                        datStartDate = DateAdd(DateInterval.Day, 1, datStartDate)
                        sqlCommand = mfnc_sqlInsCalendar(datStartDate)
                        blnOK = conSQLite.gfnc_blnExecute(sqlCommand)
                        If blnOK = False Then
                            Exit While
                        End If
                    End While

                    If blnOK = True Then
                        ' Runs only after every insert succeeded, so a failed extension leaves the
                        ' past dates in place.
                        sqlCommand = mfnc_sqlDelOldCalendar()
                        blnOK = conSQLite.gfnc_blnExecute(sqlCommand)
                    End If

                Catch ex As Exception

                Finally
                    ' The empty Catch means an exception ends the loop, and this Finally commits
                    ' or abandons by blnOK's last value.
                    conSQLite.gfnc_blnEndTransaction(blnOK)
                End Try
            End If
        End If

        Return blnOK
    End Function

    Private Function mfnc_sqlInsCalendar(ByVal datValue As Date) As String
        Dim sqlCommand As String = ""

        sqlCommand &= "INSERT INTO W_DATE VALUES("

        sqlCommand &= " '" & Format(datValue, "yyyy/MM/dd") & "'"
        ' Weekday number from days since the epoch. That epoch was a Monday, so it gives (0+1) mod
        ' 7 = 1, and six days later 7 mod 7 = 0 for Sunday, the numbering the weekday field uses.
        sqlCommand &= ",'" & CStr((DateDiff(DateInterval.Day, #1/1/1900#, datValue) + 1) Mod 7) & "'"

        sqlCommand &= ")"

        Return sqlCommand
    End Function

    Private Function mfnc_sqlDelOldCalendar() As String
        Dim sqlCommand As String = ""

        ' Compared as yyyy/MM/dd strings, so today's row is kept.
        sqlCommand &= "DELETE FROM W_DATE" & vbCrLf & _
                      "WHERE  DATE < '" & Format(Now(), "yyyy/MM/dd") & "'"

        Return sqlCommand
    End Function

    ''' <summary>
    ''' Messages from the most recent expansion; empty when that call produced none.
    ''' </summary>
    Public ReadOnly Property ErrorLog() As String
        Get
            Return m_strErrorLog
        End Get
    End Property
End Class
