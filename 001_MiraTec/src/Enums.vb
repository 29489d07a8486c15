''' <summary>
''' What save() does with a business object: a new one is inserted, a dirty one is updated.
''' New objects start as BoNew; rows read from ElriTec are marked Dirty.
''' </summary>
Public Enum BoState
    BoNew = 0
    Dirty = 1
End Enum

''' <summary>
''' Which side's value wins when an ElriTec record and an Outlook item are merged.
''' </summary>
Public Enum Enm_RecordPeriority
    ElriTec = 0
    Outlook = 1
    None = 2
End Enum

Public Enum Enm_Operation
    AddNormal = 0
End Enum

Public Enum gEventType
    Appointment = 0
    Milestone = 1
    Todo = 2
    Submittal = 3
    RFI = 4
    Absence = 5
    Timesheet = 6
End Enum

''' <summary>
''' The item_image codes of pref_communication_types for each Outlook communication field.
''' </summary>
Public Enum gCommunicationType
    eMail = 2
    Fax = 4
    HomePhone = 5
    Mobile = 6
    Pager = 9
    Phone = 10
    WebPage = 12
    BusinessPhone = 13
End Enum

''' <summary>
''' A contact's business address and communications as clsOutlookHelper writes them into Outlook.
''' </summary>
Public Structure gAddress
    Public ls_address1 As String
    Public ls_city As String
    Public ls_country As String
    Public ls_zip As String
    Public ls_state As String
    Public ls_FaxNo As String
    Public ls_WebPage As String
    Public ls_PhoneNO As String
    Public ls_Cellur As String
    Public ls_Email As String
    Public ls_Title As String
End Structure
