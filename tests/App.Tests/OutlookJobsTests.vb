Imports InTheHand.AdoceNet
Imports InTheHand.PocketOutlook

Namespace Aufgaben
''' <summary>The jobs of Form1 and pOutlook that go through Pocket Outlook, the Today screen or the Help menu.</summary>
Public Class OutlookJobsTests
    ''' <summary>A first start's folder whose Pocket Outlook store holds these tasks: subject, days from today (Nothing: no start date), body.</summary>
    Private Shared Sub Tasks(ByVal ParamArray tasks As Object()())
        ' Emptying the folder and store first makes these tasks the only ones, so Tasks() with no
        ' arguments leaves an empty store.
        AppRun.Clean()
        Dim ol As New OutlookApplication
        For Each t In tasks
            Dim task = ol.CreateTask()
            task.Subject = t(0)
            ' A Nothing offset skips StartDate. Passed to AddDays, Nothing would count as zero and
            ' date the task today.
            If t(1) IsNot Nothing Then task.StartDate = Today.AddDays(t(1))
            task.Body = t(2)
            task.Save()
        Next
    End Sub

    ''' <summary>The store's tasks as "subject|body", by subject.</summary>
    Private Shared Function StoreTasks() As String
        ' Sorting by subject makes the string independent of the store's order. For example, tasks
        ' added as B then A give "A|a,B|b".
        Return String.Join(",", New OutlookApplication().Tasks.Items.Cast(Of Task)().OrderBy(Function(t) t.Subject).Select(Function(t) t.Subject & "|" & t.Body))
    End Function

    ''' <summary>The current (False) or archived (True) records as "date|subject|body".</summary>
    Private Shared Function Records(ByVal archived As Boolean) As String
        Dim db As New Connection, rs As New Recordset, result As New List(Of String)
        db.Open(apath() & "aufgaben.cdb")
        ' The Boolean concatenates into the WHERE clause as True or False. The date order puts the
        ' oldest record first in the result.
        rs.Open("SELECT * FROM [Aufgaben] WHERE [archiv] = " & archived & " ORDER BY [datum] ASC", db, 3)
        ' Positions run from 1 through Count, and each one is set before its fields are read.
        For i = 1 To rs.Count
            rs.AbsolutePosition = i
            ' ShortDate formatting lets the text equal AppRun.Day(n) in the expected strings.
            result.Add(FormatDateTime(rs.Fields.Item("datum").Value, DateFormat.ShortDate) & "|" & rs.Fields.Item("subject").Value & "|" & rs.Fields.Item("body").Value.ToString())
        Next
        db.Close()
        Return String.Join(",", result)
    End Function

    ''' <summary>
    ''' Adds one record dated the given number of days from today, with the archive flag and no
    ''' body. The program must have started once so that aufgaben.cdb exists.
    ''' </summary>
    Private Shared Sub AddRecord(ByVal subject As String, ByVal offset As Integer, ByVal archived As Boolean)
        Dim db As New Connection, rs As New Recordset
        db.Open(apath() & "aufgaben.cdb")
        rs.Open("SELECT * FROM [Aufgaben]", db, 3)
        rs.AddNew()
        rs.Fields.Item("datum").Value = AppRun.Day(offset)
        rs.Fields.Item("subject").Value = subject
        rs.Fields.Item("archiv").Value = archived
        rs.Update()
        db.Close()
    End Sub

    ''' <summary>Opens the "Outlook" tab.</summary>
    Private Shared Function Outlook(ByVal r As AppRun) As ListView
        ' Index 2 is the third tab. ListView3 is handed back only after the wait.
        r.Form.TabControl1.SelectedIndex = 2
        r.Wait(100)
        Return r.Form.ListView3
    End Function

    <Fact>
    Public Sub OutlookTabListsThreeTasksByStartDateShowsTheBodyAndSavesItByTheButton()
        ' The four tasks go in out of date order: five days ahead, undated, tomorrow and today.
        Tasks({"Später", 5, "b5"}, {"Ohne", Nothing, "b0"}, {"Morgen", 1, "b1"}, {"Heute", 0, "bh"})
        AppRun.Start(
            Sub(r)
                Dim f = r.Form
                ' Only three rows show: the undated task first with an empty date, then today and
                ' tomorrow. The task five days out stays off, and every row ends in 4.
                Assert.Equal({"|Ohne|4", AppRun.Day(0) & "|Heute|4", AppRun.Day(1) & "|Morgen|4"}, AppRun.Rows(Outlook(r)))
                ' Before any row is picked, TextBox5 shows the first row's body.
                Assert.Equal("b0", f.TextBox5.Text)
                AppRun.SelectRow(r, f.ListView3, 2)
                Assert.Equal("b1", f.TextBox5.Text)
                ' After MenuItem13 the save button is visible, so the edit below reaches the store
                ' through that button.
                f.MenuItem13.PerformClick()
                Assert.True(f.ToolBarButton1.Visible)
                f.TextBox5.Text = "edited"
                ' Fires OnButtonClick with ToolBarButton1 as the pressed button.
                AppRun.Raise(f.ToolBar1, "OnButtonClick", New ToolBarButtonClickEventArgs(f.ToolBarButton1))
            End Sub)
        ' Only Morgen's body changed. Später, which was never listed, stays in the store
        ' untouched.
        Assert.Equal("Heute|bh,Morgen|edited,Ohne|b0,Später|b5", StoreTasks())
    End Sub

    <Fact>
    Public Sub LoeschenDeletesTheTaskOnYesOnly()
        Tasks({"A", 0, "a"}, {"B", 1, "b"})
        Dim run = AppRun.Start(
            Sub(r)
                Dim f = r.Form
                ' Nothing is picked here, so MenuItem26 acts on the first row, A.
                Outlook(r)
                r.Answer("No")
                f.MenuItem26.PerformClick()
                Assert.Equal(2, f.ListView3.Items.Count)
                r.Answer("Yes")
                f.MenuItem26.PerformClick()
                Assert.Equal({AppRun.Day(1) & "|B|4"}, AppRun.Rows(f.ListView3))
            End Sub)
        ' Index 1 is the first question, the one answered No. Index 0 is the start's notice.
        Assert.Equal("Delete...: Would you like delete this entry?", run.Dialogs(1))
        ' Yes removed A from the store as well as from the list.
        Assert.Equal("B|b", StoreTasks())
    End Sub

    <Fact>
    Public Sub CopyKeepsTheTaskWhileMoveAndCheckingArchiveIt()
        Tasks({"B", 1, "b"}, {"C", 2, "c"}, {"D", 3, "d"})
        Dim run = AppRun.Start(
            Sub(r)
                Dim f = r.Form
                Outlook(r)
                ' MenuItem25 acts on the first row, B. It adds a current record while the store
                ' keeps B.
                f.MenuItem25.PerformClick()
                AppRun.SelectRow(r, f.ListView3, 1)
                ' Row 1 is C. MenuItem27 turns it into an archived record and removes it from the
                ' store.
                f.MenuItem27.PerformClick()
                AppRun.SelectRow(r, f.ListView3, 0)
                ' With C gone the rows are B and D, so item 1 is D. The check archives it just as
                ' the move archived C.
                f.ListView3.Items(1).Checked = True
                r.Wait(100)
                Assert.Equal({AppRun.Day(1) & "|B|4"}, AppRun.Rows(f.ListView3))
            End Sub)
        ' Only the start's share notice appears, so no job here was refused.
        Assert.StartsWith(app & ": Shareware", run.Dialogs.Single())
        Assert.Equal("B|b", StoreTasks())
        Assert.Equal(AppRun.Day(0) & "|Sample|Note-Field...," & AppRun.Day(1) & "|B|b", Records(False))
        ' Each archived record keeps its task body as its notes.
        Assert.Equal(AppRun.Day(2) & "|C|c," & AppRun.Day(3) & "|D|d", Records(True))
    End Sub

    <Fact>
    Public Sub NeuOnTheOutlookTabMakesATaskOnThePickedDateAndRefusesAFourthInShareMode()
        Tasks({"A", 0, "a"}, {"B", 1, "b"})
        Dim run = AppRun.Start(
            Sub(r)
                Dim f = r.Form
                Outlook(r)
                ' MenuItem1 opens Panel4. Button7 takes TextBox4 as the subject and opens the
                ' calendar Panel1.
                f.MenuItem1.PerformClick()
                f.TextBox4.Text = "Anruf"
                f.Button7.PerformClick()
                Assert.True(f.Panel1.Visible)
                ' Picking today plus two closes the calendar and dates the new task. It sorts
                ' third, after A (today) and B (tomorrow).
                AppRun.Raise(f.MonthCalendar1, "OnDateSelected", New DateRangeEventArgs(Today.AddDays(2), Today.AddDays(2)))
                Assert.False(f.Panel1.Visible)
                Assert.Equal(AppRun.Day(2) & "|Anruf|4", AppRun.Rows(f.ListView3)(2))
                ' With three tasks listed, a fourth Neu is refused: Panel4 stays hidden and a
                ' share notice becomes the last dialog.
                f.MenuItem1.PerformClick()
                Assert.False(f.Panel4.Visible)
            End Sub)
        Dim task = New OutlookApplication().Tasks.Items.Cast(Of Task)().Single(Function(t) t.Subject = "Anruf")
        Assert.Equal({Today.AddDays(2), Today.AddDays(2)}, {task.StartDate, task.DueDate})
        Assert.Equal(3, New OutlookApplication().Tasks.Items.Count)
        Assert.StartsWith(app & ": Shareware", run.Dialogs.Last())
        ' Neu on this tab writes only to the store. The database still holds just the sample.
        Assert.Equal(AppRun.Day(0) & "|Sample|Note-Field...", Records(False))
    End Sub

    <Fact>
    Public Sub ImportMakesEveryTaskACurrentRecordOnYesOnly()
        ' B starts yesterday and A tomorrow, so the records show that import keeps each task's
        ' date.
        Tasks({"A", 1, "a"}, {"B", -1, "b"})
        Dim run = AppRun.Start(
            Sub(r)
                r.Answer("No")
                r.Form.MenuItem18.PerformClick()
                r.Answer("Yes")
                r.Form.MenuItem18.PerformClick()
                ' Three rows: the sample plus both imported tasks.
                Assert.Equal(3, r.Form.ListView1.Items.Count)
            End Sub)
        ' The question counts the store's tasks, here two.
        Assert.Equal("Import...: Would you like import all 2 Tasks?", run.Dialogs(1))
        Assert.Equal(AppRun.Day(-1) & "|B|b," & AppRun.Day(0) & "|Sample|Note-Field...," & AppRun.Day(1) & "|A|a", Records(False))
        ' Importing leaves the tasks in the store.
        Assert.Equal("A|a,B|b", StoreTasks())
    End Sub

    <Fact>
    Public Sub RecordGoesIntoTheCalendarAllDayAndIntoTheTasks()
        ' An empty store and a first start, then a record two days out. The second start therefore
        ' lists the sample at row 0 and Zwei at row 1.
        Tasks()
        AppRun.Start()
        AddRecord("Zwei", 2, False)
        AppRun.Start(
            Sub(r)
                AppRun.SelectRow(r, r.Form.ListView1, 1)
                ' In the emptied store the appointment and the task take ids 1 and 2, in the order
                ' these menu items run.
                r.Form.MenuItem22.PerformClick()
                r.Form.MenuItem23.PerformClick()
            End Sub)
        Dim ol As New OutlookApplication
        ' This local app hides the outer app for the rest of the method.
        Dim app As Appointment = ol.GetItemFromOid(1, ItemType.Appointment)
        Assert.Equal({"Zwei", Today.AddDays(2), Today.AddDays(2), True}, {app.Subject, app.Start, app.End, app.AllDayEvent})
        Dim task As Task = ol.GetItemFromOid(2, ItemType.Task)
        Assert.Equal({"Zwei", Today.AddDays(2), Today.AddDays(2)}, {task.Subject, task.StartDate, task.DueDate})
    End Sub

    <Fact>
    Public Sub TodayPluginInShareModeShowsTheShareNoticeOnly()
        AppRun.Clean()
        ' Two dialogs: the start's notice and MenuItem4's, both share notices.
        Dim run = AppRun.Start(Sub(r) r.Form.MenuItem4.PerformClick())
        Assert.Equal(2, run.Dialogs.Count)
        Assert.All(run.Dialogs, Sub(d) Assert.StartsWith(app & ": Shareware", d))
    End Sub

    <Fact>
    Public Sub InfoShowsNameAndVersionAndPlDatDisablesMailAndInternet()
        AppRun.Clean()
        Dim enabled As Boolean() = Nothing
        Dim run = AppRun.Start(
            Sub(r)
                r.Form.MenuItem15.PerformClick()
                enabled = {r.Form.MenuItem16.Enabled, r.Form.MenuItem17.Enabled}
            End Sub)
        ' Index 1 is MenuItem15's dialog, which comes after the start's.
        Assert.Equal("Info: Daily Tasks.Net 1.3", run.Dialogs(1))
        Assert.Equal({True, True}, enabled)
        ' An empty pl.dat is enough to disable both items on the next start.
        IO.File.WriteAllText(apath() & "pl.dat", "")
        AppRun.Start(Sub(r) enabled = {r.Form.MenuItem16.Enabled, r.Form.MenuItem17.Enabled})
        Assert.Equal({False, False}, enabled)
    End Sub

    <Fact>
    Public Sub BeendenWritesTheTodayScreenWhenTaskIconIniSaysSo()
        Dim screen = apath() & "Today screen.txt"
        AppRun.Clean()
        AppRun.Start()
        AddRecord("Alt", -1, False)
        AddRecord("Morgen", 1, False)
        AddRecord("Fertig", 2, True)
        ' The first pair of settings leaves no file. The swapped pair below writes one.
        IO.File.WriteAllLines(apath() & "Task Icon.ini", {"True", "False", ""})
        AppRun.Start(Sub(r) r.Form.MenuItem11.PerformClick())
        Assert.False(IO.File.Exists(screen))
        IO.File.WriteAllLines(apath() & "Task Icon.ini", {"False", "True", ""})
        AppRun.Start(Sub(r) r.Form.MenuItem11.PerformClick())
        ' After two fixed lines come the current records from today on. Alt from yesterday and the
        ' archived Fertig are left out.
        Assert.Equal({"Daily Tasks: (Access)", "114", AppRun.Day(0) & " Sample", AppRun.Day(1) & " Morgen"}, IO.File.ReadAllLines(screen))
    End Sub

    <Fact>
    Public Sub SetNeuMakesAnAppointmentATaskOrAContactAndOtherValuesNothing()
        AppRun.Clean()
        AppRun.Start(
            Sub(r)
                ' dateN and dateM are read by setNeu as the new item's start and end days.
                dateN = Today.AddDays(1)
                dateM = Today.AddDays(2)
                ' Values 1, 2 and 3 take ids 1 to 3. Values 4 and 0 make nothing, which is why the
                ' German contact below gets id 4.
                For Each was In {1, 2, 3, 4, 0}
                    setNeu(was)
                Next
                ' Sprache 0 makes the default text German, "Neu...".
                Sprache = 0
                setNeu(3)
            End Sub)
        Dim ol As New OutlookApplication
        Dim app As Appointment = ol.GetItemFromOid(1, ItemType.Appointment)
        Dim task As Task = ol.GetItemFromOid(2, ItemType.Task)
        Dim contact As Contact = ol.GetItemFromOid(3, ItemType.Contact)
        ' Items start at 8:00 on dateN's day and end at 16:00 on dateM's.
        Dim eight = Today.AddDays(1).AddHours(8), four = Today.AddDays(2).AddHours(16)
        Assert.Equal({"New...", eight, four}, {app.Subject, app.Start, app.End})
        Assert.Equal({"New...", eight, four}, {task.Subject, task.StartDate, task.DueDate})
        ' A new contact gets the default text as both FileAs and FirstName.
        Assert.Equal({"New...", "New..."}, {contact.FileAs, contact.FirstName})
        Assert.Equal("Neu...", CType(ol.GetItemFromOid(4, ItemType.Contact), Contact).FileAs)
    End Sub
End Class
End Namespace
