' Stand-in for the device's Today screen (a device part), where Tägliche Aufgaben leaves a title,
' a text and an icon on exit: keeps them in "Today screen.txt" beside the program, line 1 the
' title, line 2 the icon number, the lines after it the text.
Namespace TodayScreen

    Public Module Today
        Private Function FilePath() As String
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Today screen.txt")
        End Function

        Private Function Parts() As String()
            Dim p = {"", "", ""}
            If IO.File.Exists(FilePath()) Then
                Dim old = IO.File.ReadAllText(FilePath()).Split(New String() {vbCrLf}, 3, StringSplitOptions.None)
                Array.Copy(old, p, old.Length)
            End If
            Return p
        End Function

        Private Sub Write(ByVal index As Integer, ByVal value As String)
            Dim p = Parts()
            p(index) = value
            IO.File.WriteAllText(FilePath(), String.Join(vbCrLf, p))
        End Sub

        Public Sub SetTitle(ByVal title As String)
            Write(0, title)
        End Sub

        ' append adds the text to the one already shown instead of replacing it.
        Public Sub SetText(ByVal text As String, ByVal append As Boolean)
            Write(2, If(append, Parts()(2), "") & text)
        End Sub

        Public Sub SetIcon(ByVal icon As Integer)
            Write(1, CStr(icon))
        End Sub
    End Module

End Namespace
