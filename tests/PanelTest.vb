<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins the panel as the host program does: a drawing of the test's own opened and made active, a
''' markup database made from src/markup.sql and the test's rows, a UC_RedliningTree shown in a window
''' and initialised on it. Every modal dialog that a job opens is recorded in Shown and answered with
''' the next queued answer, or closed when none is queued.
''' </summary>
Public MustInherit Class PanelTest
    Implements IDisposable

    ''' <summary>
    ''' Each test instance has its own temporary folder for the database, the drawings and the cloud
    ''' store, and Dispose deletes it.
    ''' </summary>
    Protected ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "markup-" & Guid.NewGuid.ToString("N"))
    Protected ReadOnly Panel As New EvmeLio.UC_RedliningTree With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' Connect and AddLayer tie their rows to this fixed UID, so tests can query their header by
    ''' it.
    ''' </summary>
    Protected ReadOnly HeaderUid As New Guid("6f1c2a40-0000-4000-8000-000000000001")
    ''' <summary>
    ''' Watch_Tick fills this list in the order the dialogs appear. It records a message box's text,
    ''' and otherwise the form's title.
    ''' </summary>
    Protected ReadOnly Shown As New List(Of String)
    ''' <summary>
    ''' Only OpenDrawing with activate sets this field. AddLayer, OnLayer, ByHandle, Layer and View
    ''' read it.
    ''' </summary>
    Protected Doc As Bricscad.ApplicationServices.Document
    Private ReadOnly Host As New Form
    ''' <summary>
    ''' The answers are consumed first in, first out, one per modal dialog.
    ''' </summary>
    Private ReadOnly Answers As New Queue(Of Action(Of Form))
    Private ReadOnly Db As Mono.Data.Sqlite.SqliteConnection
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread, and it keeps ticking while a modal dialog runs
    ''' its own message loop. That lets the watcher answer dialogs that block a job.
    ''' </summary>
    Private WithEvents Watch As New Timer With {.Interval = 50}
    ''' <summary>
    ''' This holds the modal form handled last, so a dialog that is still closing is not recorded or
    ''' answered twice.
    ''' </summary>
    Private Handled As Form

    Protected Const MarkupLayer As String = "ELDATIAViewMarkup_"
    Protected Const ChangeLayer As String = "ELDATIAViewMarkup__CHANGE"
    ''' <summary>
    ''' One layer and two block definitions that most drawings share, where MAST carries an NR
    ''' attribute definition.
    ''' </summary>
    Protected Const Blocks As String =
        "<layer name='STROM' color='3' lineweight='25'/>
         <block name='MAST' minx='-1' miny='-1' maxx='1' maxy='1'><attdef tag='NR' x='0.5' y='1' height='0.25'/></block>
         <block name='PIN' minx='0' miny='0' maxx='1' maxy='1'/>"
    ''' <summary>
    ''' Changes and ByHandle refer to these block handles (1A3, 2B0, 3C0, 4D0) and attribute handles
    ''' (1A4, 2B1, 4D1).
    ''' </summary>
    Protected Const Inserts As String = Blocks &
        "<insert handle='1A3' block='MAST' layer='STROM' x='100' y='50'><attrib handle='1A4' tag='NR' x='100.5' y='51' height='0.25'>17</attrib></insert>
         <insert handle='2B0' block='MAST' layer='STROM' x='200' y='50'><attrib handle='2B1' tag='NR' x='200.5' y='51' height='0.25'>5</attrib></insert>
         <insert handle='3C0' block='PIN' layer='STROM' x='300' y='50'/>
         <insert handle='4D0' block='MAST' layer='STROM' x='400' y='50'><attrib handle='4D1' tag='NR' x='400.5' y='51' height='0.25'>9</attrib></insert>"
    ''' <summary>
    ''' Five markup elements: a filled closed polyline, a filled circle, a scaled and an unscaled
    ''' text, and a PIN icon turned by 90.
    ''' </summary>
    Protected Const Markups As String =
        "<polyline points='0,0 3,4 6,0' closed='1' filled='1'/><circle x='10' y='10' radius='2' filled='1'/>
         <text x='5' y='5' height='2.5' scaled='1'>Hallo</text><text x='7' y='7' height='2.5' scaled='0'>klein</text><icon block='PIN' x='1' y='2' rotation='90'/>"
    ''' <summary>
    ''' The changes move, rotate and erase blocks and set or clear an attribute value. They also
    ''' move an attribute by offsets relative to its block.
    ''' </summary>
    Protected Const Changes As String =
        "<change kind='group' handle='1A3' oldx='100' oldy='50' newx='110' newy='50'/>
         <change kind='group' handle='2B0' oldrotation='0' newrotation='90'/>
         <change kind='group' handle='2B0' property='NR' newvalue='18'/>
         <change kind='group' handle='3C0' deleted='1'/>
         <change kind='attribute' handle='4D1' blockhandle='4D0' oldx='0.5' oldy='1' newx='2.5' newy='1'/>
         <change kind='group' handle='4D0' property='NR'/>"
    ''' <summary>
    ''' sourcedwg names the file that ConnectChangesAndNewItem writes from Template, and the block
    ''' is placed at scale 2.
    ''' </summary>
    Protected Const NewItem As String =
        "<newitem sourcedwg='symbols.dwg' block='TRAFO' layer='NETZ' x='500' y='50' scalex='2' scaley='2' rotation='0' minx='-1' miny='-1' maxx='1' maxy='1'>
           <attribute tag='NAME' x='1' y='3' height='0.5' widthfactor='0.8' rotation='0'/><value tag='NAME'>T1</value></newitem>"
    ''' <summary>The template drawing of NewItem, in the template folder.</summary>
    Protected Const Template As String =
        "<layer name='NETZ' color='5' lineweight='50' plottable='0'/>
         <block name='TRAFO' minx='-1' miny='-1' maxx='1' maxy='1'><attdef tag='NAME' x='0' y='2' height='0.25'/></block>"

    Public Sub New()
        ' The folder must exist before the database file and the drawings are written into it.
        IO.Directory.CreateDirectory(Folder)
        ' These settings are shared between tests. Resetting them here, with parallel runs turned
        ' off, keeps one test's state out of the next.
        EvmeLio.My.MySettings.Default.as_ZoomOnSelect = False
        ' This points the template folder at Folder, where symbols.dwg is written.
        EvmeLio.ELDATIAMarkupSettings.ELDATIAConfMarkUp_TemplateFolder = Folder
        CloudServices.CloudServices.CurrentUser = Nothing
        ' Opening the connection creates the database file, and the script then fills it with the
        ' tables.
        Db = New Mono.Data.Sqlite.SqliteConnection("Data Source=" & DbFile)
        Db.Open()
        Sql(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "markup.sql")))
        Host.Controls.Add(Panel)
        Host.Show()
        Watch.Start()
    End Sub

    Protected ReadOnly Property DbFile As String
        Get
            Return IO.Path.Combine(Folder, "markup.db")
        End Get
    End Property

    Protected Function Sql(text As String, ParamArray values As Object()) As Object
        Using cmd As Mono.Data.Sqlite.SqliteCommand = Db.CreateCommand()
            cmd.CommandText = text
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Protected Sub AddHeader(uid As Guid, description As String, Optional state As String = "OPEN")
        Sql("INSERT INTO T_MARKUP_HEADER (UID, DESCRIPTION, STATE) VALUES (@p0, @p1, @p2)", uid.ToString, description, state)
    End Sub

    ''' <summary>A layer row of HeaderUid; kind is "", "change" or "new"; dwg Nothing names the active drawing.</summary>
    Protected Sub AddLayer(name As String, data As String, Optional kind As String = "", Optional dwg As String = Nothing, Optional sort As Integer = 0)
        ' DWG_NAME falls back to the active drawing's name, or to Nothing before any drawing is
        ' open. The data gets a <layer> root and is stored as UTF-8 bytes. kind sets IS_CHANGE and
        ' IS_NEW, and both stay false for "".
        Sql("INSERT INTO T_MARKUP_LAYER (UID, HEADER_UID, DWG_NAME, LAYER_NAME, DATA, STATE, IS_CHANGE, IS_NEW, SORT_NUMBER) VALUES (@p0, @p1, @p2, @p3, @p4, 'OPEN', @p5, @p6, @p7)",
            Guid.NewGuid.ToString, HeaderUid.ToString, If(dwg, Doc?.Name), name, Text.Encoding.UTF8.GetBytes("<layer>" & data & "</layer>"), kind = "change", kind = "new", sort)
    End Sub

    ''' <summary>Header "Prüfung" with one layer row, then Init.</summary>
    Protected Sub Connect(layer As String, data As String, Optional kind As String = "", Optional dwg As String = Nothing)
        AddHeader(HeaderUid, "Prüfung")
        AddLayer(layer, data, kind, dwg)
        Init()
    End Sub

    ''' <summary>The drawing with Inserts, the template drawing, and a header with Changes and a NewItem layer.</summary>
    Protected Sub ConnectChangesAndNewItem()
        OpenDrawing(Inserts)
        ' Opened without activation, so Doc stays on the Inserts drawing.
        OpenDrawing(Template, "symbols.dwg", activate:=False)
        AddHeader(HeaderUid, "Prüfung")
        AddLayer("Änderungen", Changes, "change")
        ' Sort 1 puts the new-item folder after the changes.
        AddLayer("Neu", NewItem, "new", sort:=1)
        Init()
    End Sub

    Protected Sub Init()
        ' Init must report success, and it needs the "ELDATIA;" part before the data source.
        Assert.True(Panel.Init("ELDATIA;Data Source=" & DbFile))
    End Sub

    ''' <summary>Writes a drawing file of the stand-in's XML form and opens it as the active document.</summary>
    Protected Function OpenDrawing(content As String, Optional name As String = "plan.dwg", Optional activate As Boolean = True, Optional layout As String = "Model") As Bricscad.ApplicationServices.Document
        Dim path As String = IO.Path.Combine(Folder, name)
        IO.File.WriteAllText(path, "<drawing layout='" & layout & "'>" & content & "</drawing>")
        Dim opened As Bricscad.ApplicationServices.Document = ISH.ISHAcadConn.AcadVersionSpecific.openAcadDocument(ISH.ISHAcadConn.ISHAcConn.AcadDocCOLL, path, False)
        If activate Then
            ' Only an activated drawing becomes Doc. Other drawings are reached through the
            ' returned Document.
            Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument = opened
            Doc = opened
        End If
        Return opened
    End Function

    ''' <summary>Signs a cloud user in whose store has the folder HID-7; returns the store folder.</summary>
    Protected Function SignIn() As String
        Dim store As String = IO.Path.Combine(Folder, "store")
        ' A local folder serves as the store URL, and HID-7 is its only folder.
        IO.Directory.CreateDirectory(IO.Path.Combine(store, "HID-7"))
        CloudServices.CloudServices.CurrentUser = New CloudServices.CloudUser With {.URL = store, .UserName = "anna", .Password = "geheim"}
        Return store
    End Function

    ''' <summary>Signs in and puts one markup document (app 4224, type 13) into the store; returns its header UID.</summary>
    Protected Function SignInWithDocument() As Guid
        Dim store As String = SignIn()
        Dim uid As Guid = Guid.NewGuid
        Dim data As New DataSet
        With data.Tables.Add("T_MARKUP_HEADER")
            For Each c As String In {"UID", "DESCRIPTION", "USERNAME", "LOGONNAME", "STATE"}
                .Columns.Add(c)
            Next
            .Columns.Add("CHUID", GetType(Integer))
            .Rows.Add(uid.ToString, "Import", "Anna", "anna", "OPEN", 0)
        End With
        With data.Tables.Add("T_MARKUP_LAYER")
            For Each c As String In {"UID", "HEADER_UID", "DWG_NAME", "DWF_NAME", "LAYER_NAME", "STATE", "COMMENT"}
                .Columns.Add(c)
            Next
            .Columns.Add("DATA", GetType(Byte()))
            For Each c As String In {"IS_CHANGE", "IS_COPY", "IS_NEW"}
                .Columns.Add(c, GetType(Boolean))
            Next
            .Columns.Add("CHUID", GetType(Integer))
            .Columns.Add("SORT_NUMBER", GetType(Integer))
            ' The values follow column order: empty DWG_NAME and DWF_NAME, layer "Wolke",
            ' IS_CHANGE true, IS_COPY and IS_NEW false, CHUID 0 and SORT_NUMBER 1.
            .Rows.Add(Guid.NewGuid.ToString, uid.ToString, "", "", "Wolke", "OPEN", "",
                      Text.Encoding.UTF8.GetBytes("<layer><change kind='group' handle='1A3' oldx='100' oldy='50' newx='110' newy='50'/></layer>"), True, False, False, 0, 1)
        End With
        Dim xml As New IO.MemoryStream
        ' WriteSchema keeps the column types in the file, so the byte array, booleans and integers
        ' keep their types.
        data.WriteXml(xml, XmlWriteMode.WriteSchema)
        Call New CloudServices.CloudServices(store).UploadFile(xml.ToArray, "HID-7", "Markup", "aus der Cloud", 4224, 13, "", False, "")
        Return uid
    End Function

    Protected ReadOnly Property Tree As TreeView
        Get
            ' Each Single call fails unless the panel has exactly one ucMarkupTree holding exactly
            ' one TreeView.
            Return Panel.Controls.OfType(Of Markup.Core.ucMarkupTree).Single.Controls.OfType(Of TreeView).Single
        End Get
    End Property

    Protected Function Nodes(Optional within As TreeNodeCollection = Nothing) As IEnumerable(Of TreeNode)
        ' The order is depth-first pre-order: each node comes before its children, and the top
        ' nodes come in tree order.
        Return If(within, Tree.Nodes).Cast(Of TreeNode).SelectMany(Function(n) {n}.Concat(Nodes(n.Nodes)))
    End Function

    Protected Function Node(text As String) As TreeNode
        ' The match is by prefix and takes the first hit, so short texts such as "polyline" or
        ' "Prüfung" find nodes whose text goes on.
        Return Nodes().First(Function(n) n.Text.StartsWith(text))
    End Function

    ''' <summary>Selects the node and clicks its context-menu item.</summary>
    Protected Sub Click(text As String, item As String)
        Dim n As TreeNode = Node(text)
        ' The node is selected before the click so that handlers reading SelectedNode see it.
        ' Single demands exactly one menu item with that text.
        Tree.SelectedNode = n
        n.ContextMenuStrip.Items.Cast(Of ToolStripItem).Single(Function(i) i.Text = item).PerformClick()
    End Sub

    Protected Sub ClickButton(name As String)
        ' This searches only the panel's direct child buttons, by Name or Text.
        Panel.Controls.OfType(Of Button).Single(Function(b) b.Name = name OrElse b.Text = name).PerformClick()
    End Sub

    ''' <summary>Queues the answer to the next dialog: fill runs on it first, then its button is clicked.</summary>
    Protected Sub Answer(button As String, Optional fill As Action(Of Form) = Nothing)
        Answers.Enqueue(Sub(f)
                            ' fill runs first, so the dialog's inputs are set before the button
                            ' closes it.
                            If fill IsNot Nothing Then fill(f)
                            All(f).OfType(Of Button).First(Function(b) b.Text = button).PerformClick()
                        End Sub)
    End Sub

    Protected Shared Function All(c As Control) As IEnumerable(Of Control)
        ' Returns every control at any depth below c, each parent before its children.
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(All(x)))
    End Function

    Private Sub Watch_Tick(sender As Object, e As EventArgs) Handles Watch.Tick
        ' Takes the first open modal form not yet handled, and the tick does nothing when there is
        ' none.
        Dim f As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Modal AndAlso x IsNot Handled)
        If f Is Nothing Then Return
        Handled = f
        ' A form type with a private msgbox_text field gives its message, and other forms are
        ' recorded by title.
        Dim message As Reflection.FieldInfo = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Shown.Add(If(message Is Nothing, f.Text, CStr(message.GetValue(f))))
        ' Without a queued answer the dialog is closed, so an unexpected dialog does not block the
        ' test.
        If Answers.Count > 0 Then Answers.Dequeue()(f) Else f.Close()
    End Sub

    ''' <summary>The model space entities of the document on that layer.</summary>
    Protected Function OnLayer(Of T As Teigha.DatabaseServices.Entity)(layer As String, Optional drawing As Bricscad.ApplicationServices.Document = Nothing) As List(Of T)
        Dim db As Teigha.DatabaseServices.Database = If(drawing, Doc).Database
        Dim ta As Teigha.DatabaseServices.Transaction = db.TransactionManager.StartTransaction()
        ' Only model space entities on exactly that layer name are taken. OfType then keeps those
        ' of type T, so OnLayer(Of Entity) returns all of them.
        Return (From id In ISH.ISHAcadConn.ISHAcTools.getModelSpace(ta, db, Teigha.DatabaseServices.OpenMode.ForRead)
                Select ent = CType(ta.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Entity) Where ent.Layer = layer).OfType(Of T).ToList
    End Function

    Protected Function ByHandle(Of T As Teigha.DatabaseServices.DBObject)(handle As String) As T
        Dim db As Teigha.DatabaseServices.Database = Doc.Database
        ' The handle text is read as hexadecimal through the "&h" prefix, so "1A3" becomes 419.
        Return CType(db.TransactionManager.StartTransaction().GetObject(db.GetObjectId(False, New Teigha.DatabaseServices.Handle(CLng("&h" & handle)), 0), 0), T)
    End Function

    Protected Function Layer(name As String) As Teigha.DatabaseServices.LayerTableRecord
        Return ISH.ISHAcadConn.ISHAcTools.getLayerDef(Nothing, Doc.Database, name, Teigha.DatabaseServices.OpenMode.ForRead)
    End Function

    ''' <summary>The active view window as {x1, y1, x2, y2}.</summary>
    Protected Function View() As Double()
        Dim com As BricscadApp.AcadDocument = ISH.ISHAcadConn.AcadVersionSpecific.getAcadDocCOM(Doc, True)
        ' The lower left and upper right corners of the current view, read through the COM
        ' document.
        Return {com.ViewLowerLeft(0), com.ViewLowerLeft(1), com.ViewUpperRight(0), com.ViewUpperRight(1)}
    End Function

    Protected Shared Sub Near(expected As Double(), actual As Double())
        Assert.Equal(expected.Length, actual.Length)
        For i As Integer = 0 To expected.Length - 1
            ' Each value must match to 3 decimal places.
            Assert.Equal(expected(i), actual(i), 3)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The timer stops first so it cannot tick on the disposed host. The connection closes
        ' before the folder is deleted.
        Watch.Dispose()
        Host.Dispose()
        Db.Dispose()
        Try
            ' An IOException is ignored, which leaves the folder in the temp path.
            IO.Directory.Delete(Folder, True)
        Catch ex As IO.IOException
        End Try
    End Sub
End Class
