' Stand-in for Microsoft Outlook's interop assembly (Microsoft.Office.Interop.Outlook): Outlook is a
' host program that is not to be had here. User properties, recipients and attachments of an item.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Outlook

    Public Class UserProperties
        Implements IEnumerable
        Friend List As New List(Of UserProperty)
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        ''' <summary>By 1-based position or by name (case-insensitive); Nothing when the name is missing.</summary>
        Default Public ReadOnly Property Item(Index As Object) As UserProperty
            Get
                If TypeOf Index Is String Then Return Find(CStr(Index))
                Return List(CInt(Index) - 1)
            End Get
        End Property
        Public Function Find(Name As String, Optional Custom As Object = Nothing) As UserProperty
            Return List.FirstOrDefault(Function(p) String.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function Add(Name As String, Type As OlUserPropertyType, Optional AddToFolderFields As Object = True, Optional DisplayFormat As Object = Nothing) As UserProperty
            Dim p = Find(Name)
            If p Is Nothing Then
                p = New UserProperty With {._Name = Name, ._Type = Type, ._Value = If(Type = OlUserPropertyType.olText, "", Nothing)}
                List.Add(p)
            End If
            Return p
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList.GetEnumerator
        End Function
    End Class

    Public Class UserProperty
        Friend _Name As String, _Type As OlUserPropertyType, _Value As Object
        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property
        Public ReadOnly Property Type As OlUserPropertyType
            Get
                Return _Type
            End Get
        End Property
        ''' <summary>A text property keeps whatever it is given as text.</summary>
        Public Property Value As Object
            Get
                Return _Value
            End Get
            Set(value As Object)
                _Value = If(_Type = OlUserPropertyType.olText, If(value Is Nothing, "", CStr(value)), value)
            End Set
        End Property
        ''' <summary>
        ''' The body is empty, so the property stays in the list, unlike Outlook, where Delete
        ''' removes it from the item's UserProperties.
        ''' </summary>
        Public Sub Delete()
        End Sub
    End Class

    Public Class Recipients
        Implements IEnumerable
        Friend List As New List(Of Recipient)
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Recipient
            Get
                If TypeOf Index Is String Then Return List.FirstOrDefault(Function(r) String.Equals(r.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return List(CInt(Index) - 1)
            End Get
        End Property
        ''' <summary>Adds a To (or required) recipient; an e-mail address in the text becomes its Address.</summary>
        Public Function Add(Name As String) As Recipient
            Dim r As New Recipient With {.Owner = Me, ._Name = Name, ._Type = 1}
            r._Address = Regex.Match(If(Name, ""), "[^\s<>;,""'()]+@[^\s<>;,""'()]+").Value
            If r._Address = "" Then r._Address = Nothing
            List.Add(r)
            Return r
        End Function
        Public Function ResolveAll() As Boolean
            Return List.All(Function(r) r.Resolve)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList.GetEnumerator
        End Function
        Friend Function Names(type As Integer) As String
            Return String.Join("; ", List.Where(Function(r) r.Type = type).Select(Function(r) r.Name))
        End Function
        Friend Sub SetNames(type As Integer, names As String)
            List.RemoveAll(Function(r) r.Type = type)
            For Each n In Split(If(names, ""), ";").Select(Function(s) s.Trim).Where(Function(s) s <> "")
                Add(n)._Type = type
            Next
        End Sub
    End Class

    Public Class Recipient
        Friend Owner As Recipients
        Friend _Name As String, _Address As String, _Type As Integer, _Resolved As Boolean, _SmtpAddress As String
        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property
        Public ReadOnly Property Address As String
            Get
                Return _Address
            End Get
        End Property
        ''' <summary>1 To/required, 2 CC/optional, 3 BCC.</summary>
        Public Property Type As Integer
            Get
                Return _Type
            End Get
            Set(value As Integer)
                _Type = value
            End Set
        End Property
        Public ReadOnly Property Resolved As Boolean
            Get
                Return _Resolved
            End Get
        End Property
        ''' <summary>Resolved when it has an address, or when a contact of that name or address has one.</summary>
        Public Function Resolve() As Boolean
            If String.IsNullOrEmpty(_Address) Then
                ' Only contacts in this store with an Email1Address are searched, unlike Outlook,
                ' which resolves names against its address lists.
                _Address = Store.AllItems(Store.Root).OfType(Of ContactItem).Where(
                    Function(c) Not String.IsNullOrEmpty(c.Email1Address) AndAlso
                        {c.FullName, c.LastFirstSpaceOnly, c.LastName & ", " & c.FirstName}.Contains(_Name, StringComparer.OrdinalIgnoreCase)).
                    Select(Function(c) c.Email1Address).FirstOrDefault
            End If
            _Resolved = Not String.IsNullOrEmpty(_Address)
            Return _Resolved
        End Function
        Public Sub Delete()
            Owner.List.Remove(Me)
        End Sub
        Public ReadOnly Property AddressEntry As AddressEntry
            Get
                Return If(String.IsNullOrEmpty(_Address), Nothing, New AddressEntry With {.Owner = Me})
            End Get
        End Property
        Public ReadOnly Property PropertyAccessor As PropertyAccessor
            Get
                Return New PropertyAccessor With {.Owner = Me}
            End Get
        End Property
    End Class

    ''' <summary>"EX" for an Exchange address (starting "/O="), else "SMTP".</summary>
    Public Class AddressEntry
        Friend Owner As Recipient
        Public ReadOnly Property Type As String
            Get
                Return If(Owner.Address.StartsWith("/O=", StringComparison.OrdinalIgnoreCase), "EX", "SMTP")
            End Get
        End Property
        Public ReadOnly Property Address As String
            Get
                Return Owner.Address
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return Owner.Name
            End Get
        End Property
    End Class

    ''' <summary>Knows PR_SMTP_ADDRESS only (a recipient's SmtpAddress, else its Address).</summary>
    Public Class PropertyAccessor
        Friend Owner As Recipient
        Public Function GetProperty(SchemaName As String) As Object
            If SchemaName.EndsWith("0x39FE001E", StringComparison.OrdinalIgnoreCase) OrElse SchemaName.EndsWith("0x39FE001F", StringComparison.OrdinalIgnoreCase) Then
                Return If(Owner._SmtpAddress, Owner.Address)
            End If
            Throw Store.NotFound()
        End Function
    End Class

    Public Class Attachments
        Implements IEnumerable
        Friend List As New List(Of Attachment)
        Private ReadOnly Item As ItemBase
        Friend Sub New(it As ItemBase)
            Item = it
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        Default Public ReadOnly Property Index(i As Object) As Attachment
            Get
                Return List(CInt(i) - 1)
            End Get
        End Property
        ''' <summary>Copies the file next to the store, as Outlook keeps its own copy.</summary>
        Public Function Add(Source As Object, Optional Type As Object = Nothing, Optional Position As Object = Nothing, Optional DisplayName As Object = Nothing) As Attachment
            ' Source must be a file path, and Type, Position and DisplayName are ignored, so
            ' DisplayName is always the file name. Outlook also attaches an Outlook item passed as
            ' Source and shows the given display name.
            Dim src = CStr(Source)
            Dim dir = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(Store.Path)), "attachments", Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(dir)
            Dim a As New Attachment(Item) With {._FileName = Path.GetFileName(src), ._StoredCopy = Path.Combine(dir, Path.GetFileName(src))}
            File.Copy(src, a._StoredCopy)
            List.Add(a)
            Return a
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList.GetEnumerator
        End Function
    End Class

    Public Class Attachment
        Friend _FileName As String, _StoredCopy As String
        Private ReadOnly Item As ItemBase
        Friend Sub New(it As ItemBase)
            Item = it
        End Sub
        Public ReadOnly Property Parent As Object
            Get
                Return Item
            End Get
        End Property
        Public ReadOnly Property FileName As String
            Get
                Return _FileName
            End Get
        End Property
        Public ReadOnly Property DisplayName As String
            Get
                Return _FileName
            End Get
        End Property
        Public Sub SaveAsFile(Path As String)
            File.Copy(_StoredCopy, Path, True)
        End Sub
        Public Sub Delete()
            Item.Attachments.List.Remove(Me)
        End Sub
    End Class

End Namespace
