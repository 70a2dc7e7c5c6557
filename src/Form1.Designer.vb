Namespace Aufgaben
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents InputPanel1 As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents ContextMenu1 As System.Windows.Forms.ContextMenu
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ListView2 As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents MenuItem7 As System.Windows.Forms.MenuItem
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents MonthCalendar1 As OpenNETCF.Windows.Forms.MonthCalendar
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents MenuItem8 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem9 As System.Windows.Forms.MenuItem
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents MenuItem10 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem11 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem12 As System.Windows.Forms.MenuItem
    Friend WithEvents ToolBar1 As System.Windows.Forms.ToolBar
    Friend WithEvents ToolBarButton1 As System.Windows.Forms.ToolBarButton
    Friend WithEvents MenuItem13 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem14 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem15 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem16 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem17 As System.Windows.Forms.MenuItem
    Friend WithEvents RadioButton3 As System.Windows.Forms.RadioButton
    Friend WithEvents MenuItem18 As System.Windows.Forms.MenuItem
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents MenuItem19 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem20 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem21 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem22 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem23 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents ListView3 As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents TextBox5 As System.Windows.Forms.TextBox
    Friend WithEvents ColumnHeader7 As System.Windows.Forms.ColumnHeader
    Friend WithEvents RadioButton4 As System.Windows.Forms.RadioButton
    Friend WithEvents ContextMenu2 As System.Windows.Forms.ContextMenu
    Friend WithEvents MenuItem24 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem25 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem26 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem27 As System.Windows.Forms.MenuItem
    Friend WithEvents RadioButton5 As System.Windows.Forms.RadioButton
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents Timer3 As System.Windows.Forms.Timer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Form1))
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me.MenuItem8 = New System.Windows.Forms.MenuItem
        Me.MenuItem9 = New System.Windows.Forms.MenuItem
        Me.MenuItem13 = New System.Windows.Forms.MenuItem
        Me.MenuItem18 = New System.Windows.Forms.MenuItem
        Me.MenuItem19 = New System.Windows.Forms.MenuItem
        Me.MenuItem20 = New System.Windows.Forms.MenuItem
        Me.MenuItem21 = New System.Windows.Forms.MenuItem
        Me.MenuItem4 = New System.Windows.Forms.MenuItem
        Me.MenuItem10 = New System.Windows.Forms.MenuItem
        Me.MenuItem11 = New System.Windows.Forms.MenuItem
        Me.MenuItem14 = New System.Windows.Forms.MenuItem
        Me.MenuItem15 = New System.Windows.Forms.MenuItem
        Me.MenuItem16 = New System.Windows.Forms.MenuItem
        Me.MenuItem17 = New System.Windows.Forms.MenuItem
        Me.ContextMenu1 = New System.Windows.Forms.ContextMenu
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.MenuItem6 = New System.Windows.Forms.MenuItem
        Me.MenuItem7 = New System.Windows.Forms.MenuItem
        Me.MenuItem12 = New System.Windows.Forms.MenuItem
        Me.MenuItem22 = New System.Windows.Forms.MenuItem
        Me.MenuItem23 = New System.Windows.Forms.MenuItem
        Me.ImageList1 = New System.Windows.Forms.ImageList
        Me.InputPanel1 = New Microsoft.WindowsCE.Forms.InputPanel
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.ListView1 = New System.Windows.Forms.ListView
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.ListView2 = New System.Windows.Forms.ListView
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.ListView3 = New System.Windows.Forms.ListView
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader6 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader7 = New System.Windows.Forms.ColumnHeader
        Me.ContextMenu2 = New System.Windows.Forms.ContextMenu
        Me.MenuItem24 = New System.Windows.Forms.MenuItem
        Me.MenuItem26 = New System.Windows.Forms.MenuItem
        Me.MenuItem25 = New System.Windows.Forms.MenuItem
        Me.MenuItem27 = New System.Windows.Forms.MenuItem
        Me.TextBox5 = New System.Windows.Forms.TextBox
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.Button1 = New System.Windows.Forms.Button
        Me.MonthCalendar1 = New OpenNETCF.Windows.Forms.MonthCalendar
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.RadioButton5 = New System.Windows.Forms.RadioButton
        Me.RadioButton4 = New System.Windows.Forms.RadioButton
        Me.RadioButton3 = New System.Windows.Forms.RadioButton
        Me.Button3 = New System.Windows.Forms.Button
        Me.RadioButton2 = New System.Windows.Forms.RadioButton
        Me.RadioButton1 = New System.Windows.Forms.RadioButton
        Me.Label1 = New System.Windows.Forms.Label
        Me.Button2 = New System.Windows.Forms.Button
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.Label3 = New System.Windows.Forms.Label
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.Button6 = New System.Windows.Forms.Button
        Me.TextBox3 = New System.Windows.Forms.TextBox
        Me.Button4 = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.Button5 = New System.Windows.Forms.Button
        Me.ToolBar1 = New System.Windows.Forms.ToolBar
        Me.ToolBarButton1 = New System.Windows.Forms.ToolBarButton
        Me.Panel4 = New System.Windows.Forms.Panel
        Me.Button9 = New System.Windows.Forms.Button
        Me.Button7 = New System.Windows.Forms.Button
        Me.Label5 = New System.Windows.Forms.Label
        Me.TextBox4 = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Button8 = New System.Windows.Forms.Button
        Me.Timer1 = New System.Windows.Forms.Timer
        Me.Timer2 = New System.Windows.Forms.Timer
        Me.Timer3 = New System.Windows.Forms.Timer
        Me.MainMenu1.MenuItems.Add(Me.MenuItem1)
        Me.MainMenu1.MenuItems.Add(Me.MenuItem2)
        Me.MainMenu1.MenuItems.Add(Me.MenuItem14)
        '
        'MenuItem1
        '
        Me.MenuItem1.Text = "Neu"
        '
        'MenuItem2
        '
        Me.MenuItem2.MenuItems.Add(Me.MenuItem5)
        Me.MenuItem2.MenuItems.Add(Me.MenuItem8)
        Me.MenuItem2.MenuItems.Add(Me.MenuItem9)
        Me.MenuItem2.MenuItems.Add(Me.MenuItem13)
        Me.MenuItem2.MenuItems.Add(Me.MenuItem18)
        Me.MenuItem2.MenuItems.Add(Me.MenuItem19)
        Me.MenuItem2.MenuItems.Add(Me.MenuItem4)
        Me.MenuItem2.MenuItems.Add(Me.MenuItem10)
        Me.MenuItem2.MenuItems.Add(Me.MenuItem11)
        Me.MenuItem2.Text = "Menü"
        '
        'MenuItem5
        '
        Me.MenuItem5.Text = "Aktualisieren"
        '
        'MenuItem8
        '
        Me.MenuItem8.Text = "Filter..."
        '
        'MenuItem9
        '
        Me.MenuItem9.Text = "Suchen..."
        '
        'MenuItem13
        '
        Me.MenuItem13.Text = "Text immer sofort speichern"
        '
        'MenuItem18
        '
        Me.MenuItem18.Text = "Aufgaben aus Outlook importieren..."
        '
        'MenuItem19
        '
        Me.MenuItem19.MenuItems.Add(Me.MenuItem20)
        Me.MenuItem19.MenuItems.Add(Me.MenuItem21)
        Me.MenuItem19.Text = "Alle Datensätze"
        '
        'MenuItem20
        '
        Me.MenuItem20.Text = "ins Archiv"
        '
        'MenuItem21
        '
        Me.MenuItem21.Text = "Löschen!"
        '
        'MenuItem4
        '
        Me.MenuItem4.Text = "Today Plugin..."
        '
        'MenuItem10
        '
        Me.MenuItem10.Text = "-"
        '
        'MenuItem11
        '
        Me.MenuItem11.Text = "Beenden"
        '
        'MenuItem14
        '
        Me.MenuItem14.MenuItems.Add(Me.MenuItem15)
        Me.MenuItem14.MenuItems.Add(Me.MenuItem16)
        Me.MenuItem14.MenuItems.Add(Me.MenuItem17)
        Me.MenuItem14.Text = "Hilfe"
        '
        'MenuItem15
        '
        Me.MenuItem15.Text = "Info"
        '
        'MenuItem16
        '
        Me.MenuItem16.Text = "eMail"
        '
        'MenuItem17
        '
        Me.MenuItem17.Text = "Internet"
        '
        'ContextMenu1
        '
        Me.ContextMenu1.MenuItems.Add(Me.MenuItem3)
        Me.ContextMenu1.MenuItems.Add(Me.MenuItem6)
        Me.ContextMenu1.MenuItems.Add(Me.MenuItem7)
        Me.ContextMenu1.MenuItems.Add(Me.MenuItem12)
        Me.ContextMenu1.MenuItems.Add(Me.MenuItem22)
        Me.ContextMenu1.MenuItems.Add(Me.MenuItem23)
        '
        'MenuItem3
        '
        Me.MenuItem3.Text = "Datum ändern"
        '
        'MenuItem6
        '
        Me.MenuItem6.Text = "Betreff ändern"
        '
        'MenuItem7
        '
        Me.MenuItem7.Text = "Datensatz löschen"
        '
        'MenuItem12
        '
        Me.MenuItem12.Text = "[v] Erledigt (ins Archiv)"
        '
        'MenuItem22
        '
        Me.MenuItem22.Text = "in Kalender..."
        '
        'MenuItem23
        '
        Me.MenuItem23.Text = "in Aufgaben..."
        '
        'ImageList1
        '
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource"), System.Drawing.Image))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource1"), System.Drawing.Image))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource2"), System.Drawing.Image))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource3"), System.Drawing.Image))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource4"), System.Drawing.Image))
        Me.ImageList1.ImageSize = New System.Drawing.Size(16, 16)
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(938, 244)
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage1.Controls.Add(Me.ListView1)
        Me.TabPage1.Controls.Add(Me.TextBox1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 4)
        Me.TabPage1.Size = New System.Drawing.Size(930, 218)
        Me.TabPage1.Text = "Aktuell"
        '
        'ListView1
        '
        Me.ListView1.CheckBoxes = True
        Me.ListView1.MultiSelect = False
        Me.ListView1.Columns.Add(Me.ColumnHeader1)
        Me.ListView1.Columns.Add(Me.ColumnHeader2)
        Me.ListView1.ContextMenu = Me.ContextMenu1
        Me.ListView1.FullRowSelect = True
        Me.ListView1.LargeImageList = Me.ImageList1
        Me.ListView1.Location = New System.Drawing.Point(4, 84)
        Me.ListView1.Size = New System.Drawing.Size(232, 132)
        Me.ListView1.SmallImageList = Me.ImageList1
        Me.ListView1.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Datum"
        Me.ColumnHeader1.Width = 80
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Betreff"
        Me.ColumnHeader2.Width = 200
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(4, 4)
        Me.TextBox1.Multiline = True
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox1.Size = New System.Drawing.Size(232, 76)
        Me.TextBox1.Text = ""
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.ListView2)
        Me.TabPage2.Controls.Add(Me.TextBox2)
        Me.TabPage2.Location = New System.Drawing.Point(4, 4)
        Me.TabPage2.Size = New System.Drawing.Size(930, 218)
        Me.TabPage2.Text = "Archiv"
        '
        'ListView2
        '
        Me.ListView2.CheckBoxes = True
        Me.ListView2.MultiSelect = False
        Me.ListView2.Columns.Add(Me.ColumnHeader3)
        Me.ListView2.Columns.Add(Me.ColumnHeader4)
        Me.ListView2.ContextMenu = Me.ContextMenu1
        Me.ListView2.FullRowSelect = True
        Me.ListView2.LargeImageList = Me.ImageList1
        Me.ListView2.Location = New System.Drawing.Point(4, 84)
        Me.ListView2.Size = New System.Drawing.Size(232, 124)
        Me.ListView2.SmallImageList = Me.ImageList1
        Me.ListView2.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Datum"
        Me.ColumnHeader3.Width = 80
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Betreff"
        Me.ColumnHeader4.Width = 200
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(4, 4)
        Me.TextBox2.Multiline = True
        Me.TextBox2.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox2.Size = New System.Drawing.Size(232, 76)
        Me.TextBox2.Text = ""
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.ListView3)
        Me.TabPage3.Controls.Add(Me.TextBox5)
        Me.TabPage3.Location = New System.Drawing.Point(4, 4)
        Me.TabPage3.Size = New System.Drawing.Size(930, 218)
        Me.TabPage3.Text = "Outlook"
        '
        'ListView3
        '
        Me.ListView3.CheckBoxes = True
        Me.ListView3.MultiSelect = False
        Me.ListView3.Columns.Add(Me.ColumnHeader5)
        Me.ListView3.Columns.Add(Me.ColumnHeader6)
        Me.ListView3.Columns.Add(Me.ColumnHeader7)
        Me.ListView3.ContextMenu = Me.ContextMenu2
        Me.ListView3.FullRowSelect = True
        Me.ListView3.LargeImageList = Me.ImageList1
        Me.ListView3.Location = New System.Drawing.Point(4, 84)
        Me.ListView3.Size = New System.Drawing.Size(232, 132)
        Me.ListView3.SmallImageList = Me.ImageList1
        Me.ListView3.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "Datum"
        Me.ColumnHeader5.Width = 80
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Text = "Betreff"
        Me.ColumnHeader6.Width = 200
        '
        'ColumnHeader7
        '
        Me.ColumnHeader7.Text = "OID"
        Me.ColumnHeader7.Width = 0
        '
        'ContextMenu2
        '
        Me.ContextMenu2.MenuItems.Add(Me.MenuItem24)
        Me.ContextMenu2.MenuItems.Add(Me.MenuItem26)
        Me.ContextMenu2.MenuItems.Add(Me.MenuItem25)
        Me.ContextMenu2.MenuItems.Add(Me.MenuItem27)
        '
        'MenuItem24
        '
        Me.MenuItem24.Text = "Öffnen"
        '
        'MenuItem26
        '
        Me.MenuItem26.Text = "Löschen"
        '
        'MenuItem25
        '
        Me.MenuItem25.Text = "Nach 'Aktuell' kopieren"
        '
        'MenuItem27
        '
        Me.MenuItem27.Text = "Nach 'Archiv' verschieben"
        '
        'TextBox5
        '
        Me.TextBox5.Location = New System.Drawing.Point(4, 4)
        Me.TextBox5.Multiline = True
        Me.TextBox5.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox5.Size = New System.Drawing.Size(232, 76)
        Me.TextBox5.Text = ""
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Gray
        Me.Panel1.Controls.Add(Me.Button1)
        Me.Panel1.Controls.Add(Me.MonthCalendar1)
        Me.Panel1.Location = New System.Drawing.Point(8, 252)
        Me.Panel1.Size = New System.Drawing.Size(192, 160)
        Me.Panel1.Visible = False
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(172, 4)
        Me.Button1.Size = New System.Drawing.Size(16, 16)
        Me.Button1.Text = "x"
        '
        'MonthCalendar1
        '
        Me.MonthCalendar1.AnnuallyBoldedDates = New System.DateTime(-1) {}
        Me.MonthCalendar1.BoldedDates = New System.DateTime(-1) {}
        Me.MonthCalendar1.CalendarDimensions = New System.Drawing.Size(1, 1)
        Me.MonthCalendar1.FirstDayOfWeek = CType(-1, OpenNETCF.Windows.Forms.Day)
        Me.MonthCalendar1.Location = New System.Drawing.Point(4, 4)
        Me.MonthCalendar1.MonthlyBoldedDates = New System.DateTime(-1) {}
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.SteelBlue
        Me.Panel2.Controls.Add(Me.RadioButton5)
        Me.Panel2.Controls.Add(Me.RadioButton4)
        Me.Panel2.Controls.Add(Me.RadioButton3)
        Me.Panel2.Controls.Add(Me.Button3)
        Me.Panel2.Controls.Add(Me.RadioButton2)
        Me.Panel2.Controls.Add(Me.RadioButton1)
        Me.Panel2.Controls.Add(Me.Label1)
        Me.Panel2.Controls.Add(Me.Button2)
        Me.Panel2.Location = New System.Drawing.Point(212, 252)
        Me.Panel2.Size = New System.Drawing.Size(196, 104)
        Me.Panel2.Visible = False
        '
        'RadioButton5
        '
        Me.RadioButton5.Location = New System.Drawing.Point(72, 64)
        Me.RadioButton5.Size = New System.Drawing.Size(84, 16)
        Me.RadioButton5.Text = "Heute+"
        '
        'RadioButton4
        '
        Me.RadioButton4.Location = New System.Drawing.Point(8, 44)
        Me.RadioButton4.Size = New System.Drawing.Size(148, 16)
        Me.RadioButton4.Text = "Gestern"
        '
        'RadioButton3
        '
        Me.RadioButton3.Location = New System.Drawing.Point(8, 84)
        Me.RadioButton3.Size = New System.Drawing.Size(116, 16)
        Me.RadioButton3.Text = "Morgen"
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(148, 80)
        Me.Button3.Size = New System.Drawing.Size(40, 20)
        Me.Button3.Text = "OK"
        '
        'RadioButton2
        '
        Me.RadioButton2.Location = New System.Drawing.Point(8, 64)
        Me.RadioButton2.Size = New System.Drawing.Size(64, 16)
        Me.RadioButton2.Text = "Heute"
        '
        'RadioButton1
        '
        Me.RadioButton1.Checked = True
        Me.RadioButton1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.RadioButton1.Location = New System.Drawing.Point(8, 24)
        Me.RadioButton1.Size = New System.Drawing.Size(148, 16)
        Me.RadioButton1.Text = "Alles anzeigen"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.Label1.Location = New System.Drawing.Point(4, 4)
        Me.Label1.Size = New System.Drawing.Size(100, 16)
        Me.Label1.Text = "Filter:"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(176, 4)
        Me.Button2.Size = New System.Drawing.Size(16, 16)
        Me.Button2.Text = "x"
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.Color.DarkKhaki
        Me.Panel3.Controls.Add(Me.Button4)
        Me.Panel3.Controls.Add(Me.Button6)
        Me.Panel3.Controls.Add(Me.Label3)
        Me.Panel3.Controls.Add(Me.CheckBox1)
        Me.Panel3.Controls.Add(Me.TextBox3)
        Me.Panel3.Controls.Add(Me.Label2)
        Me.Panel3.Controls.Add(Me.Button5)
        Me.Panel3.Location = New System.Drawing.Point(420, 252)
        Me.Panel3.Size = New System.Drawing.Size(196, 104)
        Me.Panel3.Visible = False
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 48)
        Me.Label3.Size = New System.Drawing.Size(180, 16)
        Me.Label3.Text = "Bei mehreren Wörtern:"
        '
        'CheckBox1
        '
        Me.CheckBox1.Location = New System.Drawing.Point(12, 64)
        Me.CheckBox1.Size = New System.Drawing.Size(176, 16)
        Me.CheckBox1.Text = "mit irgendeinem der Wörter"
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(12, 80)
        Me.Button6.Size = New System.Drawing.Size(124, 20)
        Me.Button6.Text = "Alles anzeigen"
        '
        'TextBox3
        '
        Me.TextBox3.Location = New System.Drawing.Point(8, 24)
        Me.TextBox3.Size = New System.Drawing.Size(180, 20)
        Me.TextBox3.Text = ""
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(148, 80)
        Me.Button4.Size = New System.Drawing.Size(40, 20)
        Me.Button4.Text = "OK"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.Label2.Location = New System.Drawing.Point(4, 4)
        Me.Label2.Size = New System.Drawing.Size(100, 16)
        Me.Label2.Text = "Suchen:"
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(176, 4)
        Me.Button5.Size = New System.Drawing.Size(16, 16)
        Me.Button5.Text = "x"
        '
        'ToolBar1
        '
        Me.ToolBar1.Buttons.Add(Me.ToolBarButton1)
        Me.ToolBar1.ImageList = Me.ImageList1
        ' The device shows the toolbar in its menu bar; here it lies at the bottom, over the tabs.
        Me.ToolBar1.Dock = System.Windows.Forms.DockStyle.Bottom
        '
        'ToolBarButton1
        '
        Me.ToolBarButton1.Enabled = False
        Me.ToolBarButton1.ImageIndex = 3
        '
        'Panel4
        '
        Me.Panel4.BackColor = System.Drawing.Color.OliveDrab
        Me.Panel4.Controls.Add(Me.Button9)
        Me.Panel4.Controls.Add(Me.Button7)
        Me.Panel4.Controls.Add(Me.Label5)
        Me.Panel4.Controls.Add(Me.TextBox4)
        Me.Panel4.Controls.Add(Me.Label4)
        Me.Panel4.Controls.Add(Me.Button8)
        Me.Panel4.Location = New System.Drawing.Point(628, 252)
        Me.Panel4.Size = New System.Drawing.Size(196, 104)
        Me.Panel4.Visible = False
        '
        'Button9
        '
        Me.Button9.Location = New System.Drawing.Point(156, 4)
        Me.Button9.Size = New System.Drawing.Size(16, 16)
        Me.Button9.Text = "c"
        '
        'Button7
        '
        Me.Button7.Location = New System.Drawing.Point(148, 80)
        Me.Button7.Size = New System.Drawing.Size(40, 20)
        Me.Button7.Text = "OK"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(8, 56)
        Me.Label5.Size = New System.Drawing.Size(180, 20)
        Me.Label5.Text = "Geben Sie ein Betreff ein."
        '
        'TextBox4
        '
        Me.TextBox4.Location = New System.Drawing.Point(8, 32)
        Me.TextBox4.Size = New System.Drawing.Size(180, 20)
        Me.TextBox4.Text = ""
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.Label4.Location = New System.Drawing.Point(4, 4)
        Me.Label4.Size = New System.Drawing.Size(100, 16)
        Me.Label4.Text = "Neu:"
        '
        'Button8
        '
        Me.Button8.Location = New System.Drawing.Point(176, 4)
        Me.Button8.Size = New System.Drawing.Size(16, 16)
        Me.Button8.Text = "x"
        '
        'Timer1
        '
        Me.Timer1.Interval = 10
        '
        'Timer2
        '
        Me.Timer2.Interval = 10
        '
        'Timer3
        '
        Me.Timer3.Interval = 10
        '
        'Form1
        '
        ' At Mono's default 8.25 points the 20-pixel buttons draw no text; at 8 they do.
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!)
        Me.ClientSize = New System.Drawing.Size(938, 453)
        Me.Controls.Add(Me.Panel4)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.ToolBar1)
        Me.Controls.Add(Me.TabControl1)
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Text = "Tägl. Aufgaben"

    End Sub
End Class
End Namespace
