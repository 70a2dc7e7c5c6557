Imports InTheHand.AdoceNet

Namespace Aufgaben
''' <summary>
''' Each test cleans the folder, so its first run creates the database.
''' </summary>
Public Class StartTests
    Private Shared Function Sample() As String
        ' Sprache is read when this is called, after the run, and 0 picks the German sample.
        Return If(Sprache = 0, "Beispiel", "Sample")
    End Function

    <Fact>
    Public Sub FirstStartCreatesTheDatabaseWithItsSampleInAktuell()
        AppRun.Clean()
        Dim listed As String() = Nothing
        Dim run = AppRun.Start(Sub(r) listed = AppRun.Rows(r.Form.ListView1))
        Assert.True(IO.File.Exists(apath() & "aufgaben.cdb"))
        ' A first start lists only the sample, dated today, with last field 1.
        Assert.Equal({AppRun.Day(0) & "|" & Sample() & "|1"}, listed)
        Assert.StartsWith(app & ": Shareware", run.Dialogs.Single())
    End Sub

    <Fact>
    Public Sub SecondStartKeepsTheFileAndListsThreeCurrentRecordsByDate()
        AppRun.Clean()
        AppRun.Start()
        Dim db As New Connection, add As New Recordset
        db.Open(apath() & "aufgaben.cdb")
        add.Open("SELECT * FROM [Aufgaben]", db, 3)
        ' Erledigt is dated today and would fall within the first three by date, yet it is
        ' archived. Drei, three days out, sorts fourth.
        For Each r In {({"Zwei", 2, False}), ({"Alt", -1, False}), ({"Erledigt", 0, True}), ({"Drei", 3, False})}
            add.AddNew()
            add.Fields.Item("datum").Value = AppRun.Day(r(1))
            add.Fields.Item("subject").Value = r(0)
            add.Fields.Item("archiv").Value = r(2)
            add.Update()
        Next
        add.Close()
        db.Close()
        Dim listed As String() = Nothing
        Dim run = AppRun.Start(Sub(r) listed = AppRun.Rows(r.Form.ListView1))
        ' Share mode lists the first three by date; the archived record stays out of "Aktuell".
        Assert.Equal({AppRun.Day(-1) & "|Alt|0", AppRun.Day(0) & "|" & Sample() & "|1", AppRun.Day(2) & "|Zwei|2"}, listed)
        Assert.StartsWith(app & ": Shareware", run.Dialogs.Single())
    End Sub
End Class
End Namespace
