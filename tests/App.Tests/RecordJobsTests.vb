Imports System.Globalization
Imports InTheHand.AdoceNet

Namespace Aufgaben
''' <summary>The jobs Form1 offers on the records of aufgaben.cdb, each run through Form1's own handlers.</summary>
Public Class RecordJobsTests
    ''' <summary>A started program folder whose database holds only these records.</summary>
    Private Shared Sub Records(ByVal ParamArray recs As Object()())
        AppRun.Clean()
        Such = "" ' a search holds until "Alles anzeigen", and the module outlives one run here
        ' The start creates aufgaben.cdb with its sample record. The DELETE below removes that
        ' sample, so only the given records remain.
        AppRun.Start()
        Dim db As New Connection, del As New Recordset
        db.Open(apath() & "aufgaben.cdb")
        ' A DELETE statement returns no rows, so the recordset needs no cursor argument here.
        del.Open("DELETE FROM [Aufgaben]", db)
        db.Close()
        Store(recs)
    End Sub

    ''' <summary>Adds records to the database: subject, days from today, archived, notes.</summary>
    Private Shared Sub Store(ByVal ParamArray recs As Object()())
        Dim db As New Connection, add As New Recordset
        db.Open(apath() & "aufgaben.cdb")
        add.Open("SELECT * FROM [Aufgaben]", db, 3)
        For Each r In recs
            add.AddNew()
            add.Fields.Item("subject").Value = r(0)
            add.Fields.Item("datum").Value = AppRun.Day(r(1))
            add.Fields.Item("archiv").Value = r(2)
            If r.Length > 3 Then add.Fields.Item("body").Value = r(3)
            add.Update()
        Next
        ' The recordset is closed before the connection it uses.
        add.Close()
        db.Close()
    End Sub

    ''' <summary>
    ''' SubItems(1) is the subject column. Row order is kept, so the result shows how the list is
    ''' sorted.
    ''' </summary>
    Private Shared Function Subjects(ByVal list As ListView) As String
        Return String.Join(",", list.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text))
    End Function

    ''' <summary>The subjects a new start lists on the tab "Aktuell" (0) or "Archiv" (1).</summary>
    Private Shared Function Listed(ByVal tab As Integer) As String
        ' A fresh start reads only what the database holds, so the result shows what the last run
        ' saved.
        Dim result As String = Nothing
        AppRun.Start(Sub(r)
                         r.Form.TabControl1.SelectedIndex = tab
                         result = Subjects(If(tab = 0, r.Form.ListView1, r.Form.ListView2))
                     End Sub)
        Return result
    End Function

    ''' <summary>
    ''' SetDate only moves the calendar's selection. OnDateSelected is raised by hand with the same
    ''' day as start and end.
    ''' </summary>
    Private Shared Sub Pick(ByVal f As Form1, ByVal offset As Integer)
        f.MonthCalendar1.SetDate(Today.AddDays(offset))
        AppRun.Raise(f.MonthCalendar1, "OnDateSelected", New DateRangeEventArgs(Today.AddDays(offset), Today.AddDays(offset)))
    End Sub

    <Fact>
    Public Sub NeuAddsARecordDatedTodayStoresThePickedDateAndRefusesAFourthInShareMode()
        ' Deleting the sample leaves one record, so the Neu calls below reach three and then get
        ' refused.
        Records({"Old", -1, False})
        Dim run = AppRun.Start(
            Sub(r)
                Dim f = r.Form
                f.MenuItem1.PerformClick()
                Assert.True(f.Panel4.Visible)
                f.TextBox4.Text = "Milk"
                f.Button7.PerformClick()
                ' A new record is dated today at first, so its row ends in 1.
                Assert.Equal(AppRun.Day(0) & "|Milk|1", AppRun.Rows(f.ListView1).Last())
                Assert.True(f.Panel1.Visible)
                Pick(f, 2)
                ' Picking today plus two redates Milk, and its last field becomes 2.
                Assert.Equal(AppRun.Day(2) & "|Milk|2", AppRun.Rows(f.ListView1).Last())
                Assert.False(f.Panel1.Visible)
                f.MenuItem1.PerformClick()
                f.TextBox4.Text = "Bread"
                f.Button7.PerformClick()
                ' Button1 closes the calendar without a pick, so Bread keeps today's date.
                f.Button1.PerformClick()
                f.MenuItem1.PerformClick()
                ' Old, Milk and Bread make three records, so the fourth Neu never opens Panel4.
                Assert.False(f.Panel4.Visible)
            End Sub)
        ' One dialog is the start's notice, and the second is the refusal.
        Assert.Equal(2, run.Dialogs.Count)
        Assert.Contains("Shareware", run.Dialogs(1))
        ' Ordered by date: Old (yesterday), Bread (today), Milk (in two days).
        Assert.Equal("Old,Bread,Milk", Listed(0))
    End Sub

    <Fact>
    Public Sub TabsListTheirRecordsWithDateIconsAndAktualisierenReloads()
        Records({"Old", -1, False}, {"Now", 0, False}, {"Later", 1, False}, {"Done", -3, True})
        AppRun.Start(
            Sub(r)
                Dim f = r.Form
                ' The last field follows the date: 0 for yesterday, 1 for today, 2 for tomorrow.
                ' The archived Done stays out.
                Assert.Equal({AppRun.Day(-1) & "|Old|0", AppRun.Day(0) & "|Now|1", AppRun.Day(1) & "|Later|2"}, AppRun.Rows(f.ListView1))
                f.TabControl1.SelectedIndex = 1
                Assert.Equal({AppRun.Day(-3) & "|Done|0"}, AppRun.Rows(f.ListView2))
                ' Rows on Archiv show as checked.
                Assert.True(f.ListView2.Items(0).Checked)
                ' New is written behind the running form's back, so only the reload by MenuItem5
                ' can show it.
                Store({"New", 5, True})
                f.MenuItem5.PerformClick()
                Assert.Equal("Done,New", Subjects(f.ListView2))
            End Sub)
    End Sub

    <Fact>
    Public Sub DatumAendernStoresThePickedDateAndTheIconFollows()
        Records({"A", 0, False}, {"B", 1, False})
        AppRun.Start(
            Sub(r)
                Dim f = r.Form
                AppRun.SelectRow(r, f.ListView1, 1)
                ' MenuItem3 opens the calendar for the selected row, B.
                f.MenuItem3.PerformClick()
                Assert.True(f.Panel1.Visible)
                Pick(f, -2)
                ' The running list keeps B at row 1 with its new icon. Only the restart sorts it
                ' first.
                Assert.Equal(AppRun.Day(-2) & "|B|0", AppRun.Rows(f.ListView1)(1))
            End Sub)
        Assert.Equal("B,A", Listed(0))
    End Sub

    <Fact>
    Public Sub BetreffAendernStoresTheAnswerAndAnEmptyAnswerChangesNothing()
        Records({"A", 0, False}, {"B", 1, False})
        AppRun.Start(
            Sub(r)
                Dim f = r.Form
                AppRun.SelectRow(r, f.ListView1, 1)
                ' An empty answer leaves the subject as it was.
                r.Answer("OK", "")
                f.MenuItem6.PerformClick()
                Assert.Equal("A,B", Subjects(f.ListView1))
                r.Answer("OK", "C")
                f.MenuItem6.PerformClick()
                Assert.Equal("A,C", Subjects(f.ListView1))
            End Sub)
        Assert.Equal("A,C", Listed(0))
    End Sub

    <Fact>
    Public Sub DatensatzLoeschenDeletesOnYesAndKeepsOnNo()
        Records({"A", 0, False}, {"B", 1, False})
        AppRun.Start(
            Sub(r)
                Dim f = r.Form
                ' A is the row MenuItem7 deletes once the answer is Yes.
                AppRun.SelectRow(r, f.ListView1, 0)
                r.Answer("No")
                f.MenuItem7.PerformClick()
                Assert.Equal("A,B", Subjects(f.ListView1))
                r.Answer("Yes")
                f.MenuItem7.PerformClick()
                Assert.Equal("B", Subjects(f.ListView1))
            End Sub)
        Assert.Equal("B", Listed(0))
    End Sub

    <Fact>
    Public Sub ErledigtMovesToArchivAndAktivierenMovesBack()
        Records({"A", 0, False}, {"B", 1, False})
        AppRun.Start(
            Sub(r)
                Dim f = r.Form
                AppRun.SelectRow(r, f.ListView1, 1)
                ' On Aktuell, MenuItem12 archives the selected row B.
                f.MenuItem12.PerformClick()
                Assert.Equal("A", Subjects(f.ListView1))
                f.TabControl1.SelectedIndex = 1
                Assert.Equal("B", Subjects(f.ListView2))
                AppRun.SelectRow(r, f.ListView2, 0)
                ' On Archiv, the same item makes B current again. B then sorts after A by date.
                f.MenuItem12.PerformClick()
                Assert.Equal("", Subjects(f.ListView2))
                f.TabControl1.SelectedIndex = 0
                Assert.Equal("A,B", Subjects(f.ListView1))
            End Sub)
    End Sub

    <Fact>
    Public Sub CheckingARowArchivesItAndUncheckingInArchivReactivatesIt()
        Records({"A", 0, False}, {"B", 1, False}, {"C", -1, False})
        AppRun.Start(
            Sub(r)
                Dim f = r.Form
                ' The rows are C, A, B by date, so item 1 is A. Checking it archives A, and the
                ' wait lets that finish before the list is read.
                f.ListView1.Items(1).Checked = True
                r.Wait(100)
                Assert.Equal("C,B", Subjects(f.ListView1))
                f.TabControl1.SelectedIndex = 1
                Assert.Equal("A", Subjects(f.ListView2))
                ' Unchecking A on Archiv makes it current again.
                f.ListView2.Items(0).Checked = False
                r.Wait(100)
                Assert.Equal("", Subjects(f.ListView2))
            End Sub)
        ' A returns between C and B by date.
        Assert.Equal("C,A,B", Listed(0))
    End Sub

    <Fact>
    Public Sub NotesAreShownAndSavedByTheButtonOrAtOnceWhichHoldsAfterARestart()
        Records({"A", 0, False, "note a"}, {"B", 1, False, "note b"})
        AppRun.Start(
            Sub(r)
                Dim f = r.Form
                ' At start the first row is picked and its notes are shown.
                Assert.Equal("note a", f.TextBox1.Text)
                AppRun.SelectRow(r, f.ListView1, 1)
                Assert.Equal("note b", f.TextBox1.Text)
                f.TextBox1.Text = "by button"
                ' Editing enables the save button. Until it is clicked, the edit is not saved.
                Assert.True(f.ToolBarButton1.Enabled)
                AppRun.Raise(f.ToolBar1, "OnButtonClick", New ToolBarButtonClickEventArgs(f.ToolBarButton1))
                ' MenuItem13 hides the button, and from then on edits save as they are typed. A's
                ' "at once" is saved without any click.
                f.MenuItem13.PerformClick()
                Assert.False(f.ToolBarButton1.Visible)
                AppRun.SelectRow(r, f.ListView1, 0)
                f.TextBox1.Text = "at once"
            End Sub)
        ' The setting is kept in aufgaben.ini as "True", and MenuItem13 is checked again on the
        ' next start.
        Assert.Equal("True", IO.File.ReadAllText(apath() & "aufgaben.ini").Trim())
        AppRun.Start(
            Sub(r)
                Assert.True(r.Form.MenuItem13.Checked)
                Assert.Equal("at once", r.Form.TextBox1.Text)
                AppRun.SelectRow(r, r.Form.ListView1, 1)
                Assert.Equal("by button", r.Form.TextBox1.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub FilterShowsAllTodayTomorrowYesterdayOrTomorrowAndLater()
        Records({"Y", -1, False}, {"T", 0, False}, {"M", 1, False}, {"L", 3, False})
        AppRun.Start(
            Sub(r)
                Dim f = r.Form
                ' Each call opens the filter with MenuItem8, picks a radio button and applies it
                ' with Button3.
                Dim shown = Function(radio As RadioButton)
                                f.MenuItem8.PerformClick()
                                radio.Checked = True
                                f.Button3.PerformClick()
                                Return Subjects(f.ListView1)
                            End Function
                Assert.Equal("T", shown(f.RadioButton2))
                Assert.Equal("M", shown(f.RadioButton3))
                Assert.Equal("Y", shown(f.RadioButton4))
                ' Tomorrow and later covers M and L but not T.
                Assert.Equal("M,L", shown(f.RadioButton5))
                ' Showing all still lists three, Y, T and M. Share mode keeps L out, as it is
                ' fourth by date.
                Assert.Equal("Y,T,M", shown(f.RadioButton1))
            End Sub)
    End Sub

    <Fact>
    Public Sub SuchenFindsOneWordAllWordsInAFieldAnyWordAQuoteAndAllesAnzeigen()
        Records({"Milk bread", 0, False}, {"Milk", 1, False, "bread"}, {"Tea", 2, False, "Joe's milk"})
        AppRun.Start(
            Sub(r)
                Dim f = r.Form
                ' Each call opens the search with MenuItem9, enters the text and starts it with
                ' Button4.
                Dim found = Function(text As String)
                                f.MenuItem9.PerformClick()
                                f.TextBox3.Text = text
                                f.Button4.PerformClick()
                                Return Subjects(f.ListView1)
                            End Function
                ' A word may match the subject or the notes. Milk matches through its notes
                ' "bread".
                Assert.Equal("Milk bread,Milk", found("bread"))
                ' Without CheckBox1, every word must be in one field, and case is ignored. Milk
                ' has "milk" and "bread" split across fields, so it drops out.
                Assert.Equal("Milk bread", found("milk bread"))
                f.CheckBox1.Checked = True
                ' With CheckBox1, any single word is enough.
                Assert.Equal("Milk bread,Milk,Tea", found("tea bread"))
                ' A quote in the search text still finds Tea.
                Assert.Equal("Tea", found("joe's"))
                f.MenuItem9.PerformClick()
                ' Button6 ends the search and lists everything again.
                f.Button6.PerformClick()
                Assert.Equal("Milk bread,Milk,Tea", Subjects(f.ListView1))
            End Sub)
    End Sub

    <Fact>
    Public Sub ASearchHoldsUntilAllesAnzeigenSoErledigtKeepsListAndRecordsInStep()
        Records({"A", 0, False, "a"}, {"B", 1, False, "b x"}, {"C", 2, False, "c x"})
        AppRun.Start(
            Sub(r)
                Dim f = r.Form
                f.MenuItem9.PerformClick()
                f.TextBox3.Text = "x"
                f.Button4.PerformClick()
                ' The search left B and C with B picked, so MenuItem12 archives B.
                f.MenuItem12.PerformClick()
                AppRun.SelectRow(r, f.ListView1, 0)
                Assert.Equal("C", Subjects(f.ListView1))
                Assert.Equal("c x", f.TextBox1.Text)
                ' Reloading keeps the search, so A stays hidden until Button6.
                f.MenuItem5.PerformClick()
                Assert.Equal("C", Subjects(f.ListView1))
                f.MenuItem9.PerformClick()
                f.Button6.PerformClick()
                Assert.Equal("A,C", Subjects(f.ListView1))
            End Sub)
    End Sub

    <Fact>
    Public Sub ColumnClicksSortByDateOrSubjectEachFurtherClickTurningTheOrderRound()
        Records({"A", 1, False}, {"C", 0, False}, {"B", -1, False})
        ' These values outlive a run, so they are reset to give the first clicks a known
        ' direction.
        Switch1 = 0
        Switch2 = 0
        AppRun.Start(
            Sub(r)
                Dim f = r.Form
                Dim click = Function(column As Integer)
                                AppRun.Raise(f.ListView1, "OnColumnClick", New ColumnClickEventArgs(column))
                                Return Subjects(f.ListView1)
                            End Function
                ' At start the rows run by date: B, C, A.
                Assert.Equal("B,C,A", Subjects(f.ListView1))
                ' Clicking the date column first reverses the date order. A second click turns it
                ' back.
                Assert.Equal("A,C,B", click(0))
                Assert.Equal("B,C,A", click(0))
                ' The first click on the subject column sorts descending, C, B, A. The next click
                ' sorts ascending.
                Assert.Equal("C,B,A", click(1))
                Assert.Equal("A,B,C", click(1))
            End Sub)
    End Sub

    <Fact>
    Public Sub AlleDatensaetzeGoIntoTheArchiveAndLoeschenDeletesTheViewOnYesOnly()
        Records({"A", 0, False}, {"B", 1, False}, {"X", -1, True})
        AppRun.Start(
            Sub(r)
                Dim f = r.Form
                ' MenuItem20 archives every current record.
                f.MenuItem20.PerformClick()
                Assert.Equal("", Subjects(f.ListView1))
                f.TabControl1.SelectedIndex = 1
                ' Archiv lists X (yesterday), A (today) and B (tomorrow) by date.
                Assert.Equal("X,A,B", Subjects(f.ListView2))
                r.Answer("No")
                f.MenuItem21.PerformClick()
                Assert.Equal(3, f.ListView2.Items.Count)
                r.Answer("Yes")
                ' On Yes, MenuItem21 deletes every record shown on Archiv.
                f.MenuItem21.PerformClick()
                Assert.Equal("", Subjects(f.ListView2))
            End Sub)
        Assert.Equal("", Listed(1))
    End Sub

    <Fact>
    Public Sub TextsAreEnglishWhenTheUiCultureIsNotGerman()
        ' The UI culture belongs to the thread, so the Finally block restores it for the tests
        ' that follow.
        Dim before = CultureInfo.CurrentUICulture
        Try
            AppRun.Clean()
            For Each c In {"en-US", "de-DE"}
                Threading.Thread.CurrentThread.CurrentUICulture = New CultureInfo(c)
                Dim texts As String = Nothing
                ' Only one Clean comes before the loop, so only the first pass, en-US, is a first
                ' start.
                Dim run = AppRun.Start(Sub(r) texts = String.Join("|", r.Form.Text, r.Form.MenuItem1.Text, r.Form.TabPage2.Text, r.Form.ColumnHeader2.Text, r.Form.MenuItem7.Text, r.Form.Label5.Text, r.Form.CheckBox1.Text))
                If c = "de-DE" Then
                    Assert.Equal("Tägl. Aufgaben|Neu|Archiv|Betreff|Datensatz löschen|Geben Sie ein Betreff ein.|mit irgendeinem der Wörter", texts)
                Else
                    Assert.Equal("Daily Tasks|New|Archive|Subject|Delete recordset|Please enter a subject.|with any of the words.", texts)
                    ' The English run shows exactly one dialog, the share notice.
                    Assert.StartsWith("Daily Tasks.Net: Shareware version", run.Dialogs.Single())
                End If
            Next
        Finally
            Threading.Thread.CurrentThread.CurrentUICulture = before
        End Try
    End Sub
End Class
End Namespace
