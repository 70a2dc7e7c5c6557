' Stand-in for InTheHand.PocketOutlook, the device's Pocket Outlook store (a device part): keeps
' tasks, appointments and contacts in PocketOutlook.xml beside the program, so that items outlive
' one OutlookApplication. Save gives a new item its Oid, by which GetItemFromOid finds it again;
' Display shows nothing, as there is no Outlook here to show the item in.
Imports System.Globalization
Imports System.Xml.Linq

Namespace InTheHand.PocketOutlook

    Public Enum ItemType
        Appointment = 1
        Contact = 2
        Task = 3
    End Enum

    Friend Module Store
        Private Function FilePath() As String
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PocketOutlook.xml")
        End Function

        Function Load() As XElement
            If IO.File.Exists(FilePath()) Then Return XElement.Load(FilePath())
            Return New XElement("items")
        End Function

        Sub Save(ByVal items As XElement)
            items.Save(FilePath())
        End Sub

        Function Read(ByVal e As XElement) As PimItem
            Dim item As PimItem
            Select Case CType([Enum].Parse(GetType(ItemType), e.@type), ItemType)
                Case ItemType.Appointment : item = New Appointment
                Case ItemType.Contact : item = New Contact
                Case Else : item = New Task
            End Select
            item.Oid = CInt(e.@oid)
            For Each f In e.Elements()
                item.Values(f.Name.LocalName) = f.Value
            Next
            Return item
        End Function
    End Module

    Public MustInherit Class PimItem
        Implements IDisposable

        Friend ReadOnly Values As New Dictionary(Of String, String)
        Private ReadOnly kind As ItemType

        Protected Sub New(ByVal kind As ItemType)
            Me.kind = kind
        End Sub

        Public Property Oid As Integer

        Friend ReadOnly Property Type As ItemType
            Get
                Return kind
            End Get
        End Property

        Protected Function GetText(ByVal name As String) As String
            Dim v As String = Nothing
            Values.TryGetValue(name, v)
            Return If(v, "")
        End Function

        ' Dates are kept in the sortable form, so that Sort orders them as text.
        Protected Function GetDate(ByVal name As String) As Date
            Dim v As String = Nothing
            If Not Values.TryGetValue(name, v) Then Return Date.MinValue
            Return Date.ParseExact(v, "s", CultureInfo.InvariantCulture)
        End Function

        Protected Sub SetDate(ByVal name As String, ByVal value As Date)
            Values(name) = value.ToString("s", CultureInfo.InvariantCulture)
        End Sub

        Public Sub Save()
            Dim items = Store.Load()
            If Oid = 0 Then Oid = items.Elements().Select(Function(e) CInt(e.@oid)).DefaultIfEmpty(0).Max() + 1
            items.Elements().Where(Function(e) CInt(e.@oid) = Oid).Remove()
            items.Add(New XElement("item", New XAttribute("type", kind.ToString()), New XAttribute("oid", Oid),
                Values.Select(Function(v) New XElement(v.Key, v.Value))))
            Store.Save(items)
        End Sub

        Public Sub Delete()
            Dim items = Store.Load()
            items.Elements().Where(Function(e) CInt(e.@oid) = Oid).Remove()
            Store.Save(items)
        End Sub

        Public Sub Display()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Task
        Inherits PimItem

        Public Sub New()
            MyBase.New(ItemType.Task)
        End Sub

        Public Property Subject As String
            Get
                Return GetText("Subject")
            End Get
            Set(ByVal value As String)
                Values("Subject") = value
            End Set
        End Property

        Public Property Body As String
            Get
                Return GetText("Body")
            End Get
            Set(ByVal value As String)
                Values("Body") = value
            End Set
        End Property

        Public Property StartDate As Date
            Get
                Return GetDate("Start")
            End Get
            Set(ByVal value As Date)
                SetDate("Start", value)
            End Set
        End Property

        Public Property DueDate As Date
            Get
                Return GetDate("Due")
            End Get
            Set(ByVal value As Date)
                SetDate("Due", value)
            End Set
        End Property
    End Class

    Public Class Appointment
        Inherits PimItem

        Public Sub New()
            MyBase.New(ItemType.Appointment)
        End Sub

        Public Property Subject As String
            Get
                Return GetText("Subject")
            End Get
            Set(ByVal value As String)
                Values("Subject") = value
            End Set
        End Property

        Public Property Body As String
            Get
                Return GetText("Body")
            End Get
            Set(ByVal value As String)
                Values("Body") = value
            End Set
        End Property

        Public Property Start As Date
            Get
                Return GetDate("Start")
            End Get
            Set(ByVal value As Date)
                SetDate("Start", value)
            End Set
        End Property

        Public Property [End] As Date
            Get
                Return GetDate("End")
            End Get
            Set(ByVal value As Date)
                SetDate("End", value)
            End Set
        End Property

        Public Property AllDayEvent As Boolean
            Get
                Return GetText("AllDayEvent") = "True"
            End Get
            Set(ByVal value As Boolean)
                Values("AllDayEvent") = value.ToString()
            End Set
        End Property
    End Class

    Public Class Contact
        Inherits PimItem

        Public Sub New()
            MyBase.New(ItemType.Contact)
        End Sub

        Public Property FileAs As String
            Get
                Return GetText("FileAs")
            End Get
            Set(ByVal value As String)
                Values("FileAs") = value
            End Set
        End Property

        Public Property FirstName As String
            Get
                Return GetText("FirstName")
            End Get
            Set(ByVal value As String)
                Values("FirstName") = value
            End Set
        End Property
    End Class

    ' The items of one type, in the order Sort gives them.
    Public Class OutlookItemCollection
        Implements IEnumerable, IDisposable

        Private items As List(Of PimItem)

        Friend Sub New(ByVal kind As ItemType)
            items = Store.Load().Elements().Select(AddressOf Store.Read).Where(Function(i) i.Type = kind).ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        ' property is a field name in brackets, e.g. "[Start]".
        Public Sub Sort(ByVal [property] As String, ByVal descending As Boolean)
            Dim name = [property].Trim("["c, "]"c)
            Dim key = Function(i As PimItem) If(i.Values.ContainsKey(name), i.Values(name), "")
            If descending Then
                items = items.OrderByDescending(key, StringComparer.Ordinal).ToList()
            Else
                items = items.OrderBy(key, StringComparer.Ordinal).ToList()
            End If
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Folder
        Private ReadOnly kind As ItemType

        Friend Sub New(ByVal kind As ItemType)
            Me.kind = kind
        End Sub

        Public ReadOnly Property Items As OutlookItemCollection
            Get
                Return New OutlookItemCollection(kind)
            End Get
        End Property
    End Class

    Public Class OutlookApplication
        Implements IDisposable

        ''' <summary>
        ''' Only a Tasks folder is offered here, while the library's OutlookApplication also has
        ''' Appointments and Contacts folders; in this stub, appointments and contacts are found
        ''' again only through GetItemFromOid.
        ''' </summary>
        Public ReadOnly Property Tasks As New Folder(ItemType.Task)

        Public Function CreateTask() As Task
            Return New Task
        End Function

        Public Function CreateAppointment() As Appointment
            Return New Appointment
        End Function

        Public Function CreateContact() As Contact
            Return New Contact
        End Function

        ' Returns Nothing when no item of that type has the Oid.
        Public Function GetItemFromOid(ByVal oid As Integer, ByVal type As ItemType) As PimItem
            Return Store.Load().Elements().Select(AddressOf Store.Read).FirstOrDefault(Function(i) i.Oid = oid AndAlso i.Type = type)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
