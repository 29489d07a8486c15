Imports Microsoft.Office.Interop.Outlook

''' <summary>
''' EVENT SYNC, ADD and VIEW through the entries MainModule.Run calls, then the rules they rest on.
''' </summary>
Public Class EventTests
    Inherits TestBase

    ''' <summary>
    ''' NewEvent and NewRecurrence start every event and series here, so the day-of-week checks are
    ''' read against this Monday.
    ''' </summary>
    Private Shared ReadOnly Start As Date = #12/14/2026 9:00:00 AM# ' a Monday
    ''' <summary>
    ''' The first eight characters of a Guid are all hex digits, and they are added to every event
    ''' and item name this test makes.
    ''' </summary>
    Private ReadOnly Tag As String = Guid.NewGuid.ToString.Substring(0, 8)

    <Fact>
    Public Sub Sync_OneWayThenTwoWay_CarriesEventsChangesAndDeletionsBothWays()
        Dim lo_contact As Guid = Guid.NewGuid
        ' The contact exists only through its communications row; its address is what shows up as
        ' OptionalAttendees.
        Exec("insert into communications (communication_id, description, contact_id, system_type_id) values (@p0, 'ann@lee.org', @p1, 4)", Guid.NewGuid, lo_contact)
        Dim li_meeting As Integer = NewEvent("Meeting", 3)
        Exec("insert into event_attendee (event_attendee_id, event_id, contact_id) values (@p0, @p1, @p2)", Guid.NewGuid, li_meeting, lo_contact)
        Dim li_todo As Integer = NewEvent("Call", 2)
        ' Weekly on days "1|3" with four occurrences, expected to give a Monday and Wednesday
        ' series of 4 in Outlook.
        Dim lo_recID As Guid = NewRecurrence("Weekly", 2, 1, "1|3")
        NewEvent("Review", 3, lo_recID)
        ' Two events share the recurrence, yet Outlook must end up with a single "Review" series.
        NewEvent("Review", 3, lo_recID)
        Dim lo_project As Guid = Guid.NewGuid
        Exec("insert into project (project_id, project_number, project_name) values (@p0, @p1, 'Tower')", lo_project, "P" & Tag)
        ' Linked to a project, so its Outlook subject gets the "[P<tag>][Tower]:" prefix checked
        ' below.
        Dim li_visit As Integer = NewEvent("Site visit", 1, Nothing, lo_project)
        Dim lo_apt As AppointmentItem = gf_GetArchiFolder(OlItemType.olAppointmentItem).Items.Add(OlItemType.olAppointmentItem)
        lo_apt.Subject = "Lunch " & Tag
        ' The Lunch appointment and the Order task exist only in Outlook: one-way sync must leave
        ' them out of ElriTec, two-way must take them in.
        lo_apt.Start = Start.AddDays(1)
        lo_apt.Save()
        Dim lo_task As TaskItem = gf_GetArchiFolder(OlItemType.olTaskItem).Items.Add(OlItemType.olTaskItem)
        lo_task.Subject = "Order " & Tag
        lo_task.Save()

        clsEventHelper.gf_SyncEvents(False)

        Dim lo_meeting As AppointmentItem = Items("Meeting").Single
        ' The 1.5 duration that NewEvent stores gives an end 90 minutes after Start.
        Assert.Equal({Start, Start.AddMinutes(90)}, {lo_meeting.Start, lo_meeting.End})
        Assert.Equal("ann@lee.org", lo_meeting.OptionalAttendees)
        Assert.Equal(lo_meeting.UserProperties("OUTLOOKID").Value, Exec("select sync_id_outlook from user_sync_event where event_id = @p0", li_meeting).Rows(0)(0))
        Dim lo_call As TaskItem = Items("Call", OlItemType.olTaskItem).Single
        Dim lo_series As RecurrencePattern = Items("Review").Single.GetRecurrencePattern
        ' Monday is 2 and Wednesday 8 in OlDaysOfWeek, so the expected mask is 10; the count 4
        ' comes from NewRecurrence.
        Assert.Equal({OlRecurrenceType.olRecursWeekly, OlDaysOfWeek.olMonday Or OlDaysOfWeek.olWednesday, 4}, {lo_series.RecurrenceType, lo_series.DayOfWeekMask, lo_series.Occurrences})
        Assert.Single(gf_GetArchiFolder(OlItemType.olAppointmentItem).Items.Cast(Of Object).Where(Function(i) i.Subject = "[P" & Tag & "][Tower]:Site visit " & Tag))
        Assert.Equal(0, Exec("select event_id from event where name in (@p0, @p1)", "Lunch " & Tag, "Order " & Tag).Rows.Count)

        ' One-way, Outlook's edits of linked items give way to ElriTec's values.
        lo_meeting.Subject = "Edited " & Tag
        lo_meeting.Save()
        lo_call.Subject = "Edited " & Tag
        lo_call.Save()
        clsEventHelper.gf_SyncEvents(False)
        Assert.Equal({"Meeting " & Tag, "Call " & Tag}, {lo_meeting.Subject, lo_call.Subject})
        Assert.Empty(Exec("select 1 from event where name = @p0", "Edited " & Tag).Rows)

        ' A deletion in ElriTec: the Outlook id is kept in sync_deleted_items, and then the sync
        ' row and the event are removed.
        Exec("insert into sync_deleted_items (sync_id_outlook, user_id, item_type, event_id) select sync_id_outlook, user_id, 'EVENT', event_id from user_sync_event where event_id = @p0", li_visit)
        Exec("delete from user_sync_event where event_id = @p0", li_visit)
        Exec("delete from event where event_id = @p0", li_visit)
        ' The meeting's modify_date moves a minute ahead of now, so ElriTec's name wins; the
        ' call's row still dates from an hour ago, so its newer Outlook edit wins.
        Exec("update event set name = @p1, modify_date = @p2 where event_id = @p0", li_meeting, "Moved " & Tag, Date.Now.AddMinutes(1))
        lo_call.Subject = "Called " & Tag
        lo_call.Save()

        ' True runs the two-way sync.
        clsEventHelper.gf_SyncEvents(True)

        Assert.Equal("Moved " & Tag, lo_meeting.Subject)
        Assert.Equal("Called " & Tag, Exec("select name from event where event_id = @p0", li_todo).Rows(0)(0))
        Dim lo_lunch As DataRow = Exec("select e.start_datetime, s.sync_id_outlook from event e join user_sync_event s on s.event_id = e.event_id where s.user_id = @p0 and e.name = @p1", UserID, "Lunch " & Tag).Rows(0)
        Assert.Equal({Start.AddDays(1), lo_apt.UserProperties("OUTLOOKID").Value}, {lo_lunch(0), lo_lunch(1)})
        ' The imported Outlook task gets the same type Guid that NewEvent uses for type 2, a
        ' to-do.
        Assert.Equal("00000002-0000-0000-0000-000000000000", Exec("select event_type_id from event where name = @p0", "Order " & Tag).Rows(0)(0).ToString)
        ' The appointment of the deleted event is removed from Outlook as well.
        Assert.Empty(gf_GetArchiFolder(OlItemType.olAppointmentItem).Items.Cast(Of Object).Where(Function(i) CStr(i.Subject).EndsWith("Site visit " & Tag)))
        Assert.Empty(Exec("select 1 from event where name = @p0", "Site visit " & Tag).Rows)
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub Add_PutsTheEventIntoItsFolderLinkedAndOpensIt()
        Dim li_id As Integer = NewEvent("Plan", 2)
        ' Without an end time the task's StartDate still has to come from start_datetime.
        Exec("update event set end_datetime = null where event_id = @p0", li_id)
        Dim lo_shown As Object = Nothing
        OnInspector(Sub(item) lo_shown = item, "Close")

        ' CShort works because NewEvent keeps ids below 32000.
        clsEventHelper.gf_CreateOutlookEvent(CShort(li_id), Enm_Operation.AddNormal)

        ' Assert.Same: the inspector was opened on the very task item that was added to the
        ' folder.
        Assert.Same(Items("Plan", OlItemType.olTaskItem).Single, lo_shown)
        Assert.Equal(Start, lo_shown.StartDate)
        Assert.Equal(lo_shown.UserProperties("OUTLOOKID").Value, Exec("select sync_id_outlook from user_sync_event where event_id = @p0", li_id).Rows(0)(0))
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub View_WritesAnEditSavedInAnOccurrenceBack_AndWarnsForAnEventNotInOutlook()
        ' Being recurring, the event opens as an occurrence, and the edit saved there must still
        ' reach the event row.
        Dim li_id As Integer = NewEvent("Visit", 3, NewRecurrence("Weekly", 2, 1, "1"))
        clsEventHelper.gf_SyncEvents(False)
        OnInspector(Sub(item) item.Subject = "Visited " & Tag, "Save", "Close")

        clsEventHelper.gf_ViewEventDetail(li_id)

        Assert.Equal("Visited " & Tag, Exec("select name from event where event_id = @p0", li_id).Rows(0)(0))
        ' CloseNextDialog returns a function that gives the title of the next dialog it closed.
        Dim ls_title As Func(Of String) = CloseNextDialog()
        ' This event was never synced to Outlook, so viewing it shows a message box titled
        ' gs_MessageBoxTitle.
        clsEventHelper.gf_ViewEventDetail(NewEvent("Absent", 3))
        Assert.Equal(gs_MessageBoxTitle, ls_title())
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub View_ATaskWithARecipientNamedAsAContact_WritesEachSavedEditBackWithOneAttendeeRow()
        Dim lo_contact As Guid = Guid.NewGuid
        Exec("insert into contact (contact_id, contact_name, first_name, last_name) values (@p0, @p1, 'Ann', @p2)", lo_contact, "Ann " & Tag, Tag)
        Exec("insert into communications (communication_id, description, contact_id, system_type_id) values (@p0, @p1, @p2, 4)", Guid.NewGuid, Tag & "@lee.org", lo_contact)
        Dim lo_card As ContactItem = gf_GetArchiFolder(OlItemType.olContactItem).Items.Add(OlItemType.olContactItem)
        lo_card.FirstName = "Ann"
        lo_card.LastName = Tag
        lo_card.Email1Address = Tag & "@lee.org"
        ' A contact card with the same name and address lets the recipient "Ann <tag>" be matched
        ' to the ElriTec contact.
        lo_card.Save()
        Dim li_id As Integer = NewEvent("Call", 2)
        clsEventHelper.gf_SyncEvents(False)

        ' On the second round the recipient is already there, so nothing is added, and the saved
        ' edit must not add a second attendee row.
        For Each ls_subject In {"Call Ann", "Call Ann again"}
            OnInspector(Sub(item)
                            item.Subject = ls_subject
                            If item.Recipients.Count = 0 Then item.Recipients.Add("Ann " & Tag)
                        End Sub, "Save", "Close")
            clsEventHelper.gf_ViewEventDetail(li_id)
        Next

        Assert.Equal("Call Ann again", Exec("select name from event where event_id = @p0", li_id).Rows(0)(0))
        Assert.Single(Exec("select 1 from event_attendee where event_id = @p0 and contact_id = @p1", li_id, lo_contact).Rows)
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub Rules_OutlookLookups_FindTheSeriesItsOccurrencesAndTheTaskOfAnID()
        Dim lo_recID As Guid = NewRecurrence("Weekly", 2, 1, "1")
        Dim li_id As Integer = NewEvent("Series", 3, lo_recID)
        clsEventHelper.gf_SyncEvents(False)

        Dim lo_master As AppointmentItem = clsOutlookHelper.gf_ReccuringMasterAppointment(lo_recID.ToString)
        Assert.Equal("Series " & Tag, lo_master.Subject)
        Assert.NotEmpty(clsOutlookHelper.gf_GetReccuringAppointmentItems(lo_master))
        ' An excluded id that merely contains the item's id does not exclude it.
        Assert.Equal({1, 0}, {clsOutlookHelper.gf_GetAllAppointmentsExcept(li_id & "0").Count, clsOutlookHelper.gf_GetAllAppointmentsExcept(li_id.ToString).Count})
        For i = 1 To 2
            ' Both calls pass the same "T"&Tag value, and only one task may result.
            clsOutlookHelper.gf_CreateTask("Todo " & Tag, "", Start, False, Nothing, "", "", "T" & Tag)
        Next
        Assert.Single(Items("Todo", OlItemType.olTaskItem))
        ' A recurrence id that does not exist gives Date.MinValue.
        Assert.Equal(Date.MinValue, clsElriTecHelper.gf_GetRrecurrencePatternLastModifyDate(Guid.NewGuid))
    End Sub

    ''' <summary>
    ''' Daily comes out as weekly Monday to Friday, mask 2+4+8+16+32 = 62; weekly "1|3|5" gives
    ''' 2+8+32 = 42; monthly day "2" gives mask 4 with qualifier 3 as Instance; yearly month 2 gives
    ''' MonthOfYear 3, while month 0 gives 1.
    ''' </summary>
    <Theory>
    <InlineData("Weekly", 2, 2, "1|3|5", 0, 0, "olRecursWeekly 2 42 0 0", "Weekly 2 1|3|5 0")>
    <InlineData("Daily", 2, 1, "", 0, 0, "olRecursWeekly 1 62 0 0", "Weekly 2 1|2|3|4|5 0")>
    <InlineData("Monthly", 2, 1, "2", 3, 0, "olRecursMonthNth 1 4 3 0", "Monthly 2 2 3")>
    <InlineData("Yearly", 2, 1, "5", 5, 2, "olRecursYearNth 1 32 5 3", "Yearly 2 5 5")>
    <InlineData("Yearly", 2, 1, "5", 5, 0, "olRecursYearNth 1 32 5 1", "Yearly 2 5 5")>
    Public Sub Rules_RecurrencePattern_MapsToOutlookAndBack(ls_pattern As String, li_type As Integer, li_frequency As Integer, ls_days As String, li_qualifier As Integer, li_month As Integer,
                                                           ls_outlook As String, ls_back As String)
        Dim lo_pattern As RecurrencePattern = Pattern(NewRecurrence(ls_pattern, li_type, li_frequency, ls_days, li_qualifier, li_month))
        ' The Outlook side is compared as RecurrenceType, Interval, DayOfWeekMask as a number,
        ' Instance and MonthOfYear.
        Assert.Equal(ls_outlook, String.Join(" ", lo_pattern.RecurrenceType, lo_pattern.Interval, CInt(lo_pattern.DayOfWeekMask), lo_pattern.Instance, lo_pattern.MonthOfYear))
        Dim lo_args() As Object = {0, "", "", 0, lo_pattern}
        ' Invoke copies the method's ByRef results back into lo_args, so the array holds the
        ' pattern read back from Outlook.
        Run("lf_SetReccurringPattern", lo_args)
        ' Days come back separated by vbLf and are shown with "|" to match the test data.
        Assert.Equal(ls_back, String.Join(" ", lo_args(1), lo_args(0), CStr(lo_args(2)).Replace(vbLf, "|"), lo_args(3)))
    End Sub

    <Fact>
    Public Sub Rules_DayCodesAndDayMasks_ConvertBothWays()
        ' Codes are added into the mask, not or-ed: 7 is every day, 8 Monday to Friday, 9 the weekend.
        Assert.Equal({127, 62, 65, 4}, {"7", "8", "9", "1|1"}.Select(Function(d) CInt(Pattern(NewRecurrence("Weekly", 2, 1, d)).DayOfWeekMask)))
        ' Day n is bit 2^n, so mask 42 reads back as "1|3|5", 127 as all seven days 0 to 6, and 0
        ' as an empty string.
        Assert.Equal({"1|3|5", "0|1|2|3|4|5|6", ""}, {42, 127, 0}.Select(Function(m) CStr(Run("lf_GetDaysOfWeek", {m})).Replace(vbLf, "|")))
    End Sub

    <Fact>
    Public Sub Rules_Subject_SplitsIntoProjectNumberNameAndTitle()
        Dim lo_apt As AppointmentItem = gf_GetArchiFolder(OlItemType.olAppointmentItem).Items.Add(OlItemType.olAppointmentItem)
        lo_apt.Subject = "[P1][Tower]:Site visit " & Tag
        ' Saving the appointment splits "[P1][Tower]:Site visit …" into project number, project
        ' name and the event name after the colon.
        Run("lf_SaveAppointment", {lo_apt, "tester", UserID, Guid.Empty, False, ""})
        Dim lo_row As DataRow = Exec("select clc_project_number, clc_project_name from event where name = @p0", "Site visit " & Tag).Rows(0)
        Assert.Equal({"P1", "Tower"}, {lo_row(0), lo_row(1)})
    End Sub

    <Fact>
    Public Sub Rules_Priority_OfTheEventRowAgainstTheItem()
        Dim lo_table As New DataTable
        lo_table.Columns.Add("modify_date", GetType(Object))
        Dim d As Date = #3/1/2026 10:00:00 AM#
        ' A row with no modify_date gives Outlook the priority.
        Assert.Equal(Enm_RecordPeriority.Outlook, lf_GetApplicationRecordPriority(lo_table.Rows.Add(DBNull.Value), d))
        Assert.Equal(Enm_RecordPeriority.None, lf_GetApplicationRecordPriority(lo_table.Rows.Add(d), d))
        ' Against the item date 1/1/4501 the row wins, giving ElriTec.
        Assert.Equal(Enm_RecordPeriority.ElriTec, lf_GetApplicationRecordPriority(lo_table.Rows.Add(d), #1/1/4501#))
        ' An item changed a minute after the row wins, giving Outlook.
        Assert.Equal(Enm_RecordPeriority.Outlook, lf_GetApplicationRecordPriority(lo_table.Rows.Add(d), d.AddMinutes(1)))
    End Sub

    ''' <summary>An event the user syncs, starting at Start for 90 minutes; type 3 appointment, 2 to-do, 1 milestone. Ids stay in Short range.</summary>
    Private Function NewEvent(ls_name As String, li_type As Integer, Optional lo_recID As Object = Nothing, Optional lo_projectID As Object = Nothing) As Integer
        ' Takes the lowest existing id below 32000 whose next number is free and adds one, e.g.
        ' ids 1, 2, 5 give 3; an empty table gives 1, which keeps ids within Short range.
        Dim li_id As Integer = CInt(Exec("select coalesce(min(event_id) + 1, 1) from event where event_id < 32000 and event_id + 1 not in (select event_id from event)").Rows(0)(0))
        ' The type Guid is built from one digit, so li_type must be 1 to 9; modify_date is an hour
        ' ago, so Outlook edits made during the test count as newer.
        Exec("insert into event (event_id, name, description, event_type_id, start_datetime, end_datetime, duration, flag_all_day_event, flag_progress_done, clc_eventstatus, modify_date, event_recurrence_id, project_id) " &
             "values (@p0, @p1, 'notes', @p2, @p3, @p4, 1.5, 0, 0, 'Pending', @p5, @p6, @p7)", li_id, ls_name & " " & Tag, "0000000" & li_type & "-0000-0000-0000-000000000000",
             Start, Start.AddMinutes(90), Date.Now.AddHours(-1), If(lo_recID, DBNull.Value), If(lo_projectID, DBNull.Value))
        ' The sync row ties the event to this user; without it the user's sync has nothing to
        ' carry.
        Exec("insert into user_sync_event (user_sync_event_id, user_id, event_id, flag_for_search) values (@p0, @p1, @p2, 1)", Guid.NewGuid, UserID, li_id)
        Return li_id
    End Function

    ''' <summary>A recurrence row from Start, one hour long, ending after four occurrences; days are "|"-separated.</summary>
    Private Function NewRecurrence(ls_pattern As String, li_type As Integer, li_frequency As Integer, ls_days As String, Optional li_qualifier As Integer = 0, Optional li_month As Integer = 0) As Guid
        Dim lo_id As Guid = Guid.NewGuid
        ' Days are stored separated by vbLf; range type 2 with 4 occurrences ends the series after
        ' four.
        Exec("insert into event_recurrence (event_recurrence_id, pattern, pattern_type, frequency, days_of_week, start_datetime, stop_datetime, range_type, number_of_occurrences, qualifier, dayofmonth, monthofyear, modify_date) " &
             "values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 2, 4, @p7, 0, @p8, @p9)", lo_id, ls_pattern, li_type, li_frequency, ls_days.Replace("|", vbLf), Start, Start.AddHours(1), li_qualifier, li_month, Date.Now.AddHours(-1))
        Return lo_id
    End Function

    ''' <summary>The Outlook pattern CreateRecurringAppointment builds for an event of the recurrence, unsaved.</summary>
    Private Function Pattern(lo_recID As Guid) As RecurrencePattern
        ' Each call adds a fresh "Rule" event of the recurrence and builds the pattern from its
        ' detail row.
        Return clsEventHelper.CreateRecurringAppointment(clsElriTecHelper.gf_GetEventDetailByID(NewEvent("Rule", 3, lo_recID)).Rows(0), False).GetRecurrencePattern
    End Function

    ''' <summary>The items of an ElriTec folder with this test's subject.</summary>
    Private Function Items(ls_name As String, Optional lo_type As OlItemType = OlItemType.olAppointmentItem) As List(Of Object)
        ' Subject is read late-bound on Object, which works for appointments and tasks alike.
        Return gf_GetArchiFolder(lo_type).Items.Cast(Of Object).Where(Function(i) i.Subject = ls_name & " " & Tag).ToList
    End Function

    Private Shared Function Run(ls_name As String, lo_args() As Object) As Object
        ' The rule methods are private and shared in clsEventHelper, so they are reached by
        ' reflection.
        Return GetType(clsEventHelper).GetMethod(ls_name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, lo_args)
    End Function
End Class
