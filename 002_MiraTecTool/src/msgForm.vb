' The tool's progress window: sync progress (lf_AOOutlookSyncPrograssBar) and the update download (gf_GetWebDoc).
Public Class msgForm

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        gb_CancelPressed = True
    End Sub
End Class
