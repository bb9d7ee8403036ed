''' <summary>Exporting the lines of a schedule file as Outlook tasks: opt5 S|x NN "PATH".</summary>
Public Class ExportTests

    Private Shared ReadOnly ProjectsStore As XElement =
        <outlook>
            <pick folder="Projects"/>
            <folder name="Tasks" default="13"/>
            <folder name="Projects"/>
        </outlook>

    ''' <summary>Runs opt5 on a schedule file of the given text; column 03 is column 8.</summary>
    Private Shared Function Export(form As String, schedule As String, Optional store As XElement = Nothing, Optional quote As String = """") As ProgramRun
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, schedule)
        Return New ProgramRun(If(store, ProjectsStore), {"opt5", form, "03", quote & file & quote})
    End Function

    ''' <summary>Each task of the folder as subject, start, due and percent.</summary>
    Private Shared Function Tasks(run As ProgramRun, folder As String) As String()
        ' Reads outlook.xml after the run, so dates appear as SetDate writes them: a symbol date
        ' without a time, such as 3/2/2027, becomes 2027-03-02T00:00.
        Return run.Store().Elements("folder").Single(Function(f) f.@name = folder).Elements("task").
            Select(Function(t) $"{t.@subject}, {t.@startdate}, {t.@duedate}, {t.@percentcomplete}").ToArray()
    End Function

    <Fact>
    Public Sub Opt5_makes_a_task_of_each_line_with_symbols_in_the_picked_folder()
        Dim run = Export("x",
"line 1
  cell 8 = No symbols
line 2
  cell 3 = Other column
  cell 8 = Pour
  percent = 50
  symbol 3/2/2027 1 1 2
  symbol 3/5/2027 2
")

        Assert.Equal({"Pour, 2027-03-02T00:00, 2027-03-05T00:00, 50"}, Tasks(run, "Projects"))
        Assert.Empty(Tasks(run, "Tasks"))
        Assert.Equal({"OlExport"}, run.Boxes)
    End Sub

    <Fact>
    Public Sub Opt5_S_joins_the_outline_levels_and_leaves_out_lines_without_dates()
        Dim run = Export("S",
"line 1
  cell 8 = Build
line 2
  cell 8 = Foundation
  outline = 2
line 3
  cell 8 = Pour
  outline = 3
  percent = 40
  symbol 3/2/2027 1 1 2
  symbol 3/5/2027 2
line 4
  cell 8 = Cure
  outline = 3
  symbol 3/9/2027 2
", <outlook><pick folder="Tasks"/><folder name="Tasks" default="13"/></outlook>)

        ' The picked folder is the default Tasks folder itself, where the tasks stay.
        Assert.Equal({"Build : Foundation : Pour, 2027-03-02T00:00, 2027-03-05T00:00, 40",
                      "Build : Foundation : Cure, 2027-03-09T00:00, 2027-03-09T00:00, 0"}, Tasks(run, "Tasks"))
        Assert.Equal({"OlExport"}, run.Boxes)
    End Sub

    <Fact>
    Public Sub Opt5_takes_a_path_without_quotes_too()
        Dim run = Export("x",
"line 1
  cell 8 = Pour
  symbol 3/2/2027 2
", quote:="")

        Assert.Equal({"Pour, 2027-03-02T00:00, 2027-03-02T00:00, 0"}, Tasks(run, "Projects"))
        Assert.Equal({"OlExport"}, run.Boxes)
    End Sub

    <Theory>
    <InlineData("x")>
    <InlineData("S")>
    Public Sub A_percent_outside_0_to_100_is_written_as_0(form As String)
        Dim run = Export(form,
"line 1
  cell 8 = Over
  percent = 150
  symbol 3/2/2027 2
")

        Assert.Equal({"Over, 2027-03-02T00:00, 2027-03-02T00:00, 0"}, Tasks(run, "Projects"))
    End Sub

End Class
