Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Outlook
''' <summary>
''' All members are Shared, so the class is used without instances and every call works on the same
''' shared fields.
''' </summary>
Public Class clsEventHelper
    Inherits clsAOGeneral

    ''' <summary>
    ''' this function shows the event in outlook
    ''' </summary>
    ''' <param name="event_id">id of Event table</param>
    Public Shared Sub gf_ViewEventDetail(ByVal event_id As Integer)

        Try
            ' Only a non-Nothing result is opened; Nothing means no item is linked, and the user
            ' is told so.
            Dim AoItem = lf_GetOutlookItemID(event_id, Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem, False, "")
            If AoItem IsNot Nothing Then
                ' lf_DisplayEvent opens the item modally, so this call returns only after the
                ' inspector closes.
                lf_DisplayEvent(AoItem, event_id)

            Else
                ' The OK/Cancel result is not read; either button just ends the call.
                MessageBox.Show("This event has not yet been added to outlook." & vbCrLf & " Please  make sure the event is added to outlook before attempting to view the event", gs_MessageBoxTitle, MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, _
                                 MessageBoxOptions.DefaultDesktopOnly, False)
                Return

            End If
        Catch Comex As Runtime.InteropServices.COMException
            ' This one COM error code is treated like a missing item and gets the same warning;
            ' any other COM error goes to the error event.
            If Comex.ErrorCode = &H8004010F Then
                MessageBox.Show("This event has not yet been added to outlook." & vbCrLf & " Please  make sure the event is added to outlook before attempting to view the event", gs_MessageBoxTitle, MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, _
                                  MessageBoxOptions.DefaultDesktopOnly, False)
            Else
                OnAOOutlookErrorEvnt.Invoke("gf_ViewEventDetail", New AOOutlookErrArgs(Comex.ToString))
            End If

        Catch ex As Exception
            OnAOOutlookErrorEvnt.Invoke("gf_TransferOrViewContact", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Sub

    ''' <summary>
    ''' Opens an event's item hooked, so that saving it in the inspector writes the edits back to
    ''' ElriTec (lf_ItemSaved) and closing it asks about unsaved ones (lf_ItemClose).
    ''' </summary>
    Private Shared Sub lf_DisplayEvent(ByVal lo_item As Object, ByVal event_id As Integer)
        ' Handlers receive only Outlook's own arguments, so the event id and the item reach
        ' lf_ItemSaved and lf_ItemClose through these shared fields, which must be set before the
        ' item is shown.
        gi_ItemID = event_id
        ' Anything that is not a TaskItem is treated as an appointment, so callers pass one of the
        ' two.
        If TypeOf lo_item Is TaskItem Then
            go_ItemType = OlItemType.olTaskItem
            go_Task = lo_item
        Else
            go_ItemType = OlItemType.olAppointmentItem
            go_Appointment = lo_item
        End If
        ' The cast to ItemEvents_10_Event exposes the Write and Close events; each call adds a
        ' fresh pair of handlers to the item it is given.
        AddHandler DirectCast(lo_item, ItemEvents_10_Event).Write, AddressOf lf_ItemSaved
        AddHandler DirectCast(lo_item, ItemEvents_10_Event).Close, AddressOf lf_ItemClose
        ' Display(True) opens the inspector modally, so the handlers fire while this call waits.
        lo_item.Display(True)
    End Sub

    ''' <summary>
    ''' EVENT ADD: puts the ElriTec event into its Outlook folder as the sync does, then opens it.
    ''' </summary>
    Public Shared Sub gf_CreateOutlookEvent(ByVal event_id As Short, ByVal lo_operation As Enm_Operation)
        Try
            ' lf_SyncEvent takes the first detail row and returns the linked item, which is then
            ' opened hooked; an id with no detail row throws at Rows(0) and is reported below.
            lf_DisplayEvent(lf_SyncEvent(clsElriTecHelper.gf_GetEventDetailByID(event_id).Rows(0)), event_id)
        Catch ex As Exception
            OnAOOutlookErrorEvnt.Invoke("gf_CreateOutlookEvent", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Sub

    ''' <summary>
    ''' EVENT SYNC: the user's ElriTec events into the ElriTec Calendar and Tasks folders
    ''' (lf_SyncEvent), after the items of events deleted in ElriTec have gone; with TwoWaySync, the
    ''' appointments and tasks made in Outlook become ElriTec events, and edits made in Outlook are
    ''' taken in (one-way, ElriTec's values go to the items). Then the sync date is set.
    ''' </summary>
    Public Shared Sub gf_SyncEvents(ByVal TwoWaySync As Boolean)
        Try
            ' The flag is raised for the whole pass and lowered after End Try, so it is cleared
            ' even when the pass throws.
            gb_syncprocess = True
            ' lf_SyncEvent reads gb_TwoWaySync; after the pass it is set back to True, not to the
            ' value it had before.
            gb_TwoWaySync = TwoWaySync
            ' Items of events deleted in ElriTec go first, so that two-way sync does not take them back in.
            gf_DeleteSyncDeletedItem(OlItemType.olAppointmentItem)
            ' These are the Outlook ids of the appointments and tasks now present; matched against
            ' the user's sync rows, they decide which event ids count as in sync.
            Dim lo_inoutlook As List(Of String) = clsOutlookHelper.gf_GetSynedIDlist(OlItemType.olAppointmentItem)
            lo_inoutlook.AddRange(clsOutlookHelper.gf_GetSynedIDlist(OlItemType.olTaskItem))
            ' Events whose item Outlook holds are passed as already synced.
            Dim ls_insync As String = String.Join(",", From lo_row In clsElriTecHelper.gf_GetSyncedRecords("user_sync_event", GlobalUserID).AsEnumerable
                                                       Where lo_inoutlook.Contains(lo_row("sync_id_outlook").ToString) Select ls_id = lo_row("event_id").ToString)
            ' The rows are read from the last appointment sync date for this user, with the
            ' in-sync id list passed along.
            Dim ldt_events As DataTable = clsElriTecHelper.gf_GetEvents(gf_GetLastSyncDate(OlItemType.olAppointmentItem), GlobalUserID, ls_insync)
            ' lo_series remembers each recurrence id already seen. For example, three rows sharing
            ' one recurrence id give a single lf_SyncEvent call, for the first row. Rows with an
            ' empty id are never skipped.
            Dim lo_series As New List(Of String)
            For li_index As Integer = 0 To ldt_events.Rows.Count - 1
                ' Progress is reported before each row as the total and a 1-based position, so the
                ' last call reports Count of Count.
                AOOutlookSyncInPrograss.Invoke("Syncing events", ldt_events.Rows.Count, li_index + 1)
                Dim ls_recid As String = ldt_events.Rows(li_index)("event_recurrence_id").ToString
                ' A series is one Outlook item, synced with the first of its events.
                If ls_recid <> "" AndAlso lo_series.Contains(ls_recid) Then Continue For
                lo_series.Add(ls_recid)
                ' Each event has its own Try, so a failing event is reported and the loop goes on;
                ' the gi_ItemID in the label is the id that lf_SyncEvent set when it began.
                Try
                    lf_SyncEvent(ldt_events.Rows(li_index))
                Catch ex As Exception
                    OnAOOutlookErrorEvnt.Invoke("gf_SyncEvents: event " & gi_ItemID, New AOOutlookErrArgs(ex.ToString))
                End Try
            Next

            If TwoWaySync Then
                ' An Outlook item is new unless its OUTLOOKID is recorded for the user;
                ' gf_GetNewAppointments takes the EntryIDs of the recorded ones.
                Dim ldt_synced As DataTable = clsElriTecHelper.gf_GetSyncedRecords("user_sync_event", GlobalUserID)
                ' These are the OUTLOOKID values recorded for this user.
                Dim lo_syncedids As List(Of String) = (From lo_row In ldt_synced.AsEnumerable Select ls_id = lo_row("sync_id_outlook").ToString).ToList
                ' Only items in the appointment folder whose OUTLOOKID is among the recorded ids
                ' are kept; items without the property are left out and so count as new.
                Dim lo_entryids As List(Of String) = (From t In gf_GetArchiFolder(OlItemType.olAppointmentItem).Items
                                                      Where t.UserProperties("OUTLOOKID") IsNot Nothing AndAlso lo_syncedids.Contains(t.UserProperties("OUTLOOKID").Value.ToString)
                                                      Select CStr(t.EntryID)).ToList
                ' The user's contact id is set here because lf_SaveAppointment adds it as the
                ' event's own attendee.
                GlobalUserContactID = clsElriTecHelper.gf_GetContactIDByUserID(GlobalUserID)
                Dim ls_username As String = clsElriTecHelper.gf_GetUserNameByID(GlobalUserID)
                For Each lo_apt As AppointmentItem In clsOutlookHelper.gf_GetNewAppointments(lo_entryids)
                    ' Each new appointment gets a fresh recurrence Guid. For a recurring one the
                    ' pattern row is written first (isNew True), and the event row then points to
                    ' it through the same Guid.
                    Dim lo_recid As Guid = Guid.NewGuid
                    If lo_apt.IsRecurring Then lf_SaveReccurringPattern(lo_apt, lo_recid, True)
                    lf_SaveAppointment(lo_apt, ls_username, GlobalUserID, lo_recid, lo_apt.IsRecurring)
                Next
                ' Every item in the task folder is cast to TaskItem, and the list is filtered
                ' against the synced event ids, joined by commas.
                Dim lo_tasks As List(Of TaskItem) = (From t In gf_GetArchiFolder(OlItemType.olTaskItem).Items Select CType(t, TaskItem)).ToList
                For Each lo_task As TaskItem In clsContactHelper.lf_GetNewOutlookATaskList(lo_tasks, String.Join(",", From lo_row In ldt_synced.AsEnumerable Select ls_id = lo_row("event_id").ToString))
                    lf_SaveTask(lo_task)
                Next
            End If

            ' The sync date moves to now only when the pass reaches this line; an error caught by
            ' the outer Catch leaves the old date for the next pass.
            gf_SetLastSyncDate(OlItemType.olAppointmentItem, Date.Now)
        Catch ex As Exception
            OnAOOutlookErrorEvnt.Invoke("gf_SyncEvents", New AOOutlookErrArgs(ex.ToString))
        End Try
        gb_syncprocess = False
        gb_TwoWaySync = True
    End Sub

    ''' <summary>
    ''' Puts one ElriTec event (a row of gf_GetEvents or gf_GetEventDetailByID) into Outlook: a to-do
    ''' as a task, another type as an appointment, a recurring event as its series. The side modified
    ''' last wins (go_RecordPr; ElriTec in a one-way sync); when it is Outlook, ElriTec is updated from the item. Returns the item,
    ''' with go_ItemType, go_Task or go_Appointment and gi_ItemID set to it.
    ''' </summary>
    Private Shared Function lf_SyncEvent(ByVal lo_row As DataRow) As Object
        ' This is set first so that a later failure is reported by gf_SyncEvents under this
        ' event's id, and so that lf_LinkEvent and lf_ItemSaved act on this event.
        gi_ItemID = lo_row("event_id")
        ' This is the entry id recorded for the event in user_sync_event, used to fetch a plain
        ' task or appointment.
        Dim ls_outlookid As String = clsElriTecHelper.gf_GetOutlookEntryID(gi_ItemID, "user_sync_event")
        Dim ls_recid As String = lo_row("event_recurrence_id").ToString
        ' The same "[number][name]:title" subject as CreateRecurringAppointment writes.
        Dim ls_subject As String = lo_row("name").ToString
        ' For example, project number 12, project name Lab and name Review give
        ' "[12][Lab]:Review"; with no project number the subject is the name alone.
        If Not String.IsNullOrEmpty(lo_row("project_number").ToString) Then ls_subject = "[" & lo_row("project_number").ToString & "][" & lo_row("project_name").ToString & "]:" & ls_subject
        ' With no attendees this holds one Nothing, which leaves a task's recipients as they are.
        Dim ls_attendee() As String = clsElriTecHelper.gf_GetEventAttendees(gi_ItemID).AsEnumerable.Select(Function(ea) ea.Field(Of String)("description")).DefaultIfEmpty.ToArray
        Dim lo_item As Object
        If lf_GetEventType(lo_row("event_type_id").ToString) = gEventType.Todo Then
            go_ItemType = OlItemType.olTaskItem
            go_Task = clsOutlookHelper.gf_GetTask(ls_outlookid)
            ' lf_GetApplicationRecordPriority weighs the row against the task's last modification
            ' time to pick the side whose values win.
            go_RecordPr = lf_GetApplicationRecordPriority(lo_row, go_Task.LastModificationTime)
            ' In a one-way pass Outlook can never win, so the row's values are written to the
            ' task.
            If Not gb_TwoWaySync AndAlso go_RecordPr = Enm_RecordPeriority.Outlook Then go_RecordPr = Enm_RecordPeriority.ElriTec
            ' The task fields are written only when the row wins; when Outlook wins, the task
            ' stays as it is and lf_ItemSaved below carries it into the row.
            If go_RecordPr = Enm_RecordPeriority.ElriTec Then lf_InitilizeTask(go_Task, ls_subject, lo_row("description").ToString, lo_row("start_datetime"), lo_row("flag_progress_done").ToString = "1",
                                                                               lo_row.Field(Of Date?)("end_datetime"), "", ls_attendee, gi_ItemID, lo_row("clc_eventstatus").ToString, go_RecordPr)
            lo_item = go_Task
        Else
            go_ItemType = OlItemType.olAppointmentItem
            ' A single appointment is found by its stored entry id, a series by the
            ' MASTEROUTLOOKID property that holds its recurrence id.
            If String.IsNullOrEmpty(ls_recid) Then
                go_Appointment = clsOutlookHelper.gf_GetAppointment(ls_outlookid)
            Else
                go_Appointment = clsOutlookHelper.gf_GetReccuringInstanceByID(ls_recid, "MASTEROUTLOOKID")
            End If
            ' When no item is found, the row wins.
            go_RecordPr = If(go_Appointment Is Nothing, Enm_RecordPeriority.ElriTec, lf_GetApplicationRecordPriority(lo_row, go_Appointment.LastModificationTime))
            If Not gb_TwoWaySync AndAlso go_RecordPr = Enm_RecordPeriority.Outlook Then go_RecordPr = Enm_RecordPeriority.ElriTec
            If go_RecordPr = Enm_RecordPeriority.ElriTec AndAlso String.IsNullOrEmpty(ls_recid) Then
                ' A non-recurring appointment is filled in place from the row, with the attendee
                ' array joined by semicolons.
                lf_InitilizeAppointment(go_Appointment, lo_row("flag_all_day_event").ToString, lo_row("duration").ToString, lo_row("start_datetime"), lo_row.Field(Of Date?)("end_datetime"), ls_subject,
                                        lo_row("description").ToString, String.Join(";", ls_attendee), gi_ItemID, lo_row("all_day_event").ToString, go_RecordPr)
            ElseIf go_RecordPr = Enm_RecordPeriority.ElriTec Then
                ' The old series' occurrences go and the series is built anew.
                lf_DeleteReccruingApt(ls_recid, True)
                ' The rebuilt series replaces go_Appointment and is tagged with its recurrence id,
                ' so the next pass finds it through the MASTEROUTLOOKID lookup.
                go_Appointment = CreateRecurringAppointment(lo_row)
                lf_SetObjectProperties(go_Appointment, "MASTEROUTLOOKID", ls_recid)
            ElseIf go_RecordPr = Enm_RecordPeriority.Outlook AndAlso Not String.IsNullOrEmpty(ls_recid) Then
                ' lo_pattern goes in as Outlook's pattern and comes back as ElriTec's; the
                ' recurrence row is rewritten only when they differ.
                Dim lo_pattern As RecurrencePattern = go_Appointment.GetRecurrencePattern
                ' With saveNewOjbect False nothing is saved, and a range type 1 row gives an
                ' open-ended pattern for the comparison.
                CreateRecurringAppointment(lo_row, False, lo_pattern)
                If Not lf_CompareReccuringPattern(lo_pattern, go_Appointment.GetRecurrencePattern) Then lf_SaveReccurringPattern(go_Appointment, Guid.Parse(ls_recid), False)
            End If
            lo_item = go_Appointment
        End If
        ' When Outlook wins, lf_ItemSaved pushes the item into the row; when the row wins, the
        ' item is tagged, saved and linked. Any other priority value does neither.
        If go_RecordPr = Enm_RecordPeriority.Outlook Then
            lf_ItemSaved(False)
        ElseIf go_RecordPr = Enm_RecordPeriority.ElriTec Then
            lf_LinkEvent(lo_item)
        End If
        Return lo_item
    End Function

    ''' <summary>
    ''' Tags the item of event gi_ItemID (OUTLOOKID, ArchiID, Type, ArchiOS), saves it and records
    ''' the link in user_sync_event.
    ''' </summary>
    Private Shared Sub lf_LinkEvent(ByVal lo_item As Object)
        ' lf_GetOutlookID is given the item and gi_ItemID, so the caller must first set gi_ItemID
        ' to this item's event.
        ls_OutlookID = lf_GetOutlookID(lo_item, gi_ItemID.ToString, True)
        lf_SetObjectProperties(lo_item, "OUTLOOKID", ls_OutlookID)
        lf_SetObjectProperties(lo_item, "ArchiID", gi_ItemID.ToString)
        lf_SetObjectProperties(lo_item, "Type", "OLD")
        lf_SetObjectProperties(lo_item, "ArchiOS", "SAVE")
        ' The item is saved before the sync row is written, so the recorded id matches the tags
        ' already stored on the item.
        lo_item.Save()
        clsElriTecHelper.gf_CreateorUpdatUserSyncEntry(GlobalUserID, gi_ItemID, GlobalOlClientID, ls_OutlookID, "user_sync_event", True)
    End Sub

    ''' <summary>
    ''' A task made in Outlook becomes a to-do: the event row is made, filled from the task by
    ''' lf_ItemSaved as in any sync pass, and linked.
    ''' </summary>
    Private Shared Sub lf_SaveTask(ByVal lo_task As TaskItem)
        ' A new event id is taken first; the row, its sync entry and the link below all use it
        ' through gi_ItemID.
        gi_ItemID = clsElriTecHelper.gf_GetNewTableID("event", "event_id")
        ' 00000002 is the type id that lf_GetEventType reads as a to-do.
        clsElriTecHelper.gf_CreateNewEvent("", "", gi_ItemID, lo_task.Subject, lo_task.Body, New Guid("00000002-0000-0000-0000-000000000000"), lo_task.StartDate, lo_task.StartDate,
                                           lo_task.DueDate, lo_task.CreationTime, GlobalUserID, "", lo_task.Complete, False, True)
        ' The sync entry exists before lf_ItemSaved runs, which is called with False as in a sync
        ' pass.
        clsElriTecHelper.gf_CreateUserSyncEventEntry(Guid.NewGuid, GlobalUserID, gi_ItemID, 1)
        ' go_ItemType and go_Task point at this task, just as lf_SyncEvent sets them before its
        ' own lf_ItemSaved call.
        go_ItemType = OlItemType.olTaskItem
        go_Task = lo_task
        lf_ItemSaved(False)
        lf_LinkEvent(lo_task)
    End Sub

    ''' <summary>
    ''' Writes an Outlook series' pattern, mapped back by lf_SetReccurringPattern, as ElriTec's
    ''' recurrence row recid: a new row or the existing one. An open-ended series gets range type 1,
    ''' any other type 2 with its count.
    ''' </summary>
    Private Shared Sub lf_SaveReccurringPattern(ByVal _app As AppointmentItem, ByVal recid As Guid, ByVal isNew As Boolean)
        Dim li_patterntype, li_qualifier As Integer
        Dim ls_pattern As String = String.Empty, ls_days As String = String.Empty
        Dim lo_pattern As RecurrencePattern = _app.GetRecurrencePattern
        ' The pattern type, pattern name, day codes and qualifier are filled by reference from the
        ' Outlook pattern.
        lf_SetReccurringPattern(li_patterntype, ls_pattern, ls_days, li_qualifier, lo_pattern)
        With lo_pattern
            ' Start and stop join the pattern's dates with its times of day; the stop is the
            ' pattern end date at the end time, not the end of the first occurrence.
            Dim ld_start As Date = .PatternStartDate.Date + .StartTime.TimeOfDay
            Dim ld_stop As Date = .PatternEndDate.Date + .EndTime.TimeOfDay
            ' isNew True inserts a row under recid and False updates the row with that id; both
            ' pass the item's last modification time and the same pattern fields.
            If isNew Then
                clsElriTecHelper.gf_CreateReccurrenceEntry(_app.LastModificationTime, recid, ls_pattern, li_patterntype, .Interval, ls_days, ld_start, ld_stop, If(.NoEndDate, 1, 2),
                                                           .Occurrences, .PatternEndDate, li_qualifier, .DayOfMonth, .MonthOfYear)
            Else
                clsElriTecHelper.gf_UpdateReccruingMaster(_app.LastModificationTime, recid, ls_pattern, li_patterntype, .Interval, ls_days, ld_start, ld_stop, If(.NoEndDate, 1, 2),
                                                          .Occurrences, .PatternEndDate, li_qualifier, .DayOfMonth, .MonthOfYear)
            End If
        End With
    End Sub


    ''' <summary>
    ''' Fills a task from event values. Subject and body always go through lf_GetMergeVale with
    ''' lo_RecordP, but the status and date block is skipped whenever the shared go_RecordPr, not
    ''' the parameter, is Outlook. Recipients are replaced only when lo_RecordP is the row side and
    ''' the attendee array is neither empty nor a single Nothing.
    ''' </summary>
    Protected Shared Sub lf_InitilizeTask(ByRef la_task As Microsoft.Office.Interop.Outlook.TaskItem, ByVal ls_subject As String, ByVal ls_description As String, _
                                          ByVal ld_startdatetime As Date, ByVal lb_statuscomleted As Boolean, ByVal ld_enddatetime As Date?, ByVal ls_owner As String, _
                                          ByVal ls_attendee() As String, ByVal li_eventID As String, ByVal ls_eventStatus As String, ByVal lo_RecordP As Enm_RecordPeriority)

        With la_task
            .Subject = lf_GetMergeVale(ls_subject, .Subject, lo_RecordP)
            .Body = lf_GetMergeVale(ls_description, .Body, lo_RecordP)

            If go_RecordPr <> Enm_RecordPeriority.Outlook Then

                ' A non-empty ls_eventStatus decides Complete: "done" in any letter case gives
                ' True and any other text gives False. An empty status keeps the task's current
                ' value.
                .Complete = If(Not String.IsNullOrEmpty(ls_eventStatus), If(ls_eventStatus.ToUpper = "DONE", True, False), .Complete)

                ' The start is turned into text and back before the compare; a start equal to the
                ' date parsed here is replaced by the current time.
                If Date.Parse(ld_startdatetime.ToString) = Date.Parse("#1/1/4501#") Then
                    ld_startdatetime = Date.Now
                End If
                .StartDate = ld_startdatetime
                ' Status follows lb_statuscomleted, which can differ from the Complete value just
                ' taken from the status text.
                If lb_statuscomleted Then
                    .Status = OlTaskStatus.olTaskComplete
                Else
                    .Status = OlTaskStatus.olTaskInProgress
                End If
                ' A due date is written only for a completed task whose end lies after its start;
                ' a task in progress, or an end before the start, keeps the old DueDate.
                If .Status = Microsoft.Office.Interop.Outlook.OlTaskStatus.olTaskComplete Then
                    If ld_enddatetime.HasValue AndAlso ld_enddatetime > ld_startdatetime Then

                        If Date.Parse(ld_enddatetime.ToString) = Date.Parse("#1/1/4501#") Then

                            ld_enddatetime = Date.Now

                        End If
                        .DueDate = ld_enddatetime
                    End If
                End If

            End If

            If lo_RecordP = Enm_RecordPeriority.ElriTec Then

                ' A count of 0 or a lone Nothing ends the method before any recipient is removed.
                If ls_attendee.Count = 0 OrElse ls_attendee.Count = 1 AndAlso ls_attendee(0) Is Nothing Then Exit Sub

                'remove all recipients
                For index = .Recipients.Count To 1 Step -1
                    .Recipients.Item(index).Delete()
                Next

                'add new recipients
                For index = 0 To ls_attendee.Count - 1
                    .Recipients.Add(ls_attendee.GetValue(index))
                Next

            End If

        End With
    End Sub
    ''' <summary>
    ''' Fills an appointment from event values. As in lf_InitilizeTask, subject and body are merged
    ''' by lo_RecordP, while everything else, attendees included, is written only when the shared
    ''' go_RecordPr is not Outlook.
    ''' </summary>
    Protected Shared Sub lf_InitilizeAppointment(ByRef la_appointment As Microsoft.Office.Interop.Outlook.AppointmentItem, ByVal lb_alldayevent As String, ByVal li_duration As String, _
                                                 ByVal ld_startdatetime As Date, ByVal ld_enddatetime As Date?, ByVal ls_subject As String, ByVal ls_description As String, _
                                                 ByVal ls_eventattendee As String, ByVal li_eventID As String, ByVal ls_alldayevent As String, ByVal lo_RecordP As Enm_RecordPeriority)

        With la_appointment
            .Subject = lf_GetMergeVale(ls_subject, .Subject, lo_RecordP)
            .Body = lf_GetMergeVale(ls_description, .Body, lo_RecordP)

            If go_RecordPr <> Enm_RecordPeriority.Outlook Then

                ' Any non-empty text other than "0" sets all-day here; the check further down then
                ' sets it again from the numeric value.
                .AllDayEvent = If(Not String.IsNullOrEmpty(lb_alldayevent), If(lb_alldayevent <> "0", True, False), False)

                ' A start equal to the date parsed here is replaced by the current time after the
                ' text round trip.
                If Date.Parse(ld_startdatetime.ToString) = Date.Parse("#1/1/4501#") Then
                    ld_startdatetime = Date.Now
                End If
                .Start = ld_startdatetime

                ' The end is set only when it lies after the start; otherwise the item keeps the
                ' end it had.
                If ld_enddatetime.HasValue AndAlso ld_enddatetime > ld_startdatetime Then
                    If Date.Parse(ld_enddatetime.ToString) = Date.Parse("#1/1/4501#") Then

                        ld_enddatetime = Date.Now

                    End If

                    .End = ld_enddatetime
                End If

                If Not String.IsNullOrEmpty(lb_alldayevent) Then

                    ' Val reads the leading number, so "yes" sets all-day at the first check and
                    ' clears it here, because Val("yes") is 0.
                    .AllDayEvent = If(Val(lb_alldayevent) > 0, True, False)

                End If

                If Not String.IsNullOrEmpty(li_duration) Then
                    ' The duration is read as hours and stored as minutes: "1.5" gives 90 and "2"
                    ' gives 120.
                    .Duration = CInt(Val(li_duration) * 60)

                End If

                ' Reminders are switched off on every write driven by the row.
                .ReminderSet = False

                'add new recipients
                .OptionalAttendees = lf_GetMergeVale(ls_eventattendee, .OptionalAttendees, lo_RecordP)

            End If
        End With

    End Sub

    ''' <summary>
    ''' Builds an appointment and its recurrence from the event's recurrence row. The item is
    ''' created in the folder and saved, with attendees, only when saveNewOjbect is True. Nothing is
    ''' returned when there is no recurrence row, or when any step throws (the error is reported).
    ''' </summary>
    Public Shared Function CreateRecurringAppointment(ByVal AoRecord As DataRow, Optional saveNewOjbect As Boolean = True, Optional ByRef outRecPatter As RecurrencePattern = Nothing) As AppointmentItem
        Try
            ''Multi share code start
            Dim la_eventFrequency As DataTable = clsElriTecHelper.gf_GetEventRrecurrence(AoRecord.Item("event_Recurrence_id"))

            ' create neww appoiementment object 
            Dim NewAppointment As Microsoft.Office.Interop.Outlook.AppointmentItem
            Dim arciFolder As MAPIFolder = gf_GetArchiFolder(OlItemType.olAppointmentItem)
            ' The item is added to the folder before the recurrence row is checked; with no row
            ' nothing below runs and the function returns Nothing.
            NewAppointment = arciFolder.Items.Add(OlItemType.olAppointmentItem)
            Dim AppRecurence = NewAppointment.GetRecurrencePattern()
            If la_eventFrequency.Rows.Count > 0 Then
                Dim ld_start As Date
                Dim ld_stop As Date
                ' Unparsable start or stop text leaves the minimum date, since TryParse writes the
                ' default on failure.
                Date.TryParse(la_eventFrequency.Rows(0).Item("start_datetime"), ld_start)
                Date.TryParse(la_eventFrequency.Rows(0).Item("stop_datetime"), ld_stop)
                ' A stop before the start takes its date from gf_GetReccuringMaxDate and keeps its
                ' own time of day, so a stop at 10:30 becomes 10:30 on that latest date. The
                ' corrected pair is then written back to the master row.
                If ld_stop < ld_start Then
                    Dim ld_masterstopendate = clsElriTecHelper.gf_GetReccuringMaxDate(AoRecord.Item("event_Recurrence_id").ToString)
                    Dim ld_masterstopdate = ld_masterstopendate.Date
                    Dim ld_timepartstopdate = ld_stop.TimeOfDay
                    ld_stop = ld_masterstopdate.AddTicks(ld_timepartstopdate.Ticks)
                    'now update master record so that it can be updated next time
                    clsElriTecHelper.gf_UpdateReccruingMasterStartStopDate(Guid.Parse(AoRecord.Item("event_Recurrence_id").ToString), ld_start, ld_stop)
                End If
                'modifying for adding max time if the stop time is not available or is maxtime/
                If ld_stop.Date = DateTime.Parse("1/1/4501 8:29:00 AM").Date Then
                    Dim ld_masterstopdate = ld_stop
                    Dim maxOutlkDate = DateTime.Parse("12/31/4400 11:59:00")
                    ld_stop = maxOutlkDate.Date
                    Dim ld_timepartstopdate = ld_masterstopdate.TimeOfDay
                    ld_stop = ld_stop.AddTicks(ld_timepartstopdate.Ticks)
                End If
                ' Start and end come from the recurrence row, not from the event row.
                NewAppointment.Start = ld_start
                NewAppointment.End = ld_stop
                Dim ProjectName As String = AoRecord.Item("project_name").ToString()
                Dim ProjectNumber As String = AoRecord.Item("project_number").ToString()
                If Not String.IsNullOrEmpty(ProjectNumber) Then
                    NewAppointment.Subject = "[" & ProjectNumber & "][" & ProjectName & "]:" & AoRecord.Item("name").ToString()
                Else
                    NewAppointment.Subject = AoRecord.Item("name").ToString()
                End If
                NewAppointment.Body = AoRecord.Item("description").ToString()

                ' all_day_event is preferred, and flag_all_day_event is used only when it is
                ' empty. Empty after both, or "0", means not all-day; any other text means
                ' all-day.
                Dim lsAllDayevent = AoRecord.Item("all_day_event").ToString()
                If String.IsNullOrEmpty(lsAllDayevent) Then
                    lsAllDayevent = AoRecord.Item("flag_all_day_event").ToString()
                End If
                NewAppointment.AllDayEvent = If(String.IsNullOrEmpty(lsAllDayevent), 0, If(lsAllDayevent = "0", False, True))

                ''setting weekMask 
                Dim days_of_Week = (la_eventFrequency.Rows(0).Item("days_of_week").ToString)
                ' days_of_week holds one day code per line, LF-separated.
                Dim seperateor As Char = vbLf
                If String.IsNullOrEmpty(days_of_Week) Then
                    days_of_Week = "0"
                End If
                ' For example, "1" and "3" split by LF give the Monday and Wednesday flags, a mask
                ' of 2 + 8 = 10; an empty list becomes "0", Sunday.
                Dim WeekDays() As String = Split(days_of_Week, seperateor)

                Dim li_dayMask As Long = 0
                For i_iterator As Short = 0 To WeekDays.Length - 1
                    If Not String.IsNullOrEmpty(WeekDays.GetValue(i_iterator)) Then
                        ' Codes 0 to 6 add one OlDaysOfWeek flag each, from Sunday 1 up to
                        ' Saturday 64. Code 7 adds all seven flags (127), 8 adds Monday to Friday
                        ' (62) and 9 adds Sunday plus Saturday (65). Flags are added rather than
                        ' ORed, so a repeated code adds its value twice.
                        Select Case WeekDays.GetValue(i_iterator)
                            Case 0
                                li_dayMask += OlDaysOfWeek.olSunday
                            Case 1
                                li_dayMask += OlDaysOfWeek.olMonday
                            Case 2
                                li_dayMask += OlDaysOfWeek.olTuesday
                            Case 3
                                li_dayMask += OlDaysOfWeek.olWednesday
                            Case 4
                                li_dayMask += OlDaysOfWeek.olThursday
                            Case 5
                                li_dayMask += OlDaysOfWeek.olFriday
                            Case 6
                                li_dayMask += OlDaysOfWeek.olSaturday
                            Case 7
                                li_dayMask += 127
                            Case 8
                                li_dayMask += 62
                            Case 9
                                li_dayMask += 65
                        End Select
                    End If

                Next

                'li_dayMask holds the weekdays that was selected in Elritec for outlook
                Select Case la_eventFrequency.Rows(0).Item("pattern")

                    ' A Daily row with pattern_type 1 repeats every frequency days, with frequency
                    ' clamped to 1..99: 0 gives 1 and 150 gives 99.
                    Case Is = "Daily"
                        AppRecurence.RecurrenceType = OlRecurrenceType.olRecursDaily
                        'If Every is selected
                        If la_eventFrequency.Rows(0).Item("pattern_type") = 1 Then
                            'If user has selected Every then grab the interval value 
                            If la_eventFrequency.Rows(0).Item("frequency") > 0 AndAlso la_eventFrequency.Rows(0).Item("frequency") < 100 Then
                                AppRecurence.Interval = la_eventFrequency.Rows(0).Item("frequency")
                            ElseIf la_eventFrequency.Rows(0).Item("frequency") < 1 Then
                                AppRecurence.Interval = 1
                            ElseIf la_eventFrequency.Rows(0).Item("frequency") > 99 Then
                                AppRecurence.Interval = 99
                            End If
                        Else
                            ' Any other daily pattern_type becomes a weekly series on Monday to
                            ' Friday, every week.
                            AppRecurence.RecurrenceType = OlRecurrenceType.olRecursWeekly
                            AppRecurence.DayOfWeekMask = OlDaysOfWeek.olMonday Or OlDaysOfWeek.olTuesday Or OlDaysOfWeek.olWednesday Or OlDaysOfWeek.olThursday Or OlDaysOfWeek.olFriday
                            AppRecurence.Interval = 1
                        End If
                    Case Is = "Weekly"
                        AppRecurence.RecurrenceType = OlRecurrenceType.olRecursWeekly
                        ' Weekly uses the clamped frequency in weeks and the day mask built above.
                        If la_eventFrequency.Rows(0).Item("frequency") > 0 AndAlso la_eventFrequency.Rows(0).Item("frequency") < 100 Then
                            AppRecurence.Interval = la_eventFrequency.Rows(0).Item("frequency")
                        ElseIf la_eventFrequency.Rows(0).Item("frequency") < 1 Then
                            AppRecurence.Interval = 1
                        ElseIf la_eventFrequency.Rows(0).Item("frequency") > 99 Then
                            AppRecurence.Interval = 99
                        End If

                        AppRecurence.DayOfWeekMask = li_dayMask

                    Case Is = "Monthly"
                        ' Monthly pattern_type 1 recurs on a day of the month, kept only when it
                        ' is 1..31; any other type recurs on the nth weekday.
                        If la_eventFrequency.Rows(0).Item("pattern_type") = 1 Then
                            AppRecurence.RecurrenceType = OlRecurrenceType.olRecursMonthly
                            If la_eventFrequency.Rows(0).Item("frequency") > 0 AndAlso la_eventFrequency.Rows(0).Item("frequency") < 100 Then
                                AppRecurence.Interval = la_eventFrequency.Rows(0).Item("frequency")
                            ElseIf la_eventFrequency.Rows(0).Item("frequency") < 1 Then
                                AppRecurence.Interval = 1
                            ElseIf la_eventFrequency.Rows(0).Item("frequency") > 99 Then
                                AppRecurence.Interval = 99
                            End If
                            If la_eventFrequency.Rows(0).Item("DayOfMonth") <= 31 AndAlso la_eventFrequency.Rows(0).Item("DayOfMonth") >= 1 Then
                                Dim ls_DayOfMonth = la_eventFrequency.Rows(0).Item("DayOfMonth")
                                ' TryParse writes its result into DayOfMonth through VB's
                                ' copy-back of a property passed ByRef.
                                Short.TryParse(ls_DayOfMonth, AppRecurence.DayOfMonth)
                            End If
                        Else
                            AppRecurence.RecurrenceType = OlRecurrenceType.olRecursMonthNth
                            If la_eventFrequency.Rows(0).Item("frequency") > 0 AndAlso la_eventFrequency.Rows(0).Item("frequency") < 100 Then
                                AppRecurence.Interval = la_eventFrequency.Rows(0).Item("frequency")
                            ElseIf la_eventFrequency.Rows(0).Item("frequency") < 1 Then
                                AppRecurence.Interval = 1

                            ElseIf la_eventFrequency.Rows(0).Item("frequency") > 99 Then
                                AppRecurence.Interval = 99

                            End If
                            ' The qualifier becomes the Instance, clamped to 1..5: 0 gives 1 and 7
                            ' gives 5.
                            If la_eventFrequency.Rows(0).Item("qualifier") > 0 AndAlso la_eventFrequency.Rows(0).Item("qualifier") < 6 Then
                                AppRecurence.Instance = la_eventFrequency.Rows(0).Item("qualifier")

                            ElseIf la_eventFrequency.Rows(0).Item("qualifier") < 1 Then
                                AppRecurence.Instance = 1

                            ElseIf la_eventFrequency.Rows(0).Item("qualifier") > 5 Then
                                AppRecurence.Instance = 5

                            End If
                            AppRecurence.DayOfWeekMask = li_dayMask

                        End If
                    Case Is = "Yearly"
                        ' Yearly pattern_type 1 recurs on a fixed month and day; any other type
                        ' recurs on the nth weekday of a month.
                        If la_eventFrequency.Rows(0).Item("pattern_type") = 1 Then
                            AppRecurence.RecurrenceType = OlRecurrenceType.olRecursYearly
                            If la_eventFrequency.Rows(0).Item("DayOfMonth") <= 31 AndAlso la_eventFrequency.Rows(0).Item("DayOfMonth") >= 1 Then
                                Dim ls_DayOfMonth = la_eventFrequency.Rows(0).Item("DayOfMonth")
                                Short.TryParse(ls_DayOfMonth, AppRecurence.DayOfMonth)
                            End If
                            If la_eventFrequency.Rows(0).Item("MonthOfYear") <= 11 AndAlso la_eventFrequency.Rows(0).Item("MonthOfYear") >= 0 Then
                                Dim ls_MonthOfYear = la_eventFrequency.Rows(0).Item("MonthOfYear")
                                Short.TryParse(ls_MonthOfYear, AppRecurence.MonthOfYear)
                            End If
                            ' ElriTec counts months from 0 (gf_CreateReccurrenceEntry stores Outlook's
                            ' month less one), so a stored 3 becomes April's 4. This increment sits
                            ' outside the range check, so it runs even when the stored month was out
                            ' of range, advancing whatever month the pattern already held.
                            AppRecurence.MonthOfYear += 1

                        Else
                            AppRecurence.RecurrenceType = OlRecurrenceType.olRecursYearNth
                            If la_eventFrequency.Rows(0).Item("MonthOfYear") <= 11 AndAlso la_eventFrequency.Rows(0).Item("MonthOfYear") >= 0 Then
                                Dim ls_MonthOfYear = la_eventFrequency.Rows(0).Item("MonthOfYear")
                                Short.TryParse(ls_MonthOfYear, AppRecurence.MonthOfYear)
                                ' Here the increment runs only for an in-range stored month (0 to
                                ' 11); a stored 3 becomes 4.
                                AppRecurence.MonthOfYear += 1
                            End If
                            If la_eventFrequency.Rows(0).Item("qualifier") > 0 AndAlso la_eventFrequency.Rows(0).Item("qualifier") < 6 Then
                                AppRecurence.Instance = la_eventFrequency.Rows(0).Item("qualifier")

                            ElseIf la_eventFrequency.Rows(0).Item("qualifier") < 1 Then
                                AppRecurence.Instance = 1

                            ElseIf la_eventFrequency.Rows(0).Item("qualifier") > 5 Then
                                AppRecurence.Instance = 5

                            End If
                            AppRecurence.DayOfWeekMask = li_dayMask
                        End If
                End Select
                '&&&&&&&&StartTime and EndTime
                AppRecurence.StartTime = ld_start
                AppRecurence.EndTime = ld_stop
                ' set pattern start and end date 
                AppRecurence.PatternStartDate = ld_start
                AppRecurence.PatternEndDate = ld_stop
                ' When the item is saved, range_type 1 becomes a fixed count from
                ' gf_GetReccuringCount, at least 1. For a comparison build it stays open-ended,
                ' matching lf_SaveReccurringPattern, which writes 1 for a series with no end.
                If la_eventFrequency.Rows(0).Item("range_type") = 1 Then
                    If saveNewOjbect Then
                        Dim aoEventCount = clsElriTecHelper.gf_GetReccuringCount(AoRecord.Item("event_Recurrence_id").ToString)
                        If aoEventCount < 1 Then aoEventCount = 1
                        AppRecurence.NoEndDate = False
                        AppRecurence.Occurrences = aoEventCount
                    Else
                        AppRecurence.NoEndDate = True
                    End If


                ElseIf la_eventFrequency.Rows(0).Item("range_type") = 2 Then
                    AppRecurence.NoEndDate = False
                    ' range_type 2 uses the stored occurrence count.
                    AppRecurence.Occurrences = la_eventFrequency.Rows(0).Item("number_of_occurrences")

                ElseIf la_eventFrequency.Rows(0).Item("range_type") = 3 Then
                    AppRecurence.NoEndDate = False
                    Date.TryParse(la_eventFrequency.Rows(0).Item("occurrence_end_by"), AppRecurence.PatternEndDate)

                End If
                ' outRecPatter is replaced only when the caller passed one in; lf_SyncEvent passes
                ' the item's current pattern and gets this one back.
                If Not outRecPatter Is Nothing Then
                    outRecPatter = AppRecurence
                End If

                ' Attendees are merged as if the row wins, and the item is saved only here; with
                ' saveNewOjbect False the built item is returned unsaved.
                If saveNewOjbect Then

                    Dim la_eventAttendees = clsElriTecHelper.gf_GetEventAttendees(AoRecord.Item("event_id"))


                    ' DefaultIfEmpty gives a lone Nothing when there are no attendees, and
                    ' String.Join writes it as empty text.
                    Dim aoRecipent() = la_eventAttendees.AsEnumerable.Select(Function(ea) ea.Field(Of String)("description")).DefaultIfEmpty.ToArray
                    Dim AoRecipents = String.Join(";", aoRecipent)
                    NewAppointment.OptionalAttendees = lf_GetMergeVale(AoRecipents, NewAppointment.OptionalAttendees, Enm_RecordPeriority.ElriTec)
                    NewAppointment.Save()
                End If
                Return NewAppointment

            End If
        Catch ex As Exception
            ' After a caught error the function returns Nothing.
            OnAOOutlookErrorEvnt.Invoke("CreateRecurringAppointment", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Function

    ''changes on July 22,2013-23
    ''comparing reccuring pattern in elritec app with reccuringpattern of Outlook
    Public Shared Function lf_CompareReccuringPattern(ByVal Aoobject As RecurrencePattern, ByVal outlookobject As RecurrencePattern) As Boolean
        ' Returns False at the first of twelve pattern fields that differ and True when all match;
        ' lf_SyncEvent uses the result to decide whether the recurrence row is rewritten.
        If Aoobject.DayOfMonth <> outlookobject.DayOfMonth Then Return False
        If Aoobject.DayOfWeekMask <> outlookobject.DayOfWeekMask Then Return False
        If Aoobject.EndTime <> outlookobject.EndTime Then Return False
        If Aoobject.Instance <> outlookobject.Instance Then Return False
        If Aoobject.Interval <> outlookobject.Interval Then Return False
        If Aoobject.MonthOfYear <> outlookobject.MonthOfYear Then Return False
        If Aoobject.NoEndDate <> outlookobject.NoEndDate Then Return False
        If Aoobject.Occurrences <> outlookobject.Occurrences Then Return False
        If Aoobject.PatternEndDate <> outlookobject.PatternEndDate Then Return False
        If Aoobject.PatternStartDate <> outlookobject.PatternStartDate Then Return False
        If Aoobject.RecurrenceType <> outlookobject.RecurrenceType Then Return False
        If Aoobject.StartTime <> outlookobject.StartTime Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Deletes each appointment the lookup returns for rec_id. With isMasteList the items found by
    ''' MASTEROUTLOOKID are deleted, otherwise the individual occurrence list. An empty rec_id
    ''' returns False before any lookup.
    ''' </summary>
    Private Shared Function lf_DeleteReccruingApt(ByVal rec_id As String, Optional isMasteList As Boolean = False)
        If String.IsNullOrEmpty(rec_id) Then Return False
        Dim ListOfApp As New List(Of AppointmentItem)
        If isMasteList Then
            ListOfApp = clsOutlookHelper.gf_GetRecLastAptlistByMAsreID("MASTEROUTLOOKID", rec_id)
        Else
            ListOfApp = clsOutlookHelper.gf_GetIndvidaulRecurringAppointmentList(rec_id)
        End If

        For Each app In ListOfApp
            app.Delete()
        Next
    End Function
    ''' <summary>
    ''' Gives a search window for a series. A series with an end gets the widest window, from the
    ''' minimum to the maximum date. An open-ended series gets a window around now sized by type,
    ''' such as one year each side for daily or five years back and ten ahead for weekly. A type not
    ''' listed keeps the caller's start and ends two years ahead.
    ''' </summary>
    Private Shared Sub lf_GetRecStartEndDate(ByVal _app As Microsoft.Office.Interop.Outlook.AppointmentItem, ByRef startdate As Date, ByRef enddate As Date)
        If Not _app.GetRecurrencePattern.NoEndDate Then
            startdate = Date.MinValue
            enddate = Date.MaxValue
        ElseIf _app.GetRecurrencePattern.NoEndDate Then
            enddate = Date.Now.AddYears(2)
            Select Case _app.GetRecurrencePattern.RecurrenceType
                Case OlRecurrenceType.olRecursDaily
                    startdate = Date.Now.AddYears(-1)
                    enddate = Date.Now.AddYears(1)
                Case OlRecurrenceType.olRecursMonthly
                    startdate = Date.Now.AddYears(-10)
                    enddate = Date.Now.AddYears(10)
                Case OlRecurrenceType.olRecursMonthNth
                    startdate = Date.Now.AddYears(-10)
                    enddate = Date.Now.AddYears(20)

                Case OlRecurrenceType.olRecursWeekly
                    startdate = Date.Now.AddYears(-5)
                    enddate = Date.Now.AddYears(10)
                Case OlRecurrenceType.olRecursYearly
                    startdate = Date.Now.AddYears(-15)
                    enddate = Date.Now.AddYears(25)
                Case OlRecurrenceType.olRecursYearNth
                    startdate = Date.Now.AddYears(-15)
                    enddate = Date.Now.AddYears(50)

            End Select
        End If
    End Sub
    ''' <summary>
    ''' Keeps the recurring items of ListOfApp whose interval, occurrence count, pattern end date
    ''' and start and end times equal the master's, and whose start is on or after the master's
    ''' pattern start. Returns Nothing when the master is not recurring.
    ''' </summary>
    Private Shared Function gf_GetFilterReccuringAppointments(ByVal lo_masterAppointment As Microsoft.Office.Interop.Outlook.AppointmentItem, ByVal ListOfApp As List(Of Microsoft.Office.Interop.Outlook.AppointmentItem)) As List(Of Microsoft.Office.Interop.Outlook.AppointmentItem)
        If Not lo_masterAppointment.IsRecurring Then Return Nothing
        Dim loReccurencePattern = lo_masterAppointment.GetRecurrencePattern
        Dim ld_Start = loReccurencePattern.PatternStartDate
        Dim ld_end = Date.Now.AddMonths(1)
        If Not loReccurencePattern.NoEndDate Then
            ld_end = loReccurencePattern.PatternEndDate
        End If
        Return ListOfApp.Where(Function(lst As AppointmentItem) lst.IsRecurring AndAlso
                                   lst.GetRecurrencePattern.Interval = lo_masterAppointment.GetRecurrencePattern.Interval AndAlso
                                   lst.GetRecurrencePattern.Occurrences = lo_masterAppointment.GetRecurrencePattern.Occurrences AndAlso
                                   lst.Start >= ld_Start AndAlso
                                   lst.GetRecurrencePattern.PatternEndDate = lo_masterAppointment.GetRecurrencePattern.PatternEndDate AndAlso
                                   lst.GetRecurrencePattern.StartTime = lo_masterAppointment.GetRecurrencePattern.StartTime AndAlso
                                   lst.GetRecurrencePattern.EndTime = lo_masterAppointment.GetRecurrencePattern.EndTime).Select(Function(lst As AppointmentItem) lst).ToList
    End Function

    ''' <summary>
    ''' Turns an OlDaysOfWeek mask into the LF-separated day codes that CreateRecurringAppointment
    ''' reads, Sunday 0 to Saturday 6. Each pass finds the power-of-two range holding i, removes the
    ''' highest flag below it and appends that day's code, so the codes come out highest first and
    ''' are reversed at the end.
    ''' </summary>
    Private Shared Function lf_GetDaysOfWeek(ByVal value As Integer) As String
        Dim lsDayString As String = String.Empty
        Dim i As Short = value
        ' For example, 62 (Monday to Friday) is taken apart as 32, 16, 8, 4 and 2, giving
        ' "5,4,3,2,1," before the reversal.
        While (i > 0)

            If i <= (Math.Pow(2, 0)) Then
                i = i - (Math.Pow(2, 0))
                lsDayString += "0,"
            ElseIf i <= (Math.Pow(2, 1)) Then
                If i = (Math.Pow(2, 1)) Then
                    i = i - (Math.Pow(2, 1))
                    lsDayString += "1,"
                Else
                    i = i - (Math.Pow(2, 0))
                End If


            ElseIf (i <= (Math.Pow(2, 2))) Then
                If (i = (Math.Pow(2, 2))) Then
                    i = i - (Math.Pow(2, 2))
                    lsDayString += "2,"
                Else
                    i = i - (Math.Pow(2, 1))
                    lsDayString += "1,"
                End If

            ElseIf (i <= (Math.Pow(2, 3))) Then
                If (i = (Math.Pow(2, 3))) Then
                    i = i - (Math.Pow(2, 3))
                    lsDayString += "3,"
                Else
                    i = i - (Math.Pow(2, 2))
                    lsDayString += "2,"
                End If
            ElseIf (i <= (Math.Pow(2, 4))) Then
                If (i = (Math.Pow(2, 4))) Then
                    i = i - (Math.Pow(2, 4))
                    lsDayString += "4,"
                Else
                    i = i - (Math.Pow(2, 3))
                    lsDayString += "3,"
                End If
            ElseIf (i <= (Math.Pow(2, 5))) Then
                If (i = (Math.Pow(2, 5))) Then
                    i = i - (Math.Pow(2, 5))
                    lsDayString += "5,"
                Else
                    i = i - (Math.Pow(2, 4))
                    lsDayString += "4,"
                End If

            ElseIf (i <= (Math.Pow(2, 6))) Then
                If (i = (Math.Pow(2, 6))) Then
                    i = i - (Math.Pow(2, 6))
                    lsDayString += "6,"
                Else
                    i = i - (Math.Pow(2, 5))
                    lsDayString += "5,"
                End If
            ElseIf (i <= (Math.Pow(2, 7))) Then
                If (i = (Math.Pow(2, 7))) Then
                    ' Exactly 128 subtracts 127 and emits Saturday, leaving 1, which then emits
                    ' Sunday.
                    i = i - ((Math.Pow(2, 7)) - 1)
                    lsDayString += "6,"

                Else
                    i = i - (Math.Pow(2, 6))
                    lsDayString += "6,"
                End If
            End If
        End While

        ' Reversing the characters reverses the code order, which works because each code is one
        ' digit; the leading comma becomes a leading LF that Substring(1) drops. For example,
        ' "1,0," becomes ",0,1" and then "0", LF, "1".
        Dim sDay As Char() = lsDayString.ToCharArray()
        Array.Reverse(sDay)
        lsDayString = New String(sDay)
        Dim seperateor As Char = vbLf
        lsDayString = lsDayString.Replace(",", seperateor)
        ' A zero mask leaves an empty string.
        If lsDayString.Length > 1 Then
            lsDayString = lsDayString.Substring(1)
        End If
        Return lsDayString

    End Function
    ''' <summary>
    ''' Maps a single-day flag to its code 0 to 6; a mask naming several days, or none, matches no
    ''' case and returns 0, the Sunday code.
    ''' </summary>
    Private Shared Function lf_GetAoDayValue(ByVal daysofweek As OlDaysOfWeek) As Short
        Select Case daysofweek
            Case OlDaysOfWeek.olSunday
                Return 0
            Case OlDaysOfWeek.olMonday
                Return 1
            Case OlDaysOfWeek.olTuesday
                Return 2
            Case OlDaysOfWeek.olWednesday
                Return 3
            Case OlDaysOfWeek.olThursday
                Return 4
            Case OlDaysOfWeek.olFriday
                Return 5
            Case OlDaysOfWeek.olSaturday
                Return 6
        End Select
    End Function
    ''' <summary>
    ''' Maps an Outlook pattern onto the row fields. PatternType is 2 whenever the day mask is
    ''' non-zero and 1 when it is zero, whatever the interval.
    ''' </summary>
    Private Shared Sub lf_SetReccurringPattern(ByRef PatternType As Integer, ByRef pattern As String, ByRef daysofweek As String, _
                                               ByRef qualifier As Integer, ByVal lo_pattern As Microsoft.Office.Interop.Outlook.RecurrencePattern)

        If lo_pattern.DayOfWeekMask = 0 And lo_pattern.Interval = 1 Then
            PatternType = 1
        ElseIf lo_pattern.DayOfWeekMask <> 0 And lo_pattern.Interval = 1 Then
            PatternType = 2

        ElseIf lo_pattern.DayOfWeekMask <> 0 And lo_pattern.Interval <> 1 Then
            PatternType = 2
        Else
            PatternType = 1
        End If


        ' pattern keeps its incoming value when the recurrence type is not listed.
        Select Case lo_pattern.RecurrenceType
            Case OlRecurrenceType.olRecursDaily
                pattern = "Daily"
                If PatternType = 2 Then
                    ' A daily pattern with a day mask writes 6 as its days text.
                    daysofweek = 6
                End If
            Case OlRecurrenceType.olRecursWeekly
                pattern = "Weekly"
                ' A weekly Monday-to-Friday mask with Interval 0 is stored as Daily with days text
                ' 6; other weekly masks get the code list from lf_GetDaysOfWeek.
                If lo_pattern.DayOfWeekMask = (OlDaysOfWeek.olMonday Or OlDaysOfWeek.olTuesday Or OlDaysOfWeek.olWednesday Or OlDaysOfWeek.olThursday Or OlDaysOfWeek.olFriday) AndAlso lo_pattern.Interval = 0 Then
                    daysofweek = 6
                    pattern = "Daily"
                ElseIf PatternType = 2 Then
                    daysofweek = lf_GetDaysOfWeek(lo_pattern.DayOfWeekMask)
                End If

            Case OlRecurrenceType.olRecursMonthly, OlRecurrenceType.olRecursMonthNth
                pattern = "Monthly"
                If PatternType = 2 Then
                    ' Monthly and yearly patterns keep one day code and the Instance as qualifier;
                    ' lf_GetAoDayValue gives 0 when several days are set.
                    daysofweek = lf_GetAoDayValue(lo_pattern.DayOfWeekMask)
                    qualifier = lo_pattern.Instance
                End If

            Case OlRecurrenceType.olRecursYearly, OlRecurrenceType.olRecursYearNth
                pattern = "Yearly"
                If PatternType = 2 Then
                    daysofweek = lf_GetAoDayValue(lo_pattern.DayOfWeekMask)
                    qualifier = lo_pattern.Instance
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Creates an event row, its attendees and its sync link from an Outlook appointment, then tags
    ''' and saves the item. Under On Error Resume Next a failing statement is skipped and the next
    ''' one runs, so errors are not raised to gf_SyncEvents.
    ''' </summary>
    Private Shared Sub lf_SaveAppointment(ByRef _app As AppointmentItem, ByVal defaultreceipt As String, _
                                         ByRef loginuserid As Guid, ByVal recid As Guid, Optional ByVal isReccuring As Boolean = False, Optional ByRef outlookidls As String = "")
        On Error Resume Next

        ' Recipient addresses are made distinct, then each is quoted for the SQL IN list with
        ' inner single quotes doubled, so ab'c becomes 'ab''c'.
        Dim lo_uniqueLst = (From Recipent As Object In _app.Recipients Select DirectCast(Recipent, Microsoft.Office.Interop.Outlook.Recipient).Address).Distinct.ToList
        Dim lo_quotedLst_emailaddress = New List(Of String)

        For Each s In lo_uniqueLst
            lo_quotedLst_emailaddress.Add("'" + Replace(s, "'", "''") + "'")
        Next
        ' With no recipients the IN list holds NULL, which matches no row.
        If lo_quotedLst_emailaddress.Count = 0 Then lo_quotedLst_emailaddress.Add("NULL")

        ' The query matches contacts whose communications description equals one of the addresses;
        ' one address can match several contact rows.
        Dim dt = clsElriTecHelper.gf_GetDataTable("select cm.contact_id,c.clc_contact_name_display,cm.description from communications cm inner join contact c  on cm.contact_id=c.contact_id where cm.description in ( " & (String.Join(",", lo_quotedLst_emailaddress.ToArray) & " )"), "")

        Dim aoContactName As String
        Dim eventid As Long
        Dim counter As Short = 0
        Dim sSubject As String = _app.Subject
        Dim projectNumber As String
        Dim projectName As String

        ' Splits the bracketed prefix off the subject. For example, "[P1][Tower]:Site visit"
        ' leaves projectNumber "P1", projectName "Tower" and sSubject "Site visit". A colon
        ' without the bracket prefix makes Substring throw; On Error Resume Next skips that
        ' statement and leaves the project field unset.
        If sSubject.Contains(":") AndAlso sSubject.Length > 0 Then
            projectNumber = sSubject.Substring(1, sSubject.IndexOf("]", 1) - 1)
            projectName = sSubject.Substring(sSubject.IndexOf("]") + 2)
            If projectName.Length > 0 Then
                projectName = projectName.Substring(0, projectName.IndexOf("]"))
            End If

            sSubject = sSubject.Substring(sSubject.IndexOf(":") + 1)
        End If

        'now create the event and attendees
        eventid = clsElriTecHelper.gf_GetNewTableID("event", "event_id")

        Dim ls_contact_id As Guid
        ' Each matched contact becomes a non-owner attendee, and counter counts those rows, not
        ' the addresses.
        For Each row As DataRow In dt.Rows
            counter += 1
            'create the event attendee
            'sets the contact_id as a Guid
            Guid.TryParse(row("contact_id").ToString, ls_contact_id)
            'sets the contact_name as a string
            aoContactName = row.Item(1)
            clsElriTecHelper.gf_CreaterNewEventAttendee(Guid.NewGuid, eventid, GlobalUserID.ToString, ls_contact_id.ToString, aoContactName, False)
        Next

        ' The user is added last, flagged True, under defaultreceipt, the user name that
        ' gf_SyncEvents passes.
        clsElriTecHelper.gf_CreaterNewEventAttendee(Guid.NewGuid, eventid, GlobalUserID.ToString, GlobalUserContactID.ToString, defaultreceipt, True)

        ' aoContactName ends as the contact's display name for exactly one match, "<None>" for
        ' none and "<Multiple>" for more, so two matched rows give "<Multiple>".
        If counter = 0 Then
            aoContactName = "<None>"

        ElseIf counter > 1 Then
            aoContactName = "<Multiple>"
        End If

        ' The item's Start fills both start fields and the creation time, and the item's Duration
        ' is stored too.
        clsElriTecHelper.gf_CreateNewEvent(projectNumber, projectName, eventid, sSubject, _app.Body, gf_GetEventTypeID(gEventType.Appointment), _app.Start, _app.Start, _
                                          _app.End, _app.Start, GlobalUserID, aoContactName, False, _app.AllDayEvent, False, False, isReccuring, recid.ToString, _app.Duration)


        clsElriTecHelper.gf_CreateUserSyncEventEntry(Guid.NewGuid, GlobalUserID, eventid, 1)

        ' A series gets an id built from gs_GlobalID and the event id, and MASTEROUTLOOKID holds
        ' recid so lf_SyncEvent can find the series by its recurrence id; outlookidls hands that
        ' id back. A single appointment takes its id from lf_GetOutlookID.
        If isReccuring Then
            ls_OutlookID = gs_GlobalID & "_" & eventid.ToString
            lf_SetObjectProperties(_app, "MASTEROUTLOOKID", recid.ToString)
            outlookidls = ls_OutlookID

        Else
            ls_OutlookID = lf_GetOutlookID(_app, eventid.ToString, True)
        End If

        lf_SetObjectProperties(_app, "OUTLOOKID", ls_OutlookID)
        lf_SetObjectProperties(_app, "Type", "OLD")
        lf_SetObjectProperties(_app, "ArchiOS", "SAVE")
        ' The item is saved after all tags are set, before the sync row records the same
        ' OUTLOOKID.
        _app.Save()

        clsElriTecHelper.gf_CreateorUpdatUserSyncEntry(GlobalUserID, eventid, GlobalOlClientID, ls_OutlookID, "user_sync_event", True)
    End Sub

    ''' <summary>
    ''' Maps an event type id, given as text, to gEventType. Any text not listed, an empty id
    ''' included, is read as an appointment, so lf_SyncEvent turns only rows carrying the to-do id
    ''' into tasks.
    ''' </summary>
    Public Shared Function lf_GetEventType(ByVal li_eventTypeid As String) As gEventType
        Select Case li_eventTypeid
            Case "00000003-0000-0000-0000-000000000000"
                Return gEventType.Appointment
            Case "00000002-0000-0000-0000-000000000000"

                Return gEventType.Todo
            Case "00000001-0000-0000-0000-000000000000"

                Return gEventType.Milestone
            Case "00000004-0000-0000-0000-000000000000"

                Return gEventType.Submittal
            Case "00000005-0000-0000-0000-000000000000"

                Return gEventType.RFI

            Case Else

                Return gEventType.Appointment
        End Select
    End Function

End Class
