' The program's message boxes are answered by window title on the one X display, so the runs go one
' at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One run of the built program as a user starts it: mono in a new folder that holds the test's
''' outlook.xml, on the X display of the test run (xvfb-run), each message box answered OK with
''' xdotool. Output is what the scheduling stand-in printed.
''' </summary>
Public Class ProgramRun
    Private Shared ReadOnly Executable As String = GetType(ProgramRun).Assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)().Single(Function(a) a.Key = "Program").Value

    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("olimport").FullName
    Public ReadOnly Output As String
    ''' <summary>The titles of the message boxes, in the order they showed.</summary>
    Public ReadOnly Boxes As New List(Of String)

    Public Sub New(store As XElement, arguments As String(), Optional dateFormat As String = "0", Optional language As String = "en_US.UTF-8")
        store.Save(Path.Combine(Folder, "outlook.xml"))
        Dim start As New ProcessStartInfo("mono") With {.WorkingDirectory = Folder, .RedirectStandardOutput = True}
        start.ArgumentList.Add(Executable)
        For Each argument In arguments
            start.ArgumentList.Add(argument)
        Next
        start.Environment("SCHEDULE_DATE_FORMAT") = dateFormat
        start.Environment("LANG") = language
        Dim answered As New HashSet(Of String)
        Using program = Process.Start(start)
            Dim reading = program.StandardOutput.ReadToEndAsync()
            Dim deadline = Date.Now.AddSeconds(60)
            Do Until program.WaitForExit(300)
                If Date.Now > deadline Then program.Kill()
                For Each window In Xdotool("search", "--onlyvisible", "--name", "^(Error|OlExport)$").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    If answered.Add(window) Then Boxes.Add(Xdotool("getwindowname", window).Trim())
                    Xdotool("key", "--window", window, "Return")
                Next
            Loop
            Assert.Equal(0, program.ExitCode)
            Output = reading.Result
        End Using
    End Sub

    Private Shared Function Xdotool(ParamArray arguments() As String) As String
        Dim start As New ProcessStartInfo("xdotool", arguments) With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        Using tool = Process.Start(start)
            Dim text = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>A setting's value, or Nothing where the program made none.</summary>
    Public Function Setting(name As String) As String
        Dim prefix = "setting " & name & " = "
        Return Output.Split(vbLf).Where(Function(text) text.StartsWith(prefix)).Select(Function(text) text.Substring(prefix.Length)).SingleOrDefault()
    End Function

    ''' <summary>The schedule's lines, each with what stands under it.</summary>
    Public Function Lines() As String()
        Return Regex.Split(Output, "^(?=line )", RegexOptions.Multiline).Where(Function(text) text.StartsWith("line ")).ToArray()
    End Function

    ''' <summary>outlook.xml as the run left it.</summary>
    Public Function Store() As XElement
        Return XElement.Load(Path.Combine(Folder, "outlook.xml"))
    End Function
End Class
