#Region "Import Statements"

#End Region 'Import Statements

#Region "Event Handlers"
Public Class AOOutlookErrArgs
    Inherits EventArgs
    Public message As String

    Public Sub New(ByVal msg As String)
        message = msg
    End Sub
End Class

''' <summary>
''' Error callback that clsAOGeneral.Register chains: the failing method's name and the error.
''' </summary>
Public Delegate Sub AOOutlookErrorDelegate(ByVal MethodName As String, ByVal Args As AOOutlookErrArgs)
''' <summary>
''' Progress callback that clsAOGeneral.RegisterForSyncPrograss chains: a message, the number of
''' records to sync and the current record.
''' </summary>
Public Delegate Sub AOOutlookSyncingPrograssDelegate(ByVal message As String, ByVal totalRecordToSync As Integer, ByVal CurrentRecordNo As Integer)

#End Region 'Event Handlers

#Region "Class Definition"
''' <summary>
''' Class definition for the email class.
''' </summary>
Public Class clsEmailSyncHelper
    ''' <summary>
    ''' Both folder names default to empty strings rather than Nothing.
    ''' </summary>
    Public Property BaseFolder As String = String.Empty
    Public Property EmailParentFolder As String = String.Empty
    ''' <summary>
    ''' Starts as Nothing; assign an Outlook Items collection before enumerating it.
    ''' </summary>
    Public EamilCollection As Microsoft.Office.Interop.Outlook.Items


End Class
#End Region 'Class Definition
