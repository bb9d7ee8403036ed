' Stand-in for Visual Basic's GetObject(PathName), built into the program where it is not built on
' Windows: Mono's runtime binds a path through Marshal.BindToMoniker, which it does not implement.
' As a file moniker does, it makes the object that the file belongs to, the scheduling
' application, and has it load the file.
Module FileMoniker

    Function GetObject(PathName As String) As Object
        GetObject = CreateObject("Milestones")
        GetObject.LoadSchedule(PathName)
    End Function

End Module
