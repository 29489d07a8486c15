''' <summary>
''' An ElriTec address row (table address) with its communications. gf_FillObjectProperties fills
''' the properties from the row by name.
''' </summary>
Public Class Address
    ''' <summary>
    ''' Each new Address gets a fresh random key, and both save paths hand this id to the helper, so
    ''' an address loaded from a row must carry that row's id.
    ''' </summary>
    Public Property address_id As Guid = Guid.NewGuid()
    Public Property contact_id As Guid
    Public Property salutation As String
    Public Property first_name As String
    Public Property middle_initial As String
    Public Property last_name As String
    Public Property company_name As String
    Public Property address1 As String
    Public Property address2 As String
    Public Property city As String
    Public Property zip As String
    Public Property state As String
    Public Property country As String
    Public Property tab_name As String
    Public Property tab_number As Integer
    Public Property sync_flag As Integer
    Public Property mailing_flag As Integer
    Public Property ol_client_id As Integer
    Public Property create_date As Date
    Public Property modify_date As Date
    Public Property Communication As New List(Of Communication)
    ''' <summary>
    ''' This is a field, not a property, and it defaults to BoNew (0), so a freshly made Address
    ''' inserts on save() unless it is set to Dirty.
    ''' </summary>
    Public MyState As BoState

    ''' <summary>
    ''' Creates or updates the address row according to MyState, then saves every communication.
    ''' </summary>
    Public Sub save()
        If Me.MyState = BoState.BoNew Then
            ' mailing_flag is passed as a Boolean, so any non-zero value, such as 2, becomes True;
            ' ol_client_id and the two dates are not passed.
            clsElriTecHelper.gf_CreateContactAddress(Me.address_id, Me.contact_id, Me.salutation, Me.first_name, Me.middle_initial, Me.last_name,
                                                     Me.company_name, Me.address1, Me.address2, Me.city, Me.zip, Me.state, Me.country,
                                                     Me.tab_name, Me.tab_number, Me.sync_flag, Me.mailing_flag <> 0)
        ElseIf Me.MyState = BoState.Dirty Then
            ' The update sends only the name and address fields, so changes to contact_id,
            ' tab_name, tab_number or the flags on a Dirty address are not written.
            clsElriTecHelper.gf_UpdateContactAddress(Me.address_id, Me.salutation, Me.first_name, Me.middle_initial, Me.last_name,
                                                     Me.company_name, Me.address1, Me.address2, Me.city, Me.zip, Me.state, Me.country)
        End If
        ' This runs after the row is written, in either state, and each communication inserts or
        ' updates by its own MyState.
        For Each comm As Communication In Me.Communication
            comm.save()
        Next
    End Sub
End Class
