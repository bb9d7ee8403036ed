' Copies items between Outlook and a schedule object driven through late-bound COM calls, and the
' command line picks the direction and mode. The import modes open an Outlook task or calendar
' folder and check that it holds items of the right class. They then create the schedule from a
' template and write one schedule line per item, with date symbols in the schedule's own date
' format, and finally set the schedule's displayed date range. Calendar import adds a second pass
' that expands recurring appointments into extra lines inside the user's window. The opt5 export
' mode works the other way: it opens a schedule file by path and saves its lines as new Outlook
' tasks. Errors from every step go to one handler that turns the error number into a message;
' bindays and newcol are small lookup helpers.
Imports Microsoft.Office.Interop

Module Module1

    ''' <summary>
    ''' Runs exactly one mode per launch, chosen from the command-line string. The import branch
    ''' ends with its own Exit Sub and the export branch with another, so errhandler is reached only
    ''' through On Error. Most variables are shared by several modes and are reassigned per item, so
    ''' each loop must set them before it reads them.
    ''' </summary>
    Sub main()

        Dim startdatestr, enddatestr, schedulepath As String
        Dim enddateval, startdateval As Date
        Dim enddatesym As String
        Dim ofolder, orecpattern As Object
        Dim startdatesym As String
        Dim userend, userstart As Date
        Dim recurcount As Integer
        Dim cmdstr As String
        Dim pickfolder As Boolean
        ' status is 0 only while the template call runs. This lets errhandler tell a type mismatch
        ' raised by the template load apart from one raised anywhere else.
        Dim status As Integer = 1
        Dim curdate As Date
        Dim dateformat, errstr As String
        Dim i As Integer
        ' oMilestones holds the schedule in every mode. In the import modes it comes from
        ' CreateObject; in export mode it comes from GetObject on the path taken from the command
        ' line.
        Dim oMilestones, oOutlook, oAppt As Object
        Dim duedateval As Date
        Dim onamespace As Object
        Dim startval As Date
        Dim oTask As Object
        ' Each of opt1 to opt4 sets one of these flags. completedonly, pendingonly and
        ' onorafterdate filter tasks, while calendarimport switches the whole import to
        ' appointments.
        Dim completedonly, pendingonly, onorafterdate, calendarimport As Boolean
        Dim pctcomplete As Integer
        ' Counts occurrence lines added in the expansion pass across all appointments. Because it
        ' starts at 1 and the test is Mod 5, the schedule refreshes after the 5th, 10th, 15th line
        ' and so on.
        Dim refreshcount As Integer = 1
        ' occurrencedates collects the dates of one recurring appointment. It starts empty so
        ' the first ReDim Preserve sets its length.
        Dim occurrencedates() As Date = New Date() {}

        completedonly = False : pendingonly = False : onorafterdate = False : calendarimport = False : pickfolder = False

        Dim skipitem As Boolean
        Dim summary As Boolean = False

        ' Every runtime error jumps to errhandler, which shows a message and ends the run; nothing
        ' resumes after it. This covers COM failures, failed date conversions and member access on
        ' an unset object.
        On Error GoTo errhandler

        'test command line arguments
        cmdstr = Command()
        ' A leading "/d" and one separator character set pickfolder. In the loop below, True means
        ' the default folder is used and False means the picker is shown. Substring(3) removes
        ' those three characters so the option word starts the string.
        If Left(cmdstr, 2) = "/d" Then
            pickfolder = True
            cmdstr = cmdstr.Substring(3)
        End If

        ' Only the first four characters are tested, so at most one option matches. Whatever
        ' follows in the string holds that option's arguments.
        If Left(cmdstr, 4) = "opt1" Then completedonly = True
        If Left(cmdstr, 4) = "opt2" Then pendingonly = True
        If Left(cmdstr, 4) = "opt3" Then
            onorafterdate = True
            ' The last ten characters become a Date through implicit conversion in the current
            ' culture. If that text cannot be read as a date, the error goes to errhandler and its
            ' generic message.
            userstart = Right(cmdstr, 10)
        End If

        Dim itemcount, itemidx, subjectcol As Integer
        Dim datesstr As Object
        If Left(cmdstr, 4) = "opt4" Then
            ' opt4 reads the last 21 characters as two 10-character dates with one separator
            ' between. The first is the window start (userstart) and the second the window end
            ' (userend).
            datesstr = Right(cmdstr, 21)
            userstart = Left(datesstr, 10)
            userend = Right(datesstr, 10)
            calendarimport = True
        End If

        Dim summarychar As String
        Dim pathchars As Char()
        Dim msgstr As String
        Dim enddaystr, endmonthstr, endyearstr, startdaystr, startmonthstr, startyearstr As String
        Dim exidx, dayidx, instcount, dateidx As Integer
        Dim isexception As Boolean
        Dim apptend As Date
        Dim numlines, numsymbols, pct As Integer
        Dim taskstart, taskend As Date
        Dim odefaultfolder, onewtask As Object
        Dim subjectstr, startstr, endstr, celltext As String
        Dim outlinelevel, levelidx As Integer

        ' Export mode. After "opt5" and a separator, one character picks the branch (S or s sets
        ' summary). A two-digit column number and a separator then come before the schedule path.
        If Left(cmdstr, 4) = "opt5" Then
            ' Substring(5) drops "opt5" and its separator. Substring(2) below then drops the
            ' branch character and the separator after it.
            cmdstr = cmdstr.Substring(5)
            summarychar = Left(cmdstr, 1)
            If UCase(summarychar) = "S" Then summary = True
            cmdstr = cmdstr.Substring(2)
            ' newcol reverses the two-digit number: "01" gives column 10, "03" gives 8 and "10"
            ' gives 1. Any number outside 1 to 10 gives 0.
            subjectcol = newcol(CInt(Left(cmdstr, 2)))
            ' The rest is copied into schedulepath for GetObject, leaving out the quote characters.
            pathchars = cmdstr.Substring(3).ToCharArray
            For i = 0 To pathchars.Length - 1
                If pathchars(i) <> """" Then
                    schedulepath &= pathchars(i)
                End If
            Next
        Else
            ' Outlook is started through late binding. If it cannot be created, error 429 gives
            ' the install message in errhandler.
            oOutlook = CreateObject("Outlook.application")
            onamespace = oOutlook.GetNamespace("MAPI")

            ' Without /d, the loop shows the picker again until a folder holding at least one item
            ' of the needed class is chosen. Cancelling the picker leaves ofolder unset, so the
            ' next member access raises error 91, which errhandler turns into a silent exit.
            Do
                If Not pickfolder Then
                    ofolder = onamespace.pickfolder
                Else
                    If Not calendarimport Then ofolder = onamespace.getdefaultfolder(Outlook.OlDefaultFolders.olFolderTasks)
                    If calendarimport Then ofolder = onamespace.getdefaultfolder(Outlook.OlDefaultFolders.olFolderCalendar)
                End If

                If ofolder.items.count < 1 Then
                    msgstr = "The selected folder contains no items."
                    MsgBox(msgstr, MsgBoxStyle.Information, "Error")
                Else
                    If Not calendarimport Then
                        itemcount = 0
                        ' Items are counted by class because the folder may hold other item
                        ' classes. For example, a folder holding three notes and no task gives
                        ' itemcount 0 and the message, and the loop goes round again.
                        For itemidx = 1 To ofolder.items.count
                            If ofolder.items.item(itemidx).[class] = Outlook.OlObjectClass.olTask Then itemcount += 1
                        Next
                        If itemcount = 0 Then
                            msgstr = "No tasks were found in the selected folder."
                            MsgBox(msgstr, MsgBoxStyle.Information, "Error")
                        Else
                            Exit Do
                        End If
                    Else
                        itemcount = 0
                        ' Same count for appointments. Any non-zero count leaves the loop straight
                        ' away.
                        For itemidx = 1 To ofolder.items.count
                            If ofolder.items.item(itemidx).[class] = Outlook.OlObjectClass.olAppointment Then itemcount += 1
                        Next
                        If itemcount <> 0 Then Exit Do
                        msgstr = "No calendar appointments were found in the selected folder."
                        MsgBox(msgstr, MsgBoxStyle.Information, "Error")
                    End If
                End If
                ' The default folder is the same on every pass, so with /d the run ends after
                ' the message.
                If pickfolder Then Exit Sub
            Loop

            ' The schedule object is created by ProgID and activated before the template load. The
            ' template load is the only call made while status is 0.
            oMilestones = CreateObject("Milestones")
            With oMilestones
                .Activate()
                status = 0
                .template("olimport.mtp")
                status = 1
                ' The column layout and a refresh come before the date format is read, and every
                ' line written below depends on that format string.
                .use20columns()
                .refresh()
                dateformat = .GetMilestonesDateFormatString
                ' The sentinels start outside any real task span: the start late and the end
                ' early. The first dated task therefore replaces both, and a year still at 2099 or
                ' 1900 after the loop means no dated task was seen. Codes 0, 1 and 2 mean
                ' month/day/year, day/month/year and year/month/day order everywhere below. Any
                ' other code leaves both dates at their default.
                Select Case dateformat
                    Case "0"
                        startdateval = CDate("12/31/2099")
                        enddateval = CDate("1/1/1900")
                    Case "1"
                        startdateval = CDate("31/12/2099")
                        enddateval = CDate("1/1/1900")
                    Case "2"
                        startdateval = CDate("2099/12/31")
                        enddateval = CDate("1900/1/1")
                End Select

                If Not calendarimport Then
                    .setstatusmessage("Importing Tasks...")
                    ' i is the schedule line number. It grows only for imported tasks, so skipped
                    ' tasks leave no empty lines.
                    i = 1
                    For Each oTask In ofolder.Items
                        skipitem = False
                        ' Non-task items are passed over before any task property is read.
                        If oTask.[class] <> Outlook.OlObjectClass.olTask Then Continue For
                        startval = oTask.startdate
                        duedateval = oTask.duedate
                        ' completedonly keeps a task only if its status is complete and it is at
                        ' 100 percent; pendingonly drops it if either holds. For example, a task
                        ' at 100 percent with an in-progress status is dropped by both filters.
                        If completedonly Then
                            If oTask.status <> Outlook.OlTaskStatus.olTaskComplete Then skipitem = True
                            If oTask.percentcomplete <> 100 Then skipitem = True
                        End If
                        If pendingonly Then
                            If oTask.status = Outlook.OlTaskStatus.olTaskComplete Then skipitem = True
                            If oTask.percentcomplete = 100 Then skipitem = True
                        End If
                        ' opt3 drops tasks that start before userstart, using the due date when the
                        ' start is unset (year 4501, Outlook's "None" date). The year/month/day
                        ' chain compares dates only, ignoring time of day.
                        If onorafterdate Then
                            If startval.Year = "4501" Then
                                If duedateval.Year < userstart.Year Then skipitem = True
                                If duedateval.Year = userstart.Year And duedateval.Month < userstart.Month Then skipitem = True
                                If duedateval.Year = userstart.Year And duedateval.Month = userstart.Month And duedateval.Day < userstart.Day Then skipitem = True
                            End If
                            If startval.Year <> "4501" Then
                                If startval.Year < userstart.Year Then skipitem = True
                                If startval.Year = userstart.Year And startval.Month < userstart.Month Then skipitem = True
                                If startval.Year = userstart.Year And startval.Month = userstart.Month And startval.Day < userstart.Day Then skipitem = True
                            End If
                        End If
                        If skipitem Then Continue For

                        ' Importance becomes a code in column 1: low gives 4, normal gives 1, high
                        ' gives 3. Column 11 gets the Outlook status plus one, so the first status
                        ' value 0 is written as 1.
                        If oTask.importance = Outlook.OlImportance.olImportanceLow Then .putcell(i, 1, "4")
                        If oTask.importance = Outlook.OlImportance.olImportanceNormal Then .putcell(i, 1, "1")
                        If oTask.importance = Outlook.OlImportance.olImportanceHigh Then .putcell(i, 1, "3")
                        .putcell(i, 11, oTask.status + 1)
                        .PutCell(i, 4, oTask.subject)

                        ' The date parts are kept as separate strings and joined in the schedule's
                        ' order. For example, day 7 of month 3 becomes 3/7/ plus the year under
                        ' format 0, 7/3/ plus the year under format 1, and the year, then 3, then
                        ' 7 under format 2.
                        enddaystr = oTask.duedate.day
                        endmonthstr = oTask.duedate.month
                        endyearstr = oTask.duedate.year
                        startdaystr = oTask.startdate.day
                        startmonthstr = oTask.startdate.month
                        startyearstr = oTask.startdate.year
                        Select Case dateformat
                            Case "0"
                                enddatesym = endmonthstr & "/" & enddaystr & "/" & endyearstr
                                startdatesym = startmonthstr & "/" & startdaystr & "/" & startyearstr
                            Case "1"
                                enddatesym = enddaystr & "/" & endmonthstr & "/" & endyearstr
                                startdatesym = startdaystr & "/" & startmonthstr & "/" & startyearstr
                            Case "2"
                                enddatesym = endyearstr & "/" & endmonthstr & "/" & enddaystr
                                startdatesym = startyearstr & "/" & startmonthstr & "/" & startdaystr
                        End Select

                        ' A task with neither date has the year 4501 on both. It gets no symbols
                        ' and leaves the date range untouched; the empty Then branch is how that
                        ' case is skipped.
                        If (oTask.startdate.year = 4501) And (oTask.duedate.year = 4501) Then
                        Else
                            ' With no start date only the due symbol is added, so the notes go on
                            ' symbol 1. With both dates the due symbol is the second one added, so
                            ' the notes go on symbol 2. Completed-only imports also add work
                            ' totals and billing text to the notes.
                            If oTask.startdate.year = 4501 Then
                                .addsymbol(i, enddatesym, 2)
                                If completedonly Then
                                    .setsymbolproperty(i, 1, "symbolnotes", "Owner: " & oTask.owner & vbCrLf & "Total Work: " & oTask.totalwork & vbCrLf & "Actual Work: " & oTask.actualwork & vbCrLf & "Billing Info: " & oTask.billinginformation & vbCrLf)
                                Else
                                    .setsymbolproperty(i, 1, "symbolnotes", "Owner: " & oTask.owner & vbCrLf)
                                End If
                            Else
                                .addsymbol(i, startdatesym, 1, 1, 2)
                                .addsymbol(i, enddatesym, 2)
                                If completedonly Then
                                    .setsymbolproperty(i, 2, "symbolnotes", "Owner: " & oTask.owner & vbCrLf & "Total Work: " & oTask.totalwork & vbCrLf & "Actual Work: " & oTask.actualwork & vbCrLf & "Billing Info: " & oTask.billinginformation & vbCrLf)
                                Else
                                    .setsymbolproperty(i, 2, "symbolnotes", "Owner: " & oTask.owner & vbCrLf)
                                End If
                            End If

                            ' Widens the range to the earliest start and latest due date seen,
                            ' comparing by date only. A task without a due date (year 4501) counts
                            ' its start as its end here.
                            If startval.Year < startdateval.Year Then startdateval = startval
                            If startval.Year = startdateval.Year And startval.Month < startdateval.Month Then startdateval = startval
                            If startval.Year = startdateval.Year And startval.Month = startdateval.Month And startval.Day < startdateval.Day Then startdateval = startval
                            If duedateval.Year = 4501 Then duedateval = startval
                            If duedateval.Year > enddateval.Year Then enddateval = duedateval
                            If duedateval.Year = enddateval.Year And duedateval.Month > enddateval.Month Then enddateval = duedateval
                            If duedateval.Year = enddateval.Year And duedateval.Month = enddateval.Month And duedateval.Day > enddateval.Day Then enddateval = duedateval
                        End If

                        ' Percent complete is written for every imported task, including one that
                        ' got no symbols. sortsymbols then orders that line's symbols.
                        pctcomplete = oTask.percentcomplete
                        .setpercentcomplete(i, pctcomplete)
                        .setstatusmessage("Reading Task: " & i)
                        .sortsymbols(i)
                        i += 1
                    Next
                Else
                    ' Calendar imports restyle the template first. Columns 1, 2, 11 and 12 are
                    ' hidden, column 3 is headed Date and column 4 Appointment, and a refresh
                    ' applies this before any line is written.
                    .setlinesperpage(30)
                    .setlegendheight(0)
                    .setschedulegridlinesandshades(0, 7, 0, 7, 7, 0, 1)
                    .setschedulegridlinesandshades(1, 7, 0, 7, 7, 0, 1)
                    .setschedulegridlinesandshades(2, 7, 0, 7, 7, 0, 1)
                    .setstatusmessage("Importing appointments...")
                    .setcolumnproperty(4, "columnheadingline1", "Appointment")
                    .setcolumnproperty(4, "columnheadingline2", "")
                    .setcolumnproperty(1, "hidden", "yes")
                    .setcolumnproperty(2, "hidden", "yes")
                    .setcolumnproperty(3, "columnheadingline1", "Date")
                    .setcolumnproperty(3, "columnheadingline2", "")
                    .setcolumnproperty(11, "hidden", "yes")
                    .setcolumnproperty(12, "hidden", "yes")
                    .refresh()
                    i = 1
                    ' The first pass adds every appointment whose own start and end fall inside
                    ' userstart..userend by date. Later occurrences of a series are added in the
                    ' expansion pass below.
                    For Each oAppt In ofolder.items
                        skipitem = False
                        If oAppt.[class] <> Outlook.OlObjectClass.olAppointment Then Continue For
                        ' Start and end carry a time of day, but the window tests below compare
                        ' year, month and day only. An appointment ending late on userend's day is
                        ' therefore still kept.
                        startval = oAppt.start
                        duedateval = oAppt.[end]
                        If startval.Year < userstart.Year Then skipitem = True
                        If startval.Year = userstart.Year And startval.Month < userstart.Month Then skipitem = True
                        If startval.Year = userstart.Year And startval.Month = userstart.Month And startval.Day < userstart.Day Then skipitem = True
                        If duedateval.Year > userend.Year Then skipitem = True
                        If duedateval.Year = userend.Year And duedateval.Month > userend.Month Then skipitem = True
                        If duedateval.Year = userend.Year And duedateval.Month = userend.Month And duedateval.Day > userend.Day Then skipitem = True
                        If skipitem Then Continue For

                        ' An empty location gives the subject alone. Otherwise the location is
                        ' added in parentheses: subject Review with location Room 2 gives "Review
                        ' (Room 2)".
                        If oAppt.location = "" Then
                            .PutCell(i, 4, oAppt.subject)
                        Else
                            .putcell(i, 4, oAppt.subject & " (" & oAppt.location & ")")
                        End If

                        enddaystr = oAppt.[end].day
                        endmonthstr = oAppt.[end].month
                        endyearstr = oAppt.[end].year
                        startdaystr = oAppt.start.day
                        startmonthstr = oAppt.start.month
                        startyearstr = oAppt.start.year
                        Select Case dateformat
                            Case "0"
                                enddatesym = endmonthstr & "/" & enddaystr & "/" & endyearstr
                                startdatesym = startmonthstr & "/" & startdaystr & "/" & startyearstr
                            Case "1"
                                enddatesym = enddaystr & "/" & endmonthstr & "/" & endyearstr
                                startdatesym = startdaystr & "/" & startmonthstr & "/" & startyearstr
                            Case "2"
                                enddatesym = endyearstr & "/" & endmonthstr & "/" & enddaystr
                                startdatesym = startyearstr & "/" & startmonthstr & "/" & startdaystr
                        End Select

                        ' Timed appointments get hour and minute on both the start and end
                        ' symbols. All-day events get the same two symbols without times. In both
                        ' cases the body goes into the notes of symbol 2.
                        If oAppt.alldayevent = False Then
                            .addsymbol(i, startdatesym, 5, 3, 2)
                            .setsymbolproperty(i, 1, "symbolhour", oAppt.start.hour)
                            .setsymbolproperty(i, 1, "symbolminute", oAppt.start.minute)
                            .addsymbol(i, enddatesym, 6)
                            .setsymbolproperty(i, 2, "symbolhour", oAppt.[end].hour)
                            .setsymbolproperty(i, 2, "symbolminute", oAppt.[end].minute)
                            .setsymbolproperty(i, 2, "symbolnotes", "Appointment Body: " & oAppt.body)
                        Else
                            .addsymbol(i, startdatesym, 5, 3, 2)
                            .addsymbol(i, enddatesym, 6)
                            .setsymbolproperty(i, 2, "symbolnotes", "Appointment Body: " & oAppt.body)
                        End If
                        .setstatusmessage("Reading Appt: " & i)
                        .sortsymbols(i)
                        i += 1
                    Next
                    ' For calendar imports the displayed range is the user's window, not the span
                    ' of the imported items.
                    startdateval = userstart
                    enddateval = userend
                End If

                If Not calendarimport Then
                    ' No dated task was found, so the end becomes the schedule's current date plus
                    ' two months. The start check that follows then puts the start two months
                    ' before that end.
                    If enddateval.Year = 1900 Then
                        curdate = .getcurrentdate
                        enddateval = curdate.AddMonths(2)
                    End If
                    If startdateval.Year = 2099 Then
                        startdateval = enddateval
                        startdateval = startdateval.AddMonths(-2)
                    End If
                    ' A start still in year 4501 is handled the same way as no start found: it
                    ' becomes two months before the end.
                    If startdateval.Year = 4501 Then
                        startdateval = enddateval
                        startdateval = startdateval.AddMonths(-2)
                    End If
                    ' Moves the start back to the 1st of its month. For example, day 17 moves back
                    ' 16 days to day 1.
                    If startdateval.Day > 1 Then startdateval = startdateval.AddDays(0 - (startdateval.Day - 1))
                    ' Extends the end to the last day of its month. For example, day 10 of a
                    ' 28-day month goes back 10 days to the last day of the previous month,
                    ' forward one day to the 1st, forward one month, and back one day to day 28.
                    ' Days 30 and 31 are left as they are.
                    If enddateval.Day < 30 Then
                        enddateval = enddateval.AddDays(0 - enddateval.Day)
                        enddateval = enddateval.AddDays(1).AddMonths(1).AddDays(-1)
                    End If
                    ' An end still before 1950 falls back to userstart: the start is its first day
                    ' and the end is three months on. For example, userstart 3/15 gives 3/1 to 6/15,
                    ' then 5/31.
                    If enddateval.Year < 1950 Then
                        enddateval = userstart
                        enddateval = enddateval.AddMonths(3)
                        If enddateval.Day < 30 Then enddateval = enddateval.AddDays(0 - enddateval.Day)
                        startdateval = userstart
                        If startdateval.Day > 1 Then startdateval = startdateval.AddDays(0 - (startdateval.Day - 1))
                    End If
                End If

                If calendarimport Then
                    ' The span in days picks the heading scale. Under 15 days gives daily
                    ' headings, with an hourly row added under 2 days; under 80 days gives daily
                    ' headings on both rows; under 180 days gives weekly headings. A longer span
                    ' keeps the template's headings.
                    If enddateval.DayOfYear - startdateval.DayOfYear < 15 Then
                        .setdateheading(3, "daily", 4)
                        .setfontsize(8, 8)
                        If enddateval.DayOfYear - startdateval.DayOfYear < 2 Then
                            .setdateheading(4, "hourly", 2)
                            .setfontsize(9, 7)
                        End If
                    ElseIf enddateval.DayOfYear - startdateval.DayOfYear < 80 Then
                        .setdateheading(3, "daily", 2)
                        .setfontsize(8, 7)
                        .setdateheading(4, "daily", 1)
                        .setfontsize(9, 7)
                    ElseIf enddateval.DayOfYear - startdateval.DayOfYear < 180 Then
                        .setdateheading(3, "weekly", 1)
                        .setfontsize(8, 7)
                    End If
                    ' DayOfYear differences only make sense within one year. A window that crosses
                    ' a year end can give a small or negative difference and pick a fine scale, so
                    ' it is reset to no headings here.
                    If enddateval.Year - startdateval.Year > 0 Then
                        .setdateheading(3, "none", 0)
                        .setdateheading(4, "none", 0)
                    End If
                End If

                ' The final range goes to the schedule as text, in the same order the symbols
                ' used.
                Select Case dateformat
                    Case "0"
                        startdatestr = startdateval.Month & "/" & startdateval.Day & "/" & startdateval.Year
                        enddatestr = enddateval.Month & "/" & enddateval.Day & "/" & enddateval.Year
                    Case "1"
                        startdatestr = startdateval.Day & "/" & startdateval.Month & "/" & startdateval.Year
                        enddatestr = enddateval.Day & "/" & enddateval.Month & "/" & enddateval.Year
                    Case "2"
                        startdatestr = startdateval.Year & "/" & startdateval.Month & "/" & startdateval.Day
                        enddatestr = enddateval.Year & "/" & enddateval.Month & "/" & enddateval.Day
                End Select
                .setstartandenddates(startdatestr, enddatestr)

                If calendarimport Then
                    For Each oAppt In ofolder.items
                        ' Array.Clear resets every slot to Nothing without changing the array
                        ' length. If this appointment yields no dates, the leftover slots from an
                        ' earlier series all hold Nothing and write nothing. recurcount restarts
                        ' at 1, so the first ReDim Preserve resizes the array from the first slot
                        ' again.
                        Array.Clear(occurrencedates, 0, occurrencedates.Length)
                        recurcount = 1
                        skipitem = False
                        If oAppt.[class] <> Outlook.OlObjectClass.olAppointment Then Continue For
                        ' Only recurring appointments whose pattern overlaps the window are
                        ' expanded. Single appointments were handled completely in the first pass.
                        If oAppt.isrecurring = True Then
                            orecpattern = oAppt.GetRecurrencePattern
                            If orecpattern.patternenddate < userstart Then skipitem = True
                            If orecpattern.patternstartdate > userend Then skipitem = True
                        Else
                            skipitem = True
                        End If
                        If skipitem Then Continue For

                        ' recurrencetype follows Outlook's OlRecurrenceType: 0 daily, 1 weekly, 2
                        ' monthly by day number, 3 monthly by nth weekday, 5 yearly by date and 6
                        ' yearly by nth weekday.
                        Select Case orecpattern.recurrencetype
                            Case 0
                                ' The daily walk starts one interval after the pattern start,
                                ' because the first occurrence is the appointment itself, which
                                ' the first pass wrote if it fell in the window. With interval 2
                                ' and a start on day 10, the walk tries days 12, 14 and so on.
                                curdate = orecpattern.patternstartdate
                                curdate = curdate.AddDays(orecpattern.interval)
                                ' Each expansion stops at the pattern end or the window end,
                                ' whichever comes first, and keeps only dates inside
                                ' userstart..userend.
                                Do Until curdate > orecpattern.patternenddate Or curdate > userend
                                    If curdate >= userstart And curdate <= userend Then
                                        isexception = False
                                        ' Occurrences deleted from the series are recognised by an
                                        ' exception whose originaldate falls on the candidate date;
                                        ' its time of day is left out.
                                        For exidx = 1 To orecpattern.exceptions.count
                                            If orecpattern.exceptions.item(exidx).deleted = True Then
                                                If curdate = orecpattern.exceptions.item(exidx).originaldate.Date Then
                                                    isexception = True
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                        If Not isexception Then
                                            ' ReDim Preserve(recurcount) makes the array one slot
                                            ' longer than the number of dates stored. After the
                                            ' first date the length is 2 with slot 1 empty; after
                                            ' the second it is 3 with slot 2 empty. The Nothing
                                            ' test when writing lines skips that trailing slot.
                                            ReDim Preserve occurrencedates(recurcount)
                                            occurrencedates(recurcount - 1) = curdate
                                            recurcount += 1
                                        End If
                                    End If
                                    ' An interval below 1 is treated as 1, so the loop always
                                    ' moves forward and ends.
                                    If orecpattern.interval < 1 Then
                                        curdate = curdate.AddDays(1)
                                    Else
                                        curdate = curdate.AddDays(orecpattern.interval)
                                    End If
                                Loop

                            Case 1
                                curdate = orecpattern.patternstartdate
                                ' Rewinds to the Sunday of the starting week, so each outer pass
                                ' walks one whole Sunday-to-Saturday week.
                                If curdate.DayOfWeek <> DayOfWeek.Sunday Then
                                    Do While curdate.DayOfWeek <> DayOfWeek.Sunday
                                        curdate = curdate.AddDays(-1)
                                    Loop
                                End If
                                Do Until curdate > orecpattern.patternenddate Or curdate > userend
                                    Do
                                        ' The comparison is strictly after the pattern start,
                                        ' which leaves out the first occurrence already written by
                                        ' the first pass.
                                        If (curdate > orecpattern.patternstartdate) And (curdate <= orecpattern.patternenddate) Then
                                            ' bindays turns the weekday into a single bit, and And
                                            ' with dayofweekmask is non-zero only when the pattern
                                            ' includes that day. For example, Wednesday gives 8,
                                            ' and a mask of 10 (Monday 2 plus Wednesday 8) gives
                                            ' 8, so the day is kept.
                                            If bindays(curdate.DayOfWeek) And orecpattern.dayofweekmask Then
                                                If curdate >= userstart And curdate <= userend Then
                                                    isexception = False
                                                    For exidx = 1 To orecpattern.exceptions.count
                                                        If orecpattern.exceptions.item(exidx).deleted = True Then
                                                            If curdate = orecpattern.exceptions.item(exidx).originaldate.Date Then
                                                                isexception = True
                                                                Exit For
                                                            End If
                                                        End If
                                                    Next
                                                    If Not isexception Then
                                                        ReDim Preserve occurrencedates(recurcount)
                                                        occurrencedates(recurcount - 1) = curdate
                                                        recurcount += 1
                                                    End If
                                                End If
                                            End If
                                        End If
                                        curdate = curdate.AddDays(1)
                                    Loop Until curdate.DayOfWeek = DayOfWeek.Sunday
                                    ' The inner loop stops on the next Sunday. Stepping back a day
                                    ' and rewinding returns to this week's Sunday, so the jump is
                                    ' measured from the start of the week. With interval 2, the
                                    ' next pass begins 14 days after this Sunday.
                                    curdate = curdate.AddDays(-1)
                                    If curdate.DayOfWeek <> DayOfWeek.Sunday Then
                                        Do While curdate.DayOfWeek <> DayOfWeek.Sunday
                                            curdate = curdate.AddDays(-1)
                                        Loop
                                    End If
                                    If orecpattern.interval < 1 Then
                                        curdate = curdate.AddDays(7)
                                    Else
                                        curdate = curdate.AddDays(orecpattern.interval * 7)
                                    End If
                                Loop

                            Case 2
                                ' Each monthly pass rewinds to the 1st and walks forward to
                                ' dayofmonth, so every step lands on that day number, or on the
                                ' last day of a month that is shorter.
                                curdate = orecpattern.patternstartdate
                                Do Until curdate > orecpattern.patternenddate Or curdate > userend
                                    Do While curdate.Day <> 1
                                        curdate = curdate.AddDays(-1)
                                    Loop
                                    ' For example, dayofmonth 31 in a 30-day month stops on day
                                    ' 30. The next pass rewinds to the 1st again, so a following
                                    ' 31-day month still lands on day 31.
                                    Do While curdate.Day <> Math.Min(orecpattern.dayofmonth, Date.DaysInMonth(curdate.Year, curdate.Month))
                                        curdate = curdate.AddDays(1)
                                    Loop
                                    If (curdate > orecpattern.patternstartdate) And (curdate <= orecpattern.patternenddate) Then
                                        If curdate >= userstart And curdate <= userend Then
                                            isexception = False
                                            For exidx = 1 To orecpattern.exceptions.count
                                                If orecpattern.exceptions.item(exidx).deleted = True Then
                                                    If curdate = orecpattern.exceptions.item(exidx).originaldate.Date Then
                                                        isexception = True
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                            If Not isexception Then
                                                ReDim Preserve occurrencedates(recurcount)
                                                occurrencedates(recurcount - 1) = curdate
                                                recurcount += 1
                                            End If
                                        End If
                                    End If
                                    ' The interval counts months here, and an interval below 1
                                    ' moves one month.
                                    If orecpattern.interval < 1 Then
                                        curdate = curdate.AddMonths(1)
                                    Else
                                        curdate = curdate.AddMonths(orecpattern.interval)
                                    End If
                                Loop

                            Case 3
                                ' instcount counts the days matching the mask from the 1st of the
                                ' month. For example, instance 2 with a Tuesday mask stops on the
                                ' month's second Tuesday.
                                instcount = 0
                                curdate = orecpattern.patternstartdate
                                Do Until curdate > orecpattern.patternenddate Or curdate > userend
                                    Do While curdate.Day <> 1
                                        curdate = curdate.AddDays(-1)
                                    Loop
                                    For dayidx = 1 To Date.DaysInMonth(curdate.Year, curdate.Month)
                                        If bindays(curdate.DayOfWeek) And orecpattern.dayofweekmask Then instcount += 1
                                        ' For instances 1 to 4 the For loop exits on the match,
                                        ' leaving curdate on it. For instance 5 the walk runs past
                                        ' the month's last day instead.
                                        If instcount = orecpattern.instance And orecpattern.instance < 5 Then Exit For
                                        curdate = curdate.AddDays(1)
                                    Next
                                    ' Instance 5 stands for the month's last match: the walk runs
                                    ' on to the next month's 1st and steps back to it.
                                    If orecpattern.instance = 5 And instcount > 0 Then
                                        Do
                                            curdate = curdate.AddDays(-1)
                                        Loop Until bindays(curdate.DayOfWeek) And orecpattern.dayofweekmask
                                    End If
                                    If (curdate > orecpattern.patternstartdate) And (curdate <= orecpattern.patternenddate) Then
                                        If curdate >= userstart And curdate <= userend Then
                                            isexception = False
                                            For exidx = 1 To orecpattern.exceptions.count
                                                If orecpattern.exceptions.item(exidx).deleted = True Then
                                                    If curdate = orecpattern.exceptions.item(exidx).originaldate.Date Then
                                                        isexception = True
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                            If Not isexception Then
                                                ReDim Preserve occurrencedates(recurcount)
                                                occurrencedates(recurcount - 1) = curdate
                                                recurcount += 1
                                            End If
                                        End If
                                    End If
                                    ' Steps interval months, or one month when the interval is
                                    ' below 1. The reset of instcount below makes the next month
                                    ' count from zero.
                                    If orecpattern.interval < 1 Then
                                        curdate = curdate.AddMonths(1)
                                    Else
                                        curdate = curdate.AddMonths(orecpattern.interval)
                                    End If
                                    instcount = 0
                                Loop

                            Case 5
                                curdate = orecpattern.patternstartdate
                                Do Until curdate > orecpattern.patternenddate Or curdate > userend
                                    ' Rewinds to 1 January of the current year, moves by months to
                                    ' monthofyear, then by days to dayofmonth. With monthofyear 6
                                    ' and dayofmonth 15, each pass lands on day 15 of month 6.
                                    Do While curdate.DayOfYear <> 1
                                        curdate = curdate.AddDays(-1)
                                    Loop
                                    Do While curdate.Month <> orecpattern.monthofyear
                                        curdate = curdate.AddMonths(1)
                                    Loop
                                    Do While curdate.Day <> orecpattern.dayofmonth
                                        curdate = curdate.AddDays(1)
                                    Loop
                                    ' The month and day are checked again before the usual
                                    ' pattern-range, window and deleted-exception tests.
                                    If (curdate.Month = orecpattern.monthofyear) And (curdate.Day = orecpattern.dayofmonth) Then
                                        If (curdate > orecpattern.patternstartdate) And (curdate <= orecpattern.patternenddate) Then
                                            If curdate >= userstart And curdate <= userend Then
                                                isexception = False
                                                For exidx = 1 To orecpattern.exceptions.count
                                                    If orecpattern.exceptions.item(exidx).deleted = True Then
                                                        If curdate = orecpattern.exceptions.item(exidx).originaldate.Date Then
                                                            isexception = True
                                                            Exit For
                                                        End If
                                                    End If
                                                Next
                                                If Not isexception Then
                                                    ReDim Preserve occurrencedates(recurcount)
                                                    occurrencedates(recurcount - 1) = curdate
                                                    recurcount += 1
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' Moves 12 months when the interval is below 1, and otherwise
                                    ' interval months.
                                    If orecpattern.interval < 1 Then
                                        curdate = curdate.AddMonths(12)
                                    Else
                                        curdate = curdate.AddMonths(orecpattern.interval)
                                    End If
                                Loop

                            Case 6
                                instcount = 0
                                curdate = orecpattern.patternstartdate
                                Do Until curdate > orecpattern.patternenddate Or curdate > userend
                                    ' Uses the same nth-weekday walk as case 3, but always inside
                                    ' month monthofyear of the current year.
                                    Do While curdate.DayOfYear <> 1
                                        curdate = curdate.AddDays(-1)
                                    Loop
                                    Do While curdate.Month <> orecpattern.monthofyear
                                        curdate = curdate.AddMonths(1)
                                    Loop
                                    For dayidx = 1 To Date.DaysInMonth(curdate.Year, curdate.Month)
                                        If bindays(curdate.DayOfWeek) And orecpattern.dayofweekmask Then instcount += 1
                                        If instcount = orecpattern.instance And orecpattern.instance < 5 Then Exit For
                                        curdate = curdate.AddDays(1)
                                    Next
                                    If orecpattern.instance = 5 And instcount > 0 Then
                                        Do
                                            curdate = curdate.AddDays(-1)
                                        Loop Until bindays(curdate.DayOfWeek) And orecpattern.dayofweekmask
                                    End If
                                    If (curdate > orecpattern.patternstartdate) And (curdate <= orecpattern.patternenddate) Then
                                        If curdate >= userstart And curdate <= userend Then
                                            isexception = False
                                            For exidx = 1 To orecpattern.exceptions.count
                                                If orecpattern.exceptions.item(exidx).deleted = True Then
                                                    If curdate = orecpattern.exceptions.item(exidx).originaldate.Date Then
                                                        isexception = True
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                            If Not isexception Then
                                                ReDim Preserve occurrencedates(recurcount)
                                                occurrencedates(recurcount - 1) = curdate
                                                recurcount += 1
                                            End If
                                        End If
                                    End If
                                    If orecpattern.interval < 1 Then
                                        curdate = curdate.AddMonths(1)
                                    Else
                                        curdate = curdate.AddMonths(orecpattern.interval)
                                    End If
                                    instcount = 0
                                Loop
                        End Select

                        ' Occurrences are appended after the schedule's last used line, so they
                        ' follow the first-pass lines and any series written before this one.
                        If occurrencedates.Length > 0 Then
                            i = .getlastusedline + 1
                            For dateidx = 0 To occurrencedates.Length - 1
                                ' Skips slots holding Nothing: the trailing empty slot and any
                                ' cleared slots left from an earlier appointment.
                                If occurrencedates(dateidx) <> Nothing Then
                                    If oAppt.location = "" Then
                                        .PutCell(i, 4, oAppt.subject)
                                    Else
                                        .putcell(i, 4, oAppt.subject & " (" & oAppt.location & ")")
                                    End If
                                    ' The end is the occurrence date plus the appointment's
                                    ' duration in minutes. A 90-minute event keeps the same date,
                                    ' while one of 1500 minutes ends the next day. The hour and
                                    ' minute shown on each symbol come from the series' own start
                                    ' and end.
                                    apptend = occurrencedates(dateidx).AddMinutes(oAppt.duration)
                                    enddaystr = apptend.Day
                                    endmonthstr = apptend.Month
                                    endyearstr = apptend.Year
                                    startdaystr = occurrencedates(dateidx).Day
                                    startmonthstr = occurrencedates(dateidx).Month
                                    startyearstr = occurrencedates(dateidx).Year
                                    Select Case dateformat
                                        Case "0"
                                            enddatesym = endmonthstr & "/" & enddaystr & "/" & endyearstr
                                            startdatesym = startmonthstr & "/" & startdaystr & "/" & startyearstr
                                        Case "1"
                                            enddatesym = enddaystr & "/" & endmonthstr & "/" & endyearstr
                                            startdatesym = startdaystr & "/" & startmonthstr & "/" & startyearstr
                                        Case "2"
                                            enddatesym = endyearstr & "/" & endmonthstr & "/" & enddaystr
                                            startdatesym = startyearstr & "/" & startmonthstr & "/" & startdaystr
                                    End Select

                                    If oAppt.alldayevent = False Then
                                        .addsymbol(i, startdatesym, 5, 3, 2)
                                        .setsymbolproperty(i, 1, "symbolhour", oAppt.start.hour)
                                        .setsymbolproperty(i, 1, "symbolminute", oAppt.start.minute)
                                        .addsymbol(i, enddatesym, 6)
                                        .setsymbolproperty(i, 2, "symbolhour", oAppt.[end].hour)
                                        .setsymbolproperty(i, 2, "symbolminute", oAppt.[end].minute)
                                        .setsymbolproperty(i, 2, "symbolnotes", "Appointment Body: " & oAppt.body)
                                    Else
                                        .addsymbol(i, startdatesym, 5, 3, 2)
                                        .addsymbol(i, enddatesym, 6)
                                        .setsymbolproperty(i, 2, "symbolnotes", "Appointment Body: " & oAppt.body)
                                    End If
                                    .setstatusmessage("Reading Appt: " & i)
                                    .sortsymbols(i)
                                    i += 1
                                    If refreshcount Mod 5 = 0 Then .refresh()
                                    refreshcount += 1
                                End If
                            Next
                        End If
                    Next
                End If

                ' The last refresh and the sort by column run once, after every line exists.
                ' Calendar imports then set two display properties before the schedule returns to
                ' page 1.
                .refresh()
                .sorttasksbycolumn(1, 3, 3, 0, 0, 0, 0)
                If calendarimport Then
                    .setmiscproperty("hidetimeinsmartcols", 0)
                    .setmiscproperty("hideyearsinsmartcols", 1)
                End If
                .keepscheduleopen()
                .setcurrentpage(1)
                .refresh()
            End With
            ' Ends an import here, so the export code and errhandler below are not reached.
            Exit Sub
        End If

        ' Export mode starts Outlook and shows the picker for the folder that will receive the
        ' tasks. It then binds to the schedule through GetObject on the path built from the
        ' command line.
        status = 1
        oOutlook = CreateObject("Outlook.application")
        onamespace = oOutlook.GetNamespace("MAPI")
        ofolder = onamespace.pickfolder
        oMilestones = GetObject(schedulepath)
        With oMilestones
            .use20columns()
            .refresh()
            .setstatusmessage("Initializing...")
            ' Lines are read from 1 to getnumberoflines, and each one the code keeps becomes one
            ' new task.
            numlines = .getnumberoflines
            ' Without S, each line with at least one symbol becomes one task named from column
            ' subjectcol.
            If Not summary Then
                For itemidx = 1 To numlines
                    numsymbols = .getnumberofsymbolsinlinestring(itemidx)
                    ' Lines with no symbols are skipped; the empty Then branch does that.
                    If numsymbols = 0 Then
                    Else
                        taskstart = .gettaskstartdate(itemidx)
                        taskend = .gettaskenddate(itemidx)
                        pct = .getpercentcomplete(itemidx)
                        ' A percent outside 0 to 100 becomes 0, so -1 or 150 is saved as 0.
                        If pct < 0 Or pct > 100 Then pct = 0
                        onewtask = oOutlook.createitem(Outlook.OlItemType.olTaskItem)
                        onewtask.subject = .getcelltext(itemidx, subjectcol)
                        onewtask.percentcomplete = pct
                        onewtask.startdate = taskstart
                        onewtask.duedate = taskend
                        onewtask.save()
                        ' CreateItem saves the new task in the default Tasks folder. The task is
                        ' moved only when the picked folder's name differs from the default
                        ' folder's name. Because the test compares names only, a picked folder
                        ' with the same name as the default keeps the task in the default folder.
                        odefaultfolder = onamespace.getdefaultfolder(Outlook.OlDefaultFolders.olFolderTasks)
                        If ofolder.name <> odefaultfolder.name Then
                            onewtask.move(ofolder)
                        End If
                    End If
                    .setstatusmessage("Reading Task: " & itemidx)
                Next
            ElseIf summary Then
                ' levelstr holds the latest cell text seen at each outline level, for levels 0 to
                ' 19. Entries carry over from line to line, so each line takes its ancestors from
                ' the most recent lines at the levels above it. For example, "Phase" at level 1,
                ' then "Design" at level 2, then "Mock" at level 3 gives the subject "Phase :
                ' Design : Mock".
                Dim levelstr(19) As String
                For itemidx = 1 To numlines
                    subjectstr = ""
                    outlinelevel = .getoutlinelevelstring(itemidx)
                    levelstr(outlinelevel) = .getcelltext(itemidx, subjectcol)
                    celltext = .getcelltext(itemidx, subjectcol)
                    ' A line at level 1 or 0 runs no iterations here, so its subject is just its
                    ' own cell text.
                    For levelidx = 1 To outlinelevel - 1
                        subjectstr = subjectstr & levelstr(levelidx) & " : "
                    Next
                    subjectstr &= celltext
                    ' The dates are read into strings so that a missing date shows up as an empty
                    ' string. They are converted back when assigned to the task.
                    startstr = .gettaskstartdate(itemidx)
                    endstr = .gettaskenddate(itemidx)
                    ' Lines with neither date are skipped. A line with only one of the dates uses
                    ' it for both start and due.
                    If startstr <> "" Or endstr <> "" Then
                        If startstr = "" Then startstr = endstr
                        If endstr = "" Then endstr = startstr
                        pct = .getpercentcomplete(itemidx)
                        If pct < 0 Or pct > 100 Then pct = 0
                        onewtask = oOutlook.createitem(Outlook.OlItemType.olTaskItem)
                        onewtask.subject = subjectstr
                        onewtask.percentcomplete = pct
                        onewtask.startdate = startstr
                        onewtask.duedate = endstr
                        onewtask.save()
                        odefaultfolder = onamespace.getdefaultfolder(Outlook.OlDefaultFolders.olFolderTasks)
                        If ofolder.name <> odefaultfolder.name Then
                            onewtask.move(ofolder)
                        End If
                    End If
                    .setstatusmessage("Reading Task: " & itemidx)
                Next
            End If
            .refresh()
            .keepscheduleopen()
            MsgBox("Export Complete!", MsgBoxStyle.MsgBoxSetForeground, "OlExport")
        End With
        oOutlook = Nothing
        Exit Sub

errhandler:
        ' Error 91 comes from member access on an unset object, for example after the folder
        ' picker is cancelled. The run then ends without a message.
        If Err.Number = 91 Then
            Exit Sub
        End If

        ' 287 gives the access message and 429 the install message. 13 gives the template message
        ' only when status is 0. Every other error shows its number, source and description.
        If Err.Number = 287 Then
            errstr = "Milestones was unable to gain access to Outlook." & vbCrLf & _
                        "You must allow access when prompted by Outlook in order to import tasks."
        ElseIf Err.Number = 429 Then
            errstr = "Milestones was unable to complete the import process." & vbCrLf & _
                        "Make sure that Microsoft Outlook v.2002 or later is installed on this machine."
        ElseIf Err.Number = 13 Then
            If status = 0 Then
                errstr = "Milestones was unable to load the required template." & vbCrLf & _
                            "Make sure that the default folder for Standard Templates contains 'olimport.mtp'" & _
                            vbCrLf & vbCrLf & _
                            "The settings for default folders can be found in Tools|Options|Folders," & vbCrLf & _
                            "and olimport.mtp is in the ...\MIVARA\Milestones Professional 2006\StandardTemplates folder."
            Else
                errstr = "Error # " & Str(Err.Number) & " was generated by " & Err.Source & vbCrLf & Err.Description
            End If
        Else
            errstr = "Error # " & Str(Err.Number) & " was generated by " & Err.Source & vbCrLf & Err.Description
        End If

        MsgBox(errstr, MsgBoxStyle.MsgBoxSetForeground, "Error")

    End Sub

    ''' <summary>
    ''' Maps a DayOfWeek value 0 to 6 (Sunday to Saturday) to one bit: 1, 2, 4 and so on up to 64.
    ''' This matches the recurrence dayofweekmask it is tested against with And. Any other value
    ''' gives 0, which matches no day.
    ''' </summary>
    Function bindays(ByVal d As Object)
        Dim a As Integer
        Select Case d
            Case 0 : a = 1 'sun
            Case 1 : a = 2 'mon
            Case 2 : a = 4 'tue
            Case 3 : a = 8 'wed
            Case 4 : a = 16 'thu
            Case 5 : a = 32 'fri
            Case 6 : a = 64 'sat
        End Select
        bindays = a
    End Function

    ''' <summary>
    ''' Reverses the column numbers 1 to 10 as 11 minus the number, so 1 gives 10 and 7 gives 4. Any
    ''' other number gives 0.
    ''' </summary>
    Function newcol(ByVal c As Integer)
        Dim a As Integer
        Select Case c
            Case 1 : a = 10
            Case 2 : a = 9
            Case 3 : a = 8
            Case 4 : a = 7
            Case 5 : a = 6
            Case 6 : a = 5
            Case 7 : a = 4
            Case 8 : a = 3
            Case 9 : a = 2
            Case 10 : a = 1
        End Select
        newcol = a
    End Function

End Module
