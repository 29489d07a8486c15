' Holds the column values of one contact record as private fields behind matching get/set
' properties. save, in the other part of Contact, reads these properties when it calls the create
' or update helper. Nearly every property passes its field straight through.
' clc_contact_name_display is the one exception: it builds its value on each read by filling the
' shared contactformat pattern with the first, last and middle name parts. The setter's value is
' not what the getter returns.
Partial Public Class Contact
    Inherits clsAOGeneral

    Private _contact_name As String = String.Empty
    ''' <summary>
    ''' Kept as an Integer here, but save converts it to text with CStr before passing it to the
    ''' create helper.
    ''' </summary>
    Private _ol_client_id As Integer
    Private _company_name As String = String.Empty
    ''' <summary>
    ''' The parameterless constructor sets this to a new Guid. save passes it as the key on create,
    ''' and as text with ToString on update.
    ''' </summary>
    Private _contact_id As Guid
    Private _category As String = String.Empty
    Private _user_id As Guid
    Private _terms As Integer
    Private _account_number As String = String.Empty
    Private _job_title As String = String.Empty
    ''' <summary>
    ''' This is a separate field from _clc_primary_communication further down. save passes only
    ''' clc_primary_communication to the create helper, so values set through
    ''' clc_primarycommunication are not written by it.
    ''' </summary>
    Private _clc_primarycommunication As String = String.Empty
    Private _first_name As String = String.Empty
    Private _last_name As String = String.Empty
    Private _salutation As String = String.Empty
    Private _name_suffix As String = String.Empty
    Private _middle_initial As String = String.Empty
    ''' <summary>
    ''' These three flags are Doubles, not Booleans, and save reads none of them.
    ''' </summary>
    Private _clc_flag_active As Double
    Private _clc_flag_sync As Double
    Private _flag_lock As Double
    ''' <summary>
    ''' Backing field for the display-name setter only. The getter builds its result from the
    ''' pattern each time and never reads this field, so a value assigned here does not come back on
    ''' a later read.
    ''' </summary>
    Private _clc_contact_name_display As String = String.Empty
    Private _clc_sync_method As String = String.Empty
    Private _misc_comments As String = String.Empty
    Private _misc_keywords As String = String.Empty
    Private _misc_referred As String = String.Empty
    ''' <summary>
    ''' Declared Nullable, so it can hold Nothing as well as any Guid value, including Guid.Empty.
    ''' </summary>
    Private _misc_assignedto As Nullable(Of Guid)
    ''' <summary>
    ''' save sends both dates when it creates a record, but an update sends only modify_date, so
    ''' changing create_date on an existing contact is not written by save.
    ''' </summary>
    Private _create_date As Date
    Private _modify_date As Date
    Private _created_by_id As Guid
    Private _modified_by_id As Guid
    Private _clc_flag_billing As String = String.Empty
    Private _qb_id As String = String.Empty
    Private _clc_account_balance As Double
    Private _contact_type As String = String.Empty
    Private _old_fmp_id As Guid
    Private _qblinkid As String = String.Empty
    Private _clc_primary_communication As String = String.Empty
    Private _clc_retainer_balance As Double
    Private _sort_order As Integer
    Private _contact_check_box_id As Guid
    Private _is_selected As Integer
    Private _is_visible As Integer
    Private _vl_values_id As Guid
    Public Property contact_name As String
        Get
            Return _contact_name
        End Get
        Set(ByVal value As String)
            _contact_name = value
        End Set
    End Property
    Public Property ol_client_id As Integer
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Integer)
            _ol_client_id = value
        End Set
    End Property
    Public Property company_name As String
        Get
            Return _company_name
        End Get
        Set(ByVal value As String)
            _company_name = value
        End Set
    End Property
    Public Property contact_id As Guid
        Get
            Return _contact_id
        End Get
        Set(ByVal value As Guid)
            _contact_id = value
        End Set
    End Property
    Public Property category As String
        Get
            Return _category
        End Get
        Set(ByVal value As String)
            _category = value
        End Set
    End Property
    Public Property user_id As Guid
        Get
            Return _user_id
        End Get
        Set(ByVal value As Guid)
            _user_id = value
        End Set
    End Property
    Public Property account_number As String
        Get
            Return _account_number
        End Get
        Set(ByVal value As String)
            _account_number = value
        End Set
    End Property
    Public Property job_title As String
        Get
            Return _job_title
        End Get
        Set(ByVal value As String)
            _job_title = value
        End Set
    End Property
    Public Property clc_primarycommunication As String
        Get
            Return _clc_primarycommunication
        End Get
        Set(ByVal value As String)
            _clc_primarycommunication = value
        End Set
    End Property
    Public Property first_name As String
        Get
            Return _first_name
        End Get
        Set(ByVal value As String)
            _first_name = value
        End Set
    End Property
    Public Property last_name As String
        Get
            Return _last_name
        End Get
        Set(ByVal value As String)
            _last_name = value
        End Set
    End Property
    Public Property salutation As String
        Get
            Return _salutation
        End Get
        Set(ByVal value As String)
            _salutation = value
        End Set
    End Property
    Public Property name_suffix As String
        Get
            Return _name_suffix
        End Get
        Set(ByVal value As String)
            _name_suffix = value
        End Set
    End Property
    Public Property middle_initial As String
        Get
            Return _middle_initial
        End Get
        Set(ByVal value As String)
            _middle_initial = value
        End Set
    End Property
    Public Property clc_flag_active As Double
        Get
            Return _clc_flag_active
        End Get
        Set(ByVal value As Double)
            _clc_flag_active = value
        End Set
    End Property
    Public Property clc_flag_sync As Double
        Get
            Return _clc_flag_sync
        End Get
        Set(ByVal value As Double)
            _clc_flag_sync = value
        End Set
    End Property
    Public Property flag_lock As Double
        Get
            Return _flag_lock
        End Get
        Set(ByVal value As Double)
            _flag_lock = value
        End Set
    End Property
    Public Property clc_contact_name_display As String
        Get
            Try
                ' If the shared pattern is Nothing, the Replace calls below throw, and the Catch
                ' turns that into String.Empty. An empty pattern passes through every Replace and
                ' also gives an empty name.
                Dim format As String = Contact.contactformat
                ' contactformat has already swapped angle brackets for braces when it cached the
                ' pattern, so on that cached text this second swap changes nothing.
                If Not String.IsNullOrEmpty(format) Then
                    format = format.Replace("<", "{").Replace(">", "}")
                End If
                ' Example: with the pattern "{lastname}, {firstname}", first_name "Ann" and
                ' last_name "Lee", the result is "Lee, Ann". An empty first name removes only
                ' {firstname}; a {first-initial} token is left in the result unchanged.
                If String.IsNullOrEmpty(Me.first_name) Then
                    format = format.Replace("{firstname}", "")
                Else
                    format = format.Replace("{firstname}", Me.first_name)
                    ' The initial is the first character of the name, so "Ann" gives "A". The
                    ' emptiness check above keeps index 0 in range.
                    format = format.Replace("{first-initial}", CStr(Me.first_name.ToCharArray()(0)))
                End If
                If String.IsNullOrEmpty(Me.last_name) Then
                    format = format.Replace("{lastname}", "")
                Else
                    format = format.Replace("{lastname}", Me.last_name)
                    ' Last names follow the same rule, so "Lee" fills {last-initial} with "L", and
                    ' an empty last name leaves any {last-initial} token in place.
                    format = format.Replace("{last-initial}", CStr(Me.last_name.ToCharArray()(0)))
                End If
                ' The middle initial is inserted whole rather than cut to one character, so a
                ' value of "Jo" appears as "Jo". An empty value just removes the token.
                format = format.Replace("{middle-initial}", If(String.IsNullOrEmpty(Me.middle_initial), "", Me.middle_initial))
                Return format
            Catch ex As Exception
                ' Any exception while filling the pattern, including one from a Nothing pattern,
                ' gives an empty display name instead of propagating to the caller.
                Return String.Empty
            End Try
        End Get
        Set(ByVal value As String)
            _clc_contact_name_display = value
        End Set
    End Property
    Public Property clc_sync_method As String
        Get
            Return _clc_sync_method
        End Get
        Set(ByVal value As String)
            _clc_sync_method = value
        End Set
    End Property
    Public Property misc_comments As String
        Get
            Return _misc_comments
        End Get
        Set(ByVal value As String)
            _misc_comments = value
        End Set
    End Property
    Public Property misc_keywords As String
        Get
            Return _misc_keywords
        End Get
        Set(ByVal value As String)
            _misc_keywords = value
        End Set
    End Property
    Public Property create_date As Date
        Get
            Return _create_date
        End Get
        Set(ByVal value As Date)
            _create_date = value
        End Set
    End Property
    Public Property modify_date As Date
        Get
            Return _modify_date
        End Get
        Set(ByVal value As Date)
            _modify_date = value
        End Set
    End Property
    Public Property created_by_id As Guid
        Get
            Return _created_by_id
        End Get
        Set(ByVal value As Guid)
            _created_by_id = value
        End Set
    End Property
    Public Property modified_by_id As Guid
        Get
            Return _modified_by_id
        End Get
        Set(ByVal value As Guid)
            _modified_by_id = value
        End Set
    End Property
    Public Property clc_flag_billing As String
        Get
            Return _clc_flag_billing
        End Get
        Set(ByVal value As String)
            _clc_flag_billing = value
        End Set
    End Property
    Public Property qb_id As String
        Get
            Return _qb_id
        End Get
        Set(ByVal value As String)
            _qb_id = value
        End Set
    End Property
    Public Property clc_account_balance As Double
        Get
            Return _clc_account_balance
        End Get
        Set(ByVal value As Double)
            _clc_account_balance = value
        End Set
    End Property
    ''' <summary>
    ''' save passes contact_type as the first argument to both the create helper and the update
    ''' helper.
    ''' </summary>
    Public Property contact_type As String
        Get
            Return _contact_type
        End Get
        Set(ByVal value As String)
            _contact_type = value
        End Set
    End Property
    Public Property old_fmp_id As Guid
        Get
            Return _old_fmp_id
        End Get
        Set(ByVal value As Guid)
            _old_fmp_id = value
        End Set
    End Property
    Public Property qblinkid As String
        Get
            Return _qblinkid
        End Get
        Set(ByVal value As String)
            _qblinkid = value
        End Set
    End Property
    ''' <summary>
    ''' This is the communication value that save passes to the create helper. The update call does
    ''' not include it.
    ''' </summary>
    Public Property clc_primary_communication As String
        Get
            Return _clc_primary_communication
        End Get
        Set(ByVal value As String)
            _clc_primary_communication = value
        End Set
    End Property
    Public Property clc_retainer_balance As Double
        Get
            Return _clc_retainer_balance
        End Get
        Set(ByVal value As Double)
            _clc_retainer_balance = value
        End Set
    End Property
    Public Property sort_order As Integer
        Get
            Return _sort_order
        End Get
        Set(ByVal value As Integer)
            _sort_order = value
        End Set
    End Property
    Public Property contact_check_box_id As Guid
        Get
            Return _contact_check_box_id
        End Get
        Set(ByVal value As Guid)
            _contact_check_box_id = value
        End Set
    End Property
    Public Property is_selected As Integer
        Get
            Return _is_selected
        End Get
        Set(ByVal value As Integer)
            _is_selected = value
        End Set
    End Property
    Public Property is_visible As Integer
        Get
            Return _is_visible
        End Get
        Set(ByVal value As Integer)
            _is_visible = value
        End Set
    End Property
    ''' <summary>
    ''' Like the other pass-through properties, this stores any Guid it is given without checking,
    ''' including Guid.Empty.
    ''' </summary>
    Public Property vl_values_id As Guid
        Get
            Return _vl_values_id
        End Get
        Set(ByVal value As Guid)
            _vl_values_id = value
        End Set
    End Property

End Class
