' Creates a new Pocket Outlook appointment, task or contact with a placeholder title, then saves
' it and opens it for editing. Appointments and tasks take their start and end days from the
' shared dateN and dateM fields, so callers set those first.
Imports InTheHand.PocketOutlook

Namespace Aufgaben
Module pOutlook
    Public counterA, counterB
    Public L1 As New ListView
    Public geb As Boolean
    Public jah As Boolean
    Public dateN As Date
    Public dateM As Date
    Public sp
    Sub setNeu(ByVal was)
        ' Any failing statement is skipped and the next one runs, so errors here are never
        ' reported to the caller.
        On Error Resume Next
        Dim Subj As String
        If Sprache = 0 Then
            Subj = "Neu..."
        Else
            Subj = "New..."
        End If
        Dim Date1, Date2
        ' Only the day of dateN is kept, and it is joined with a fixed time. The text becomes a
        ' date again when it is assigned, so any day in dateN starts at 08:00.
        Date1 = FormatDateTime(dateN, DateFormat.ShortDate) & " 08:00:00 AM"
        Date2 = FormatDateTime(dateM, DateFormat.ShortDate) & " 04:00:00 PM"
        ' Any value other than 1, 2 or 3 creates nothing.
        Select Case was
            Case 1
                Dim OL As New OutlookApplication
                Dim pApp As Appointment = OL.CreateAppointment

                pApp.Subject = Subj
                pApp.Start = Date1
                pApp.End = Date2
                pApp.Save()
                pApp.Display()
                pApp.Dispose()
                pApp = Nothing
                OL.Dispose()
                OL = Nothing


            Case 2
                Dim OL As New OutlookApplication
                Dim Task As Task = OL.CreateTask
                Task.Subject = Subj
                Task.StartDate = Date1
                Task.DueDate = Date2
                Task.Save()
                Task.Display()
                Task.Dispose()
                Task = Nothing
                OL.Dispose()
                OL = Nothing


            Case 3
                Dim OL As New OutlookApplication
                Dim pApp3 As Contact = OL.CreateContact
                ' Contacts take no dates, so Date1 and Date2 go unused here.
                pApp3.FileAs = Subj
                pApp3.FirstName = Subj
                pApp3.Save()
                pApp3.Display()
                pApp3.Dispose()
                pApp3 = Nothing
                OL.Dispose()
                OL = Nothing


        End Select
    End Sub


    Sub poLogOut()
        On Error Resume Next
    End Sub
End Module
End Namespace
