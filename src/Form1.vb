' Keeps a task list in a local database file and shows it on two tabs, current tasks and archived
' tasks, while a third tab lists tasks from Pocket Outlook. Form1_Load sets the shared state,
' creates the file on first run and calls openDB, which rebuilds the lists from the shared
' recordset rs that rsOpen opens with the current archiv, Filter, Such and Sort values. Most edit
' handlers move rs to the selected list index plus one through AbsolutePosition, so list rows and
' recordset rows must stay in the same order. Power2 and Power are guards that make selection,
' check and text handlers ignore events raised while lists or text boxes are being filled. On
' closing, upcoming unarchived tasks are gathered into txt and passed to the TodaySet calls.
Imports OpenNETCF.Windows.Forms
Namespace Aufgaben
Public Class Form1
    ''' <summary>
    ''' Filled by openDBToday with one "date subject" line per unarchived task dated today or later,
    ''' joined by CR LF with no trailing break; Form1_Closing reads it.
    ''' </summary>
    Public txt As String

    ''' <summary>
    ''' Entry point: runs the message loop on one new form until it closes.
    ''' </summary>
    Public Shared Sub Main()
        Application.Run(New Form1)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The order matters. Globals and paths are set first, and layout and language are applied
    ''' before Show and Refresh so the form is on screen while createDB may build the file. openDB
    ''' then fills the lists, lesen restores the autosave option, and msgShare is called last.
    ''' Filter "*" with Sort 0 means every row ordered by date ascending, and archiv False selects
    ''' the rows of the first tab.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        app = "Tägliche Aufgaben.Net"
        exe = "aufgaben.exe"
        ver = "1.3"
        Share = True
        Pfad = apath()
        ' The database file sits in the folder returned by apath; createDB, openDB, the delete
        ' handler and openDBToday all use this path.
        dropfile = Pfad & "aufgaben.cdb"
        archiv = False
        Filter = "*"
        Sort = 0
        ' Stays False until openDB has added every row, so the selection, check, tab and calendar
        ' handlers do nothing while the recordset is only half loaded.
        Power2 = False
        TabPage1.BackColor = Color.RoyalBlue
        TabPage2.BackColor = Color.MediumVioletRed
        TabPage3.BackColor = Color.Orange
        display()
        initsprache()
        Show()
        Refresh()
        ' createDB returns at once when the file already exists, so this builds the database only
        ' on first run.
        createDB()
        openDB()
        lesen()
        msgShare()
    End Sub

    ''' <summary>
    ''' readSprache sets Sprache: 0 keeps the designer's German captions, and any other value
    ''' switches them to English. The check that disables the two menu items runs before the
    ''' language exit, so it applies to both languages.
    ''' </summary>
    Sub initsprache()
        readSprache()
        If Share = True And System.IO.File.Exists(Pfad & "pl.dat") Then
            MenuItem16.Enabled = False
            MenuItem17.Enabled = False
        End If
        If Sprache = 0 Then Exit Sub
        Text = "Daily Tasks"
        app = "Daily Tasks.Net"
        MenuItem1.Text = "New"
        MenuItem2.Text = "Menu"
        MenuItem14.Text = "Help"
        MenuItem5.Text = "Refresh"
        MenuItem8.Text = "Filter.."
        MenuItem9.Text = "Search..."
        MenuItem13.Text = "Save the text promptly"
        MenuItem18.Text = "Import all tasks from Outlook..."
        MenuItem11.Text = "Exit"
        RadioButton1.Text = "Show all"
        RadioButton2.Text = "Today"
        RadioButton3.Text = "Tomorrow"
        RadioButton4.Text = "Yesterday"
        RadioButton5.Text = "Today+"
        Label2.Text = "Search:"
        Label3.Text = "At more than one word:"
        CheckBox1.Text = "with any of the words."
        Button6.Text = "Show all"
        TabPage1.Text = "Actual"
        TabPage2.Text = "Archive"
        ListView1.Columns.Item(0).Text = "Date"
        ListView1.Columns.Item(1).Text = "Subject"
        ListView2.Columns.Item(0).Text = "Date"
        ListView2.Columns.Item(1).Text = "Subject"
        ListView3.Columns.Item(0).Text = "Date"
        ListView3.Columns.Item(1).Text = "Subject"
        MenuItem3.Text = "Change date"
        MenuItem6.Text = "Change subject"
        MenuItem7.Text = "Delete recordset"
        MenuItem12.Text = "[v] done (in to archive)"
        Label4.Text = "New:"
        Label5.Text = "Please enter a subject."
        MenuItem19.Text = "All records"
        MenuItem20.Text = "in to archive"
        MenuItem21.Text = "Delete!"
        MenuItem22.Text = "in to Calendar..."
        MenuItem23.Text = "in to Tasks..."
        MenuItem24.Text = "Open"
        MenuItem26.Text = "Delete"
        MenuItem25.Text = "Copy to 'Actual'"
        MenuItem27.Text = "Move to 'Archive'"
    End Sub
    ''' <summary>
    ''' Sizes the tab control to the form and stretches each text box and list so its left margin is
    ''' repeated on the right; for example, Width 240 with Left 4 gives a width of 232. Each list
    ''' ends 26 pixels above the bottom edge. Called on load and on every Resize. When VersionOS()
    ''' is 2003 or lower the checkboxes are removed, and the ItemCheck handlers return on the same
    ''' test.
    ''' </summary>
    Sub display()
        If VersionOS() <= 2003 Then
            ListView1.CheckBoxes = False
            ListView2.CheckBoxes = False
            ListView3.CheckBoxes = False
        End If
        TabControl1.Width = Width
        TabControl1.Height = Height
        TextBox1.Width = Width - TextBox1.Left * 2
        TextBox2.Width = Width - TextBox2.Left * 2
        TextBox5.Width = Width - TextBox5.Left * 2
        ListView1.Width = Width - ListView1.Left * 2
        ListView2.Width = Width - ListView2.Left * 2
        ListView3.Width = Width - ListView3.Left * 2
        ListView1.Height = Height - ListView1.Top - 26
        ListView2.Height = Height - ListView2.Top - 26
        ListView3.Height = Height - ListView3.Top - 26
    End Sub
    ''' <summary>
    ''' Returns at once if the file exists. Otherwise it creates the file and the Aufgaben table
    ''' with the four columns that rsOpen and every handler use, then adds one sample row dated
    ''' today with archiv False so the first tab is not empty. Under On Error Resume Next a failing
    ''' step is skipped and the rest still runs, so the message box is the only sign of failure.
    ''' </summary>
    Sub createDB()
        On Error Resume Next
        mouse(11)
        If System.IO.File.Exists(dropfile) Then mouse(0) : Exit Sub
        If Sprache = 0 Then TextBox1.Text = "Datenbank erstellen..."
        If Sprache = 1 Then TextBox1.Text = "Create database..."
        rs3 = New InTheHand.AdoceNet.Recordset
        ' The database is created by passing a CREATE DATABASE statement to a recordset's Open;
        ' the File.Exists test below is the check that it worked.
        rs3.Open("CREATE DATABASE '" & dropfile & "'")
        rs3.Close()
        If System.IO.File.Exists(dropfile) = False Then
            If Sprache = 0 Then MsgBox("Datenbank konnte nicht erstellt werden.", MsgBoxStyle.Information, "Datenbank...")
            If Sprache = 1 Then MsgBox("Create database fail.", MsgBoxStyle.Information, "Database...")
        End If
        cn = New InTheHand.AdoceNet.Connection
        cn.Open(dropfile)
        Dim tmp, tbl
        tbl = "datum datetime, subject text, body text, archiv bit"
        tmp = "create table [Aufgaben] (" & tbl & ")"
        cn.Open(dropfile)
        rs3.Close()
        rs3.Open(tmp, cn)
        rs3.Close()
        rs = New InTheHand.AdoceNet.Recordset
        rs.Open("SELECT * FROM [Aufgaben]", cn, 3)
        rs.AddNew()
        ' Stored as today's short date text, so the time of day is dropped.
        rs.Fields.Item("datum").Value = FormatDateTime(Now, DateFormat.ShortDate)
        If Sprache = 0 Then
            rs.Fields.Item("subject").Value = "Beispiel"
            rs.Fields.Item("body").Value = "Notizen..."
        Else
            rs.Fields.Item("subject").Value = "Sample"
            rs.Fields.Item("body").Value = "Note-Field..."
        End If
        rs.Fields.Item("archiv").Value = False
        rs.Update()
        rs.Close()
        cn.Close()
        TextBox1.Text = ""
        mouse(0)
    End Sub
    ''' <summary>
    ''' Closes any open rs and cn, clears both lists and reopens rs through rsOpen, then walks
    ''' positions 1 to z in query order. Rows with archiv False go to ListView1 and the others to
    ''' ListView2. Because rsOpen selects a single archiv value, all rows land in one list, and list
    ''' index i - 1 matches record position i. The change, delete, archive and timer handlers rely
    ''' on that match.
    ''' </summary>
    Sub openDB()
        On Error Resume Next
        mouse(11)
        Power2 = False
        rs.Close()
        cn.Close()
        ListView1.Items.Clear()
        ListView2.Items.Clear()
        Refresh()
        ' The lists hold their painting while they are rebuilt (a hidden Mono list drops its headers).
        ListView1.BeginUpdate()
        ListView2.BeginUpdate()
        TextBox1.Text = ""
        TextBox2.Text = ""
        rs = New InTheHand.AdoceNet.Recordset
        cn = New InTheHand.AdoceNet.Connection
        cn.Open(dropfile)
        rsOpen()
        Dim i, datum, d, dat, subj, z
        z = rs.Count
        ' With Share True only the first three records are loaded; for example, ten matching rows
        ' still give z = 3.
        If Share = True And z > 3 Then z = 3
        datum = FormatDateTime(Now, DateFormat.ShortDate)
        For i = 1 To z
            ' AbsolutePosition counts from 1, which is why the loop runs from 1 and the handlers
            ' add 1 to a list index.
            rs.AbsolutePosition = i
            If rs.Fields.Item("archiv").Value = False Then
                Dim itm As New ListViewItem
                ListView1.Items.Add(itm)
                dat = FormatDateTime(rs.Fields.Item("datum").Value, DateFormat.ShortDate)
                subj = rs.Fields.Item("subject").Value
                itm.Text = dat
                itm.SubItems.Add(subj)
                itm.Checked = False
                ' d counts the days from the row date to today. A past date gives a positive d and
                ' image 0, today gives image 1, and a future date gives image 2. For example, a
                ' row dated three days ago has d = 3 and gets image 0.
                d = DateDiff(DateInterval.Day, CType(dat, DateTime), CType(datum, DateTime))
                If d > 0 Then itm.ImageIndex = 0
                If d = 0 Then itm.ImageIndex = 1
                If d < 0 Then itm.ImageIndex = 2
            Else
                Dim itm As New ListViewItem
                ListView2.Items.Add(itm)
                ' Archived rows show the raw datum value, are always checked and always get image
                ' 0.
                dat = rs.Fields.Item("datum").Value
                subj = rs.Fields.Item("subject").Value
                itm.Text = dat
                itm.SubItems.Add(subj)
                itm.Checked = True
                itm.ImageIndex = 0
            End If
        Next
        ' Set only after every row is in, so the ItemCheck events raised by the Checked
        ' assignments above are ignored by the check handlers.
        Power2 = True
        ' Selecting the first row of the visible tab's list starts Timer1 or Timer2, which loads
        ' that row's body and leaves rs on it.
        If z > 0 Then
            If TabControl1.SelectedIndex = 0 Then ListView1.Items.Item(0).Selected = True
            If TabControl1.SelectedIndex = 1 Then ListView2.Items.Item(0).Selected = True
        End If
        ListView1.EndUpdate()
        ListView2.EndUpdate()
        mouse(0)
    End Sub
    ''' <summary>
    ''' Builds the SELECT from archiv, Such, Filter and Sort and opens it into rs on cn. Sort 0 to 3
    ''' gives date ascending, subject ascending, date descending or subject descending; any other
    ''' value adds no ORDER BY. archiv is joined in as its text, True or False.
    ''' </summary>
    Sub rsOpen()
        On Error Resume Next
        Dim orderBy
        If Sort = 0 Then orderBy = " ORDER BY [datum] ASC"
        If Sort = 1 Then orderBy = " ORDER BY [subject] ASC"
        If Sort = 2 Then orderBy = " ORDER BY [datum] DESC"
        If Sort = 3 Then orderBy = " ORDER BY [subject] DESC"
        Dim subj As String
        ' Such of "*" or empty adds no search condition.
        If Such = "*" Or Such = "" Then
            subj = ""
        Else
            Dim a, SuchBody, SuchSubject, Suchq
            ' Single quotes are doubled so the text stays inside the SQL string literal. With
            ' several words, each space becomes a LIKE joint. For example, "milk bread" with
            ' CheckBox1 unchecked gives "[subject] LIKE '%milk%' AND [subject] LIKE '%bread%' OR
            ' [body] LIKE '%milk%' AND [body] LIKE '%bread%'". Since AND binds tighter than OR, a
            ' row matches when all the words are in the subject or all are in the body. With
            ' CheckBox1 checked, any word in either field is enough.
            Suchq = Replace(Such, "'", "''")
            a = InStr(Such, " ")
            If a > 0 Then
                If CheckBox1.Checked = True Then
                    SuchBody = Replace(Suchq, " ", "%' OR [body] LIKE '%")
                    SuchSubject = Replace(Suchq, " ", "%' OR [subject] LIKE '%")
                Else ' AND
                    SuchBody = Replace(Suchq, " ", "%' AND [body] LIKE '%")
                    SuchSubject = Replace(Suchq, " ", "%' AND [subject] LIKE '%")
                End If
            Else
                SuchBody = Suchq
                SuchSubject = Suchq
            End If
            subj = " AND ([subject] LIKE '%" & SuchSubject & "%' OR [body] LIKE '%" & SuchBody & "%')"
        End If
        ' "*" adds no date condition. "h+" keeps rows dated on or after tomorrow's short date. Any
        ' other Filter is compared with [datum] for equality, which is how Button3's today,
        ' tomorrow and yesterday strings are used.
        If Filter = "*" Then
            rs.Open("SELECT * FROM [Aufgaben] WHERE [archiv] = " & archiv & subj & orderBy, cn, 3)
        ElseIf Filter = "h+" Then
            Dim heute
            heute = FormatDateTime(DateAdd(DateInterval.Day, 1, Now), DateFormat.ShortDate)
            rs.Open("SELECT * FROM [Aufgaben] WHERE [archiv] = " & archiv & " AND [datum] >= '" & heute & "'" & subj & orderBy, cn, 3)
        Else
            rs.Open("SELECT * FROM [Aufgaben] WHERE [archiv] = " & archiv & " AND [datum] = '" & Filter & "'" & subj & orderBy, cn, 3)
        End If
    End Sub
    ''' <summary>
    ''' Fills ListView3 from the Pocket Outlook tasks sorted by start. If the list already has rows
    ''' it only sets Power True and returns, so a refresh must clear the list first to reload it.
    ''' Each row stores the task's Oid as its third subitem; the open, delete, copy, move, save and
    ''' check handlers use it to find the task again.
    ''' </summary>
    Sub openOut()
        On Error Resume Next
        If (ListView3.Items.Count > 0) Then Power = True : Exit Sub
        Power = False
        ListView3.Items.Clear()
        Refresh()
        ListView3.BeginUpdate()
        Dim dat, subj, Oid As String
        Dim val
        Dim outlookApp As New InTheHand.PocketOutlook.OutlookApplication
        Dim aufgaben As InTheHand.PocketOutlook.OutlookItemCollection = outlookApp.Tasks.Items
        Dim aufgabe As InTheHand.PocketOutlook.Task
        aufgaben.Sort("[Start]", False)
        mouse(11)
        val = 0
        For Each aufgabe In aufgaben
            val = val + 1
            ' val is raised before the test, so with Share True the fourth task ends the loop and
            ' three rows remain.
            If (Share = True) And (val > 3) Then Exit For
            dat = FormatDateTime(aufgabe.StartDate, DateFormat.ShortDate)
            subj = aufgabe.Subject
            Oid = aufgabe.Oid
            ' A start date on DateTime's minimum day is shown as an empty date cell.
            If DateDiff(DateInterval.Day, CType(dat, DateTime), CType("01/01/0001", DateTime)) = 0 Then dat = ""
            Dim itm As New ListViewItem
            ListView3.Items.Add(itm)
            itm.Text = dat
            itm.SubItems.Add(subj)
            itm.SubItems.Add(Oid)
            itm.ImageIndex = 4
        Next aufgabe
        aufgabe.Dispose()
        aufgaben.Dispose()
        outlookApp.Dispose()
        Power = True
        ListView3.EndUpdate()
        ListView3.Items.Item(0).Selected = True
        mouse(0)
    End Sub
    ''' <summary>
    ''' When Share is True and the current tab's list already has three or more rows, msgShare is
    ''' called and no entry panel opens. Otherwise Panel4 is centered across and placed one third
    ''' down, or at the top when the form is at least as wide as it is tall. For example, at 320 by
    ''' 240 the ratio is 1.33, so Top is 0.
    ''' </summary>
    Private Sub MenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem1.Click
        If Share = True Then
            Dim list As ListView
            If TabControl1.SelectedIndex = 0 Then list = ListView1
            If TabControl1.SelectedIndex = 1 Then list = ListView2
            If TabControl1.SelectedIndex = 2 Then list = ListView3
            If list.Items.Count >= 3 Then
                msgShare()
                Exit Sub
            End If
        End If
        Panel4.Left = (Width - Panel4.Width) / 2
        Panel4.Top = (Height - Panel4.Height) / 3
        If Width / Height >= 1 Then Panel4.Top = 0
        Panel4.Visible = True
        InputPanel1.Enabled = True
        TextBox4.Focus()
    End Sub
    ''' <summary>
    ''' Tabs 0 and 1 reload from the database. Tab 2 clears ListView3 first so that openOut does not
    ''' take its early return for a filled list.
    ''' </summary>
    Private Sub MenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem5.Click
        InputPanel1.Enabled = False
        Refresh()
        Select Case TabControl1.SelectedIndex
            Case 0
                openDB()
            Case 1
                openDB()
            Case 2
                ListView3.Items.Clear()
                openOut()
        End Select
    End Sub
    ''' <summary>
    ''' The selected index plus one is the record position, because openDB keeps rows in list order.
    ''' An empty answer, which InputBox also returns on Cancel, leaves the record unchanged;
    ''' otherwise the subject is written to rs and to the list cell.
    ''' </summary>
    Private Sub MenuItem6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem6.Click
        On Error Resume Next
        Dim list As ListView
        If TabControl1.SelectedIndex = 0 Then list = ListView1
        If TabControl1.SelectedIndex = 1 Then list = ListView2
        Dim betreff As String, a
        a = list.SelectedIndices(0) + 1
        rs.AbsolutePosition = a
        InputPanel1.Enabled = True
        If Sprache = 0 Then betreff = InputBox("Ändern Sie den Betreff:", "Ändern...", list.Items.Item(a - 1).SubItems(1).Text)
        If Sprache = 1 Then betreff = InputBox("Change the subject:", "Change...", list.Items.Item(a - 1).SubItems(1).Text)
        If betreff = "" Then InputPanel1.Enabled = False : Exit Sub
        rs.Fields.Item("subject").Value = betreff
        rs.Update()
        list.Items.Item(a - 1).SubItems(1).Text = betreff
        InputPanel1.Enabled = False
    End Sub
    ''' <summary>
    ''' Ignored until openDB has finished the first load. Tabs 0 and 1 share the one recordset: each
    ''' sets archiv and reloads through openDB. ToolBarButton1 shows only when autosave is off on
    ''' those tabs, but always on tab 2, where Outlook bodies are saved only by that button.
    ''' </summary>
    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TabControl1.SelectedIndexChanged
        Refresh()
        If Power2 = False Then Exit Sub
        Select Case TabControl1.SelectedIndex
            Case 0
                ToolBarButton1.Visible = Not MenuItem13.Checked
                If Sprache = 0 Then MenuItem12.Text = "[v] Erledigt (ins Archiv)"
                If Sprache = 1 Then MenuItem12.Text = "[v] done (in to archive)"
                archiv = False
                openDB()
            Case 1
                ToolBarButton1.Visible = Not MenuItem13.Checked
                If Sprache = 0 Then MenuItem12.Text = "[ ] Aktivieren (aus Archiv)"
                If Sprache = 1 Then MenuItem12.Text = "[ ] activate (from archive)"
                archiv = True
                openDB()
            Case 2
                ToolBarButton1.Visible = True
                openOut()
        End Select
    End Sub
    ''' <summary>
    ''' Only starts Timer1; Timer1_Tick disables the timer again and loads the body, so a burst of
    ''' selection events leads to one load.
    ''' </summary>
    Private Sub ListView1_SelectedIndexChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListView1.SelectedIndexChanged
        Timer1.Enabled = True
    End Sub
    Private Sub ListView1_ItemCheck1(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles ListView1.ItemCheck
        On Error Resume Next
        ' Returns on the OS versions where display removed the checkboxes, and while Power2 is
        ' False so that openDB's own Checked assignments archive nothing. Power False stops the
        ' text boxes from autosaving while rs is moved.
        If VersionOS() <= 2003 Then Exit Sub
        If Power2 = False Then Exit Sub
        Power = False
        Dim a
        a = e.Index
        rs.AbsolutePosition = a + 1
        ' Checking an item in the current list moves its record into the archive. ItemCheck comes
        ' before the item changes, so the new state is in e. The lists and rs are reloaded once the
        ' check has finished, since the record no longer matches the current query.
        If e.NewValue = CheckState.Checked Then
            rs.Fields.Item("archiv").Value = True
            rs.Update()
            BeginInvoke(New MethodInvoker(AddressOf openDB))
        End If
        Power = True
    End Sub
    ''' <summary>
    ''' Has no Handles clause, so only an explicit call runs it. After the Yes answer, rs and cn are
    ''' closed and rs released before the file is deleted, then createDB rebuilds the file with its
    ''' sample row and openDB reloads the lists.
    ''' </summary>
    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim a
        If Sprache = 0 Then a = MsgBox("Wollen Sie die Datenbank wirklich löschen? Alle Daten gehen dabei verloren!", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Löschen...")
        If Sprache = 1 Then a = MsgBox("Wollen Sie die Datenbank wirklich löschen? Alle Daten gehen dabei verloren!", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Löschen...")
        If a = MsgBoxResult.No Then Exit Sub
        rs.Close()
        cn.Close()
        rs = Nothing
        System.IO.File.Delete(dropfile)
        createDB()
        openDB()
    End Sub
    ''' <summary>
    ''' Power is False while a timer or openDB fills the box, so loading a body does not write it
    ''' back. A user edit enables the save button, and with MenuItem13 checked every change is
    ''' written to the current rs record at once.
    ''' </summary>
    Private Sub TextBox2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox2.TextChanged
        If Power = False Then Exit Sub
        ToolBarButton1.Enabled = True
        If MenuItem13.Checked = True Then rs.Fields.Item("body").Value = TextBox2.Text : rs.Update()
    End Sub
    ''' <summary>
    ''' Same rule as TextBox2: skipped while Power is False, and with autosave on each change goes
    ''' straight into the current record's body.
    ''' </summary>
    Private Sub TextBox1_TextChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged
        If Power = False Then Exit Sub
        ToolBarButton1.Enabled = True
        If MenuItem13.Checked = True Then rs.Fields.Item("body").Value = TextBox1.Text : rs.Update()
    End Sub
    ''' <summary>
    ''' Turns the input panel on whenever a body box gets focus.
    ''' </summary>
    Private Sub TextBox1_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.GotFocus
        InputPanel1.Enabled = True
    End Sub
    Private Sub TextBox2_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox2.GotFocus
        InputPanel1.Enabled = True
    End Sub
    Private Sub ListView2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListView2.SelectedIndexChanged
        Timer2.Enabled = True
    End Sub
    ''' <summary>
    ''' Mirror of ListView1's handler: unchecking a row in the archive sets archiv False on its
    ''' record, and the reload is deferred until the check has finished.
    ''' </summary>
    Private Sub ListView2_ItemCheck(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles ListView2.ItemCheck
        On Error Resume Next
        If VersionOS() <= 2003 Then Exit Sub
        If Power2 = False Then Exit Sub
        Power = False
        Dim a
        a = e.Index
        rs.AbsolutePosition = a + 1
        If e.NewValue = CheckState.Unchecked Then
            rs.Fields.Item("archiv").Value = False
            rs.Update()
            BeginInvoke(New MethodInvoker(AddressOf openDB))
        End If
        Power = True
    End Sub
    ''' <summary>
    ''' Shows the calendar panel centered, or at the top in landscape. neu False marks a date change
    ''' of an existing row; Button7 sets it True after adding a row.
    ''' </summary>
    Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem3.Click
        Panel1.Left = (Width - Panel1.Width) / 2
        Panel1.Top = (Height - Panel1.Height) / 2
        If Width / Height >= 1 Then Panel1.Top = 0
        Panel1.Visible = True
        neu = False
    End Sub
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        InputPanel1.Enabled = False
        Panel1.Visible = False
    End Sub
    ''' <summary>
    ''' On tabs 0 and 1 the chosen date is written into the record at the selected index plus one
    ''' and into the list cell. On tab 2 a new Outlook task is created through outnew instead. Both
    ''' paths end at label 10, which hides the panel.
    ''' </summary>
    Private Sub MonthCalendar1_DateSelected(ByVal sender As System.Object, ByVal e As OpenNETCF.Windows.Forms.DateRangeEventArgs) Handles MonthCalendar1.DateSelected
        On Error Resume Next
        If Power2 = False Then Exit Sub
        Dim a, datum, g
        If TabControl1.SelectedIndex = 0 Then g = ListView1.SelectedIndices(0) + 1
        If TabControl1.SelectedIndex = 1 Then g = ListView2.SelectedIndices(0) + 1
        If TabControl1.SelectedIndex = 2 Then
            outnew(e.Start)
            GoTo 10
        End If
        rs.AbsolutePosition = g
        InputPanel1.Enabled = True
        datum = e.Start
        rs.Fields.Item("datum").Value = datum
        rs.Update()
        If TabControl1.SelectedIndex = 0 Then ListView1.Items.Item(g - 1).Text = datum
        If TabControl1.SelectedIndex = 1 Then ListView2.Items.Item(g - 1).Text = datum
        ' The icon is recomputed with d = chosen date minus today, the opposite sign of openDB's
        ' d, but with the same result: past gives 0, today 1 and future 2. For example, picking
        ' tomorrow gives d = 1 and image 2.
        a = FormatDateTime(Now, DateFormat.ShortDate)
        If TabControl1.SelectedIndex = 0 Then
            Dim d As Integer
            d = DateDiff(DateInterval.Day, CType(a, DateTime), CType(datum, DateTime))
            If d < 0 Then ListView1.Items.Item(g - 1).ImageIndex = 0
            If d = 0 Then ListView1.Items.Item(g - 1).ImageIndex = 1
            If d > 0 Then ListView1.Items.Item(g - 1).ImageIndex = 2
        End If
10:
        InputPanel1.Enabled = False
        Panel1.Visible = False
    End Sub
    ''' <summary>
    ''' Creates and saves an Outlook task with TextBox4's subject and with both start and due set to
    ''' datum. It then appends a row laid out as openOut's rows, with the Oid in the third column.
    ''' </summary>
    Sub outnew(ByVal datum)
        On Error Resume Next
        Dim outlookApp As New InTheHand.PocketOutlook.OutlookApplication
        Dim itm As InTheHand.PocketOutlook.Task = outlookApp.CreateTask
        itm.Subject = TextBox4.Text
        itm.StartDate = datum
        itm.DueDate = datum
        itm.Save()
        Dim itm2 As New ListViewItem
        ListView3.Items.Add(itm2)
        itm2.Text = datum
        itm2.SubItems.Add(itm.Subject)
        itm2.SubItems.Add(itm.Oid)
        itm2.ImageIndex = 4
        itm.Dispose()
        itm = Nothing
        outlookApp.Dispose()
        outlookApp = Nothing
    End Sub
    ''' <summary>
    ''' The record position is the selected index plus one. After rs.Delete, the list row at the
    ''' same index is removed so the list stays in step with rs without a reload.
    ''' </summary>
    Private Sub MenuItem7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem7.Click
        On Error Resume Next
        Dim a
        If TabControl1.SelectedIndex = 0 Then a = ListView1.SelectedIndices(0) + 1
        If TabControl1.SelectedIndex = 1 Then a = ListView2.SelectedIndices(0) + 1
        Dim b
        If Sprache = 0 Then b = MsgBox("Wollen Sie diesen Datensatz wirklich löschen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Löschen...")
        If Sprache = 1 Then b = MsgBox("Would you like delete this record?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Delete...")
        If b = vbNo Then Exit Sub
        rs.AbsolutePosition = a
        rs.Delete()
        If TabControl1.SelectedIndex = 0 Then ListView1.Items.RemoveAt(a - 1)
        If TabControl1.SelectedIndex = 1 Then ListView2.Items.RemoveAt(a - 1)
    End Sub
    ''' <summary>
    ''' Reapplies the layout on every size change, such as a screen rotation.
    ''' </summary>
    Private Sub Form1_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        display()
    End Sub
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        InputPanel1.Enabled = False
        Panel2.Visible = False
    End Sub
    ''' <summary>
    ''' "*" shows everything. Today, tomorrow and yesterday become short-date strings that rsOpen
    ''' compares for equality. "h+" asks rsOpen for dates on or after tomorrow.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        If RadioButton1.Checked = True Then Filter = "*"
        If RadioButton2.Checked = True Then Filter = FormatDateTime(Now, DateFormat.ShortDate)
        If RadioButton3.Checked = True Then Filter = FormatDateTime(DateAdd(DateInterval.Day, 1, Now), DateFormat.ShortDate)
        If RadioButton4.Checked = True Then Filter = FormatDateTime(DateAdd(DateInterval.Day, -1, Now), DateFormat.ShortDate)
        If RadioButton5.Checked = True Then Filter = "h+"
        Panel2.Visible = False
        openDB()
    End Sub
    ''' <summary>
    ''' Column 0 flips Switch1 between 0 and 1 with Abs(x - 1), giving Sort 0 for date ascending or
    ''' Sort 2 for descending; column 1 does the same with Switch2 for Sort 1 or 3. For example,
    ''' Switch1 0 becomes Abs(-1) = 1, so Sort is 2.
    ''' </summary>
    Private Sub ListView1_ColumnClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles ListView1.ColumnClick
        If Power2 = False Then Exit Sub
        Sort = e.Column
        If Sort = 0 Then
            Switch1 = Math.Abs(Switch1 - 1)
            If Switch1 = 0 Then Sort = 0
            If Switch1 = 1 Then Sort = 2
        End If
        If Sort = 1 Then
            Switch2 = Math.Abs(Switch2 - 1)
            If Switch2 = 0 Then Sort = 1
            If Switch2 = 1 Then Sort = 3
        End If
        openDB()
    End Sub
    ''' <summary>
    ''' The filter panel is not offered on the Outlook tab, since Filter only affects rsOpen.
    ''' </summary>
    Private Sub MenuItem8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem8.Click
        If TabControl1.SelectedIndex = 2 Then Exit Sub
        Panel2.Left = (Width - Panel2.Width) / 2
        Panel2.Top = (Height - Panel2.Height) / 2
        If Width / Height >= 1 Then Panel2.Top = 0
        Panel2.Visible = True
    End Sub
    ''' <summary>
    ''' Like the filter, search applies only to the database tabs; the panel is placed one third
    ''' down, or at the top in landscape.
    ''' </summary>
    Private Sub MenuItem9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem9.Click
        If TabControl1.SelectedIndex = 2 Then Exit Sub
        Panel3.Left = (Width - Panel3.Width) / 2
        Panel3.Top = (Height - Panel3.Height) / 3
        If Width / Height >= 1 Then Panel3.Top = 0
        Panel3.Visible = True
        InputPanel1.Enabled = True
        TextBox3.Focus()
    End Sub
    ''' <summary>
    ''' "*" makes rsOpen drop the search condition.
    ''' </summary>
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        Such = "*"
        Panel3.Visible = False
        openDB()
    End Sub
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        InputPanel1.Enabled = False
        Panel3.Visible = False
    End Sub
    ''' <summary>
    ''' The text is used as typed; rsOpen doubles its quotes and splits it on spaces.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Such = TextBox3.Text
        InputPanel1.Enabled = False
        Panel3.Visible = False
        openDB()
    End Sub
    Private Sub MenuItem11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem11.Click
        Close()
    End Sub
    Private Sub ListView1_ItemActivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListView1.ItemActivate
    End Sub
    Private Sub MonthCalendar1_DateChanged(ByVal sender As System.Object, ByVal e As OpenNETCF.Windows.Forms.DateRangeEventArgs) Handles MonthCalendar1.DateChanged
    End Sub
    ''' <summary>
    ''' Flips the archive flag of the selected row: the first tab sets archiv True on the record and
    ''' the second sets it False. The row is removed and rs reopened through rsOpen without
    ''' rebuilding the lists. The global archiv is set to the tab's own value, so the reopened query
    ''' still matches the remaining rows, which keep their order and their match with list
    ''' positions.
    ''' </summary>
    Private Sub MenuItem12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem12.Click
        On Error Resume Next
        If Power2 = False Then Exit Sub
        Power = False
        Dim b As Integer
        Dim list As ListView
        If TabControl1.SelectedIndex = 0 Then list = ListView1
        If TabControl1.SelectedIndex = 1 Then list = ListView2
        b = list.SelectedIndices(0)
        rs.AbsolutePosition = b + 1
        If TabControl1.SelectedIndex = 0 Then rs.Fields.Item("archiv").Value = True : archiv = False
        If TabControl1.SelectedIndex = 1 Then rs.Fields.Item("archiv").Value = False : archiv = True
        rs.Update()
        list.Items.RemoveAt(b)
        rs.Close()
        rsOpen()
        Power = True
    End Sub
    Private Sub ContextMenu1_Popup(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContextMenu1.Popup
    End Sub
    ''' <summary>
    ''' On tabs 0 and 1 the body box is written into the current rs record. On tab 2 the Outlook
    ''' task is found by the Oid in the selected row's third subitem, and TextBox5 is saved as its
    ''' body. The button stays disabled until the next edit.
    ''' </summary>
    Private Sub ToolBar1_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar1.ButtonClick
        On Error Resume Next
        If TabControl1.SelectedIndex = 0 Then rs.Fields.Item("body").Value = TextBox1.Text : rs.Update()
        If TabControl1.SelectedIndex = 1 Then rs.Fields.Item("body").Value = TextBox2.Text : rs.Update()
        If TabControl1.SelectedIndex = 2 Then
            Dim index, Oid
            index = ListView3.SelectedIndices(0)
            Oid = ListView3.Items.Item(index).SubItems.Item(2).Text
            Dim outlookApp As New InTheHand.PocketOutlook.OutlookApplication
            Dim itm As InTheHand.PocketOutlook.Task = outlookApp.GetItemFromOid(Oid, InTheHand.PocketOutlook.ItemType.Task)
            itm.Body = TextBox5.Text
            itm.Save()
            itm.Dispose()
            outlookApp.Dispose()
        End If
        ToolBarButton1.Enabled = False
    End Sub
    ''' <summary>
    ''' Toggles autosave and stores it with speichern. Because Not binds tighter than Or, the save
    ''' button shows when autosave is off or when the Outlook tab is active.
    ''' </summary>
    Private Sub MenuItem13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem13.Click
        MenuItem13.Checked = Not MenuItem13.Checked
        speichern()
        ToolBarButton1.Visible = Not MenuItem13.Checked Or TabControl1.SelectedIndex = 2
    End Sub
    ''' <summary>
    ''' Overwrites aufgaben.ini in the program folder with one line, the Boolean text of
    ''' MenuItem13.Checked, which lesen reads back.
    ''' </summary>
    Sub speichern()
        On Error Resume Next
        Pfad = apath()
        Dim file As System.IO.StreamWriter, tpfad
        tpfad = Pfad & "aufgaben.ini"
        file = System.IO.File.CreateText(tpfad)
        file.WriteLine(MenuItem13.Checked)
        file.Flush()
        file.Close()
    End Sub
    ''' <summary>
    ''' Reads that line back into MenuItem13. If the file is missing or unreadable the errors are
    ''' skipped and the menu keeps its designer state, but the button visibility below is still set
    ''' from it.
    ''' </summary>
    Sub lesen()
        On Error Resume Next
        Pfad = apath()
        Dim file As System.IO.StreamReader, tpfad
        tpfad = Pfad & "aufgaben.ini"
        file = System.IO.File.OpenText(tpfad)
        MenuItem13.Checked = CType(file.ReadLine(), Boolean)
        file.Close()
        ToolBarButton1.Visible = Not MenuItem13.Checked
    End Sub
    Private Sub MenuItem15_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem15.Click
        Programminfo2()
    End Sub
    Private Sub MenuItem16_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem16.Click
        mailTorvirel()
    End Sub
    Private Sub MenuItem17_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem17.Click
        wwwTorvirel()
    End Sub
    ''' <summary>
    ''' Shows the task count, and after Yes appends every Outlook task to the database as an
    ''' unarchived record through the current rs. Search and filter are then cleared so that openDB
    ''' shows the imported rows along with the rest.
    ''' </summary>
    Private Sub MenuItem18_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem18.Click
        On Error Resume Next
        Refresh()
        Dim outlookApp As New InTheHand.PocketOutlook.OutlookApplication
        Dim aufgaben As InTheHand.PocketOutlook.OutlookItemCollection = outlookApp.Tasks.Items
        Dim aufgabe As InTheHand.PocketOutlook.Task
        aufgaben.Sort("[Start]", False)
        Dim d
        If Sprache = 0 Then d = MsgBox("Wollen Sie alle " & aufgaben.Count & " Aufgaben importieren?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Import...")
        If Sprache = 1 Then d = MsgBox("Would you like import all " & aufgaben.Count & " Tasks?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Import...")
        If d = MsgBoxResult.No Then Exit Sub
        Refresh()
        mouse(11)
        Dim dat, subj, body
        For Each aufgabe In aufgaben
            dat = aufgabe.StartDate
            subj = aufgabe.Subject
            body = aufgabe.Body
            rs.AddNew()
            rs.Fields.Item("datum").Value = dat
            rs.Fields.Item("subject").Value = subj
            rs.Fields.Item("body").Value = body
            rs.Fields.Item("archiv").Value = False
            rs.Update()
        Next aufgabe
        aufgabe.Dispose()
        aufgaben.Dispose()
        outlookApp.Dispose()
        Such = "*"
        Filter = "*"
        mouse(0)
        openDB()
    End Sub
    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        InputPanel1.Enabled = False
        Panel4.Visible = False
    End Sub
    ''' <summary>
    ''' On tabs 0 and 1, adds a record dated today with TextBox4's subject and the tab's archive
    ''' flag, then appends and selects a matching row; the selection loads its body through the
    ''' timer. The calendar panel then opens with neu True, so the date picked next is written to
    ''' this selected row. On tab 2 nothing is added here; the calendar pick calls outnew, which
    ''' builds the Outlook task from TextBox4.
    ''' </summary>
    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        Panel4.Visible = False
        Dim subj, datum As String
        Dim archive As Boolean
        Dim img
        Dim list As ListView
        If TabControl1.SelectedIndex <> 2 Then
            subj = TextBox4.Text
            datum = FormatDateTime(Now, DateFormat.ShortDate)
            If TabControl1.SelectedIndex = 0 Then archive = False : list = ListView1 : img = 1
            If TabControl1.SelectedIndex = 1 Then archive = True : list = ListView2 : img = 0
            rs.AddNew()
            rs.Fields.Item("datum").Value = datum
            rs.Fields.Item("subject").Value = subj
            rs.Fields.Item("archiv").Value = archive
            rs.Update()
            Dim itm As New ListViewItem
            list.Items.Add(itm)
            itm.Text = datum
            itm.SubItems.Add(subj)
            itm.ImageIndex = img
            itm.Checked = archive
            list.Items.Item(list.Items.Count - 1).Selected = True
        End If
        InputPanel1.Enabled = False
        Panel1.Left = (Width - Panel1.Width) / 2
        Panel1.Top = (Height - Panel1.Height) / 2
        If Width / Height >= 1 Then Panel1.Top = 0
        Panel1.Visible = True
        neu = True
    End Sub
    ''' <summary>
    ''' From the archive tab this first switches to tab 0. The tab change reloads rs with archiv
    ''' False, so the loop below always marks the first tab's rows as archived, and openDB then
    ''' reloads that view.
    ''' </summary>
    Private Sub MenuItem20_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem20.Click
        On Error Resume Next
        Refresh()
        If TabControl1.SelectedIndex = 1 Then TabControl1.SelectedIndex = 0
        mouse(11)
        Dim a
        For a = 1 To rs.Count
            rs.AbsolutePosition = a
            rs.Fields.Item("archiv").Value = True
            rs.Update()
        Next
        mouse(0)
        openDB()
    End Sub
    ''' <summary>
    ''' rs.Count is read once when the For starts, and each pass deletes whatever is now at position
    ''' 1, so the loop works through the current view from the front.
    ''' </summary>
    Private Sub MenuItem21_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem21.Click
        Refresh()
        Dim d
        If Sprache = 0 Then d = MsgBox("Wollen Sie alle Datensätze in der aktuellen Ansicht löschen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Löschen...")
        If Sprache = 1 Then d = MsgBox("Would you like delete all records in the current view?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Delete...")
        If d = MsgBoxResult.No Then Exit Sub
        Refresh()
        mouse(11)
        Dim a
        For a = 1 To rs.Count
            rs.AbsolutePosition = 1
            rs.Delete()
        Next
        mouse(0)
        openDB()
    End Sub
    ''' <summary>
    ''' Copies whichever record rs currently sits on into a new all-day Outlook appointment on that
    ''' record's date, then saves it and opens it.
    ''' </summary>
    Private Sub MenuItem22_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem22.Click
        On Error Resume Next
        Dim datum, subject, body As Object
        datum = rs.Fields.Item("datum").Value
        subject = rs.Fields.Item("subject").Value
        body = rs.Fields.Item("body").Value
        Dim outApp As New InTheHand.PocketOutlook.OutlookApplication
        Dim itm As InTheHand.PocketOutlook.Appointment = outApp.CreateAppointment
        itm.Subject = subject
        itm.Start = datum
        itm.End = datum
        itm.AllDayEvent = True
        itm.Body = body
        itm.Save()
        itm.Display()
        itm.Dispose()
        itm = Nothing
        outApp.Dispose()
        outApp = Nothing
    End Sub
    ''' <summary>
    ''' Same as the appointment copy, but creates an Outlook task whose start and due dates are both
    ''' the record's date.
    ''' </summary>
    Private Sub MenuItem23_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem23.Click
        On Error Resume Next
        Dim datum, subject, body As Object
        datum = rs.Fields.Item("datum").Value
        subject = rs.Fields.Item("subject").Value
        body = rs.Fields.Item("body").Value
        Dim outApp As New InTheHand.PocketOutlook.OutlookApplication
        Dim itm As InTheHand.PocketOutlook.Task = outApp.CreateTask
        itm.Subject = subject
        itm.StartDate = datum
        itm.DueDate = datum
        itm.Body = body
        itm.Save()
        itm.Display()
        itm.Dispose()
        itm = Nothing
        outApp.Dispose()
        outApp = Nothing
    End Sub
    ''' <summary>
    ''' With Share True only msgShare is called; otherwise the helper program in the program folder
    ''' is started through Shellx.
    ''' </summary>
    Private Sub MenuItem4_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem4.Click
        If Share = True Then msgShare() : Exit Sub
        Shellx(Pfad & "Task Icon.exe", "")
    End Sub
    ''' <summary>
    ''' Like the other lists, only starts a timer; Timer3_Tick loads the Outlook body.
    ''' </summary>
    Private Sub ListView3_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListView3.SelectedIndexChanged
        Timer3.Enabled = True
    End Sub
    ''' <summary>
    ''' Opens the selected Outlook task, found by the Oid in the row's third subitem, in Outlook's
    ''' own view.
    ''' </summary>
    Private Sub MenuItem24_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem24.Click
        On Error Resume Next
        Dim index, Oid
        index = ListView3.SelectedIndices(0)
        Oid = ListView3.Items.Item(index).SubItems.Item(2).Text
        Dim outlookApp As New InTheHand.PocketOutlook.OutlookApplication
        Dim itm As InTheHand.PocketOutlook.Task = outlookApp.GetItemFromOid(Oid, InTheHand.PocketOutlook.ItemType.Task)
        itm.Display()
        itm.Dispose()
        outlookApp.Dispose()
    End Sub
    ''' <summary>
    ''' The task is looked up before the question. After Yes, the Outlook item is deleted and the
    ''' row at the same index removed.
    ''' </summary>
    Private Sub MenuItem26_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem26.Click
        On Error Resume Next
        Dim index, Oid
        index = ListView3.SelectedIndices(0)
        Oid = ListView3.Items.Item(index).SubItems.Item(2).Text
        Dim outlookApp As New InTheHand.PocketOutlook.OutlookApplication
        Dim itm As InTheHand.PocketOutlook.Task = outlookApp.GetItemFromOid(Oid, InTheHand.PocketOutlook.ItemType.Task)
        Dim a
        If Sprache = 0 Then a = MsgBox("Wollen Sie diesen Eintrag löschen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Löschen...")
        If Sprache = 1 Then a = MsgBox("Would you like delete this entry?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Delete...")
        If a = MsgBoxResult.No Then Exit Sub
        itm.Delete()
        ListView3.Items.RemoveAt(index)
        itm.Dispose()
        outlookApp.Dispose()
    End Sub
    ''' <summary>
    ''' Adds the task as an unarchived record through the current rs and leaves the Outlook task in
    ''' place. Nothing reloads the database lists here, so the row appears at the next openDB.
    ''' </summary>
    Private Sub MenuItem25_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem25.Click
        On Error Resume Next
        Dim index, Oid
        index = ListView3.SelectedIndices(0)
        Oid = ListView3.Items.Item(index).SubItems.Item(2).Text
        Dim outlookApp As New InTheHand.PocketOutlook.OutlookApplication
        Dim itm As InTheHand.PocketOutlook.Task = outlookApp.GetItemFromOid(Oid, InTheHand.PocketOutlook.ItemType.Task)
        rs.AddNew()
        rs.Fields.Item("datum").Value = itm.StartDate
        rs.Fields.Item("subject").Value = itm.Subject
        rs.Fields.Item("body").Value = itm.Body
        rs.Fields.Item("archiv").Value = False
        rs.Update()
        itm.Dispose()
        outlookApp.Dispose()
    End Sub
    ''' <summary>
    ''' Same copy, but stored with archiv True, after which the Outlook task and its row are
    ''' deleted.
    ''' </summary>
    Private Sub MenuItem27_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem27.Click
        On Error Resume Next
        Dim index, Oid
        index = ListView3.SelectedIndices(0)
        Oid = ListView3.Items.Item(index).SubItems.Item(2).Text
        Dim outlookApp As New InTheHand.PocketOutlook.OutlookApplication
        Dim itm As InTheHand.PocketOutlook.Task = outlookApp.GetItemFromOid(Oid, InTheHand.PocketOutlook.ItemType.Task)
        rs.AddNew()
        rs.Fields.Item("datum").Value = itm.StartDate
        rs.Fields.Item("subject").Value = itm.Subject
        rs.Fields.Item("body").Value = itm.Body
        rs.Fields.Item("archiv").Value = True
        rs.Update()
        itm.Delete()
        ListView3.Items.RemoveAt(index)
        itm.Dispose()
        outlookApp.Dispose()
    End Sub
    ''' <summary>
    ''' A check change on an Outlook row does what Move does: it copies the task into the database
    ''' as archived and deletes it from Outlook.
    ''' </summary>
    Private Sub ListView3_ItemCheck(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles ListView3.ItemCheck
        On Error Resume Next
        If VersionOS() <= 2003 Then Exit Sub
        Dim index, Oid
        index = e.Index
        Oid = ListView3.Items.Item(index).SubItems.Item(2).Text
        Dim outlookApp As New InTheHand.PocketOutlook.OutlookApplication
        Dim itm As InTheHand.PocketOutlook.Task = outlookApp.GetItemFromOid(Oid, InTheHand.PocketOutlook.ItemType.Task)
        rs.AddNew()
        rs.Fields.Item("datum").Value = itm.StartDate
        rs.Fields.Item("subject").Value = itm.Subject
        rs.Fields.Item("body").Value = itm.Body
        rs.Fields.Item("archiv").Value = True
        rs.Update()
        itm.Delete()
        ' ItemCheck comes before the item changes, so the row leaves the list once the check has finished.
        BeginInvoke(New Action(Of Integer)(AddressOf ListView3.Items.RemoveAt), index)
        itm.Dispose()
        outlookApp.Dispose()
    End Sub
    ''' <summary>
    ''' Any change in the Outlook body box, including a load by Timer3, enables the save button.
    ''' </summary>
    Private Sub TextBox5_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox5.TextChanged
        ToolBarButton1.Enabled = True
    End Sub
    Private Sub TextBox5_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox5.GotFocus
        InputPanel1.Enabled = True
    End Sub
    ''' <summary>
    ''' Reopens rs and cn on the database file and gathers the unarchived rows dated today or later,
    ''' in date order, into txt. For example, two rows give "date1 subj1", CR LF, "date2 subj2".
    ''' When the file is missing it calls openOut instead and leaves txt as it was.
    ''' </summary>
    Sub openDBToday()
        On Error Resume Next
        rs.Close()
        cn.Close()
        Pfad = apath()
        dropfile = Pfad & "aufgaben.cdb"
        If System.IO.File.Exists(dropfile) = False Then openOut() : Exit Sub
        rs = New InTheHand.AdoceNet.Recordset
        cn = New InTheHand.AdoceNet.Connection
        cn.Open(dropfile)
        Dim a
        a = FormatDateTime(Now, DateFormat.ShortDate)
        rs.Open("SELECT * FROM [Aufgaben] WHERE [archiv] = " & False & " AND [datum] >= '" & a & "' ORDER BY [datum] ASC", cn, 3)
        Dim z
        z = rs.Count
        txt = ""
        Dim i
        For i = 1 To z
            rs.AbsolutePosition = i
            Dim dat, subj
            dat = FormatDateTime(rs.Fields.Item("datum").Value, DateFormat.ShortDate)
            subj = rs.Fields.Item("subject").Value
            txt = txt & dat & " " & subj
            If i < z Then txt = txt & vbCrLf
        Next
    End Sub
    ''' <summary>
    ''' Reads three lines from the helper's ini file in the program folder. Only the second line,
    ''' eshow, decides whether the upcoming-task text is built and passed on with a title and an
    ''' icon.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        On Error Resume Next
        Pfad = apath()
        Dim tpfad, fensterx
        Dim file As System.IO.StreamReader
        Dim etoday, eshow
        tpfad = Pfad & "Task Icon.ini"
        file = System.IO.File.OpenText(tpfad)
        fensterx = CType(file.ReadLine, Boolean)
        eshow = CType(file.ReadLine, Boolean)
        etoday = file.ReadLine
        file.Close()
        Dim msg
        If eshow = True Then
            openDBToday()
            Dim plusac
            plusac = " (Access)"
            If Sprache = 0 Then msg = "Tägliche Aufgaben:" & plusac
            If Sprache = 1 Then msg = "Daily Tasks:" & plusac
            TodaySetTitle5(msg)
            TodaySetText5(txt, False)
            TodaySetIcon5(114)
        End If
    End Sub
    ''' <summary>
    ''' Clears the new subject and puts the cursor back in it.
    ''' </summary>
    Private Sub Button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button9.Click
        TextBox4.Text = ""
        TextBox4.Focus()
    End Sub
    ''' <summary>
    ''' One-shot: it disables itself, moves rs to the selected row and shows that row's body,
    ''' leaving rs there for later saves. Clearing the box first means that if the body cannot be
    ''' assigned, for example when it is Null, the error is skipped and the box stays empty instead
    ''' of showing the previous row's text. Power is False meanwhile, so the load is not autosaved.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        On Error Resume Next
        Timer1.Enabled = False
        If Power2 = False Then Exit Sub
        Power = False
        Dim a As Integer
        a = ListView1.SelectedIndices(0) + 1
        rs.AbsolutePosition = a
        TextBox1.Text = ""
        TextBox1.Text = rs.Fields.Item("body").Value
        Power = True
    End Sub
    ''' <summary>
    ''' Same as Timer1_Tick for the archive tab: it moves rs to the selected archived row and loads
    ''' its body into TextBox2 with Power held False.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        On Error Resume Next
        Timer2.Enabled = False
        If Power2 = False Then Exit Sub
        Power = False
        Dim a As Integer
        a = ListView2.SelectedIndices(0) + 1
        rs.AbsolutePosition = a
        TextBox2.Text = ""
        TextBox2.Text = rs.Fields.Item("body").Value
        Power = True
    End Sub
    ''' <summary>
    ''' One-shot: finds the selected Outlook task by its Oid and shows its body in TextBox5, with
    ''' Power held False during the load.
    ''' </summary>
    Private Sub Timer3_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer3.Tick
        On Error Resume Next
        Timer3.Enabled = False
        Power = False
        Dim index, Oid
        index = ListView3.SelectedIndices(0)
        Oid = ListView3.Items.Item(index).SubItems.Item(2).Text
        Dim outlookApp As New InTheHand.PocketOutlook.OutlookApplication
        Dim itm As InTheHand.PocketOutlook.Task = outlookApp.GetItemFromOid(Oid, InTheHand.PocketOutlook.ItemType.Task)
        TextBox5.Text = itm.Body
        itm.Dispose()
        outlookApp.Dispose()
        Power = True
    End Sub
End Class
End Namespace
