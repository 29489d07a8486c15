''' <summary>
''' Update dialog whose link label launches the target held in its Tag, and whose toolbar either
''' closes the form or runs gp_GetUpdates before closing.
''' </summary>
Public Class frmUpdate

    Private Sub lblLink_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblLink.LinkClicked

        Try
            ' The target comes from the clicked label's Tag, so the Tag must be set beforehand;
            ' any failure to start it is ignored.
            Dim sInfo As New ProcessStartInfo(CStr(sender.Tag))
            Process.Start(sInfo)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub TB_ToolClick(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinToolbars.ToolClickEventArgs) Handles TB.ToolClick
        Select Case e.Tool.Key
            Case "kHelp"
                Try
                Catch ex As Exception
                    gp_ExceptionHandler(ex, False)
                End Try
            Case "kDownload"
                ' The dialog is hidden while gp_GetUpdates runs, then closed once that call
                ' returns.
                Me.Visible = False
                gp_GetUpdates(False)
                Me.Close()
            Case "kClose"
                Me.Close()
        End Select
    End Sub

    Private Sub frmUpdate_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub
End Class
