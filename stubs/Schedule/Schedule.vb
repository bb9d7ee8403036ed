' Stand-in for the scheduling application that the program drives late-bound, started with
' CreateObject by its ProgId: these machines don't have it. It keeps one schedule in memory, with
' only the members that the program calls, and keepscheduleopen writes the schedule as plain text
' to standard output. The same text, saved to a file, loads back as a schedule (LoadSchedule):
'
'   setting columnproperty 4 columnheadingline1 = Appointment
'   setting startandenddates = 3/1/2027 3/31/2027
'   line 1
'     cell 4 = Review (Room 4)
'     percent = 40
'     outline = 2
'     symbol 3/2/2027 5 3 2
'       symbolhour = 9
'       symbolnotes = Appointment Body: first line
'       | second line
'
' A "| " line carries on the value above it after a line break. A symbol has its date and the
' type and arguments it was added with. Dates are text in the date format that the application
' reports, set by the environment variable SCHEDULE_DATE_FORMAT: "0" month/day/year (the
' default), "1" day/month/year, "2" year/month/day.

<ProgId("Milestones")>
Public Class ScheduleApplication
    Private ReadOnly settings As New SortedDictionary(Of String, String)
    Private ReadOnly lines As New SortedDictionary(Of Integer, ScheduleLine)

    Private Class ScheduleLine
        ' Cells ("cell 4"), percent complete ("percent") and outline level ("outline").
        Public ReadOnly Values As New Dictionary(Of String, String)
        Public Symbols As New List(Of Symbol)
    End Class

    Private Class Symbol
        Public DateText, Arguments As String
        Public ReadOnly Properties As New Dictionary(Of String, String)
    End Class

    Private Function Line(index As Object) As ScheduleLine
        If Not lines.ContainsKey(CInt(index)) Then lines(CInt(index)) = New ScheduleLine()
        Return lines(CInt(index))
    End Function

    Private Function Value(index As Object, key As String, unset As String) As String
        Dim text As String = Nothing
        Return If(Line(index).Values.TryGetValue(key, text), text, unset)
    End Function

    Private Sub Setting(key As String, ParamArray values() As Object)
        settings(key) = String.Join(" ", values)
    End Sub

    Private Shared Function DateFormat() As String
        Return If(Environment.GetEnvironmentVariable("SCHEDULE_DATE_FORMAT"), "0")
    End Function

    Private Shared Function ParseDate(text As String) As Date
        Dim pattern As String = {"M/d/yyyy", "d/M/yyyy", "yyyy/M/d"}(CInt(DateFormat()))
        Return Date.ParseExact(text, pattern, CultureInfo.InvariantCulture)
    End Function

    ' The window, the status bar and the display are not shown.
    Public Sub Activate()
    End Sub

    Public Sub refresh()
    End Sub

    Public Sub setstatusmessage(message As String)
    End Sub

    Public Function GetMilestonesDateFormatString() As String
        Return DateFormat()
    End Function

    Public Function getcurrentdate() As Date
        Return Date.Today
    End Function

    Public Sub template(name As String)
        Setting("template", name)
    End Sub

    Public Sub use20columns()
        Setting("columns", 20)
    End Sub

    Public Sub setlinesperpage(count As Integer)
        Setting("linesperpage", count)
    End Sub

    Public Sub setlegendheight(height As Integer)
        Setting("legendheight", height)
    End Sub

    Public Sub setschedulegridlinesandshades(index As Integer, ParamArray values() As Object)
        Setting("schedulegridlinesandshades " & index, values)
    End Sub

    Public Sub setcolumnproperty(column As Integer, name As String, text As String)
        Setting("columnproperty " & column & " " & name, text)
    End Sub

    Public Sub setdateheading(heading As Integer, kind As String, count As Integer)
        Setting("dateheading " & heading, kind, count)
    End Sub

    Public Sub setfontsize(index As Integer, size As Integer)
        Setting("fontsize " & index, size)
    End Sub

    Public Sub setstartandenddates(startdate As String, enddate As String)
        Setting("startandenddates", startdate, enddate)
    End Sub

    Public Sub sorttasksbycolumn(ParamArray values() As Object)
        Setting("sorttasksbycolumn", values)
    End Sub

    Public Sub setmiscproperty(name As String, text As Object)
        Setting("miscproperty " & name, text)
    End Sub

    Public Sub setcurrentpage(page As Integer)
        Setting("currentpage", page)
    End Sub

    Public Sub putcell(index As Integer, column As Integer, text As Object)
        Line(index).Values("cell " & column) = CStr(text)
    End Sub

    Public Sub setpercentcomplete(index As Integer, percent As Integer)
        Line(index).Values("percent") = CStr(percent)
    End Sub

    Public Sub addsymbol(index As Integer, symboldate As String, ParamArray arguments() As Object)
        Line(index).Symbols.Add(New Symbol With {.DateText = symboldate, .Arguments = String.Join(" ", arguments)})
    End Sub

    ''' <summary>Symbols count from 1, in the order they stand on the line.</summary>
    Public Sub setsymbolproperty(index As Integer, symbolindex As Integer, name As String, text As Object)
        Line(index).Symbols(symbolindex - 1).Properties(name) = CStr(text)
    End Sub

    ''' <summary>Puts the line's symbols in date order; symbols on the same date keep theirs.</summary>
    Public Sub sortsymbols(index As Integer)
        Line(index).Symbols = Line(index).Symbols.OrderBy(Function(s) ParseDate(s.DateText)).ToList()
    End Sub

    Public Function getlastusedline() As Integer
        Return If(lines.Count = 0, 0, lines.Keys.Last())
    End Function

    Public Function getnumberoflines() As Integer
        Return getlastusedline()
    End Function

    Public Function getnumberofsymbolsinlinestring(index As Integer) As Integer
        Return Line(index).Symbols.Count
    End Function

    ''' <summary>The date of the line's first symbol, "" for a line without symbols.</summary>
    Public Function gettaskstartdate(index As Integer) As String
        Return If(Line(index).Symbols.Count = 0, "", Line(index).Symbols.First().DateText)
    End Function

    ''' <summary>The date of the line's last symbol, "" for a line without symbols.</summary>
    Public Function gettaskenddate(index As Integer) As String
        Return If(Line(index).Symbols.Count = 0, "", Line(index).Symbols.Last().DateText)
    End Function

    Public Function getpercentcomplete(index As Integer) As Integer
        Return CInt(Value(index, "percent", "0"))
    End Function

    Public Function getcelltext(index As Integer, column As Integer) As String
        Return Value(index, "cell " & column, "")
    End Function

    Public Function getoutlinelevelstring(index As Integer) As String
        Return Value(index, "outline", "1")
    End Function

    ''' <summary>Loads a schedule file, in the text that keepscheduleopen writes.</summary>
    Public Sub LoadSchedule(path As String)
        Dim values As IDictionary(Of String, String) = settings
        Dim current As ScheduleLine = Nothing
        Dim key As String = Nothing
        For Each row As String In IO.File.ReadAllLines(path)
            Dim entry As String = row.Trim()
            Dim equals As Integer = entry.IndexOf(" =")
            If entry = "|" OrElse entry.StartsWith("| ") Then
                values(key) &= vbCrLf & Mid(entry, 3)
            ElseIf entry.StartsWith("line ") Then
                current = Line(entry.Substring(5))
                values = current.Values
            ElseIf entry.StartsWith("symbol ") Then
                Dim parts() As String = (entry.Substring(7) & " ").Split(New Char() {" "c}, 2)
                Dim symbol As New Symbol With {.DateText = parts(0), .Arguments = parts(1).Trim()}
                current.Symbols.Add(symbol)
                values = symbol.Properties
            ElseIf equals > 0 Then
                key = entry.Substring(0, equals)
                If key.StartsWith("setting ") Then key = key.Substring(8)
                values(key) = Mid(entry, equals + 4)
            End If
        Next
    End Sub

    ''' <summary>Writes the schedule to standard output.</summary>
    Public Sub keepscheduleopen()
        For Each entry In settings
            WriteValue("", "setting " & entry.Key, entry.Value)
        Next
        For Each entry In lines
            Console.WriteLine("line " & entry.Key)
            For Each item In entry.Value.Values
                WriteValue("  ", item.Key, item.Value)
            Next
            For Each symbol In entry.Value.Symbols
                Console.WriteLine(("  symbol " & symbol.DateText & " " & symbol.Arguments).TrimEnd())
                For Each item In symbol.Properties
                    WriteValue("    ", item.Key, item.Value)
                Next
            Next
        Next
    End Sub

    Private Shared Sub WriteValue(indent As String, key As String, text As String)
        Dim parts() As String = text.Replace(vbCrLf, vbLf).Split(ChrW(10))
        Console.WriteLine(indent & key & " = " & parts(0))
        For Each part In parts.Skip(1)
            Console.WriteLine(indent & If(part = "", "|", "| " & part))
        Next
    End Sub
End Class
