' Stand-in for Microsoft Outlook's interop assembly (Microsoft.Office.Interop.Outlook): Outlook is a
' host program that is not to be had here. Application, namespace, folders, and the store file that
' keeps them between runs (path from MIRATEC_OUTLOOK_STORE, else %APPDATA%/OutlookStandIn/store.xml).
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Outlook

    Public Class Application
        ''' <summary>
        ''' Constructing the application loads the store file kept by this stub instead of starting
        ''' Outlook or attaching to a running Outlook, so later Application objects share the same
        ''' folders.
        ''' </summary>
        Public Sub New()
            Store.Open()
        End Sub
        ''' <summary>
        ''' The Type argument is ignored and the one shared session is always returned, while
        ''' Outlook itself supports only "MAPI" as the namespace type.
        ''' </summary>
        Public Function GetNamespace(Type As String) As [NameSpace]
            Return Store.Session
        End Function
        Public ReadOnly Property Session As [NameSpace]
            Get
                Return Store.Session
            End Get
        End Property
        ''' <summary>A new unsaved item; Save puts it in the default folder of its type.</summary>
        Public Function CreateItem(ItemType As OlItemType) As Object
            Dim it = ItemBase.Create(ItemType)
            it.Folder = Store.Session.GetDefaultFolder(CType(Choose(ItemType + 1, 16, 9, 10, 13, 11, 12, 6, 10), OlDefaultFolders))
            Return it
        End Function
    End Class

    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class [NameSpace]
        Public ReadOnly Property Folders As Folders
            Get
                Return Store.Root
            End Get
        End Property
        ''' <summary>A default folder of the first store, made on first use.</summary>
        Public Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder
            ' The first store in the list stands for the default store; a missing default folder
            ' is created here and written to the file, while in Outlook the default folders
            ' already exist.
            Dim st = Store.Root.List(0)
            Dim f = st.Folders.List.FirstOrDefault(Function(x) x.DefaultId = FolderType)
            If f Is Nothing Then
                f = st.Folders.List.FirstOrDefault(Function(x) x.Name = Store.DefaultNames(FolderType))
                If f Is Nothing Then f = st.Folders.Add(Store.DefaultNames(FolderType), FolderType)
                f.DefaultId = FolderType
                Store.Write()
            End If
            Return f
        End Function
        Public Function GetItemFromID(EntryIDItem As String, Optional EntryIDStore As Object = Nothing) As Object
            ' EntryIDStore is ignored: every folder of every store is searched for the entry id,
            ' while Outlook uses that argument to choose the store to open.
            Dim it = Store.AllItems(Store.Root).FirstOrDefault(Function(i) i.EntryID = EntryIDItem)
            If it Is Nothing Then Throw Store.NotFound()
            Return it
        End Function
    End Class

    Public Class Folders
        Implements IEnumerable
        Friend List As New List(Of MAPIFolder)
        Friend Sub New(owner As Object)
            Parent = owner
        End Sub
        Public ReadOnly Property Parent As Object
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        ''' <summary>By 1-based position or by name (case-insensitive); a missing name gives MAPI_E_NOT_FOUND.</summary>
        Default Public ReadOnly Property Item(Index As Object) As MAPIFolder
            Get
                If TypeOf Index Is String Then
                    Dim f = List.FirstOrDefault(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If f Is Nothing Then Throw Store.NotFound()
                    Return f
                End If
                Return List(CInt(Index) - 1)
            End Get
        End Property
        ''' <summary>Type is an OlDefaultFolders value giving the item type; without it the parent's type.</summary>
        Public Function Add(Name As String, Optional Type As Object = Nothing) As MAPIFolder
            If List.Any(Function(x) String.Equals(x.Name, Name, StringComparison.OrdinalIgnoreCase)) Then
                Throw New COMException("Cannot create the folder.", &H80040604)
            End If
            Dim p = TryCast(Parent, MAPIFolder)
            Dim t = If(Type Is Nothing, If(p Is Nothing, OlItemType.olMailItem, p.DefaultItemType), MAPIFolder.KindOf(CInt(Type)))
            Dim f As New MAPIFolder(Name, t, Me)
            List.Add(f)
            Store.Write()
            Return f
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList.GetEnumerator
        End Function
    End Class

    Public Class MAPIFolder
        Friend List As New List(Of ItemBase)
        Friend DefaultId As Integer
        Friend AB As Boolean
        Friend Sub New(name As String, type As OlItemType, owner As Folders)
            Me.Name = name
            _DefaultItemType = type
            _Parent = owner.Parent
            _Folders = New Folders(Me)
        End Sub
        Friend Shared Function KindOf(folderType As Integer) As OlItemType
            Select Case folderType
                Case 9 : Return OlItemType.olAppointmentItem
                Case 10 : Return OlItemType.olContactItem
                Case 11 : Return OlItemType.olJournalItem
                Case 12 : Return OlItemType.olNoteItem
                Case 13 : Return OlItemType.olTaskItem
                Case Else : Return OlItemType.olMailItem
            End Select
        End Function
        Public Property Name As String
        Public ReadOnly Property DefaultItemType As OlItemType
        Public ReadOnly Property Parent As Object
        Public ReadOnly Property Folders As Folders
        Public ReadOnly Property Items As Items
            Get
                Return New Items(Me)
            End Get
        End Property
        Public ReadOnly Property FolderPath As String
            Get
                Dim p = TryCast(Parent, MAPIFolder)
                Return If(p Is Nothing, "\\", p.FolderPath & "\") & Name
            End Get
        End Property
        Public Property ShowAsOutlookAB As Boolean
            Get
                Return AB
            End Get
            Set(value As Boolean)
                AB = value
                Store.Write()
            End Set
        End Property
    End Class

    ''' <summary>The one store file: folders with their items, read once per process, written on each change.</summary>
    Friend Class Store
        Friend Shared Root As Folders, Session As [NameSpace], Path As String, Version As Integer
        Friend Shared ReadOnly DefaultNames As New Dictionary(Of Integer, String) From {
            {6, "Inbox"}, {16, "Drafts"}, {5, "Sent Items"}, {10, "Contacts"}, {9, "Calendar"}, {13, "Tasks"},
            {3, "Deleted Items"}, {4, "Outbox"}, {11, "Journal"}, {12, "Notes"}}

        Friend Shared Sub Open()
            ' A process keeps its store, unless MIRATEC_OUTLOOK_STORE names another file (a new test).
            Dim p As String = Environment.GetEnvironmentVariable("MIRATEC_OUTLOOK_STORE")
            If Root IsNot Nothing AndAlso (String.IsNullOrEmpty(p) OrElse p = Path) Then Return
            Path = p
            If String.IsNullOrEmpty(Path) Then Path = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "OutlookStandIn", "store.xml")
            Session = New [NameSpace]
            Root = New Folders(Session)
            If File.Exists(Path) Then
                For Each x In XDocument.Load(Path).Root.Elements("folder")
                    ReadFolder(x, Root)
                Next
            End If
            If Root.Count = 0 Then Root.List.Add(New MAPIFolder("Personal Folders", OlItemType.olMailItem, Root))
            For Each id In {6, 16, 5, 10, 9, 13}
                Session.GetDefaultFolder(CType(id, OlDefaultFolders))
            Next
            Write()
        End Sub

        Private Shared Sub ReadFolder(x As XElement, owner As Folders)
            Dim f As New MAPIFolder(x.@name, CType([Enum].Parse(GetType(OlItemType), If(x.@type, "olMailItem")), OlItemType), owner)
            f.DefaultId = CInt(Val(x.@default))
            f.AB = x.@addressBook = "true"
            owner.List.Add(f)
            For Each c In x.Elements("folder")
                ReadFolder(c, f.Folders)
            Next
            For Each c In x.Elements("item")
                f.List.Add(ItemBase.FromXml(c, f))
            Next
        End Sub

        Private Shared Function FolderXml(f As MAPIFolder) As XElement
            Return New XElement("folder", New XAttribute("name", f.Name), New XAttribute("type", f.DefaultItemType),
                If(f.DefaultId = 0, Nothing, New XAttribute("default", f.DefaultId)),
                If(f.ShowAsOutlookAB, New XAttribute("addressBook", "true"), Nothing),
                f.Folders.List.Select(AddressOf FolderXml),
                f.List.Where(Function(i) i.Snap IsNot Nothing).Select(Function(i) XElement.Parse(i.Snap)))
        End Function

        ''' <summary>Writes every folder and the saved state of every item.</summary>
        Friend Shared Sub Write()
            Version += 1
            If Root Is Nothing OrElse Root.Count = 0 Then Return
            Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(Path)))
            File.WriteAllText(Path, Text(New XElement("store", Root.List.Select(AddressOf FolderXml))))
        End Sub

        ''' <summary>The element as XML whose line ends read back as they were (a CR is written as &amp;#xD;).</summary>
        Friend Shared Function Text(x As XElement) As String
            Dim sb As New System.Text.StringBuilder
            Using w = Xml.XmlWriter.Create(sb, New Xml.XmlWriterSettings With {.Indent = True, .OmitXmlDeclaration = True, .NewLineHandling = Xml.NewLineHandling.Entitize})
                x.WriteTo(w)
            End Using
            Return sb.ToString
        End Function

        Friend Shared Function AllItems(fs As Folders) As IEnumerable(Of ItemBase)
            Return fs.List.SelectMany(Function(f) f.List.Concat(AllItems(f.Folders)))
        End Function

        Friend Shared Function NotFound() As COMException
            Return New COMException("The operation failed. An object could not be found.", &H8004010F)
        End Function

        ' Objects are kept as their fields whose names start with "_" and hold plain values
        ' (auto-property backing fields included): one child element per field, named without the "_".
        Private Shared Function Fields(t As System.Type) As IEnumerable(Of FieldInfo)
            Dim r As New List(Of FieldInfo)
            Do While t IsNot GetType(Object)
                r.InsertRange(0, t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly).
                    Where(Function(f) f.Name.StartsWith("_") AndAlso (f.FieldType.IsPrimitive OrElse f.FieldType.IsEnum OrElse
                        f.FieldType Is GetType(String) OrElse f.FieldType Is GetType(Date) OrElse f.FieldType Is GetType(Object))))
                t = t.BaseType
            Loop
            Return r
        End Function

        Friend Shared Function Fmt(v As Object) As String
            If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function ToXml(o As Object, name As String) As XElement
            Dim x As New XElement(name)
            For Each f In Fields(o.GetType)
                Dim v = f.GetValue(o)
                If v IsNot Nothing Then x.Add(New XElement(f.Name.Substring(1), Fmt(v)))
            Next
            Return x
        End Function

        Friend Shared Sub Load(o As Object, x As XElement)
            For Each f In Fields(o.GetType)
                Dim e = x.Element(f.Name.Substring(1))
                If e Is Nothing Then Continue For
                Dim t = f.FieldType
                f.SetValue(o, If(t.IsEnum, [Enum].Parse(t, e.Value, True), If(t Is GetType(Object), e.Value,
                    If(t Is GetType(Date), Date.Parse(e.Value, CultureInfo.InvariantCulture), Convert.ChangeType(e.Value, t, CultureInfo.InvariantCulture)))))
            Next
        End Sub
    End Class

End Namespace
