' Saves a contact and its addresses through the shared helper, and provides the stored
' name-display pattern that every instance uses. save chooses an insert or an update from MyState,
' then saves each entry of Addresses in list order and reports progress around each one. Address
' failures are collected into one text and raised once, after the loop, so one bad address does
' not stop the others.
Partial Public Class Contact
    Public Addresses As New List(Of Address)
    Public MyState As BoState
    ''' <summary>
    ''' Holds the pattern for all instances. It stays empty until contactformat is first read, and
    ''' it is loaded again on a later read whenever the query returned an empty result.
    ''' </summary>
    Private Shared _contaactformat As String = String.Empty
    Public Shared ReadOnly Property contactformat() As String
        Get
            Try
                If String.IsNullOrEmpty(_contaactformat) Then
                    Dim sqlstring As String = "SELECT  contact_name_display_format " & vbTab & "FROM preferences,  preferences_locale " & vbTab & "where  preferences_locale.preferences_locale_id = preferences.preferences_locale_id "
                    _contaactformat = CStr(clsElriTecHelper.gf_ExecuteScalar(sqlstring))
                    ' Angle-bracket tokens become braces, so a stored "<firstname>" is cached as
                    ' "{firstname}", the form that clc_contact_name_display searches for.
                    If Not String.IsNullOrEmpty(_contaactformat) Then _contaactformat = _contaactformat.Replace("<", "{").Replace(">", "}")
                End If
                Return _contaactformat
            Catch ex As Exception
            End Try
        End Get
    End Property

    Public Sub New()
        Me.contact_id = Guid.NewGuid()
    End Sub
    Public Sub New(ByVal id As Guid)
    End Sub

    Public Function save() As Short
        Dim errorString As String = String.Empty
        Dim j As Integer = 1
        ' A state other than BoNew or Dirty writes no contact row, but the addresses below are
        ' still saved.
        If Me.MyState = BoState.BoNew Then
            clsElriTecHelper.gf_CreaterContact(Me.contact_id, Me.contact_type, Me.name_suffix, Me.salutation,
                                                   Me.first_name, Me.middle_initial, Me.last_name, Me.clc_contact_name_display, Me.company_name,
                                                   Me.job_title, CStr(Me.ol_client_id), Me.misc_comments, Me.clc_primary_communication, Me.create_date, Me.modify_date)
        ElseIf Me.MyState = BoState.Dirty Then
            clsElriTecHelper.gf_UpdateContactByID(Me.contact_type, Me.name_suffix, Me.salutation,
                                                   Me.first_name, Me.middle_initial, Me.last_name, Me.clc_contact_name_display, Me.company_name,
                                                   Me.job_title, Me.contact_id.ToString, Me.misc_comments, Me.modify_date, "")
        End If
        ' j starts at 1 and goes up after each address, so a contact with two addresses reports 1,
        ' 2 and then 3.
        AOOutlookSyncInPrograss.Invoke(Me.name_suffix & Me.first_name & Me.last_name & " Address :", Me.Addresses.Count, 1)
        For Each address As Address In Me.Addresses
            Try
                address.save()
            Catch ne As Exception
                errorString &= Environment.NewLine & " Contact Name:" & Me.first_name & Environment.NewLine & " Address No:" & j.ToString & Environment.NewLine & " Excption Dtl: " & ne.ToString
            End Try
            j += 1
            AOOutlookSyncInPrograss.Invoke(Me.name_suffix & Me.first_name & Me.last_name & " Address :", Me.Addresses.Count, j)
        Next
        If Not String.IsNullOrEmpty(errorString) Then OnAOOutlookErrorEvnt.Invoke("Contact.Save", New AOOutlookErrArgs(errorString))
        Return 1
    End Function

End Class
