Imports System.Runtime.ExceptionServices

Namespace Aufgaben
''' <summary>
''' Starts Form1 as Form1.Main does, in the program's folder (apath: the test assembly's folder),
''' runs a script on the running form, then closes it. Every dialog the program opens meanwhile
''' (MsgBox, InputBox) is answered as a user would: by clicking the button queued with Answer,
''' or OK when none is queued. Dialogs keeps the caption and text of each dialog, in order.
''' Tests run one at a time in one folder: begin with Clean() for a first start, e.g.
'''   AppRun.Clean()
'''   Dim run = AppRun.Start(Sub(r)
'''                              r.Answer("Yes")               ' for the MsgBox the click opens
'''                              r.Form.MenuItem21.PerformClick()
'''                          End Sub)
''' </summary>
Public Class AppRun
    Public Property Form As Form1
    Public ReadOnly Dialogs As New List(Of String)
    Private ReadOnly answers As New Queue(Of Func(Of Form, Boolean))
    Private WithEvents clicker As New Timer With {.Interval = 50}

    ''' <summary>Deletes what the program and its stand-ins leave in its folder, for a first start.</summary>
    Public Shared Sub Clean()
        For Each f In {"aufgaben.cdb", "aufgaben.ini", "PocketOutlook.xml", "Today screen.txt", "Task Icon.ini", "pl.dat"}
            IO.File.Delete(apath() & f)
        Next
    End Sub

    ''' <summary>Starts Form1, answers the share notice, runs script on the UI thread and closes the form.</summary>
    Public Shared Function Start(Optional ByVal script As Action(Of AppRun) = Nothing) As AppRun
        Dim run As New AppRun
        Dim failure As Exception = Nothing
        run.clicker.Start()
        run.Form = New Form1
        AddHandler run.Form.Shown,
            Sub()
                Try
                    run.Wait(200)
                    If script IsNot Nothing Then script(run)
                Catch ex As Exception
                    failure = ex
                End Try
                run.Form.Close()
            End Sub
        Application.Run(run.Form)
        run.clicker.Dispose()
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
        Return run
    End Function

    ''' <summary>The next dialog gets a click on the button with this text (e.g. "Yes", "No", "Cancel").</summary>
    Public Sub Answer(ByVal button As String)
        answers.Enqueue(Function(d) Click(d, button))
    End Sub

    ''' <summary>The next dialog gets text typed into its text box, then OK (an InputBox).</summary>
    Public Sub Answer(ByVal button As String, ByVal text As String)
        answers.Enqueue(Function(d)
                            Controls(d).OfType(Of TextBox)().First().Text = text
                            Return Click(d, button)
                        End Function)
    End Sub

    ''' <summary>Lets the program handle its events (its timers load notes after a selection).</summary>
    Public Sub Wait(ByVal milliseconds As Integer)
        Dim until = Date.Now.AddMilliseconds(milliseconds)
        Do While Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>A tap on a row: it alone is selected.</summary>
    Public Shared Sub SelectRow(ByVal r As AppRun, ByVal list As ListView, ByVal index As Integer)
        list.SelectedItems.Clear()
        list.Items(index).Selected = True
        r.Wait(100)
    End Sub

    ''' <summary>What a control does on a click it handles itself (a day, a column header, a toolbar button).</summary>
    Public Shared Sub Raise(ByVal c As Control, ByVal handler As String, ByVal e As EventArgs)
        c.GetType().GetMethod(handler, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(c, {e})
    End Sub

    ''' <summary>The short date of today plus offset days, as the lists show it.</summary>
    Public Shared Function Day(ByVal offset As Integer) As String
        Return FormatDateTime(Today.AddDays(offset), DateFormat.ShortDate)
    End Function

    ''' <summary>The rows of a list as "date|subject|image index".</summary>
    Public Shared Function Rows(ByVal list As ListView) As String()
        Return list.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text & "|" & i.SubItems(1).Text & "|" & i.ImageIndex).ToArray()
    End Function

    Private Shared Function Controls(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(Controls(x)))
    End Function

    Private Shared Function Click(ByVal dialog As Form, ByVal button As String) As Boolean
        Dim b = Controls(dialog).OfType(Of Button)().FirstOrDefault(Function(x) x.Text.Replace("&", "") = button)
        If b Is Nothing Then Return False
        b.PerformClick()
        Return True
    End Function

    Private Sub clicker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles clicker.Tick
        For Each d In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot Form AndAlso f.Visible).ToList()
            clicker.Stop()
            Dialogs.Add(d.Text & ": " & DialogText(d))
            Dim answer = If(answers.Count > 0, answers.Dequeue(), Function(x) Click(x, "OK"))
            If Not answer(d) Then d.Close()
            clicker.Start()
        Next
    End Sub

    ' Mono's message box draws its text itself and keeps it in a field; an InputBox shows it in a label.
    Private Shared Function DialogText(ByVal d As Form) As String
        Dim f = d.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
            FirstOrDefault(Function(x) x.FieldType Is GetType(String) AndAlso x.Name.Contains("text"))
        If f Is Nothing Then Return String.Join(" ", Controls(d).OfType(Of Label)().Select(Function(l) l.Text))
        Return CStr(f.GetValue(d))
    End Function
End Class
End Namespace
