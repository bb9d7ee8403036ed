''' <summary>
''' Transfers data between Outlook and a schedule document driven through late-bound COM calls.
''' Olimport reads an option string from the registry, then picks and checks an Outlook folder. It
''' writes that folder's tasks or appointments into numbered schedule lines with dated symbols, sets
''' the schedule's date range and expands recurring series. Its opt5 form jumps instead to an export
''' section that turns schedule lines into Outlook tasks, and olexport repeats that export from text
''' already held in comstr. Both subs share the module-level fields, and small helpers supply
''' weekday bits, column numbers, template loading and settings. Olimport never returns: each way
''' out ends the process with End.
''' </summary>
Module olimport
    ''' <summary>
    ''' Mode chosen from the option string: completed, pending, tasksonorafterdate, calendar, opt5
    ''' or opt6. The opt6 mode is turned into calendar when its calendar flag is set, and the later
    ''' Select and If tests all branch on this value.
    ''' </summary>
    Dim Outlookimportoption As String
    ''' <summary>
    ''' Created when the module is first used. Only the opt6 path works with this instance directly,
    ''' reading the active explorer's folder; the other paths replace it through CreateObject before
    ''' using it.
    ''' </summary>
    Dim ol As Microsoft.Office.Interop.Outlook.Application = New Microsoft.Office.Interop.Outlook.ApplicationClass
    ''' <summary>
    ''' Count behind the next free slot of scheduledates during the recurrence walk. It is set back
    ''' to 1 for each series, and a found date is stored at index arraycount - 1.
    ''' </summary>
    Dim arraycount As Integer = 0
    ''' <summary>
    ''' Counts occurrence lines written across all recurring series and is never reset, so the
    ''' schedule is refreshed after every fifth one overall rather than per series.
    ''' </summary>
    Dim refreshcount As Integer = 1
    Dim olName As Microsoft.Office.Interop.Outlook.NameSpace
    Dim olFolder As Microsoft.Office.Interop.Outlook.Folder
    Dim OlTask As Microsoft.Office.Interop.Outlook.TaskItem
    Dim olappt As Microsoft.Office.Interop.Outlook.AppointmentItem
    Dim olpattern As Microsoft.Office.Interop.Outlook.RecurrencePattern
    ''' <summary>
    ''' Late-bound schedule object: every member called on it inside the With blocks is resolved at
    ''' run time, so a misspelled member fails only when that line is reached.
    ''' </summary>
    Dim objmilestonesol
    ''' <summary>
    ''' Shared scratch integers. loadtemp doubles as a flag that is 0 only while a template is being
    ''' loaded, which lets Errhandler tell a type mismatch raised there from one raised elsewhere.
    ''' </summary>
    Dim n, x, p, typematch, loadtemp, percent, lastline, dayofwk, daymask, newinterval As Integer
    ''' <summary>
    ''' milesdate holds the schedule's date-order code. olstart2, olend2 and slip are dates rendered
    ''' as text in that order for addsymbol, and a and b carry the schedule range in the same form.
    ''' </summary>
    Dim msg, comstr, olstart2, olend2, slip, milesdate, a, b, teststr As String
    ''' <summary>
    ''' Stays True unless the option string starts with a known code, in which case Olimport ends at
    ''' once without a message.
    ''' </summary>
    Dim bNoOption As Boolean = True
    ''' <summary>
    ''' Set by a /d prefix. The default Tasks or Calendar folder is then used without a dialog, and
    ''' a folder with no matching items ends the program instead of asking again.
    ''' </summary>
    Dim defaultfolder As Boolean = False
    ''' <summary>
    ''' Set by an S after opt5. Export then names each task by its outline path and takes lines by
    ''' their dates rather than by whether they carry symbols.
    ''' </summary>
    Dim summary As Boolean = False
    Dim nodateswitch As Boolean = False
    ''' <summary>
    ''' True when the task has a completion date (its year is not 4501); only then is the completion
    ''' date re-rendered in the schedule's date order.
    ''' </summary>
    Dim slipcheck As Boolean = False
    ''' <summary>
    ''' True when the completion date differs from the due date; only then is a separate completion
    ''' symbol drawn.
    ''' </summary>
    Dim slipvariance As Boolean = False
    ''' <summary>
    ''' Set by a C in the opt6 string; it switches the active-folder import from tasks to
    ''' appointments.
    ''' </summary>
    Dim calendar As Boolean = False
    ''' <summary>
    ''' Schedule column read for an exported task's subject, already mapped through newcol.
    ''' </summary>
    Dim xcol As Integer
    ''' <summary>
    ''' Schedule file path taken from the opt5 text with every double quote removed; it is passed to
    ''' GetObject.
    ''' </summary>
    Dim fname As String
    ''' <summary>
    ''' Raw start and end of the current task or appointment. For a task without a due date olend is
    ''' overwritten with olstart, but only for the range tracking.
    ''' </summary>
    Dim olstart As DateTime
    Dim olend As DateTime
    Dim newstart As DateTime
    Dim newend As DateTime
    ''' <summary>
    ''' Bounds parsed from the option string. Only userstart is used by opt3, while opt4 and the
    ''' calendar form of opt6 use both, always comparing by calendar day.
    ''' </summary>
    Dim userstart As DateTime
    Dim userend As DateTime
    ''' <summary>
    ''' Cursor date for the recurrence walks; it is moved back and forth by days and months and
    ''' compared with the pattern bounds and the user range.
    ''' </summary>
    Dim loopdate As DateTime
    ''' <summary>
    ''' Occurrence dates found for one recurring series. Slots that were never filled keep
    ''' DateTime.MinValue, and the output loop skips them.
    ''' </summary>
    Dim scheduledates() As DateTime
    Dim skip As Boolean
    ''' <summary>
    ''' Folder read from the sysfolder setting. Template paths are built by plain concatenation, so
    ''' this value must end with a path separator.
    ''' </summary>
    Public sysfolder As String
    Dim templatefilename As String
    ''' <summary>
    ''' Runs one import or export chosen by the registry option string, moving between labels.
    ''' pickfolder and checkfolder choose and validate the Outlook folder, the task loop or
    ''' calendarproc fills schedule lines, skipcalendar settles the date range, and recurring series
    ''' are expanded last. opt5 jumps to olexportproc, and any runtime error goes to Errhandler.
    ''' </summary>
    Public Sub Olimport()
        ReDim scheduledates(1)
        ' While loadtemp is 1, any type mismatch raised before template loading gets the generic
        ' error text.
        loadtemp = 1
        On Error GoTo Errhandler

        ' An absent setting yields the literal default milestones through getregistrysetting.
        sysfolder = getregistrysetting("sysfolder", "milestones")
        templatefilename = sysfolder + "msp\olimport1.mlb"

        comstr = Command()
        ' The option text comes from the outlookstring setting and defaults to opt1. Its form is
        ' an optional /d prefix, then a code opt1 to opt6, with any arguments at fixed positions
        ' counted from the start or the end.
        comstr = getregistrysetting("outlookstring", "opt1")
        Outlookimportoption = "opt1"
        ' Cuts off /d and one separator so that the code starts at index 0 for the tests below: /d
        ' opt2 becomes opt2.
        If Microsoft.VisualBasic.Left(comstr, 2) = "/d" Then
            defaultfolder = True
            comstr = comstr.Substring(3)
        End If
        If Microsoft.VisualBasic.Left(comstr, 4) = "opt1" Then
            Outlookimportoption = "completed"
            bNoOption = False
        End If
        If Microsoft.VisualBasic.Left(comstr, 4) = "opt2" Then
            Outlookimportoption = "pending"
            bNoOption = False
        End If
        If Microsoft.VisualBasic.Left(comstr, 4) = "opt3" Then
            Outlookimportoption = "tasksonorafterdate"
            bNoOption = False
            ' The last ten characters must form a date that CDate accepts in the current culture.
            ' Anything else raises a type mismatch, which reaches Errhandler with the generic
            ' message because loadtemp is 1.
            userstart = CDate(Microsoft.VisualBasic.Right(comstr, 10))
        End If
        If Microsoft.VisualBasic.Left(comstr, 4) = "opt4" Then
            Outlookimportoption = "calendar"
            ' The last 21 characters hold two 10-character dates with one separator between them.
            ' The start comes from the left ten and the end from the right ten, so both dates need
            ' two-digit day and month parts.
            Dim checkstr As String = Microsoft.VisualBasic.Right(comstr, 21)
            userstart = CDate(Microsoft.VisualBasic.Left(checkstr, 10))
            userend = CDate(Microsoft.VisualBasic.Right(checkstr, 10))
            bNoOption = False
        End If
        If Microsoft.VisualBasic.Left(comstr, 4) = "opt5" Then
            Outlookimportoption = "opt5"
            ' Fixed offsets, traced for opt5 S 03 "file". Substring(5) leaves S 03 "file", and its
            ' first character marks summary mode. Substring(2) then leaves 03 "file", whose two
            ' digits give column 3, and newcol(3) = 8. Finally Substring(3) leaves the quoted file
            ' name.
            comstr = comstr.Substring(5)
            Dim olimportsum As String
            olimportsum = Microsoft.VisualBasic.Left(comstr, 1)
            If UCase(olimportsum) = "S" Then
                summary = True
            End If
            bNoOption = False
            comstr = comstr.Substring(2)
            xcol = newcol(CInt(Microsoft.VisualBasic.Left(comstr, 2)))
            Dim fchars As Char()
            fchars = comstr.Substring(3).ToCharArray
            fname = ""
            ' Drops every double quote so that a quoted path can be handed to GetObject.
            For n = 0 To fchars.Length - 1
                If fchars(n) <> """" Then
                    fname = fname & fchars(n)
                End If
            Next
            ' Export skips the folder checks and template loading below and goes straight to
            ' olexportproc.
            GoTo olexportproc
        ElseIf Microsoft.VisualBasic.Left(comstr, 4) = "opt6" Then
            Outlookimportoption = "opt6"
            bNoOption = False
            ' The character at index 6 must be C, in either case, to select calendar mode; its
            ' dates are then read from the last 21 characters, as for opt4.
            If UCase(Microsoft.VisualBasic.Left(comstr.Substring(6), 1)) = "C" Then
                calendar = True
            End If
        End If

        If Outlookimportoption = "opt6" Then

            ' Uses the module's own Outlook instance and the folder shown in the active explorer
            ' window, so no dialog appears. With no open explorer, the late-bound currentfolder
            ' call on Nothing raises error 91, which Errhandler ends on without a message.
            olName = ol.GetNamespace("MAPI")
            bNoOption = False
            Dim currentolobject As Object = ol.ActiveExplorer()
            olFolder = currentolobject.currentfolder
            If calendar Then
                Outlookimportoption = "calendar"
                Dim checkstr As String = Microsoft.VisualBasic.Right(comstr, 21)
                userstart = CDate(Microsoft.VisualBasic.Left(checkstr, 10))
                userend = CDate(Microsoft.VisualBasic.Right(checkstr, 10))
            End If
            ' Jumping to checkfolder bypasses both the bNoOption test and the folder dialog.
            GoTo checkfolder

        End If

        If bNoOption = True Then
            End
        End If

        ' Replaces the module-level instance with one obtained through COM activation.
        ol = CreateObject("Outlook.application", "")
        olName = ol.GetNamespace("MAPI")

pickfolder:
        ' PickFolder shows Outlook's folder dialog. Cancelling it leaves olFolder as Nothing, and
        ' the Items access at checkfolder then raises error 91, which ends the program silently.
        If defaultfolder = False Then
            olFolder = olName.PickFolder()
        Else
            If Outlookimportoption <> "calendar" Then
                olFolder = olName.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks)
            End If
            If Outlookimportoption = "calendar" Then
                olFolder = olName.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar)
            End If
        End If
checkfolder:
        ' An empty folder ends the program even without /d. Only a folder that has items, but none
        ' of the wanted class, leads back to the dialog.
        If olFolder.Items.Count < 1 Then
            Dim msg2 As String = "The selected folder contains no items."
            MsgBox(msg2, MsgBoxStyle.Information, "Error")
            End
        End If

        If Outlookimportoption <> "calendar" Then
            typematch = 0
            ' Counts only items whose Class is olTask; other kinds of item in the folder are also
            ' passed over later in the import loop.
            For x = 1 To olFolder.Items.Count
                If olFolder.Items.Item(x).Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olTask Then
                    typematch = typematch + 1
                End If
            Next
            ' With no items of the wanted class, the user is sent back to the folder choice. The
            ' default folder does not change, so with /d the program ends after the message.
            If typematch = 0 Then
                Dim msg3 As String = "No tasks were found in the chosen folder."
                MsgBox(msg3, MsgBoxStyle.Information, "Error")
                If defaultfolder = True Then End
                GoTo pickfolder
            End If
        Else
            typematch = 0
            For x = 1 To olFolder.Items.Count
                If olFolder.Items.Item(x).Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olAppointment Then
                    typematch = typematch + 1
                End If
            Next
            If typematch = 0 Then
                Dim msg4 As String = "No calendar appointments were found in the chosen folder."
                MsgBox(msg4, MsgBoxStyle.Information, "Error")
                If defaultfolder = True Then End
                GoTo pickfolder
            End If
        End If
        ' Starts the schedule application through COM and keeps it in objmilestonesol; every
        ' schedule call below goes through this With block.
        objmilestonesol = CreateObject("Milestones", "")
        With objmilestonesol
            .Activate()
            ' loadtemp is 0 only around the template loads, so a type mismatch there gets the
            ' template-specific message in Errhandler.
            loadtemp = 0
            templatefilename = Trim(sysfolder) & "olimport1"
            .use20columns()
            .refresh()
            ' Completed tasks use the olcompletedtasks template and get a title. Every other mode,
            ' Case Else included, uses olimport1.
            Select Case Outlookimportoption
                Case "completed"
                    loadtemplate3("olcompletedtasks")
                    .settitle1("Completed Tasks")
                Case "pending"
                    loadtemplate3("olimport1")
                Case "tasksonorafterdate"
                    loadtemplate3("olimport1")
                Case "calendar"
                    loadtemplate3("olimport1")
                Case "opt5"
                    loadtemplate3("olimport1")
                Case "opt6"
                    loadtemplate3("olimport1")
                Case Else
                    loadtemplate3("olimport1")
            End Select
            loadtemp = 1

            ' Date-order code of the schedule, as the Select blocks below render it: 0 is
            ' month/day/year, 1 is day/month/year and 2 is year/month/day.
            milesdate = .GetMilestonesDateFormatString

            Select Case milesdate
                Case "0"
                    ' Sentinels for the running earliest start and latest end. Any real task date
                    ' replaces them, and skipcalendar tests for years 2099 and 1900 to see whether
                    ' none did.
                    newstart = "12/31/2099"
                    newend = "1/1/1900"
                Case "1"
                    newstart = "31/12/2099"
                    newend = "1/1/1900"
                Case "2"
                    newstart = "2099/12/31"
                    newend = "1900/1/1"
            End Select

            If Outlookimportoption = "calendar" Then GoTo calendarproc

            .setstatusmessage("Importing Tasks...")

            n = 1

            ' n starts at 1 and advances only for imported tasks, so skipped items leave no blank
            ' line.
            For Each olitem As Object In olFolder.Items

                slipcheck = False
                slipvariance = False
                skip = False

                ' Items of other classes, and tasks rejected by the filters, jump to skiptask
                ' without using a row.
                If olitem.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olTask Then
                    OlTask = olitem

                    olstart = OlTask.StartDate
                    olend = OlTask.DueDate

                    ' Completed needs both a complete status and 100 percent, while pending drops
                    ' a task if either one shows completion. A task at 100 percent whose status is
                    ' not complete therefore appears in neither list.
                    If Outlookimportoption = "completed" Then
                        If OlTask.Status <> Microsoft.Office.Interop.Outlook.OlTaskStatus.olTaskComplete Then skip = True
                        If OlTask.PercentComplete <> 100 Then skip = True
                    End If

                    If Outlookimportoption = "pending" Then
                        If OlTask.Status = Microsoft.Office.Interop.Outlook.OlTaskStatus.olTaskComplete Then skip = True
                        If OlTask.PercentComplete = 100 Then skip = True
                    End If

                    ' The date tested is the start, or the due date when the start is None (year
                    ' 4501). Comparing year, month and day in turn ignores the time of day, so a
                    ' task dated on userstart's own day is kept.
                    If Outlookimportoption = "tasksonorafterdate" Then
                        ' The year is compared with the text 4501; Visual Basic converts the text
                        ' for the comparison, so this works as a numeric test.
                        If olstart.Year = "4501" Then
                            If olend.Year < userstart.Year Then skip = True
                            If olend.Year = userstart.Year And olend.Month < userstart.Month Then skip = True
                            If olend.Year = userstart.Year And olend.Month = userstart.Month And olend.Day < userstart.Day Then skip = True
                        End If
                        If olstart.Year <> "4501" Then
                            If olstart.Year < userstart.Year Then skip = True
                            If olstart.Year = userstart.Year And olstart.Month < userstart.Month Then skip = True
                            If olstart.Year = userstart.Year And olstart.Month = userstart.Month And olstart.Day < userstart.Day Then skip = True
                        End If
                    End If

                    If skip = True Then GoTo skiptask
                    ' Importance becomes a code in column 11: low gives 4, normal 1 and high 3.
                    If OlTask.Importance = Microsoft.Office.Interop.Outlook.OlImportance.olImportanceLow Then
                        .putcell(n, 11, "4")
                    End If
                    If OlTask.Importance = Microsoft.Office.Interop.Outlook.OlImportance.olImportanceNormal Then
                        .putcell(n, 11, "1")
                    End If
                    If OlTask.Importance = Microsoft.Office.Interop.Outlook.OlImportance.olImportanceHigh Then
                        .putcell(n, 11, "3")
                    End If

                    ' Column 12 gets the OlTaskStatus value plus one, so the five statuses become
                    ' 1 to 5.
                    .putcell(n, 12, OlTask.Status + 1)
                    .PutCell(n, 5, OlTask.Subject)
                    .putcell(n, 3, OlTask.Categories)
                    .putcell(n, 4, OlTask.Owner)

                    ' Day, month and year of the due, start and completion dates are kept as
                    ' separate strings without leading zeros, so that they can be joined in
                    ' whatever order milesdate names.
                    Dim arydt As DateTime
                    arydt = OlTask.DueDate
                    Dim dyend As String = CStr(arydt.Day)
                    arydt = OlTask.DueDate
                    Dim monthend As String = CStr(arydt.Month)
                    arydt = OlTask.DueDate
                    Dim yrend As String = CStr(arydt.Year)
                    arydt = OlTask.StartDate
                    Dim dyStart As String = CStr(arydt.Day)
                    arydt = OlTask.StartDate
                    Dim monthstart As String = CStr(arydt.Month)
                    arydt = OlTask.StartDate
                    Dim yrstart As String = CStr(arydt.Year)
                    arydt = OlTask.DateCompleted
                    ' The comparison with the due date uses full DateTime values, so a different
                    ' time on the same day still counts as a variance.
                    If arydt.Year <> 4501 Then
                        slipcheck = True
                        If OlTask.DateCompleted <> OlTask.DueDate Then slipvariance = True
                    End If
                    arydt = OlTask.DateCompleted
                    Dim dyslip As String = CStr(arydt.Day)
                    arydt = OlTask.DateCompleted
                    Dim monthslip As String = CStr(arydt.Month)
                    arydt = OlTask.DateCompleted
                    Dim yrslip As String = CStr(arydt.Year)
                    ' These fallback renderings stay in place only when milesdate is none of 0, 1
                    ' or 2.
                    olend2 = yrend + "/" + monthend + "/" + dyend
                    olstart2 = monthstart + "/" + dyStart + "/" + yrstart
                    slip = monthslip + "/" + dyslip + "/" + yrslip

                    Select Case milesdate
                        Case "0"
                            olend2 = monthend + "/" + dyend + "/" + yrend
                            olstart2 = monthstart + "/" + dyStart + "/" + yrstart
                            If slipcheck = True Then slip = monthslip + "/" + dyslip + "/" + yrslip
                        Case "1"
                            olend2 = dyend + "/" + monthend + "/" + yrend
                            olstart2 = dyStart + "/" + monthstart + "/" + yrstart
                            If slipcheck = True Then slip = dyslip + "/" + monthslip + "/" + yrslip
                        Case "2"
                            olend2 = yrend + "/" + monthend + "/" + dyend
                            olstart2 = yrstart + "/" + monthstart + "/" + dyStart
                            If slipcheck = True Then slip = yrslip + "/" + monthslip + "/" + dyslip
                    End Select


                    arydt = OlTask.StartDate
                    ' A task with neither a start nor a due date gets no symbols and does not move
                    ' the schedule range, but it still gets a row, its percent and a status
                    ' message.
                    If arydt.Year = 4501 And CDate(OlTask.DueDate).Year = 4501 Then GoTo nooldates

                    ' Without a start date, only due and completion symbols are drawn. In every
                    ' branch of this block, the index given to setsymbolproperty equals the
                    ' position at which the due-date symbol was added on the line, so the notes
                    ' always land on it. For the completed option the notes list owner, total
                    ' work, actual work and billing info; other options copy the task body.
                    If CDate(OlTask.StartDate).Year = 4501 Then

                        If slipvariance = True Then
                            If OlTask.DateCompleted > OlTask.DueDate Then
                                .AddSymbol(n, olend2, 2, 4, 2)
                                ' The completion date is always added with type argument 8, the
                                ' due date with 2 and the start with 1, throughout the task
                                ' import.
                                .addsymbol(n, slip, 8)
                                If Outlookimportoption = "completed" Then
                                    .setsymbolproperty(n, 1, "symbolnotes", "Owner: " + OlTask.Owner + vbCrLf + "Total Work: " + CStr(OlTask.TotalWork) + vbCrLf + "Actual Work: " + CStr(OlTask.ActualWork) + vbCrLf + "Billing Info: " + OlTask.BillingInformation + vbCrLf)
                                Else
                                    .setsymbolproperty(n, 1, "symbolnotes", OlTask.Body)
                                End If
                            End If
                            If OlTask.DateCompleted < OlTask.DueDate Then
                                .addsymbol(n, slip, 8, 4, 2)
                                .addsymbol(n, olend2, 2)
                                If Outlookimportoption = "completed" Then
                                    .setsymbolproperty(n, 2, "symbolnotes", "Owner: " + OlTask.Owner + vbCrLf + "Total Work: " + CStr(OlTask.TotalWork) + vbCrLf + "Actual Work: " + CStr(OlTask.ActualWork) + vbCrLf + "Billing Info: " + OlTask.BillingInformation + vbCrLf)
                                Else
                                    .setsymbolproperty(n, 2, "symbolnotes", OlTask.Body)
                                End If
                            End If
                        Else
                            .addsymbol(n, olend2, 2)
                            If Outlookimportoption = "completed" Then
                                .setsymbolproperty(n, 1, "symbolnotes", "Owner: " + OlTask.Owner + vbCrLf + "Total Work: " + CStr(OlTask.TotalWork) + vbCrLf + "Actual Work: " + CStr(OlTask.ActualWork) + vbCrLf + "Billing Info: " + OlTask.BillingInformation + vbCrLf)
                            Else
                                .setsymbolproperty(n, 1, "symbolnotes", OlTask.Body)
                            End If
                        End If
                    ElseIf slipvariance = True Then
                        ' With a start date, symbols are added in date order. Completion before
                        ' the start gives completion, start, due; completion on or after the start
                        ' but before the due date gives start, completion, due; completion after
                        ' the due date gives start, due, completion.
                        If OlTask.DateCompleted < OlTask.StartDate Then
                            .addsymbol(n, slip, 8, 4, 3)
                            .addsymbol(n, olstart2, 1, 1, 3)
                            .addsymbol(n, olend2, 2)
                            If Outlookimportoption = "completed" Then
                                .setsymbolproperty(n, 3, "symbolnotes", "Owner: " + OlTask.Owner + vbCrLf + "Total Work: " + CStr(OlTask.TotalWork) + vbCrLf + "Actual Work: " + CStr(OlTask.ActualWork) + vbCrLf + "Billing Info: " + OlTask.BillingInformation + vbCrLf)
                            Else
                                .setsymbolproperty(n, 3, "symbolnotes", OlTask.Body)
                            End If
                        End If
                        'If task started and ended on different dates and completed in the date range between start and end
                        If OlTask.DateCompleted >= OlTask.StartDate And OlTask.DateCompleted < OlTask.DueDate Then
                            .addsymbol(n, olstart2, 1, 1, 3)
                            .addsymbol(n, slip, 8, 4, 3)
                            .addsymbol(n, olend2, 2)
                            If Outlookimportoption = "completed" Then
                                .setsymbolproperty(n, 3, "symbolnotes", "Owner: " + OlTask.Owner + vbCrLf + "Total Work: " + CStr(OlTask.TotalWork) + vbCrLf + "Actual Work: " + CStr(OlTask.ActualWork) + vbCrLf + "Billing Info: " + OlTask.BillingInformation + vbCrLf)
                            Else
                                .setsymbolproperty(n, 3, "symbolnotes", OlTask.Body)
                            End If
                        End If
                        'If completed after due date 
                        If OlTask.DateCompleted > OlTask.DueDate Then
                            .addsymbol(n, olstart2, 1, 1, 2)
                            .addsymbol(n, olend2, 2, 4, 3)
                            .addsymbol(n, slip, 8)
                            If Outlookimportoption = "completed" Then
                                .setsymbolproperty(n, 2, "symbolnotes", "Owner: " + OlTask.Owner + vbCrLf + "Total Work: " + CStr(OlTask.TotalWork) + vbCrLf + "Actual Work: " + CStr(OlTask.ActualWork) + vbCrLf + "Billing Info: " + OlTask.BillingInformation + vbCrLf)
                            Else
                                .setsymbolproperty(n, 2, "symbolnotes", OlTask.Body)
                            End If
                        End If
                    Else
                        .addsymbol(n, olstart2, 1, 1, 2)
                        .addsymbol(n, olend2, 2)
                        If Outlookimportoption = "completed" Then
                            .setsymbolproperty(n, 2, "symbolnotes", "Owner: " + OlTask.Owner + vbCrLf + "Total Work: " + CStr(OlTask.TotalWork) + vbCrLf + "Actual Work: " + CStr(OlTask.ActualWork) + vbCrLf + "Billing Info: " + OlTask.BillingInformation + vbCrLf)
                        Else
                            .setsymbolproperty(n, 2, "symbolnotes", OlTask.Body)
                        End If
                    End If

                    ' Tracks the earliest start and the latest due date by day, ignoring time.
                    ' These set the schedule's date range; a task without a due date (year 4501)
                    ' counts its start as its end here.
                    If olstart.Year < newstart.Year Then newstart = olstart
                    If olstart.Year = newstart.Year And olstart.Month < newstart.Month Then newstart = olstart
                    If olstart.Year = newstart.Year And olstart.Month = newstart.Month And olstart.Day < newstart.Day Then newstart = olstart

                    If olend.Year = 4501 Then olend = olstart
                    If olend.Year > newend.Year Then newend = olend
                    If olend.Year = newend.Year And olend.Month > newend.Month Then newend = olend
                    If olend.Year = newend.Year And olend.Month = newend.Month And olend.Day > newend.Day Then newend = olend

nooldates:
                    'percentcomplete for tasks in Outlook
                    percent = OlTask.PercentComplete
                    .setpercentcomplete(n, percent)
                    .setstatusmessage("Reading Task: " & n)
                    ' Symbols are sorted once per row, after all of them have been added.
                    .sortsymbols(n)
                    n = n + 1
                End If
skiptask:
            Next
            ' Task import jumps over the calendar section; both paths meet again at skipcalendar.
            GoTo skipcalendar
calendarproc:
            ' Calendar layout: 30 lines per page, no legend, the same grid setting for indexes 0,
            ' 1 and 2, and columns 1, 3, 4, 11, 12 and 13 hidden, with column 2 headed Date and
            ' column 5 headed Appointment.
            .setlinesperpage(30)
            .setlegendheight(0)
            .setschedulegridlinesandshades(0, 7, 0, 7, 7, 0, 1)
            .setschedulegridlinesandshades(1, 7, 0, 7, 7, 0, 1)
            .setschedulegridlinesandshades(2, 7, 0, 7, 7, 0, 1)
            .setstatusmessage("Importing appointments...")
            .setcolumnproperty(5, "columnheadingline1", "Appointment")
            .setcolumnproperty(5, "columnheadingline2", "")
            .setcolumnproperty(1, "hidden", "yes")
            .setcolumnproperty(3, "hidden", "yes")
            .setcolumnproperty(4, "hidden", "yes")
            .setcolumnproperty(2, "columnheadingline1", "Date")
            .setcolumnproperty(2, "columnheadingline2", "")
            .setcolumnproperty(11, "hidden", "yes")
            .setcolumnproperty(12, "hidden", "yes")
            .setcolumnproperty(13, "hidden", "yes")
            .Refresh()
            n = 1
            ' Each stored appointment is kept only if it starts on or after userstart's day and
            ' ends on or before userend's day. For a recurring series this item holds the first
            ' occurrence's times; the later occurrences are added by the recurrence walk further
            ' on.
            For Each olitem As Object In olFolder.Items
                skip = False
                If olitem.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olAppointment Then
                    olappt = olitem

                    olstart = olappt.Start
                    olend = olappt.End
                    If olstart.Year < userstart.Year Then skip = True
                    If olstart.Year = userstart.Year And olstart.Month < userstart.Month Then skip = True
                    If olstart.Year = userstart.Year And olstart.Month = userstart.Month And olstart.Day < userstart.Day Then skip = True
                    If olend.Year > userend.Year Then skip = True
                    If olend.Year = userend.Year And olend.Month > userend.Month Then skip = True
                    If olend.Year = userend.Year And olend.Month = userend.Month And olend.Day > userend.Day Then skip = True
                    If skip = True Then GoTo skipappt
                    ' A location, when present, is appended in parentheses to the subject, as in
                    ' Review (Room 2).
                    If olappt.Location = "" Then
                        .PutCell(n, 5, olappt.Subject)
                    Else
                        .putcell(n, 5, olappt.Subject + " (" + olappt.Location + ")")
                    End If

                    Dim arydt As DateTime
                    arydt = olappt.End
                    Dim dyend As String = CStr(arydt.Day)
                    arydt = olappt.End
                    Dim monthend As String = CStr(arydt.Month)
                    arydt = olappt.End
                    Dim yrend As String = CStr(arydt.Year)
                    arydt = olappt.Start
                    Dim dyStart As String = CStr(arydt.Day)
                    arydt = olappt.Start
                    Dim monthstart As String = CStr(arydt.Month)
                    arydt = olappt.Start
                    Dim yrstart As String = CStr(arydt.Year)
                    olend2 = yrend + "/" + monthend + "/" + dyend
                    olstart2 = yrstart + "/" + monthstart + "/" + dyStart
                    Select Case milesdate
                        Case "0"
                            olend2 = monthend + "/" + dyend + "/" + yrend
                            olstart2 = monthstart + "/" + dyStart + "/" + yrstart
                        Case "1"
                            olend2 = dyend + "/" + monthend + "/" + yrend
                            olstart2 = dyStart + "/" + monthstart + "/" + yrstart
                        Case "2"
                            olend2 = yrend + "/" + monthend + "/" + dyend
                            olstart2 = yrstart + "/" + monthstart + "/" + dyStart
                    End Select

                    ' Timed appointments carry their start and end hour and minute on the two
                    ' symbols, while all-day ones get dates only. In both cases the body goes into
                    ' the end symbol's notes.
                    If olappt.AllDayEvent = False Then
                        ' Start symbols use type 5 and end symbols type 6, both here and in the
                        ' occurrence output.
                        .addsymbol(n, olstart2, 5, 3, 2)
                        .setsymbolproperty(n, 1, "symbolhour", olappt.Start.Hour)
                        .setsymbolproperty(n, 1, "symbolminute", olappt.Start.Minute)
                        .addsymbol(n, olend2, 6)
                        .setsymbolproperty(n, 2, "symbolhour", olappt.End.Hour)
                        .setsymbolproperty(n, 2, "symbolminute", olappt.End.Minute)
                        .setsymbolproperty(n, 2, "symbolnotes", "Appointment Body: " + olappt.Body)
                    Else
                        .addsymbol(n, olstart2, 5, 3, 2)
                        .addsymbol(n, olend2, 6)
                        .setsymbolproperty(n, 2, "symbolnotes", "Appointment Body: " + olappt.Body)
                    End If

                    .setstatusmessage("Reading Appt: " & n)
                    .sortsymbols(n)
                    n = n + 1
                End If

skipappt:
            Next
            ' For calendar import the schedule range is exactly the user's range; the adjustments
            ' below apply to task modes only.
            newstart = userstart
            newend = userend
skipcalendar:
            If Outlookimportoption <> "calendar" Then
                ' Year 1900 means no task updated the end sentinel, so the range ends two months
                ' after the schedule's current date.
                If newend.Year = 1900 Then
                    Dim currentdate As DateTime = .getcurrentdate()
                    newend = currentdate.AddMonths(2)
                End If
                ' Year 2099 means no start was recorded, so the range starts two months before its
                ' end.
                If newstart.Year = 2099 Then
                    newstart = newend
                    newstart = newstart.AddMonths(-2)
                End If
                If newstart.Year = 4501 Then
                    newstart = newend
                    newstart = newstart.AddMonths(-2)
                End If
                ' Moves the start back to the 1st of its month: day 17 steps back 16 days.
                If newstart.Day > 1 Then newstart = newstart.AddDays(-(newstart.Day - 1))
                ' Days 30 and 31 stay. Otherwise the date steps back to the last day of the
                ' previous month and on to the last day of its own: 12 May becomes 30 April, then
                ' 31 May.
                If newend.Day < 30 Then
                    newend = newend.AddDays(-newend.Day)
                    newend = newend.AddDays(1).AddMonths(1).AddDays(-1)
                End If
                ' Reached when the end is still before 1950 after the steps above. The range is
                ' then rebuilt from userstart: the end falls three months later and is pulled back
                ' to the end of the previous month when its day is below 30, and the start moves
                ' to the 1st of userstart's month.
                If newend.Year < 1950 Then
                    newend = userstart
                    newend = newend.AddMonths(3)
                    If newend.Day < 30 Then
                        newend = newend.AddDays(-newend.Day)
                    End If
                    newstart = userstart
                    If newstart.Day > 1 Then
                        newstart = newstart.AddDays(-(newstart.Day - 1))
                    End If
                End If
            End If
            If Outlookimportoption = "calendar" Then
                ' Span is measured as a difference of day-of-year numbers. Under 15 days gives a
                ' daily heading, and under 2 days adds an hourly one. Under 80 days sets daily
                ' headings on two rows, and under 180 days a weekly heading. From 180 days on,
                ' nothing is changed here.
                If newend.DayOfYear - newstart.DayOfYear < 15 Then
                    .setdateheading(3, "daily", 4)
                    .setfontsize(8, 8)
                    If newend.DayOfYear - newstart.DayOfYear < 2 Then
                        .setdateheading(4, "hourly", 2)
                        .setfontsize(9, 7)
                    End If
                ElseIf newend.DayOfYear - newstart.DayOfYear < 80 Then
                    .setdateheading(3, "daily", 2)
                    .setfontsize(8, 7)
                    .setdateheading(4, "daily", 1)
                    .setfontsize(9, 7)
                ElseIf newend.DayOfYear - newstart.DayOfYear < 180 Then
                    .setdateheading(3, "weekly", 1)
                    .setfontsize(8, 7)
                End If
                ' Overrides the headings chosen above whenever start and end fall in different
                ' years. Such a range also gives a negative day-of-year difference, so it first
                ' takes the under-15 branch: day 354 to day 10 gives 10 - 354 = -344.
                If newend.Year - newstart.Year > 0 Then
                    .setdateheading(3, "none", 0)
                    .setdateheading(4, "none", 0)
                End If
            End If
            ' a and b use the same date order as the symbols, so the schedule reads the range like
            ' any other date passed to it.
            a = newstart.Year & "/" & newstart.Month & "/" & newstart.Day
            b = newend.Year & "/" & newend.Month & "/" & newend.Day
            Select Case milesdate
                Case "0"
                    a = newstart.Month & "/" & newstart.Day & "/" & newstart.Year
                    b = newend.Month & "/" & newend.Day & "/" & newend.Year
                Case "1"
                    a = newstart.Day & "/" & newstart.Month & "/" & newstart.Year
                    b = newend.Day & "/" & newend.Month & "/" & newend.Year
                Case "2"
                    a = newstart.Year & "/" & newstart.Month & "/" & newstart.Day
                    b = newend.Year & "/" & newend.Month & "/" & newend.Day
            End Select
            .setstartandenddates(a, b)
            If Outlookimportoption = "calendar" Then
                ' Second pass over the folder, for calendar import only. Each recurring series
                ' that overlaps the range is expanded into dates, and every date becomes a new
                ' line appended below the last used one.
                For Each olitem As Object In olFolder.Items
                    teststr = olitem.Subject & vbCrLf
                    arraycount = 1
                    ' Each series starts with an empty list, so no date of the one before is kept.
                    ReDim scheduledates(1)
                    skip = False
                    If olitem.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olAppointment Then
                        olappt = olitem
                        ' Only recurring items are expanded here; single appointments were placed
                        ' by calendarproc.
                        If olappt.IsRecurring = True Then
                            olpattern = olappt.GetRecurrencePattern
                            ' A series is skipped when its pattern ends before userstart or starts
                            ' after userend, comparing full DateTime values.
                            If olpattern.PatternEndDate < userstart Then skip = True
                            If olpattern.PatternStartDate > userend Then skip = True
                        Else
                            skip = True
                        End If
                        If skip = True Then GoTo apptskip
                        ' RecurrenceType follows Outlook's OlRecurrenceType: 0 is daily, 1 weekly,
                        ' 2 monthly, 3 the nth weekday of a month, 5 yearly and 6 the nth weekday
                        ' of a given month. Any other value adds no dates.
                        Select Case olpattern.RecurrenceType
                            Case 0 'rectype1
                                ' The first date tried is one interval past PatternStartDate, so
                                ' the series' first occurrence, which calendarproc placed when it
                                ' was in range, is not repeated. The other walks get the same
                                ' effect from their loopdate > PatternStartDate test.
                                loopdate = olpattern.PatternStartDate
                                loopdate = loopdate.AddDays(olpattern.Interval)
                                Do
                                    ' The walk stops on the first date past PatternEndDate or
                                    ' userend, so a date equal to either bound is still added.
                                    If loopdate > olpattern.PatternEndDate Or loopdate > userend Then
                                        Exit Do
                                    End If
                                    ' Dates before userstart are walked over without being stored,
                                    ' so a series that began long before the range is still
                                    ' followed to its first date inside it.
                                    If loopdate >= userstart And loopdate <= userend Then
                                        ' Only an exception marked Deleted whose OriginalDate falls
                                        ' on loopdate, its time left out, drops this date.
                                        ' Exceptions that are not deleted do not affect the walk.
                                        For excindex As Integer = 1 To olpattern.Exceptions.Count
                                            If olpattern.Exceptions.Item(excindex).Deleted = True Then
                                                If loopdate = olpattern.Exceptions.Item(excindex).OriginalDate.Date Then
                                                    GoTo skipdate
                                                End If
                                            End If
                                        Next
                                        ' Grows the array by one and fills the slot before the new
                                        ' last one, which always leaves one MinValue slot at the
                                        ' end. The first date goes to index 0 of a 2-slot array,
                                        ' the second to index 1 of a 3-slot array.
                                        ReDim Preserve scheduledates(arraycount)
                                        scheduledates(arraycount - 1) = loopdate
                                        arraycount = arraycount + 1
                                    End If
skipdate:
                                    ' An Interval below 1 is treated as one day, so the walk
                                    ' always advances and the loop ends.
                                    If olpattern.Interval < 1 Then
                                        newinterval = 1
                                        loopdate = loopdate.AddDays(newinterval)
                                    Else
                                        loopdate = loopdate.AddDays(olpattern.Interval)
                                    End If
                                Loop
                            Case 1 'rectype2
                                loopdate = olpattern.PatternStartDate
                                'force date to Sunday
                                If loopdate.DayOfWeek = DayOfWeek.Sunday = True Then
                                    GoTo daylabelweek
                                End If
                                Do Until loopdate.DayOfWeek = DayOfWeek.Sunday
                                    loopdate = loopdate.AddDays(-1)
                                Loop
                                ' Entering at daylabelweek checks the bounds before the first week
                                ' is scanned.
                                GoTo daylabelweek
weeklooplabel:
                                ' Each day from Sunday to Saturday must lie strictly after
                                ' PatternStartDate, not after PatternEndDate, inside the user
                                ' range, and have its bindays bit set in DayOfWeekMask. With a
                                ' Monday and Thursday mask, 2 + 16 = 18: Monday gives 2 And 18 = 2
                                ' and is kept, while Tuesday gives 4 And 18 = 0 and is not.
                                If loopdate > olpattern.PatternStartDate And loopdate <= olpattern.PatternEndDate AndAlso _
                                (bindays(loopdate.DayOfWeek) And olpattern.DayOfWeekMask) <> 0 _
                                AndAlso (loopdate >= userstart And loopdate <= userend) Then
                                    For excindex As Integer = 1 To olpattern.Exceptions.Count
                                        If olpattern.Exceptions.Item(excindex).Deleted = True Then
                                            If loopdate = olpattern.Exceptions.Item(excindex).OriginalDate.Date Then
                                                GoTo skipdate2
                                            End If
                                        End If
                                    Next
                                    ReDim Preserve scheduledates(arraycount)
                                    scheduledates(arraycount - 1) = loopdate
                                    arraycount = arraycount + 1
                                End If
skipdate2:
                                loopdate = loopdate.AddDays(1)
quicklabelweek:
                                ' Days advance one at a time and return to the test until loopdate
                                ' passes Saturday; it then steps back to that Saturday.
                                If loopdate.DayOfWeek = DayOfWeek.Sunday = False Then
                                    GoTo weeklooplabel
                                End If
                                loopdate = loopdate.AddDays(-1)
                                ' From that Saturday it rewinds to the week's Sunday and then
                                ' jumps Interval weeks ahead, or one week when Interval is below
                                ' 1. With Interval 2, the week starting on a given Sunday is
                                ' followed by the week starting 14 days later.
                                If loopdate.DayOfWeek = DayOfWeek.Sunday = False Then
                                    Do Until loopdate.DayOfWeek = DayOfWeek.Sunday
                                        loopdate = loopdate.AddDays(-1)
                                    Loop
                                End If
                                If olpattern.Interval < 1 Then
                                    newinterval = 1
                                    loopdate = loopdate.AddDays(newinterval * 7)
                                Else
                                    loopdate = loopdate.AddDays((olpattern.Interval * 7))
                                End If
daylabelweek:
                                ' Weeks are scanned while their Sunday is on or before both
                                ' PatternEndDate and userend.
                                If Not (loopdate > olpattern.PatternEndDate Or loopdate > userend) Then
                                    GoTo weeklooplabel
                                End If
                            Case 2 'rectype3
                                ' Starts at PatternStartDate and enters through the end test. Each
                                ' pass finds the month's DayOfMonth date, tests it and then steps
                                ' Interval months.
                                loopdate = olpattern.PatternStartDate
                                GoTo quick3bglabel
quick3label:
                                ' Each pass rewinds to the 1st of loopdate's month and then walks
                                ' forward to DayOfMonth, or to the last day of a shorter month. With
                                ' DayOfMonth 15, a loopdate on the 20th goes back to the 1st and then
                                ' forward to the 15th.
                                If loopdate.Day = 1 = False Then
                                    loopdate = loopdate.AddDays(-1)
                                    GoTo quick3label
                                End If
                                Do Until loopdate.Day = Math.Min(olpattern.DayOfMonth, DateTime.DaysInMonth(loopdate.Year, loopdate.Month))
                                    loopdate = loopdate.AddDays(1)
                                Loop
                                ' A pattern starting on the 10th with DayOfMonth 5 first yields
                                ' the 5th of the start month, which fails the strict
                                ' PatternStartDate test and is not stored.
                                If loopdate > olpattern.PatternStartDate _
                                And loopdate <= olpattern.PatternEndDate _
                                AndAlso (loopdate >= userstart And loopdate <= userend) Then
                                    For excindex As Integer = 1 To olpattern.Exceptions.Count
                                        If olpattern.Exceptions.Item(excindex).Deleted = True Then
                                            If loopdate = olpattern.Exceptions.Item(excindex).OriginalDate.Date Then
                                                GoTo skipdate3
                                            End If
                                        End If
                                    Next
                                    ReDim Preserve scheduledates(arraycount)
                                    scheduledates(arraycount - 1) = loopdate
                                    arraycount = arraycount + 1
                                End If
skipdate3:
                                ' An Interval below 1 becomes one month. The day AddMonths lands
                                ' on does not matter, because the next pass rewinds to the 1st.
                                If olpattern.Interval < 1 Then
                                    newinterval = 1
                                    loopdate = loopdate.AddMonths(newinterval)
                                Else
                                    loopdate = loopdate.AddMonths(olpattern.Interval)
                                End If
quick3bglabel:
                                If Not (loopdate > olpattern.PatternEndDate Or loopdate > userend) Then
                                    GoTo quick3label
                                End If
                            Case 3 'rectype3alt
                                Dim loopmonth As Integer
                                Dim loopyr As Integer
                                Dim loopdays As Integer
                                Dim loopnth As Integer = 0
                                ' loopnth counts matching weekdays within one month and is set
                                ' back to 0 before the next month is scanned.
                                loopdate = olpattern.PatternStartDate
                                GoTo quick3altcheck
quick3altlabel:
                                ' For the nth-weekday pattern, this counts days from the 1st whose
                                ' bit is set in DayOfWeekMask and stops at the Instance-th match.
                                ' With a Tuesday mask and Instance 2 it stops on the month's
                                ' second Tuesday. Instance 5 stands for the month's last match: the
                                ' For runs through the whole month, loopdate ends on the next
                                ' month's 1st and steps back to the last match.
                                If loopdate.Day = 1 = False Then
                                    loopdate = loopdate.AddDays(-1)
                                    GoTo quick3altlabel
                                End If
                                loopmonth = loopdate.Month
                                loopyr = loopdate.Year
                                ' DaysInMonth bounds the For, so the count covers only loopdate's
                                ' month.
                                loopdays = DateTime.DaysInMonth(loopyr, loopmonth)
                                For dayindex As Integer = 1 To loopdays
                                    If (bindays(loopdate.DayOfWeek) And olpattern.DayOfWeekMask) <> 0 Then
                                        loopnth = loopnth + 1
                                    End If
                                    If loopnth = olpattern.Instance And olpattern.Instance < 5 Then
                                        Exit For
                                    End If
                                    loopdate = loopdate.AddDays(1)
                                Next
                                ' The loopnth > 0 guard keeps the backward search from running
                                ' when no day of the month matched the mask, since that search
                                ' stops only on a matching day.
                                If olpattern.Instance = 5 And loopnth > 0 Then
                                    Do
                                        loopdate = loopdate.AddDays(-1)
                                    Loop Until (bindays(loopdate.DayOfWeek) And olpattern.DayOfWeekMask) <> 0
                                End If
                                If loopdate > olpattern.PatternStartDate And loopdate <= olpattern.PatternEndDate _
                                AndAlso (loopdate >= userstart And loopdate <= userend) Then
                                    For excindex As Integer = 1 To olpattern.Exceptions.Count
                                        If olpattern.Exceptions.Item(excindex).Deleted = True Then
                                            If loopdate = olpattern.Exceptions.Item(excindex).OriginalDate.Date Then
                                                GoTo skipdate3alt
                                            End If
                                        End If
                                    Next
                                    ReDim Preserve scheduledates(arraycount)
                                    scheduledates(arraycount - 1) = loopdate
                                    arraycount = arraycount + 1
                                End If
skipdate3alt:
                                If olpattern.Interval < 1 Then
                                    newinterval = 1
                                    loopdate = loopdate.AddMonths(newinterval)
                                Else
                                    loopdate = loopdate.AddMonths(olpattern.Interval)
                                End If
                                loopnth = 0
quick3altcheck:
                                If Not (loopdate > olpattern.PatternEndDate Or loopdate > userend) Then
                                    GoTo quick3altlabel
                                End If
                            Case 5 'rectype4
                                ' Yearly walk: each pass rewinds to 1 January of loopdate's year,
                                ' moves forward whole months to MonthOfYear and then day by day to
                                ' DayOfMonth.
                                loopdate = olpattern.PatternStartDate
                                GoTo daylabel4
quick4label:
                                If loopdate.DayOfYear = 1 = False Then
                                    loopdate = loopdate.AddDays(-1)
                                    GoTo quick4label
                                End If
                                Do Until loopdate.Month = olpattern.MonthOfYear
                                    loopdate = loopdate.AddMonths(1)
                                Loop
                                Do Until loopdate.Day = olpattern.DayOfMonth
                                    loopdate = loopdate.AddDays(1)
                                Loop
                                ' Month and day are tested again here along with the pattern
                                ' bounds and the user range.
                                If loopdate.Month = olpattern.MonthOfYear And loopdate.Day = olpattern.DayOfMonth _
                                AndAlso (loopdate > olpattern.PatternStartDate And loopdate <= olpattern.PatternEndDate) _
                                AndAlso (loopdate >= userstart And loopdate <= userend) Then
                                    For excindex As Integer = 1 To olpattern.Exceptions.Count
                                        If olpattern.Exceptions.Item(excindex).Deleted = True Then
                                            If loopdate = olpattern.Exceptions.Item(excindex).OriginalDate.Date Then
                                                GoTo skipdate4
                                            End If
                                        End If
                                    Next
                                    ReDim Preserve scheduledates(arraycount)
                                    scheduledates(arraycount - 1) = loopdate
                                    arraycount = arraycount + 1
                                End If
skipdate4:
                                ' Interval is added in months, and a value below 1 becomes 12, one
                                ' year.
                                If olpattern.Interval < 1 Then
                                    newinterval = 12
                                    loopdate = loopdate.AddMonths(newinterval)
                                Else
                                    loopdate = loopdate.AddMonths(olpattern.Interval)
                                End If
daylabel4:
                                If Not (loopdate > olpattern.PatternEndDate Or loopdate > userend) Then
                                    GoTo quick4label
                                End If
                            Case 6 'rectype5
                                Dim loopnth As Integer = 0
                                ' Yearly nth walk: like the monthly nth walk, but it counts
                                ' weekdays in the MonthOfYear month of loopdate's year, and
                                ' loopnth starts from 0 each time.
                                loopdate = olpattern.PatternStartDate
                                GoTo quick5check
quick5altlabel:
                                If loopdate.DayOfYear = 1 = False Then
                                    loopdate = loopdate.AddDays(-1)
                                    GoTo quick5altlabel
                                End If
                                ' AddMonths from 1 January keeps loopdate on the 1st of each
                                ' month, where the weekday count begins.
                                Do Until loopdate.Month = olpattern.MonthOfYear
                                    loopdate = loopdate.AddMonths(1)
                                Loop
                                For dayindex As Integer = 1 To DateTime.DaysInMonth(loopdate.Year, loopdate.Month)
                                    If (bindays(loopdate.DayOfWeek) And olpattern.DayOfWeekMask) <> 0 Then
                                        loopnth = loopnth + 1
                                    End If
                                    If loopnth = olpattern.Instance And olpattern.Instance < 5 Then
                                        Exit For
                                    End If
                                    loopdate = loopdate.AddDays(1)
                                Next
                                If olpattern.Instance = 5 And loopnth > 0 Then
                                    Do
                                        loopdate = loopdate.AddDays(-1)
                                    Loop Until (bindays(loopdate.DayOfWeek) And olpattern.DayOfWeekMask) <> 0
                                End If
                                If loopdate > olpattern.PatternStartDate And loopdate <= olpattern.PatternEndDate _
                                AndAlso (loopdate >= userstart And loopdate <= userend) Then
                                    For excindex As Integer = 1 To olpattern.Exceptions.Count
                                        If olpattern.Exceptions.Item(excindex).Deleted = True Then
                                            If loopdate = olpattern.Exceptions.Item(excindex).OriginalDate.Date Then
                                                GoTo skipdate5
                                            End If
                                        End If
                                    Next
                                    ReDim Preserve scheduledates(arraycount)
                                    scheduledates(arraycount - 1) = loopdate
                                    arraycount = arraycount + 1
                                End If
skipdate5:
                                If olpattern.Interval < 1 Then
                                    newinterval = 1
                                    loopdate = loopdate.AddMonths(newinterval)
                                Else
                                    loopdate = loopdate.AddMonths(olpattern.Interval)
                                End If
                                loopnth = 0
quick5check:
                                If Not (loopdate > olpattern.PatternEndDate Or loopdate > userend) Then
                                    GoTo quick5altlabel
                                End If
                        End Select
                        If scheduledates.Length > 0 Then
                            For dateindex As Integer = 0 To scheduledates.Length - 1
                                teststr = teststr & scheduledates(dateindex) & vbCrLf
                            Next
                        End If
                        If scheduledates.Length > 0 Then
                            ' New lines go below the last used line, so each series' occurrences
                            ' follow the lines already written, and n counts up from there.
                            n = .getlastusedline() + 1
                            For occurrence As Integer = 0 To scheduledates.Length - 1
                                ' Skips the trailing MinValue slot the array always keeps, and
                                ' both empty slots when a series found no dates.
                                If scheduledates(occurrence) <> DateTime.MinValue Then
                                    If olappt.Location = "" Then
                                        ' Occurrences write the subject into column 4, whereas
                                        ' single appointments used column 5.
                                        .PutCell(n, 4, olappt.Subject)
                                    Else
                                        .putcell(n, 4, olappt.Subject + " (" + olappt.Location + ")")
                                    End If
                                    ' End is the occurrence date plus the series' Duration in
                                    ' minutes. Only its day, month and year are used below, while
                                    ' the hour and minute on the symbols come from the series' own
                                    ' Start and End.
                                    Dim occurrenceend As DateTime = scheduledates(occurrence).AddMinutes(olappt.Duration)
                                    Dim dayend As String = CStr(occurrenceend.Day)
                                    Dim monthend As String = CStr(occurrenceend.Month)
                                    Dim yrend As String = CStr(occurrenceend.Year)
                                    Dim dyStart As String = CStr(scheduledates(occurrence).Day)
                                    Dim monthstart As String = CStr(scheduledates(occurrence).Month)
                                    Dim yrstart As String = CStr(scheduledates(occurrence).Year)
                                    olend2 = yrend + "/" + monthend + "/" + dayend
                                    olstart2 = yrstart + "/" + monthstart + "/" + dyStart
                                    Select Case milesdate
                                        Case "0"
                                            olend2 = monthend + "/" + dayend + "/" + yrend
                                            olstart2 = monthstart + "/" + dyStart + "/" + yrstart
                                        Case "1"
                                            olend2 = dayend + "/" + monthend + "/" + yrend
                                            olstart2 = dyStart + "/" + monthstart + "/" + yrstart
                                        Case "2"
                                            olend2 = yrend + "/" + monthend + "/" + dayend
                                            olstart2 = yrstart + "/" + monthstart + "/" + dyStart
                                    End Select
                                    If olappt.AllDayEvent = False Then
                                        .addsymbol(n, olstart2, 5, 3, 2)
                                        .setsymbolproperty(n, 1, "symbolhour", olappt.Start.Hour)
                                        .setsymbolproperty(n, 1, "symbolminute", olappt.Start.Minute)
                                        .addsymbol(n, olend2, 6)
                                        .setsymbolproperty(n, 2, "symbolhour", olappt.End.Hour)
                                        .setsymbolproperty(n, 2, "symbolminute", olappt.End.Minute)
                                        .setsymbolproperty(n, 2, "symbolnotes", "Appointment Body: " + olappt.Body)
                                    Else
                                        .addsymbol(n, olstart2, 5, 3, 2)
                                        .addsymbol(n, olend2, 6)
                                        .setsymbolproperty(n, 2, "symbolnotes", "Appointment Body: " + olappt.Body)
                                    End If
                                    .setstatusmessage("Reading Appt: " & n)
                                    .sortsymbols(n)
                                    n = n + 1
                                    If refreshcount Mod 5 = 0 Then
                                        .Refresh()
                                    End If
                                    refreshcount = refreshcount + 1
                                End If
                            Next
                        End If
                    End If
apptskip:
                Next
            End If
            .Refresh()
            .sorttasksbycolumn(1, 2, 3, 0, 0, 0, 0)
            If Outlookimportoption = "calendar" Then
                .setmiscproperty("hidetimeinsmartcols", 0)
                .setmiscproperty("hideyearsinsmartcols", 1)
            End If
            .keepscheduleopen()
            .setcurrentpage(1)
            .Refresh()
        End With

        End

' Export path: each chosen schedule line becomes an Outlook task. PickFolder picks the destination
' folder, and GetObject binds to the schedule file named in fname, so the lines are read from that
' file.
olexportproc:
        ' loadtemp = 1 gives every type mismatch from here on the generic error text.
        loadtemp = 1
        ol = CreateObject("Outlook.application", "")
        olName = ol.GetNamespace("MAPI")
        olFolder = olName.PickFolder
        objmilestonesol = GetObject(fname)
        With objmilestonesol
            .use20columns()
            .refresh()
            .setstatusmessage("Initializing...")
            ' Lines are read from 1 to getnumberoflines.
            Dim numberoflines As Integer = .getnumberoflines()
            Dim numsymbols As Integer
            Dim strings As String
            Dim taskstartdate As DateTime
            Dim taskenddate As DateTime
            Dim taskpercent As Integer
            ' Detailed export: only lines with at least one symbol are exported, with the subject
            ' from column xcol and dates from the line's task start and end.
            If summary = False Then
                For x = 1 To numberoflines
                    numsymbols = .getnumberofsymbolsinlinestring(x)
                    If numsymbols = 0 Then GoTo skipemptyline
                    taskstartdate = .gettaskstartdate(x)
                    taskenddate = .gettaskenddate(x)
                    taskpercent = .getpercentcomplete(x)
                    ' A percent outside 0 to 100 is stored as 0.
                    If taskpercent < 0 Or taskpercent > 100 Then taskpercent = 0
                    Dim newtask As Object = ol.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem)
                    newtask.subject = .getcelltext(x, xcol)
                    newtask.percentcomplete = taskpercent
                    newtask.startdate = taskstartdate
                    newtask.duedate = taskenddate
                    ' Saving places the task in the default Tasks folder. It is moved only when
                    ' the chosen folder's name differs, so any folder with the same name as the
                    ' default Tasks folder is treated as that folder.
                    newtask.save()

                    Dim defaulttaskfolder As Object = olName.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks)

                    If olFolder.Name <> defaulttaskfolder.name Then

                        newtask.move(olFolder)

                    End If

skipemptyline:
                    .setstatusmessage("Reading Task: " & x)
                Next
            ElseIf summary Then

                ' Holds the latest text seen at each outline level, indexes 0 to 19. Because lines
                ' are read in order, a line's parents are the last lines met at the shallower
                ' levels.
                Dim strings2(19) As String

                For x = 1 To numberoflines
                    strings = ""
                    ' The outline level serves both as the slot in strings2 and as the number of
                    ' parent texts to join.
                    Dim lvel As Integer = .getoutlinelevelstring(x)
                    strings2(lvel) = .getcelltext(x, xcol)
                    Dim lastcell As String = .getcelltext(x, xcol)
                    ' Joins the texts of levels 1 to lvel - 1, each followed by ' : ', before the
                    ' line's own text. A level 3 line Test under Build under Release becomes
                    ' Release : Build : Test, while a line at level 0 or 1 gets no prefix.
                    For levelindex As Integer = 1 To lvel - 1
                        strings = strings + strings2(levelindex) + " : "
                    Next
                    strings = strings + lastcell
                    Dim startstring As String = .gettaskstartdate(x)
                    Dim endstring As String = .gettaskenddate(x)
                    ' A missing start takes the end date and a missing end the start date; a line
                    ' with neither date is skipped.
                    If startstring = "" Then
                        If endstring = "" Then
                            GoTo skipemptyline1
                        Else
                            startstring = endstring
                        End If
                    End If
                    If endstring = "" Then endstring = startstring
                    Dim summarypercent As Integer = .getpercentcomplete(x)
                    If summarypercent < 0 Or summarypercent > 100 Then summarypercent = 0
                    Dim newtask As Object = ol.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem)
                    newtask.subject = strings
                    newtask.percentcomplete = summarypercent
                    newtask.startdate = startstring
                    newtask.duedate = endstring
                    newtask.save()

                    Dim defaulttaskfolder As Object = olName.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks)

                    If olFolder.Name <> defaulttaskfolder.name Then

                        newtask.move(olFolder)

                    End If
skipemptyline1:
                    .setstatusmessage("Reading Task: " & x)
                Next
            End If
            .Refresh()
            .keepscheduleopen()
            MsgBox("Export Complete!", MsgBoxStyle.MsgBoxSetForeground, "OlExport")
        End With
        ol = Nothing
        End

Errhandler:
        ' Error 91, an object variable that is Nothing as after a cancelled folder dialog, ends
        ' the program without a message.
        If Err.Number = 91 Then
            End

        ElseIf Err.Number = 287 Then
            msg = "Milestones was unable to gain access to Outlook." + vbCrLf + "You must allow access when prompted by Outlook in order to import tasks."
        ElseIf Err.Number = 429 Then
            msg = "Milestones was unable to complete the import process." + vbCrLf + "Make sure that Microsoft Outlook v.2002 or later is installed on this machine."
        ElseIf Err.Number = 13 Then
            ' loadtemp tells whether the type mismatch came from the template load.
            If loadtemp = 0 Then
                msg = "Milestones was unable to load the required template." + vbCrLf + "Make sure that the default folder for Standard Templates contains 'olimport.mtp'" + vbCrLf + vbCrLf + "The settings for default folders can be found in Tools|Options|Folders," + vbCrLf + "and olimport.mtp is in the ...\MIVARA\Milestones Professional 2006\StandardTemplates folder."
            Else
                msg = "Error # " + Str(Err.Number) + " was generated by " _
                      + Err.Source + vbCrLf + Err.Description
            End If
        Else
            msg = "Error # " & Str(Err.Number) & " was generated by " _
                & Err.Source & vbCrLf & Err.Description
        End If
        ' Every handled error ends the process after its message; no path resumes the import.
        MsgBox(msg, MsgBoxStyle.MsgBoxSetForeground, "Error")
        End
    End Sub
    ''' <summary>
    ''' Maps a DayOfWeek number, 0 for Sunday to 6 for Saturday, to the single bit Outlook's
    ''' DayOfWeekMask uses for that day: 2 raised to the day number, so Sunday is 1, Monday 2 and
    ''' Saturday 64. Any other value falls through and returns 0, which matches no mask.
    ''' </summary>
    Function bindays(ByVal d As Integer) As Integer
        Select Case d
            Case 0
                Return 1
            Case 1
                Return 2
            Case 2
                Return 4
            Case 3
                Return 8
            Case 4
                Return 16
            Case 5
                Return 32
            Case 6
                Return 64
        End Select
    End Function
    ''' <summary>
    ''' Reverses a column number from 1 to 10, giving 11 - c, so 3 becomes 8. A value outside 1 to
    ''' 10 falls through and returns 0.
    ''' </summary>
    Function newcol(ByVal c As Integer) As Integer
        Select Case c
            Case 1
                Return 10
            Case 2
                Return 9
            Case 3
                Return 8
            Case 4
                Return 7
            Case 5
                Return 6
            Case 6
                Return 5
            Case 7
                Return 4
            Case 8
                Return 3
            Case 9
                Return 2
            Case 10
                Return 1
        End Select
    End Function
    ''' <summary>
    ''' Loads sysfolder + msp\ + templatename + .mlb into the schedule as a template.
    ''' objmilestonesol must already exist, and templatename is only read even though it is passed
    ''' ByRef.
    ''' </summary>
    Sub loadtemplate3(ByRef templatename As String)
        Dim temptemplatefilename As String
        temptemplatefilename = Trim(sysfolder + "msp\" + templatename + ".mlb")
        objmilestonesol.loadfileastemplate(temptemplatefilename)
    End Sub

    ''' <summary>
    ''' Export entry point that returns to its caller rather than ending the process. It parses the
    ''' opt5-style text already held in comstr, which it does not fetch itself, so comstr must
    ''' contain the code, summary flag, column digits and file name at the offsets traced in
    ''' Olimport. With no error handler here, any failure reaches the caller.
    ''' </summary>
    Public Sub olexport()
        Outlookimportoption = "exportmilestonestooutlook"
        ' Same fixed offsets as Olimport's opt5 branch: the four-character code and one separator
        ' are cut off first.
        comstr = comstr.Substring(5)
        Dim olimportsum As String
        olimportsum = Microsoft.VisualBasic.Left(comstr, 1)
        If UCase(olimportsum) = "S" Then
            summary = True
        End If
        bNoOption = False
        comstr = comstr.Substring(2)
        xcol = newcol(CInt(Microsoft.VisualBasic.Left(comstr, 2)))
        Dim fchars As Char()
        fchars = comstr.Substring(3).ToCharArray
        fname = ""
        For n = 0 To fchars.Length - 1
            If fchars(n) <> """" Then
                fname = fname & fchars(n)
            End If
        Next

        loadtemp = 1
        ol = CreateObject("Outlook.application", "")
        olName = ol.GetNamespace("MAPI")
        olFolder = olName.PickFolder
        objmilestonesol = GetObject(fname)
        With objmilestonesol
            .use20columns()
            .refresh()
            .setstatusmessage("Initializing...")
            Dim numberoflines As Integer = .getnumberoflines()
            Dim numsymbols As Integer
            Dim strings As String
            Dim taskstartdate As DateTime
            Dim taskenddate As DateTime
            Dim taskpercent As Integer
            ' The line loops below follow the same rules as olexportproc in Olimport, percent
            ' clamping and the move by folder name included.
            If summary = False Then
                For x = 1 To numberoflines
                    numsymbols = .getnumberofsymbolsinlinestring(x)
                    If numsymbols = 0 Then GoTo skipemptyline
                    taskstartdate = .gettaskstartdate(x)
                    taskenddate = .gettaskenddate(x)
                    taskpercent = .getpercentcomplete(x)
                    If taskpercent < 0 Or taskpercent > 100 Then taskpercent = 0
                    Dim newtask As Object = ol.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem)
                    newtask.subject = .getcelltext(x, xcol)
                    newtask.percentcomplete = taskpercent
                    newtask.startdate = taskstartdate
                    newtask.duedate = taskenddate
                    newtask.save()

                    Dim defaulttaskfolder As Object = olName.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks)

                    If olFolder.Name <> defaulttaskfolder.name Then

                        newtask.move(olFolder)

                    End If

skipemptyline:
                    .setstatusmessage("Reading Task: " & x)
                Next
            ElseIf summary Then

                Dim strings2(19) As String

                For x = 1 To numberoflines
                    strings = ""
                    Dim lvel As Integer = .getoutlinelevelstring(x)
                    strings2(lvel) = .getcelltext(x, xcol)
                    Dim lastcell As String = .getcelltext(x, xcol)
                    For levelindex As Integer = 1 To lvel - 1
                        strings = strings + strings2(levelindex) + " : "
                    Next
                    strings = strings + lastcell
                    Dim startstring As String = .gettaskstartdate(x)
                    Dim endstring As String = .gettaskenddate(x)
                    If startstring = "" Then
                        If endstring = "" Then
                            GoTo skipemptyline1
                        Else
                            startstring = endstring
                        End If
                    End If
                    If endstring = "" Then endstring = startstring
                    Dim summarypercent As Integer = .getpercentcomplete(x)
                    If summarypercent < 0 Or summarypercent > 100 Then summarypercent = 0
                    Dim newtask As Object = ol.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem)
                    newtask.subject = strings
                    newtask.percentcomplete = summarypercent
                    newtask.startdate = startstring
                    newtask.duedate = endstring
                    newtask.save()

                    Dim defaulttaskfolder As Object = olName.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks)

                    If olFolder.Name <> defaulttaskfolder.name Then

                        newtask.move(olFolder)

                    End If
skipemptyline1:
                    .setstatusmessage("Reading Task: " & x)
                Next
            End If
            .Refresh()
            .keepscheduleopen()
            MsgBox("Export Complete!", MsgBoxStyle.MsgBoxSetForeground, "OlExport")
        End With
        ' Only this sub clears ol; Olimport's paths end the process instead.
        ol = Nothing
    End Sub

    ''' <summary>
    ''' Reads keyname from the milestones application's milespc section of the Visual Basic program
    ''' settings in the current user's registry, returning defaultvalue when the value is absent. No
    ''' return type is declared, so the result comes back as an Object holding the string.
    ''' </summary>
    Public Function getregistrysetting(ByRef keyname As String, ByRef defaultvalue As String)
        getregistrysetting = GetSetting("milestones", "milespc", keyname, defaultvalue)
    End Function

End Module
