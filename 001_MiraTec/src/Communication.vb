''' <summary>
''' An ElriTec communication row (table communications): a phone number, e-mail address or web
''' page of a contact's address. ItemImage is the item_image code of its communication type.
''' </summary>
Public Class Communication
    Public Property communication_id As Guid = Guid.NewGuid()
    Public Property id As Guid
    Public Property description As String
    Public Property extension As String
    Public Property contact_id As Guid
    Public Property address_id As Guid
    Public Property communication_type_id As Guid
    Public Property ol_client_id As Integer
    Public Property system_type_id As Short
    Public Property sort_order As Integer
    Public Property ItemImage As Integer
    Public MyState As BoState

    Public Sub New()
    End Sub

    ''' <summary>
    ''' A new communication taken from an Outlook field; e-mail addresses get system type 4.
    ''' </summary>
    Public Sub New(ByVal contact_id As Guid, ByVal address_id As Guid, ByVal type As gCommunicationType, ByVal value As String)
        Me.contact_id = contact_id
        Me.address_id = address_id
        Me.ItemImage = type
        Me.description = value
        If type = gCommunicationType.eMail Then Me.system_type_id = 4
    End Sub

    ''' <summary>
    ''' Creates (with the communication type whose item_image is ItemImage) or updates the row
    ''' according to MyState.
    ''' </summary>
    Public Sub save()
        If Me.MyState = BoState.BoNew Then
            clsElriTecHelper.gf_CreateCommunication(Me.communication_id, Me.description, Me.contact_id, Me.ol_client_id, Me.ItemImage,
                                                    Me.address_id, Me.system_type_id, Me.sort_order)
        ElseIf Me.MyState = BoState.Dirty Then
            clsElriTecHelper.gf_UpdateCommunication(Me.communication_id, Me.description)
        End If
    End Sub
End Class
