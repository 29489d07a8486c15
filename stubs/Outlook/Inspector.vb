' Stand-in for Microsoft Outlook's interop assembly (Microsoft.Office.Interop.Outlook): Outlook is a
' host program that is not to be had here. The inspector: a plain window showing the item's fields,
' editable, with Save (raises Write, then saves) and Close (raises Close, honouring Cancel).
Imports System.Drawing
Imports System.Windows.Forms

Namespace Microsoft.Office.Interop.Outlook

    Public Class Inspector
        Private ReadOnly Item As ItemBase
        Private Form As Form
        Friend Sub New(it As ItemBase)
            Item = it
        End Sub
        Public ReadOnly Property CurrentItem As Object
            Get
                Return Item
            End Get
        End Property
        ''' <summary>Shows the window without waiting.</summary>
        Public Sub Activate()
            ' In Outlook, Activate brings an inspector window that is already open to the front,
            ' but here it also builds and shows a modeless window when none is visible.
            Show(False)
        End Sub
        Public Sub Display(Optional Modal As Object = False)
            Show(CBool(Modal))
        End Sub

        Friend Sub Show(modal As Boolean)
            If Form IsNot Nothing AndAlso Not Form.IsDisposed AndAlso Form.Visible Then Form.Activate() : Return
            Form = New Form With {.Text = Item.GetType.Name.Replace("Item", "") & ": " & If(Item.Subject, ""), .Size = New Size(560, 640)}
            Dim grid As New PropertyGrid With {.Dock = DockStyle.Fill, .SelectedObject = Item, .PropertySort = PropertySort.Alphabetical}
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
            Dim f = Form
            AddButton(bar, "&Close", Sub() f.Close())
            Dim mail = TryCast(Item, MailItem)
            If mail IsNot Nothing Then AddButton(bar, "S&end", Sub()
                                                                  mail.Send()
                                                                  If mail.Sent Then f.Close()
                                                              End Sub)
            AddButton(bar, "&Save", Sub()
                                        Item.Save()
                                        grid.Refresh()
                                    End Sub)
            f.Controls.Add(grid)
            f.Controls.Add(bar)
            AddHandler f.FormClosing, Sub(s, e) e.Cancel = Item.Raise(0)
            If modal Then
                f.ShowDialog()
                f.Dispose()
            Else
                f.Show()
                f.Activate()
            End If
        End Sub

        Private Shared Sub AddButton(bar As Control, text As String, click As Action)
            Dim b As New Button With {.Text = text, .AutoSize = True}
            AddHandler b.Click, Sub() click()
            bar.Controls.Add(b)
        End Sub
    End Class

End Namespace
