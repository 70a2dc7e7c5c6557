Imports System.Globalization

Namespace Aufgaben
''' <summary>
''' The values Form1 and pOutlook share, and the routines they call for paths, the cursor, the
''' shareware notice, the system version, the language, Help, starting programs and the Today screen.
''' </summary>
Module Module1
    Public app As String
    Public exe As String
    Public ver As String
    Public Pfad As String
    Public dropfile As String
    Public Filter As String
    Public Such As String
    Public Share As Boolean
    Public archiv As Boolean
    Public Power As Boolean
    Public Power2 As Boolean
    Public neu As Boolean
    Public Sort As Integer
    Public Sprache As Integer
    Public Switch1 As Integer
    Public Switch2 As Integer
    Public rs As InTheHand.AdoceNet.Recordset
    Public rs3 As InTheHand.AdoceNet.Recordset
    Public cn As InTheHand.AdoceNet.Connection

    ''' <summary>The program's folder, ending in a separator.</summary>
    Function apath() As String
        Dim p As String = AppDomain.CurrentDomain.BaseDirectory
        If Not p.EndsWith(IO.Path.DirectorySeparatorChar) Then p = p & IO.Path.DirectorySeparatorChar
        Return p
    End Function

    ''' <summary>11 shows the wait cursor, any other value the normal one.</summary>
    Sub mouse(ByVal n As Integer)
        If n = 11 Then Cursor.Current = Cursors.WaitCursor Else Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>The notice of the shareware mode, shown while Share is True.</summary>
    Sub msgShare()
        If Share = False Then Exit Sub
        If Sprache = 0 Then
            MsgBox("Shareware-Version: Jede Liste zeigt höchstens drei Einträge.", MsgBoxStyle.Information, app)
        Else
            MsgBox("Shareware version: each list holds at most three entries.", MsgBoxStyle.Information, app)
        End If
    End Sub

    ''' <summary>
    ''' The system's version as a year: Pocket PC 2002 and 2003 (Windows CE 3 and 4), Windows Mobile
    ''' 2005 (CE 5.0, 5.1) and 2007 (CE 5.2 and later). Other systems count as newer than all of them.
    ''' </summary>
    Function VersionOS() As Integer
        Dim v As Version = Environment.OSVersion.Version
        If Environment.OSVersion.Platform <> PlatformID.WinCE Then Return 2009
        If v.Major < 4 Then Return 2002
        If v.Major = 4 Then Return 2003
        If v.Major = 5 And v.Minor < 2 Then Return 2005
        Return 2007
    End Function

    ''' <summary>Sprache 0 (German) for a German user interface, else 1 (English).</summary>
    Sub readSprache()
        If CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "de" Then Sprache = 0 Else Sprache = 1
    End Sub

    Sub Programminfo2()
        MsgBox(app & " " & ver, MsgBoxStyle.Information, "Info")
    End Sub

    ''' <summary>Opens a new mail about the program in the mail program.</summary>
    Sub mailTorvirel()
        Shellx("mailto:?subject=" & Uri.EscapeDataString(app & " " & ver), "")
    End Sub

    ''' <summary>Opens Homepage, the program's web page; while it is empty, Shellx starts nothing.</summary>
    Sub wwwTorvirel()
        Shellx(Homepage, "")
    End Sub

    Public Homepage As String = ""

    ''' <summary>Starts a program or opens a document; a failure to start is ignored.</summary>
    Sub Shellx(ByVal file As String, ByVal args As String)
        On Error Resume Next
        Process.Start(file, args)
    End Sub

    Sub TodaySetTitle5(ByVal text As String)
        TodayScreen.Today.SetTitle(text)
    End Sub

    Sub TodaySetText5(ByVal text As String, ByVal append As Boolean)
        TodayScreen.Today.SetText(text, append)
    End Sub

    Sub TodaySetIcon5(ByVal icon As Integer)
        TodayScreen.Today.SetIcon(icon)
    End Sub
End Module
End Namespace
