' Stand-in for the maker's shared library BQInstrument2015 (frmSendMessage): sends an error report
' as an HTTP POST (form fields) to the address it is given; network failures are swallowed.
Imports System.Collections.Specialized
Imports System.Net

Public Class frmSendMessage
    Private msServerAddress As String = ""

    Public WriteOnly Property SetBRINOMEXServerAddress As String
        Set(ByVal value As String)
            msServerAddress = value
        End Set
    End Property

    Public Sub SendErrorsToBRINOMEX(ByVal userName As String, ByVal userComment As String, ByVal className As String, ByVal productName As String, ByVal ex As Exception)
        Try
            Dim fields As New NameValueCollection
            fields.Add("UserName", userName)
            fields.Add("Comment", userComment)
            fields.Add("ClassName", className)
            fields.Add("ProductName", productName)
            fields.Add("Date", DateTime.Now.ToString("s"))
            fields.Add("Source", ex.Source)
            fields.Add("Message", ex.Message)
            fields.Add("Details", ex.ToString())
            Using client As New WebClient
                client.UploadValues(msServerAddress, "POST", fields)
            End Using
        Catch
            ' the report is lost; the caller goes on
        End Try
    End Sub
End Class
