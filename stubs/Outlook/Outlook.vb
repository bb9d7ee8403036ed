' Stand-in for Outlook and its interop assembly, Microsoft.Office.Interop.Outlook: these machines
' have no Outlook. It holds only the types and members that the program names, with Outlook's
' numbers for the enums. Its data is a store file that the user writes, outlook.xml in the
' working directory:
'
'   <outlook>
'     <pick folder="Tasks" />                  the user's answers to the folder picker, in order
'     <folder name="Tasks" default="13">       a default folder carries its number (13, 9)
'       <task subject="Plan" startdate="2027-03-01" duedate="2027-03-12" status="1"
'             percentcomplete="40" importance="2" owner="Ann" />
'     </folder>
'     <folder name="Calendar" default="9">
'       <appointment subject="Review" location="Room 4" start="2027-03-02T09:00"
'                    end="2027-03-02T10:30" alldayevent="false" body="Slides">
'         <recurrence type="1" interval="1" dayofweekmask="8" dayofmonth="0" monthofyear="0"
'                     instance="0" patternstartdate="2027-03-02" patternenddate="2027-06-30">
'           <exception originaldate="2027-03-16" deleted="true" />
'         </recurrence>
'       </appointment>
'     </folder>
'   </outlook>
'
' Attributes are the properties' names in lower case; dates are written yyyy-MM-ddTHH:mm, and an
' unset date reads as Outlook's "none", 1/1/4501.

Public Enum OlObjectClass
    olAppointment = 26
    olTask = 48
End Enum

Public Enum OlDefaultFolders
    olFolderCalendar = 9
    olFolderTasks = 13
End Enum

Public Enum OlItemType
    olTaskItem = 3
End Enum

Public Enum OlTaskStatus
    olTaskComplete = 2
End Enum

Public Enum OlImportance
    olImportanceLow = 0
    olImportanceNormal = 1
    olImportanceHigh = 2
End Enum

''' <summary>
''' The store file, read when Outlook is started and written back when a task is saved or moved.
''' </summary>
Friend Class StoreFile
    Public Shared ReadOnly NoDate As Date = #1/1/4501#
    Public ReadOnly Document As New XmlDocument()
    Private ReadOnly path As String = IO.Path.GetFullPath("outlook.xml")

    Public Sub New()
        Document.Load(path)
    End Sub

    Public Sub Save()
        Document.Save(path)
    End Sub

    ''' <summary>The folder whose attribute has the value, or Nothing.</summary>
    Public Function Folder(attribute As String, value As String) As Folder
        For Each node As XmlElement In Document.SelectNodes("/outlook/folder")
            If node.GetAttribute(attribute) = value Then Return New Folder(Me, node)
        Next
        Return Nothing
    End Function

    Public Shared Function Number(node As XmlElement, name As String, Optional unset As Integer = 0) As Integer
        Return If(node.HasAttribute(name), Integer.Parse(node.GetAttribute(name), CultureInfo.InvariantCulture), unset)
    End Function

    Public Shared Function DateOf(node As XmlElement, name As String) As Date
        Return If(node.HasAttribute(name), Date.Parse(node.GetAttribute(name), CultureInfo.InvariantCulture), NoDate)
    End Function

    Public Shared Sub SetDate(node As XmlElement, name As String, value As Date)
        If value = NoDate Then
            node.RemoveAttribute(name)
        Else
            node.SetAttribute(name, value.ToString("yyyy-MM-ddTHH:mm", CultureInfo.InvariantCulture))
        End If
    End Sub
End Class

Public Class Application
    Private ReadOnly store As New StoreFile()

    Public Function GetNamespace(Type As String) As [NameSpace]
        Return New [NameSpace](store)
    End Function

    ''' <summary>A new task, in no folder until it is saved.</summary>
    Public Function CreateItem(ItemType As OlItemType) As Object
        Return New TaskItem(store, store.Document.CreateElement("task"))
    End Function

    ''' <summary>Named only by the module that nothing calls; the stand-in has no windows.</summary>
    Public Function ActiveExplorer() As Object
        Return Nothing
    End Function
End Class

<ProgId("Outlook.Application")>
Public Class ApplicationClass
    Inherits Application
End Class

Public Class [NameSpace]
    Private ReadOnly store As StoreFile
    Private picked As Integer

    Friend Sub New(store As StoreFile)
        Me.store = store
    End Sub

    ''' <summary>
    ''' Stands for the user's answer to Outlook's folder picker: the folders named in the store's
    ''' pick list, one a call in order, then Nothing, as a cancelled picker returns.
    ''' </summary>
    Public Function PickFolder() As Folder
        Dim picks As XmlNodeList = store.Document.SelectNodes("/outlook/pick")
        If picked = picks.Count Then Return Nothing
        picked += 1
        Return store.Folder("name", CType(picks(picked - 1), XmlElement).GetAttribute("folder"))
    End Function

    Public Function GetDefaultFolder(FolderType As OlDefaultFolders) As Folder
        Return store.Folder("default", CInt(FolderType).ToString())
    End Function
End Class

Public Class Folder
    Private ReadOnly store As StoreFile
    Friend ReadOnly Node As XmlElement

    Friend Sub New(store As StoreFile, node As XmlElement)
        Me.store = store
        Me.Node = node
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Node.GetAttribute("name")
        End Get
    End Property

    Public ReadOnly Property Items As Items
        Get
            Dim list As New Items()
            For Each item As XmlElement In Node.SelectNodes("task|appointment")
                list.Add(If(item.Name = "task", New TaskItem(store, item), CObj(New AppointmentItem(item))))
            Next
            Return list
        End Get
    End Property
End Class

''' <summary>A folder's items, or a pattern's exceptions: Item counts from 1.</summary>
Public Class Items
    Implements IEnumerable
    Private ReadOnly list As New List(Of Object)

    Friend Sub Add(item As Object)
        list.Add(item)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return list.Count
        End Get
    End Property

    Public Function Item(Index As Object) As Object
        Return list(CInt(Index) - 1)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return list.GetEnumerator()
    End Function
End Class

Public Class TaskItem
    Private ReadOnly store As StoreFile
    Private ReadOnly node As XmlElement

    Public ReadOnly Property [Class] As OlObjectClass = OlObjectClass.olTask
    Public Property Subject As String
    Public Property StartDate As Date
    Public Property DueDate As Date
    Public Property PercentComplete As Integer
    Public ReadOnly Property Status As OlTaskStatus
    Public ReadOnly Property Importance As OlImportance
    Public ReadOnly Property DateCompleted As Date
    Public ReadOnly Property Body As String
    Public ReadOnly Property Owner As String
    Public ReadOnly Property Categories As String
    Public ReadOnly Property BillingInformation As String
    Public ReadOnly Property TotalWork As Integer
    Public ReadOnly Property ActualWork As Integer

    Friend Sub New(store As StoreFile, node As XmlElement)
        Me.store = store
        Me.node = node
        Subject = node.GetAttribute("subject")
        StartDate = StoreFile.DateOf(node, "startdate")
        DueDate = StoreFile.DateOf(node, "duedate")
        PercentComplete = StoreFile.Number(node, "percentcomplete")
        Status = StoreFile.Number(node, "status")
        Importance = StoreFile.Number(node, "importance", OlImportance.olImportanceNormal)
        DateCompleted = StoreFile.DateOf(node, "datecompleted")
        Body = node.GetAttribute("body")
        Owner = node.GetAttribute("owner")
        Categories = node.GetAttribute("categories")
        BillingInformation = node.GetAttribute("billinginformation")
        TotalWork = StoreFile.Number(node, "totalwork")
        ActualWork = StoreFile.Number(node, "actualwork")
    End Sub

    ''' <summary>
    ''' Writes the properties that can be set; a new task goes into the default Tasks folder.
    ''' </summary>
    Public Sub Save()
        If node.ParentNode Is Nothing Then store.Folder("default", "13").Node.AppendChild(node)
        node.SetAttribute("subject", Subject)
        StoreFile.SetDate(node, "startdate", StartDate)
        StoreFile.SetDate(node, "duedate", DueDate)
        node.SetAttribute("percentcomplete", PercentComplete.ToString(CultureInfo.InvariantCulture))
        store.Save()
    End Sub

    Public Function Move(DestFldr As Folder) As Object
        DestFldr.Node.AppendChild(node)
        store.Save()
        Return Me
    End Function
End Class

Public Class AppointmentItem
    Private ReadOnly node As XmlElement

    Public ReadOnly Property [Class] As OlObjectClass = OlObjectClass.olAppointment
    Public ReadOnly Property Subject As String
    Public ReadOnly Property Location As String
    Public ReadOnly Property Body As String
    Public ReadOnly Property Start As Date
    Public ReadOnly Property [End] As Date
    Public ReadOnly Property AllDayEvent As Boolean

    Friend Sub New(node As XmlElement)
        Me.node = node
        Subject = node.GetAttribute("subject")
        Location = node.GetAttribute("location")
        Body = node.GetAttribute("body")
        Start = StoreFile.DateOf(node, "start")
        [End] = StoreFile.DateOf(node, "end")
        AllDayEvent = node.GetAttribute("alldayevent") = "true"
    End Sub

    ''' <summary>Minutes from Start to End.</summary>
    Public ReadOnly Property Duration As Integer
        Get
            Return CInt([End].Subtract(Start).TotalMinutes)
        End Get
    End Property

    Public ReadOnly Property IsRecurring As Boolean
        Get
            Return node("recurrence") IsNot Nothing
        End Get
    End Property

    Public Function GetRecurrencePattern() As RecurrencePattern
        Return New RecurrencePattern(node("recurrence"))
    End Function
End Class

Public Class RecurrencePattern
    Public ReadOnly Property RecurrenceType As Integer
    Public ReadOnly Property Interval As Integer
    Public ReadOnly Property DayOfWeekMask As Integer
    Public ReadOnly Property DayOfMonth As Integer
    Public ReadOnly Property MonthOfYear As Integer
    Public ReadOnly Property Instance As Integer
    Public ReadOnly Property PatternStartDate As Date
    Public ReadOnly Property PatternEndDate As Date
    Public ReadOnly Property Exceptions As New Items()

    Friend Sub New(node As XmlElement)
        RecurrenceType = StoreFile.Number(node, "type")
        Interval = StoreFile.Number(node, "interval")
        DayOfWeekMask = StoreFile.Number(node, "dayofweekmask")
        DayOfMonth = StoreFile.Number(node, "dayofmonth")
        MonthOfYear = StoreFile.Number(node, "monthofyear")
        Instance = StoreFile.Number(node, "instance")
        PatternStartDate = StoreFile.DateOf(node, "patternstartdate")
        PatternEndDate = StoreFile.DateOf(node, "patternenddate")
        For Each exception As XmlElement In node.SelectNodes("exception")
            Exceptions.Add(New Exception(exception))
        Next
    End Sub
End Class

''' <summary>An occurrence of a series that was changed or deleted.</summary>
Public Class Exception
    Public ReadOnly Property Deleted As Boolean
    Public ReadOnly Property OriginalDate As Date

    Friend Sub New(node As XmlElement)
        Deleted = node.GetAttribute("deleted") = "true"
        OriginalDate = StoreFile.DateOf(node, "originaldate")
    End Sub
End Class
