Imports MySqlConnector

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Setup shared by the tests: the ElriTec database that .ci/run starts (MariaDB, see
''' stubs/db/start-db.sh), a user of its own for each test, and a fresh Outlook store file.
''' </summary>
Public MustInherit Class TestBase
    Inherits clsAOGeneral
    Implements IDisposable

    Public Shared ReadOnly Errors As New List(Of String)
    ''' <summary>The dialog timers of the running test; a test that ends leaves none to act on the next one's windows.</summary>
    Private Shared ReadOnly Timers As New List(Of System.Windows.Forms.Timer)
    Protected ReadOnly UserID As Guid = Guid.NewGuid
    Protected ReadOnly UserContactID As Guid = Guid.NewGuid
    Protected ReadOnly StoreFile As String = IO.Path.Combine(IO.Path.GetTempPath, "mira-store-" & Guid.NewGuid.ToString & ".xml")

    Shared Sub New()
        clsAOGeneral.Register(Sub(name, args) Errors.Add(name & ": " & args.message))
        clsAOGeneral.RegisterForSyncPrograss(Sub(m, t, c)
                                             End Sub)
        KeepArachiContactInSeperateFolder = True
        KeepArchiAppointmentInSeperaterFolder = True
        KeepArchiTasksInSeperaterFolder = True
    End Sub

    Public Shared ReadOnly Property DbServer As String
        Get
            Return If(Environment.GetEnvironmentVariable("ELRITEC_DB_HOST"), "127.0.0.1") & "," & If(Environment.GetEnvironmentVariable("ELRITEC_DB_PORT"), "3306")
        End Get
    End Property

    ''' <summary>The connection string as Main builds it from the ElriTec application's argument.</summary>
    Public Shared ReadOnly Property ElriTecConnectionString As String
        Get
            Return "Provider=SQLOLEDB.1;Data Source=" & DbServer & ";Initial Catalog=elritec;User ID=elritec;Password=elritec"
        End Get
    End Property

    Protected Sub New()
        Errors.Clear()
        gsElriTecConnectionString = ElriTecConnectionString
        ElriTecConnection = Nothing
        Environment.SetEnvironmentVariable("MIRATEC_OUTLOOK_STORE", StoreFile)
        ls_OutlookApp = Nothing
        GlobalUserID = UserID
        GlobalOlClientID = 1
        ' No usable server time: ElriTec dates are compared unshifted (an earlier test may have set an offset).
        gs_ServerTimeZoneInfo = "-"
        gf_SetServerTimeDiff()
        Dim optionsID As Guid = Guid.NewGuid
        Exec("insert into user_sync_options (user_sync_options_id, user_id, outlook_folder, email_signature_type, email_signature, flag_upload_attachment_on_server) values (@p0, @p1, 'Personal Folders', 'TEXT', '', 0)", optionsID, UserID)
        Exec("insert into user_table (user_id, user_sync_options_id, clc_user_name, contact_id) values (@p0, @p1, 'tester', @p2)", UserID, optionsID, UserContactID)
        Exec("insert into contact (contact_id, first_name, last_name, user_id, clc_flag_active, clc_flag_sync) values (@p0, 'Test', 'User', @p1, 1, 1)", UserContactID, UserID)
    End Sub

    ''' <summary>Runs SQL straight on MariaDB (not through the stand-in); @p0, @p1, … take the values.</summary>
    Public Shared Function Exec(ByVal sql As String, ParamArray values() As Object) As DataTable
        Using cn As New MySqlConnection("Server=" & DbServer.Replace(",", ";Port=") & ";Database=elritec;User ID=elritec;Password=elritec;GuidFormat=Char36")
            cn.Open()
            Using cmd As New MySqlCommand("SET SESSION sql_mode='MSSQL'", cn)
                cmd.ExecuteNonQuery()
                cmd.CommandText = sql
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, If(TypeOf values(i) Is Guid, values(i).ToString, values(i)))
                Next
                Dim dt As New DataTable
                Using rd = cmd.ExecuteReader()
                    dt.Load(rd)
                End Using
                Return dt
            End Using
        End Using
    End Function

    ''' <summary>As the program's next start: Outlook's store is read anew from its file.</summary>
    Protected Shared Sub Restart()
        Dim ls_file As String = IO.Path.Combine(IO.Path.GetTempPath, "mira-store-" & Guid.NewGuid.ToString & ".xml")
        IO.File.Copy(Environment.GetEnvironmentVariable("MIRATEC_OUTLOOK_STORE"), ls_file)
        Environment.SetEnvironmentVariable("MIRATEC_OUTLOOK_STORE", ls_file)
        ls_OutlookApp = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Timers.ForEach(Sub(t) t.Stop())
        Timers.Clear()
    End Sub

    ''' <summary>The Outlook store the code under test sees.</summary>
    Protected Function Outlook() As Microsoft.Office.Interop.Outlook.NameSpace
        Return gf_OutLookApplication.GetNamespace("MAPI")
    End Function

    ''' <summary>Acts as the user on the next inspector that opens: act gets its item, then the named buttons (Save, Close, Send) are clicked.</summary>
    Protected Shared Sub OnInspector(ByVal act As Action(Of Object), ParamArray buttons() As String)
        Dim t As New System.Windows.Forms.Timer With {.Interval = 100}
        Timers.Add(t)
        AddHandler t.Tick, Sub()
                               Dim f = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).FirstOrDefault(Function(x) x.Controls.OfType(Of System.Windows.Forms.PropertyGrid).Any)
                               If f Is Nothing Then Return
                               t.Stop()
                               act(f.Controls.OfType(Of System.Windows.Forms.PropertyGrid).First.SelectedObject)
                               For Each b In buttons
                                   f.Controls.OfType(Of System.Windows.Forms.FlowLayoutPanel).First.Controls.OfType(Of System.Windows.Forms.Button).First(Function(x) x.Text.Replace("&", "") = b).PerformClick()
                               Next
                           End Sub
        t.Start()
    End Sub

    ''' <summary>Closes the next modal dialog that opens; the function gives its caption once it has been closed.</summary>
    Protected Shared Function CloseNextDialog() As Func(Of String)
        Dim ls_title As String = Nothing
        Dim t As New System.Windows.Forms.Timer With {.Interval = 100}
        Timers.Add(t)
        AddHandler t.Tick, Sub()
                               Dim f = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).FirstOrDefault(Function(x) x.Modal)
                               If f Is Nothing Then Return
                               t.Stop()
                               ls_title = f.Text
                               f.Close()
                           End Sub
        t.Start()
        Return Function() ls_title
    End Function
End Class
