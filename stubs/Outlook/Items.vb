' Stand-in for Microsoft Outlook's interop assembly (Microsoft.Office.Interop.Outlook): Outlook is a
' host program that is not to be had here. The Items collection and the item types. Only members that
' Outlook's items have exist here, so a late-bound call to any other member fails as in Outlook.
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Outlook

    Public Class Items
        Implements IEnumerable
        Private ReadOnly Folder As MAPIFolder
        Private ReadOnly Filters As New List(Of String)
        Private SortKey As String, Desc As Boolean, Inc As Boolean
        Private Cache As List(Of Object), CacheVersion As Integer

        Friend Sub New(f As MAPIFolder)
            Folder = f
        End Sub

        ''' <summary>True: each recurring appointment appears as its occurrences (bounded) instead of itself.</summary>
        Public Property IncludeRecurrences As Boolean
            Get
                Return Inc
            End Get
            Set(value As Boolean)
                ' Occurrences appear here whether or not the collection was first sorted by Start,
                ' unlike Outlook, which includes occurrences reliably only after a Sort on
                ' [Start].
                Inc = value
                Cache = Nothing
            End Set
        End Property

        ''' <summary>
        ''' With IncludeRecurrences set, this counts the expanded occurrences, unlike Outlook, where
        ''' Count gives no usable number for such a collection.
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                Return View.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                ' A string Index is converted to a number here, so a name such as a subject fails,
                ' unlike Outlook, where Items.Item also accepts a value matched against the item's
                ' default property.
                Return View()(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>A new unsaved item of the given (or the folder's) type; Save stores it in this folder.</summary>
        Public Function Add(Optional Type As Object = Nothing) As Object
            Dim it = ItemBase.Create(CType(If(Type, Folder.DefaultItemType), OlItemType))
            it.Folder = Folder
            Return it
        End Function

        Public Sub Sort([Property] As String, Optional Descending As Object = False)
            SortKey = [Property].Trim().Trim("["c, "]"c)
            Desc = CBool(Descending)
            Cache = Nothing
        End Sub

        ''' <summary>Filters of the form [Prop] op 'value', joined by And (or Or), parentheses ignored.</summary>
        Public Function Restrict(Filter As String) As Items
            Dim r As New Items(Folder) With {.SortKey = SortKey, .Desc = Desc, .Inc = Inc}
            r.Filters.AddRange(Filters)
            r.Filters.Add(Filter)
            Return r
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return View.GetEnumerator
        End Function

        Private Function View() As List(Of Object)
            If Cache IsNot Nothing AndAlso CacheVersion = Store.Version Then Return Cache
            Dim r As New List(Of Object)
            For Each it In Folder.List
                Dim a = TryCast(it, AppointmentItem)
                If Inc AndAlso a IsNot Nothing AndAlso a.IsRecurring Then r.AddRange(a.Expand) Else r.Add(it)
            Next
            r = r.Where(Function(o) Filters.All(Function(f) Matches(o, f))).ToList
            If SortKey IsNot Nothing Then
                Dim key = Function(o As Object) If(Value(o, SortKey) Is Missing, Nothing, Value(o, SortKey))
                r = If(Desc, r.OrderByDescending(key, Comparer(Of Object).Default), r.OrderBy(key, Comparer(Of Object).Default)).ToList
            End If
            Cache = r
            CacheVersion = Store.Version
            Return r
        End Function

        Private Shared ReadOnly Missing As New Object

        Private Shared Function Value(o As Object, name As String) As Object
            Dim p = o.GetType.GetProperty(name, BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.Instance)
            Return If(p Is Nothing, Missing, p.GetValue(o))
        End Function

        Private Shared Function Matches(o As Object, filter As String) As Boolean
            ' A filter with Or anywhere outside its quoted values is treated as all-Or, and one
            ' without Or as all-And, unlike Outlook, which evaluates mixed And and Or as written.
            ' An @SQL= (DASL) filter matches no clause here, so it lets every item through.
            Dim anyOf = Regex.IsMatch(Regex.Replace(filter, "'[^']*'", "''"), "\bOr\b", RegexOptions.IgnoreCase)
            For Each m As Match In Regex.Matches(filter, "\[([^\]]+)\]\s*(>=|<=|<>|=|>|<)\s*'([^']*)'")
                Dim ok = Test(Value(o, m.Groups(1).Value), m.Groups(2).Value, m.Groups(3).Value)
                If ok = anyOf Then Return ok
            Next
            Return Not anyOf
        End Function

        Private Shared Function Test(v As Object, op As String, lit As String) As Boolean
            If v Is Missing Then Return False
            Dim c As Integer
            If TypeOf v Is Date Then
                Dim d As Date
                If Not Date.TryParse(lit, d) Then d = Date.Parse(lit, CultureInfo.GetCultureInfo("en-US"))
                c = CDate(v).CompareTo(d)
            ElseIf v Is Nothing OrElse TypeOf v Is String Then
                c = String.Compare(CStr(v), lit, StringComparison.OrdinalIgnoreCase)
            Else
                c = CDbl(v).CompareTo(Val(lit))
            End If
            Select Case op
                Case "=" : Return c = 0
                Case "<>" : Return c <> 0
                Case ">" : Return c > 0
                Case "<" : Return c < 0
                Case ">=" : Return c >= 0
                Case Else : Return c <= 0
            End Select
        End Function
    End Class

    ''' <summary>What all items share. Saved compares the item with its last saved state.</summary>
    Public MustInherit Class ItemBase
        Implements ItemEvents_10_Event
        Public Event ItemClose As ItemEvents_10_CloseEventHandler Implements ItemEvents_10_Event.Close
        Public Event ItemWrite As ItemEvents_10_WriteEventHandler Implements ItemEvents_10_Event.Write
        Public Event ItemSend As ItemEvents_10_SendEventHandler Implements ItemEvents_10_Event.Send

        Friend Shared ReadOnly None As Date = #1/1/4501#
        Friend Folder As MAPIFolder, Snap As String, Master As ItemBase, Pattern As RecurrencePattern, Insp As Inspector
        Friend Rcp As New Recipients

        Friend Sub New()
            _Attachments = New Attachments(Me)
        End Sub

        Friend Shared Function Create(t As OlItemType) As ItemBase
            Select Case t
                Case OlItemType.olMailItem : Return New MailItem
                Case OlItemType.olAppointmentItem : Return New AppointmentItem
                Case OlItemType.olContactItem : Return New ContactItem
                Case OlItemType.olTaskItem : Return New TaskItem
                Case OlItemType.olDistributionListItem : Return New DistListItem
            End Select
            Throw New COMException("Could not complete the operation. One or more parameter values are not valid.", &H80070057)
        End Function

        Public ReadOnly Property EntryID As String
        Public ReadOnly Property CreationTime As Date = None
        Public ReadOnly Property LastModificationTime As Date = None
        Public Property MessageClass As String
        Public Property Subject As String
        Public Property Body As String
        Public ReadOnly Property UserProperties As New UserProperties
        Public ReadOnly Property Attachments As Attachments

        Public ReadOnly Property Parent As Object
            Get
                Return Folder
            End Get
        End Property

        Public ReadOnly Property Saved As Boolean
            Get
                Return Snap IsNot Nothing AndAlso Snap = Store.Text(ToXml())
            End Get
        End Property

        ''' <summary>Raises Write (Cancel stops the save), then stores the item in its folder; an occurrence is stored as its series.</summary>
        Public Sub Save()
            Dim cancel As Boolean
            RaiseEvent ItemWrite(cancel)
            If cancel Then Return
            Rcp.ResolveAll()
            ' The series is stored in the occurrence's place, so only what the shallow copy shares
            ' with it reaches the store: recipients, user properties, attachments and the pattern.
            ' The occurrence's own Subject, Start and other fields are not kept as an exception,
            ' unlike Outlook.
            Dim it = If(Master, Me)
            it.Stamp()
            it._LastModificationTime = Date.Now
            it.Commit()
            If Master IsNot Nothing Then _LastModificationTime = Master.LastModificationTime : Snap = Store.Text(ToXml())
        End Sub

        Private Sub Stamp()
            If _EntryID IsNot Nothing Then Return
            _EntryID = "00000000" & Guid.NewGuid.ToString("N").ToUpperInvariant
            _CreationTime = Date.Now
            _LastModificationTime = _CreationTime
        End Sub

        Friend Sub Commit()
            If Not Folder.List.Contains(Me) Then Folder.List.Add(Me)
            Snap = Store.Text(ToXml())
            Store.Write()
        End Sub

        ''' <summary>Removes the item; on an occurrence, removes only that occurrence from its series.</summary>
        Public Sub Delete()
            If Master IsNot Nothing Then
                Pattern.Deleted.Add(DirectCast(Me, AppointmentItem).Start.Date)
                Master.Commit()
            ElseIf Folder IsNot Nothing AndAlso Folder.List.Remove(Me) Then
                Store.Write()
            End If
        End Sub

        Public Function Move(DestFldr As MAPIFolder) As Object
            If Folder IsNot Nothing Then Folder.List.Remove(Me)
            Folder = DestFldr
            Stamp()
            Commit()
            Return Me
        End Function

        Public Sub Display(Optional Modal As Object = False)
            GetInspector.Show(CBool(Modal))
        End Sub

        Public ReadOnly Property GetInspector As Inspector
            Get
                If Insp Is Nothing Then Insp = New Inspector(Me)
                Return Insp
            End Get
        End Property

        ''' <summary>Raises Close (0) or Send (1); returns Cancel.</summary>
        Friend Function Raise(kind As Integer) As Boolean
            Dim cancel As Boolean
            If kind = 0 Then RaiseEvent ItemClose(cancel) Else RaiseEvent ItemSend(cancel)
            Return cancel
        End Function

        ' Start and end of the item for its recurrence pattern.
        Friend Overridable Property PStart As Date
            Get
                Return None
            End Get
            Set(value As Date)
            End Set
        End Property
        Friend Overridable Property PEnd As Date
            Get
                Return None
            End Get
            Set(value As Date)
            End Set
        End Property

        Friend Function Recurrence() As RecurrencePattern
            If Pattern Is Nothing Then Pattern = New RecurrencePattern(Me)
            Return Pattern
        End Function

        Friend Function ToXml() As XElement
            Dim x = Store.ToXml(Me, "item")
            x.SetAttributeValue("class", [GetType].Name)
            x.Add(UserProperties.List.Select(Function(p) Store.ToXml(p, "property")),
                  Rcp.List.Select(Function(r) Store.ToXml(r, "recipient")),
                  Attachments.List.Select(Function(a) Store.ToXml(a, "attachment")))
            If Pattern IsNot Nothing Then
                Dim p = Store.ToXml(Pattern, "recurrence")
                p.Add(Pattern.Deleted.Select(Function(d) New XElement("deleted", Store.Fmt(d))))
                x.Add(p)
            End If
            Return x
        End Function

        Friend Shared Function FromXml(x As XElement, f As MAPIFolder) As ItemBase
            Dim t = GetType(ItemBase).Assembly.GetType(GetType(ItemBase).Namespace & "." & x.@class)
            Dim it = DirectCast(Activator.CreateInstance(t, True), ItemBase)
            Store.Load(it, x)
            it.Folder = f
            For Each e In x.Elements("property")
                it.UserProperties.List.Add(New UserProperty)
                Store.Load(it.UserProperties.List.Last, e)
            Next
            For Each e In x.Elements("recipient")
                Store.Load(it.Rcp.Add(""), e)
            Next
            For Each e In x.Elements("attachment")
                it.Attachments.List.Add(New Attachment(it))
                Store.Load(it.Attachments.List.Last, e)
            Next
            Dim r = x.Element("recurrence")
            If r IsNot Nothing Then
                Store.Load(it.Recurrence, r)
                it.Pattern.Deleted.AddRange(r.Elements("deleted").Select(Function(d) Date.Parse(d.Value, CultureInfo.InvariantCulture)))
            End If
            it.Stamp()
            it.Snap = Store.Text(it.ToXml)
            Return it
        End Function
    End Class

    Public Class ContactItem
        Inherits ItemBase
        Friend Sub New()
            MessageClass = "IPM.Contact"
        End Sub
        Public Property CustomerID As String
        Public Property Title As String
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property LastName As String
        Public Property Suffix As String
        Public Property CompanyName As String
        Public Property Profession As String
        Public Property JobTitle As String
        Public Property BusinessAddressStreet As String
        Public Property BusinessAddressCity As String
        Public Property BusinessAddressState As String
        Public Property BusinessAddressPostalCode As String
        Public Property BusinessAddressCountry As String
        Public Property HomeAddressStreet As String
        Public Property HomeAddressCity As String
        Public Property HomeAddressState As String
        Public Property HomeAddressPostalCode As String
        Public Property HomeAddressCountry As String
        Public Property OtherAddressStreet As String
        Public Property OtherAddressCity As String
        Public Property OtherAddressState As String
        Public Property OtherAddressPostalCode As String
        Public Property OtherAddressCountry As String
        Public Property Email1Address As String
        Public Property Email2Address As String
        Public Property Email3Address As String
        Public Property BusinessTelephoneNumber As String
        Public Property CompanyMainTelephoneNumber As String
        Public Property CallbackTelephoneNumber As String
        Public Property MobileTelephoneNumber As String
        Public Property HomeTelephoneNumber As String
        Public Property Home2TelephoneNumber As String
        Public Property OtherTelephoneNumber As String
        Public Property PagerNumber As String
        Public Property BusinessFaxNumber As String
        Public Property HomeFaxNumber As String
        Public Property OtherFaxNumber As String
        Public Property BusinessHomePage As String
        Public Property PersonalHomePage As String

        Public ReadOnly Property FullName As String
            Get
                ' FullName is only composed here and cannot be set, unlike Outlook, where FullName
                ' is read/write and setting it fills the name parts.
                Return Join(FirstName, MiddleName, LastName, Suffix)
            End Get
        End Property
        Public ReadOnly Property LastFirstSpaceOnly As String
            Get
                Return Join(LastName, FirstName, MiddleName, Suffix)
            End Get
        End Property
        ''' <summary>The whole business address; setting it sets the street.</summary>
        Public Property BusinessAddress As String
            Get
                Return String.Join(vbCrLf, {BusinessAddressStreet, Join(BusinessAddressPostalCode, BusinessAddressCity, BusinessAddressState), BusinessAddressCountry}.Where(Function(s) Not String.IsNullOrEmpty(s)))
            End Get
            Set(value As String)
                ' The whole text lands in the street field, unlike Outlook, which parses an
                ' assigned address into street, city, state, postal code and country.
                BusinessAddressStreet = value
            End Set
        End Property
        Private Shared Function Join(ParamArray parts As String()) As String
            Return String.Join(" ", parts.Where(Function(s) Not String.IsNullOrEmpty(s)))
        End Function
    End Class

    Public Class DistListItem
        Inherits ItemBase
        Friend Sub New()
            MessageClass = "IPM.DistList"
        End Sub
        Public Property DLName As String
    End Class

    ''' <summary>What appointments and tasks share: recipients and recurrence (a contact has neither).</summary>
    Public MustInherit Class ScheduledItem
        Inherits ItemBase
        Public ReadOnly Property Recipients As Recipients
            Get
                Return Rcp
            End Get
        End Property
        Public ReadOnly Property IsRecurring As Boolean
            Get
                Return Pattern IsNot Nothing
            End Get
        End Property
        Public Function GetRecurrencePattern() As RecurrencePattern
            Return Recurrence()
        End Function
    End Class

    Public Class AppointmentItem
        Inherits ScheduledItem
        Private _Start As Date, _Duration As Integer = 30

        Friend Sub New()
            MessageClass = "IPM.Appointment"
            Dim n = Date.Now
            _Start = n.Date.AddMinutes(Math.Ceiling(n.TimeOfDay.TotalMinutes / 30) * 30)
        End Sub

        ''' <summary>Moving Start keeps Duration; on a series it moves the pattern start.</summary>
        Public Property Start As Date
            Get
                Return _Start
            End Get
            Set(value As Date)
                _Start = value
                If Pattern IsNot Nothing AndAlso Master Is Nothing Then Pattern._PatternStartDate = value.Date
            End Set
        End Property
        Public Property [End] As Date
            Get
                Return _Start.AddMinutes(_Duration)
            End Get
            Set(value As Date)
                _Duration = CInt((value - _Start).TotalMinutes)
            End Set
        End Property
        Public Property Duration As Integer
            Get
                Return _Duration
            End Get
            Set(value As Integer)
                _Duration = value
            End Set
        End Property
        Public Property AllDayEvent As Boolean
        Public Property Location As String
        Public Property ReminderSet As Boolean = True
        ''' <summary>The optional recipients' names, "; "-separated.</summary>
        Public Property OptionalAttendees As String
            Get
                Return Rcp.Names(2)
            End Get
            Set(value As String)
                Rcp.SetNames(2, value)
            End Set
        End Property
        Public Property RequiredAttendees As String
            Get
                Return Rcp.Names(1)
            End Get
            Set(value As String)
                Rcp.SetNames(1, value)
            End Set
        End Property

        Friend Overrides Property PStart As Date
            Get
                Return Start
            End Get
            Set(value As Date)
                Start = value
            End Set
        End Property
        Friend Overrides Property PEnd As Date
            Get
                Return [End]
            End Get
            Set(value As Date)
                [End] = value
            End Set
        End Property

        ''' <summary>The occurrences of this series: copies carrying its EntryID, user properties and recipients.</summary>
        Friend Function Expand() As IEnumerable(Of Object)
            ' An occurrence's state as expanded is the series' with its own start: written once, not once an occurrence.
            Dim series = Store.Text(ToXml()), start = "<Start>" & Store.Fmt(_Start) & "</Start>"
            Return Pattern.Dates.Where(Function(d) Not Pattern.Deleted.Contains(d)).Select(
                Function(d)
                    Dim o = DirectCast(MemberwiseClone(), AppointmentItem)
                    o.Master = Me
                    o.Insp = Nothing
                    o._Start = d + _Start.TimeOfDay
                    o.Snap = series.Replace(start, "<Start>" & Store.Fmt(o._Start) & "</Start>")
                    Return CObj(o)
                End Function).ToList
        End Function
    End Class

    Public Class TaskItem
        Inherits ScheduledItem
        Private _Status As OlTaskStatus
        Friend Sub New()
            MessageClass = "IPM.Task"
        End Sub
        Public Property StartDate As Date = None
        Public Property DueDate As Date = None
        Public Property Owner As String
        Public Property ContactNames As String
        ''' <summary>Complete and Status follow each other.</summary>
        Public Property Status As OlTaskStatus
            Get
                Return _Status
            End Get
            Set(value As OlTaskStatus)
                _Status = value
            End Set
        End Property
        Public Property Complete As Boolean
            Get
                Return _Status = OlTaskStatus.olTaskComplete
            End Get
            Set(value As Boolean)
                If value Then
                    _Status = OlTaskStatus.olTaskComplete
                ElseIf Complete Then
                    _Status = OlTaskStatus.olTaskNotStarted
                End If
            End Set
        End Property
        Friend Overrides Property PStart As Date
            Get
                Return StartDate
            End Get
            Set(value As Date)
                StartDate = value
            End Set
        End Property
        Friend Overrides Property PEnd As Date
            Get
                Return DueDate
            End Get
            Set(value As Date)
                DueDate = value
            End Set
        End Property
    End Class

    Public Class MailItem
        Inherits ItemBase
        Private _HTMLBody As String
        Friend Sub New()
            MessageClass = "IPM.Note"
        End Sub
        Public Property BodyFormat As OlBodyFormat = OlBodyFormat.olFormatHTML
        ''' <summary>Setting it makes the mail HTML; a plain mail reads its Body as HTML.</summary>
        Public Property HTMLBody As String
            Get
                If _HTMLBody IsNot Nothing AndAlso BodyFormat = OlBodyFormat.olFormatHTML Then Return _HTMLBody
                Return "<html><body>" & Net.WebUtility.HtmlEncode(If(Body, "")).Replace(vbCrLf, "<br>") & "</body></html>"
            End Get
            Set(value As String)
                ' Body is left as it was, unlike Outlook, where setting HTMLBody also updates
                ' Body. Likewise, setting Body later does not replace a stored HTMLBody here.
                _HTMLBody = value
                BodyFormat = OlBodyFormat.olFormatHTML
            End Set
        End Property
        Public Property [To] As String
            Get
                Return Rcp.Names(1)
            End Get
            Set(value As String)
                Rcp.SetNames(1, value)
            End Set
        End Property
        Public Property CC As String
            Get
                Return Rcp.Names(2)
            End Get
            Set(value As String)
                Rcp.SetNames(2, value)
            End Set
        End Property
        Public Property BCC As String
            Get
                Return Rcp.Names(3)
            End Get
            Set(value As String)
                Rcp.SetNames(3, value)
            End Set
        End Property
        Public Property SentOnBehalfOfName As String
        Public Property SaveSentMessageFolder As MAPIFolder
        Public ReadOnly Property Sent As Boolean
        Public ReadOnly Property SentOn As Date = None
        Public ReadOnly Property ReceivedTime As Date = None
        Public ReadOnly Property Recipients As Recipients
            Get
                Return Rcp
            End Get
        End Property
        ''' <summary>Raises Send (Cancel stops it), then files the mail as sent.</summary>
        Public Sub Send()
            ' The result of ResolveAll is ignored, so a mail with unresolved recipients is still
            ' sent. The mail is filed straight into the sent folder and the object stays usable.
            ' Outlook instead raises an error for unresolved names, queues the mail in the Outbox
            ' and makes the object unusable after Send.
            If Raise(1) Then Return
            Rcp.ResolveAll()
            _Sent = True
            _SentOn = Date.Now
            Move(If(SaveSentMessageFolder, Store.Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail)))
        End Sub
    End Class

    Public Class RecurrencePattern
        Friend ReadOnly Item As ItemBase
        Friend ReadOnly Deleted As New List(Of Date)
        Friend _PatternStartDate As Date, _PatternEndDate As Date = ItemBase.None, _Occurrences As Integer, _ByCount As Boolean

        Friend Sub New(it As ItemBase)
            Item = it
            Dim s = If(it.PStart = ItemBase.None, Date.Today, it.PStart)
            _PatternStartDate = s.Date
            DayOfWeekMask = CType(1 << s.DayOfWeek, OlDaysOfWeek)
        End Sub

        Private _RecurrenceType As OlRecurrenceType = OlRecurrenceType.olRecursWeekly
        ''' <summary>Setting it resets the day mask as Outlook does: the start's weekday for weekly, none for daily, monthly, yearly.</summary>
        Public Property RecurrenceType As OlRecurrenceType
            Get
                Return _RecurrenceType
            End Get
            Set(value As OlRecurrenceType)
                _RecurrenceType = value
                If value = OlRecurrenceType.olRecursWeekly Then
                    DayOfWeekMask = CType(1 << _PatternStartDate.DayOfWeek, OlDaysOfWeek)
                ElseIf value <> OlRecurrenceType.olRecursMonthNth AndAlso value <> OlRecurrenceType.olRecursYearNth Then
                    DayOfWeekMask = 0
                End If
            End Set
        End Property
        Public Property Interval As Integer = 1
        Public Property DayOfWeekMask As OlDaysOfWeek
        Public Property DayOfMonth As Integer
        Public Property MonthOfYear As Integer
        Public Property Instance As Integer
        Public Property NoEndDate As Boolean = True

        ''' <summary>The time of day of the item's start; setting it moves the item's start.</summary>
        Public Property StartTime As Date
            Get
                Return #12/30/1899# + Item.PStart.TimeOfDay
            End Get
            Set(value As Date)
                Item.PStart = Item.PStart.Date + value.TimeOfDay
            End Set
        End Property
        Public Property EndTime As Date
            Get
                Return #12/30/1899# + Item.PEnd.TimeOfDay
            End Get
            Set(value As Date)
                Dim e = Item.PStart.Date + value.TimeOfDay
                Item.PEnd = If(e < Item.PStart, e.AddDays(1), e)
            End Set
        End Property
        Public Property PatternStartDate As Date
            Get
                Return _PatternStartDate
            End Get
            Set(value As Date)
                Item.PStart = value.Date + Item.PStart.TimeOfDay
                _PatternStartDate = value.Date
            End Set
        End Property
        ''' <summary>Setting it ends the series on that date; with a count, the last occurrence's date.</summary>
        Public Property PatternEndDate As Date
            Get
                If NoEndDate Then Return ItemBase.None
                If _ByCount Then Return Dates.DefaultIfEmpty(_PatternStartDate).Last
                Return _PatternEndDate
            End Get
            Set(value As Date)
                _PatternEndDate = value.Date
                _NoEndDate = False
                _ByCount = False
            End Set
        End Property
        Public Property Occurrences As Integer
            Get
                If _ByCount OrElse NoEndDate Then Return _Occurrences
                Return Dates.Count
            End Get
            Set(value As Integer)
                _Occurrences = value
                _NoEndDate = False
                _ByCount = True
            End Set
        End Property

        ''' <summary>Occurrence dates; a series with no end stops 50 years from now or after 5000.</summary>
        Friend Function Dates() As List(Of Date)
            Dim r As New List(Of Date), s = _PatternStartDate, d = s
            ' Unlike Outlook, where a series with no end date has no last occurrence, a series
            ' here is cut off, so loops over occurrences always end.
            Dim last = If(NoEndDate, Date.Today.AddYears(50), If(_ByCount, #12/31/4500#, _PatternEndDate.Date))
            Dim max = If(_ByCount AndAlso Not NoEndDate, _Occurrences, 5000)
            Dim mask = If(DayOfWeekMask = 0, CType(1 << s.DayOfWeek, OlDaysOfWeek), DayOfWeekMask)
            Dim iv = Math.Max(1, Interval)
            Do While d <= last AndAlso r.Count < max AndAlso d < #12/31/4500#
                Dim months = (d.Year - s.Year) * 12 + d.Month - s.Month
                Dim onDay = (mask And CType(1 << d.DayOfWeek, OlDaysOfWeek)) <> 0
                Dim nth = onDay AndAlso (Instance = (d.Day - 1) \ 7 + 1 OrElse (Instance = 5 AndAlso d.AddDays(7).Month <> d.Month))
                Dim dom = d.Day = Math.Min(If(DayOfMonth = 0, s.Day, DayOfMonth), Date.DaysInMonth(d.Year, d.Month))
                Dim moy = d.Month = If(MonthOfYear = 0, s.Month, MonthOfYear)
                Dim ok As Boolean
                Select Case RecurrenceType
                    Case OlRecurrenceType.olRecursDaily : ok = If(DayOfWeekMask <> 0 AndAlso iv = 1, onDay, (d - s).Days Mod iv = 0)
                    Case OlRecurrenceType.olRecursWeekly : ok = onDay AndAlso ((d - s.AddDays(-s.DayOfWeek)).Days \ 7) Mod iv = 0
                    Case OlRecurrenceType.olRecursMonthly : ok = dom AndAlso months Mod iv = 0
                    Case OlRecurrenceType.olRecursMonthNth : ok = nth AndAlso months Mod iv = 0
                    Case OlRecurrenceType.olRecursYearly : ok = dom AndAlso moy AndAlso (d.Year - s.Year) Mod Math.Max(1, iv \ 12) = 0
                    Case OlRecurrenceType.olRecursYearNth : ok = nth AndAlso moy AndAlso (d.Year - s.Year) Mod Math.Max(1, iv \ 12) = 0
                End Select
                If ok Then r.Add(d)
                d = d.AddDays(1)
            Loop
            Return r
        End Function
    End Class

End Namespace
