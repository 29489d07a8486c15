''' <summary>
''' Settings of this Outlook installation kept in the registry, under clsAOGeneral.KeyBaseValue.
''' </summary>
Public Class AoOutlookRegistry

    Private Shared ls_GlobalID As String = String.Empty

    ''' <summary>
    ''' The id of this Outlook installation that every OUTLOOKID starts with. It is made once and
    ''' kept in the registry, so later runs tag and find the items alike.
    ''' </summary>
    Public Shared ReadOnly Property gs_GlobalID() As String
        Get
            If String.IsNullOrEmpty(ls_GlobalID) Then
                Using rkey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(clsAOGeneral.KeyBaseValue)
                    ls_GlobalID = CStr(rkey.GetValue("GlobalID", ""))
                    If String.IsNullOrEmpty(ls_GlobalID) Then
                        ls_GlobalID = Guid.NewGuid.ToString
                        rkey.SetValue("GlobalID", ls_GlobalID)
                    End If
                End Using
            End If
            Return ls_GlobalID
        End Get
    End Property

End Class
