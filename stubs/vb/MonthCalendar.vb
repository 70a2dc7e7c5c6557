' Stand-in for OpenNETCF.Windows.Forms' MonthCalendar (the device's calendar control), built on
' Windows Forms' own MonthCalendar: raises DateSelected and DateChanged with this namespace's
' DateRangeEventArgs and takes FirstDayOfWeek as this namespace's Day (Default, -1: the system's).
Namespace OpenNETCF.Windows.Forms

    Public Enum Day
        [Default] = -1
        Monday = 0
        Tuesday = 1
        Wednesday = 2
        Thursday = 3
        Friday = 4
        Saturday = 5
        Sunday = 6
    End Enum

    Public Class DateRangeEventArgs
        Inherits Global.System.Windows.Forms.DateRangeEventArgs

        Public Sub New(ByVal start As Date, ByVal [end] As Date)
            MyBase.New(start, [end])
        End Sub
    End Class

    Public Class MonthCalendar
        Inherits Global.System.Windows.Forms.MonthCalendar

        Public Shadows Event DateSelected(ByVal sender As Object, ByVal e As DateRangeEventArgs)
        Public Shadows Event DateChanged(ByVal sender As Object, ByVal e As DateRangeEventArgs)

        Protected Overrides Sub OnDateSelected(ByVal drevent As Global.System.Windows.Forms.DateRangeEventArgs)
            MyBase.OnDateSelected(drevent)
            RaiseEvent DateSelected(Me, New DateRangeEventArgs(drevent.Start, drevent.End))
        End Sub

        Protected Overrides Sub OnDateChanged(ByVal drevent As Global.System.Windows.Forms.DateRangeEventArgs)
            MyBase.OnDateChanged(drevent)
            RaiseEvent DateChanged(Me, New DateRangeEventArgs(drevent.Start, drevent.End))
        End Sub

        Public Shadows Property FirstDayOfWeek As Day
            Get
                If MyBase.FirstDayOfWeek = Global.System.Windows.Forms.Day.Default Then Return Day.Default
                Return CType(MyBase.FirstDayOfWeek, Day)
            End Get
            Set(ByVal value As Day)
                If value = Day.Default Then
                    MyBase.FirstDayOfWeek = Global.System.Windows.Forms.Day.Default
                Else
                    MyBase.FirstDayOfWeek = CType(value, Global.System.Windows.Forms.Day)
                End If
            End Set
        End Property
    End Class

End Namespace
