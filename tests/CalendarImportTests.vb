''' <summary>Importing Outlook appointments into a new schedule: opt4 DATE DATE.</summary>
Public Class CalendarImportTests

    Private Shared Function CalendarStore(ParamArray appointments() As XElement) As XElement
        Return <outlook>
                   <folder name="Calendar" default="9"><%= appointments %></folder>
               </outlook>
    End Function

    ''' <summary>The date of each line's first symbol, its start.</summary>
    Private Shared Function Starts(run As ProgramRun) As String
        Return String.Join(" ", run.Lines().Select(Function(line) Regex.Match(line, "symbol (\S+)").Groups(1).Value))
    End Function

    <Fact>
    Public Sub Opt4_imports_the_window_with_each_occurrence_of_a_series_on_a_line()
        Dim store = CalendarStore(
            <appointment subject="Site review" location="Trailer" start="2027-03-02T09:00" end="2027-03-02T10:30" body="Bring the plans."/>,
            <appointment subject="Inspection" start="2027-03-15" end="2027-03-16" alldayevent="true" body="City inspector."/>,
            <appointment subject="Crew" start="2027-03-03T07:30" end="2027-03-03T08:15" body="Weekly.">
                <recurrence type="1" interval="1" dayofweekmask="8" patternstartdate="2027-03-03" patternenddate="2027-03-17"/>
            </appointment>)

        Dim run As New ProgramRun(store, {"/d", "opt4", "03/01/2027", "03/31/2027"})

        Dim crew = Function(day As Integer) $"line {day \ 7 + 3}
  cell 4 = Crew
  symbol 3/{day}/2027 5 3 2
    symbolhour = 7
    symbolminute = 30
  symbol 3/{day}/2027 6
    symbolhour = 8
    symbolminute = 15
    symbolnotes = Appointment Body: Weekly.
"
        Assert.Equal({
"line 1
  cell 4 = Site review (Trailer)
  symbol 3/2/2027 5 3 2
    symbolhour = 9
    symbolminute = 0
  symbol 3/2/2027 6
    symbolhour = 10
    symbolminute = 30
    symbolnotes = Appointment Body: Bring the plans.
",
"line 2
  cell 4 = Inspection
  symbol 3/15/2027 5 3 2
  symbol 3/16/2027 6
    symbolnotes = Appointment Body: City inspector.
", crew(3), crew(10), crew(17)}, run.Lines())
        Assert.Equal("3/1/2027 3/31/2027", run.Setting("startandenddates"))
    End Sub

    <Theory>
    <InlineData("<recurrence type='0' interval='2' patternstartdate='2027-03-29' patternenddate='2027-04-04'/>", "2027-03-29", "03/01/2027", "04/30/2027", "3/29/2027 3/31/2027 4/2/2027 4/4/2027")>
    <InlineData("<recurrence type='0' interval='1' patternstartdate='2027-03-01' patternenddate='2027-03-03'>
                     <exception originaldate='2027-03-02T09:00' deleted='true'/>
                 </recurrence>", "2027-03-01", "03/01/2027", "03/31/2027", "3/1/2027 3/3/2027")>
    <InlineData("<recurrence type='1' interval='2' dayofweekmask='66' patternstartdate='2027-03-01' patternenddate='2027-04-30'/>", "2027-03-01", "03/01/2027", "03/20/2027", "3/1/2027 3/6/2027 3/15/2027 3/20/2027")>
    <InlineData("<recurrence type='2' interval='1' dayofmonth='15' patternstartdate='2027-01-15' patternenddate='2027-04-15'>
                     <exception originaldate='2027-02-15' deleted='true'/>
                     <exception originaldate='2027-03-15' deleted='false'/>
                 </recurrence>", "2027-01-15", "02/01/2027", "12/31/2027", "3/15/2027 4/15/2027")>
    <InlineData("<recurrence type='2' interval='1' dayofmonth='31' patternstartdate='2027-01-31' patternenddate='2027-12-31'/>", "2027-01-31", "01/01/2027", "04/30/2027", "1/31/2027 2/28/2027 3/31/2027 4/30/2027")>
    <InlineData("<recurrence type='3' interval='1' dayofweekmask='4' instance='2' patternstartdate='2027-03-09' patternenddate='2027-12-31'/>", "2027-03-09", "03/01/2027", "04/30/2027", "3/9/2027 4/13/2027")>
    <InlineData("<recurrence type='3' interval='1' dayofweekmask='32' instance='5' patternstartdate='2027-01-29' patternenddate='2027-12-31'/>", "2027-01-29", "01/01/2027", "03/31/2027", "1/29/2027 2/26/2027 3/26/2027")>
    <InlineData("<recurrence type='5' interval='12' monthofyear='3' dayofmonth='10' patternstartdate='2027-03-10' patternenddate='2030-12-31'/>", "2027-03-10", "03/01/2027", "03/10/2028", "3/10/2027 3/10/2028")>
    <InlineData("<recurrence type='6' interval='12' dayofweekmask='2' instance='1' monthofyear='3' patternstartdate='2027-03-01' patternenddate='2030-12-31'/>", "2027-03-01", "03/01/2027", "12/31/2028", "3/1/2027 3/6/2028")>
    <InlineData("<recurrence type='6' interval='12' dayofweekmask='2' instance='5' monthofyear='5' patternstartdate='2027-05-31' patternenddate='2030-12-31'/>", "2027-05-31", "05/01/2027", "12/31/2029", "5/31/2027 5/29/2028 5/28/2029")>
    Public Sub Each_recurrence_type_keeps_the_occurrences_inside_the_window_and_the_pattern(recurrence As String, first As String, windowStart As String, windowEnd As String, expected As String)
        Dim store = CalendarStore(<appointment subject="Series" start=<%= first & "T09:00" %> end=<%= first & "T10:00" %>><%= XElement.Parse(recurrence) %></appointment>)

        Dim run As New ProgramRun(store, {"/d", "opt4", windowStart, windowEnd})

        Assert.Equal(expected, Starts(run))
    End Sub

    <Fact>
    Public Sub Appointments_that_start_before_the_window_or_end_after_it_are_left_out()
        Dim store = CalendarStore(
            <appointment subject="Starts before" start="2027-02-28T23:00" end="2027-03-01T01:00"/>,
            <appointment subject="Whole window" start="2027-03-01T00:00" end="2027-03-31T23:00"/>,
            <appointment subject="Ends after" start="2027-03-31T23:00" end="2027-04-01T01:00"/>)

        Dim run As New ProgramRun(store, {"/d", "opt4", "03/01/2027", "03/31/2027"})

        Assert.Contains("cell 4 = Whole window", Assert.Single(run.Lines()))
    End Sub

    <Theory>
    <InlineData("03/01/2027", "03/02/2027", "daily 4", "hourly 2")>
    <InlineData("03/01/2027", "03/15/2027", "daily 4", Nothing)>
    <InlineData("03/01/2027", "05/19/2027", "daily 2", "daily 1")>
    <InlineData("03/01/2027", "08/27/2027", "weekly 1", Nothing)>
    <InlineData("03/01/2027", "08/28/2027", Nothing, Nothing)>
    <InlineData("12/31/2027", "01/01/2028", "none 0", "none 0")>
    Public Sub The_date_headings_follow_the_window_span(windowStart As String, windowEnd As String, heading3 As String, heading4 As String)
        Dim run As New ProgramRun(CalendarStore(<appointment subject="Any" start="2020-01-01T09:00" end="2020-01-01T10:00"/>), {"/d", "opt4", windowStart, windowEnd})

        Assert.Equal(heading3, run.Setting("dateheading 3"))
        Assert.Equal(heading4, run.Setting("dateheading 4"))
    End Sub

    <Fact>
    Public Sub A_folder_without_appointments_shows_a_message_and_the_picker_again()
        Dim store = <outlook>
                        <pick folder="Tasks"/>
                        <pick folder="Calendar"/>
                        <folder name="Tasks"><task subject="Not an appointment" duedate="2027-03-12"/></folder>
                        <folder name="Calendar"><appointment subject="Found" start="2027-03-02T09:00" end="2027-03-02T10:00"/></folder>
                    </outlook>

        Dim run As New ProgramRun(store, {"opt4", "03/01/2027", "03/31/2027"})

        Assert.Equal({"Error"}, run.Boxes)
        Assert.Contains("cell 4 = Found", Assert.Single(run.Lines()))
    End Sub

End Class
