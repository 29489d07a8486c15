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
