''' <summary>Importing Outlook tasks into a new schedule: opt1, opt2, opt3 DATE, every task, /d.</summary>
Public Class TaskImportTests

    ''' <summary>
    ''' Builds a store whose single pick element chooses the Jobs folder, so the first picker prompt
    ''' lands on the folder that holds the given tasks; the embedded expression makes each passed
    ''' task a child of that folder.
    ''' </summary>
    Private Shared Function TaskStore(ParamArray tasks() As XElement) As XElement
        Return <outlook>
                   <pick folder="Jobs"/>
                   <folder name="Jobs"><%= tasks %></folder>
               </outlook>
    End Function

    <Fact>
    Public Sub Opt1_imports_completed_tasks_only()
        ' Only the first task has status 2 and percent 100 together; the other two each meet just
        ' one of those, and the single expected line shows both are needed for opt1.
        Dim run As New ProgramRun(TaskStore(
            <task subject="Done" startdate="2027-03-01" duedate="2027-03-12" status="2" percentcomplete="100" importance="2" owner="Ann" totalwork="600" actualwork="540" billinginformation="Job 12"/>,
            <task subject="Complete at 90" duedate="2027-03-12" status="2" percentcomplete="90"/>,
            <task subject="Full, not complete" duedate="2027-03-12" status="1" percentcomplete="100"/>), {"opt1"})

        ' Importance 2 lands as 3 in cell 1 and status 2 as 3 in cell 11; the start date gives the
        ' "1 1 2" symbol, the due date the "2" symbol, and the notes hang under the last symbol,
        ' ending with a bare bar.
        Assert.Equal(
"line 1
  cell 1 = 3
  cell 11 = 3
  cell 4 = Done
  percent = 100
  symbol 3/1/2027 1 1 2
  symbol 3/12/2027 2
    symbolnotes = Owner: Ann
    | Total Work: 600
    | Actual Work: 540
    | Billing Info: Job 12
    |
", Assert.Single(run.Lines()))
    End Sub

    <Fact>
    Public Sub Opt2_imports_pending_tasks_only()
        ' The first three tasks each have status 2, percent 100, or both, and none of them appears
        ' in the output; only the status 1, 40 percent task is kept.
        Dim run As New ProgramRun(TaskStore(
            <task subject="Done" duedate="2027-03-12" status="2" percentcomplete="100"/>,
            <task subject="Complete at 90" duedate="2027-03-12" status="2" percentcomplete="90"/>,
            <task subject="Full, not complete" duedate="2027-03-12" status="1" percentcomplete="100"/>,
            <task subject="Pending" duedate="2027-03-12" status="1" percentcomplete="40" owner="Ben"/>), {"opt2"})

        Assert.Equal(
"line 1
  cell 1 = 1
  cell 11 = 2
  cell 4 = Pending
  percent = 40
  symbol 3/12/2027 2
    symbolnotes = Owner: Ben
    |
", Assert.Single(run.Lines()))
    End Sub

    <Fact>
    Public Sub Opt3_imports_tasks_that_start_on_or_after_the_date()
        ' The second task starts at 08:00 on the cutoff day and is still kept, so the time of day
        ' does not exclude it; tasks without a start are judged by their due date, and a task
        ' starting before the cutoff stays out even if it is due a year later.
        Dim run As New ProgramRun(TaskStore(
            <task subject="Starts before" startdate="2027-03-04" duedate="2027-03-20"/>,
            <task subject="Starts that day" startdate="2027-03-05T08:00" duedate="2027-03-20"/>,
            <task subject="Due after, no start" duedate="2027-03-10"/>,
            <task subject="Due before, no start" duedate="2027-03-04"/>,
            <task subject="Starts before, year after" startdate="2026-12-30" duedate="2028-01-02"/>), {"opt3", "03/05/2027"})

        ' Each line's subject is taken from its cell 4 text; a line without that cell would yield
        ' an empty string.
        Dim subjects = run.Lines().Select(Function(line) Regex.Match(line, "cell 4 = (.*)").Groups(1).Value)
        Assert.Equal({"Starts that day", "Due after, no start"}, subjects)
    End Sub

    <Fact>
    Public Sub Slash_d_reads_the_default_tasks_folder_without_the_picker()
        ' The store has no pick element, so without /d the picker would end the run as in the last
        ' test; the appointment in the default folder must be skipped rather than imported.
        Dim store = <outlook>
                        <folder name="Other"><task subject="Elsewhere" duedate="2027-03-01"/></folder>
                        <folder name="Tasks" default="13">
                            <appointment subject="Not a task" start="2027-03-02T09:00" end="2027-03-02T10:00"/>
                            <task subject="Mine" duedate="2027-03-12"/>
                        </folder>
                    </outlook>

        Dim run As New ProgramRun(store, {"/d", "opt2"})

        Assert.Contains("cell 4 = Mine", Assert.Single(run.Lines()))
        Assert.Empty(run.Boxes)
    End Sub

    <Fact>
    Public Sub Importance_goes_to_column_1_and_status_plus_one_to_column_11()
        ' Low, normal and high importance map to 4, 1 and 3 in cell 1, while each status is raised
        ' by one for cell 11, for example 3 becomes 4.
        Dim run As New ProgramRun(TaskStore(
            <task subject="Low" importance="0" status="0" duedate="2027-03-12"/>,
            <task subject="Normal" importance="1" status="1" duedate="2027-03-12"/>,
            <task subject="High" importance="2" status="3" duedate="2027-03-12"/>), {"all"})

        Dim lines = run.Lines()
        Assert.Equal(3, lines.Length)
        Assert.Contains("cell 1 = 4" & vbLf & "  cell 11 = 1" & vbLf & "  cell 4 = Low", lines(0))
        Assert.Contains("cell 1 = 1" & vbLf & "  cell 11 = 2" & vbLf & "  cell 4 = Normal", lines(1))
        Assert.Contains("cell 1 = 3" & vbLf & "  cell 11 = 4" & vbLf & "  cell 4 = High", lines(2))
    End Sub

    <Fact>
    Public Sub A_due_date_alone_makes_one_symbol_and_a_task_without_dates_none()
        Dim run As New ProgramRun(TaskStore(
            <task subject="Due only" duedate="2027-03-20" owner="Ann"/>,
            <task subject="Both" startdate="2027-03-17" duedate="2027-04-12" owner="Ben"/>,
            <task subject="Neither" owner="Cy"/>), {"opt2"})

        Dim lines = run.Lines()
        ' With only a due date, the single "2" symbol carries the notes.
        Assert.EndsWith(
"  symbol 3/20/2027 2
    symbolnotes = Owner: Ann
    |
", lines(0))
        Assert.EndsWith(
"  symbol 3/17/2027 1 1 2
  symbol 4/12/2027 2
    symbolnotes = Owner: Ben
    |
", lines(1))
        ' A task with neither date still gets a line, but it has no symbol and no notes.
        Assert.EndsWith("cell 4 = Neither" & vbLf & "  percent = 0" & vbLf, lines(2))
        ' The range runs from the first of the earliest start's month to the end of the latest
        ' due date's month; the task without dates moves neither.
        Assert.Equal("3/1/2027 4/30/2027", run.Setting("startandenddates"))
    End Sub

    <Fact>
    Public Sub The_range_ends_at_the_end_of_a_month_that_follows_a_shorter_one()
        ' From a start on 3/17 the range begins on 3/1, and from a due date of 3/29 it ends on
        ' 3/31, not on a shorter month's last day.
        Dim run As New ProgramRun(TaskStore(<task subject="Late March" startdate="2027-03-17" duedate="2027-03-29"/>), {"opt2"})

        Assert.Equal("3/1/2027 3/31/2027", run.Setting("startandenddates"))
    End Sub

    <Fact>
    Public Sub Day_month_year_format_orders_the_dates_that_way()
        ' The extra arguments make the run use day-first dates, so 17 March prints as 17/3/2027,
        ' without leading zeros.
        Dim run As New ProgramRun(TaskStore(<task subject="Both" startdate="2027-03-17" duedate="2027-04-12"/>), {"opt2"}, "1", "en_GB.UTF-8")

        Assert.Contains("symbol 17/3/2027 1 1 2" & vbLf & "  symbol 12/4/2027 2" & vbLf, run.Output)
        Assert.Equal("1/3/2027 30/4/2027", run.Setting("startandenddates"))
    End Sub

    <Fact>
    Public Sub A_folder_without_tasks_shows_a_message_and_the_picker_again()
        ' Picks are used in order: the empty folder and the folder with only an appointment each
        ' raise an Error box and bring the picker back, and the third pick finds the task.
        Dim store = <outlook>
                        <pick folder="Empty"/>
                        <pick folder="Calendar"/>
                        <pick folder="Jobs"/>
                        <folder name="Empty"/>
                        <folder name="Calendar"><appointment subject="Meeting" start="2027-03-02T09:00" end="2027-03-02T10:00"/></folder>
                        <folder name="Jobs"><task subject="Found" duedate="2027-03-12"/></folder>
                    </outlook>

        Dim run As New ProgramRun(store, {"opt2"})

        Assert.Equal({"Error", "Error"}, run.Boxes)
        Assert.Contains("cell 4 = Found", Assert.Single(run.Lines()))
    End Sub

    <Fact>
    Public Sub Slash_d_on_a_default_folder_without_tasks_shows_the_message_once_and_ends()
        Dim store = <outlook>
                        <folder name="Tasks" default="13">
                            <appointment subject="Not a task" start="2027-03-02T09:00" end="2027-03-02T10:00"/>
                        </folder>
                    </outlook>

        ' With /d there is no picker to return to, so a default folder holding no tasks raises one
        ' Error box and produces no output.
        Dim run As New ProgramRun(store, {"/d", "opt2"})

        Assert.Equal({"Error"}, run.Boxes)
        Assert.Equal("", run.Output)
    End Sub

    <Fact>
    Public Sub A_cancelled_picker_ends_the_run_without_a_schedule()
        ' Without any pick element the picker gives no folder, so the run writes nothing and shows
        ' no box.
        Dim run As New ProgramRun(<outlook><folder name="Jobs"><task subject="Never" duedate="2027-03-12"/></folder></outlook>, {"opt1"})

        Assert.Equal("", run.Output)
        Assert.Empty(run.Boxes)
    End Sub

End Class
