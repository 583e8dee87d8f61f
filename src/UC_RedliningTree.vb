' Hosts the redlining tree panel inside the CAD host. Init opens the markup database, and
' ReloadRedlining builds the context menus and fills the tree control uc_Markup; menu clicks and
' selection changes on that tree then call the handlers below. The handlers that draw or apply
' changes share one sequence. GetDrawing resolves the target drawing, then a transaction and
' document lock are opened on the active document and the markup layers unlocked, the work is done
' through DrawChange, ExecuteChange, DrawLayer or DrawGrNode, and the layers are relocked and the
' transaction committed. Markup layers are the layers whose names start with MarkupPraefix, which
' ties layer creation, locking and DeleteOldMarkups together. Cloud import and export move header
' and layer rows between a cloud document and the database and then reload the tree.
Imports Markup.Core.DBLayer
Imports Markup.Core
Imports ISH.ISHTools.ISHMessaging
Imports ISH.ISHGeometrics
Imports ISH.XMLStructure
Imports ISH.ISHAcadConn
Imports Bricscad.ApplicationServices

Public Class UC_RedliningTree
    ''' <summary>
    ''' Every layer whose name begins with this prefix counts as a markup layer. unlockMarkupLayer,
    ''' lockMarkupLayer and DeleteOldMarkups match layers with Like against the prefix followed by a
    ''' wildcard. DrawLayer and DrawMarkup name their layer exactly after the prefix. If the value
    ''' is changed, layers created under an earlier value fall outside that handling.
    ''' </summary>
    Public Shared MarkupPraefix As String = "ELDATIAViewMarkup_"
    ''' <summary>
    ''' Holds the connection string exactly as passed to Init, including the part before the first
    ''' semicolon that is cut off for the database connection.
    ''' </summary>
    Dim Connstr As String
    ''' <summary>
    ''' Database connection opened by Init. BuildTree, the header and layer state updates and the
    ''' cloud import all use it, so it must be open before any of them run.
    ''' </summary>
    Dim ds As ISHSqlServerDS
    ''' <summary>
    ''' Security policy handed to BuildTree whenever the tree is filled.
    ''' </summary>
    Dim secPol As New Secure.Interface.SecurityPolicy(-1, "Redlining", True, True, Secure.Interface.SecurityTypes.None, "X", Nothing)
    ''' <summary>
    ''' Context menus created anew on every ReloadRedlining call and assigned to the matching node
    ''' kinds of the tree control.
    ''' </summary>
    Dim mnuMarkupElement, mnuLayer, mnuElementChangeNode, mnuElementNewNode, mnuFolderChangeNode, mnuHeaderNode, mnuMarkupFolderNode, mnuFolderNewNode As ContextMenuStrip
    ''' <summary>
    ''' Set only after Init has opened the connection; ReloadRedlining skips all work while it is
    ''' False.
    ''' </summary>
    Dim initialized As Boolean = False
    ''' <summary>
    ''' Accepts only a connection string that does not contain ".mdb" and does contain a semicolon.
    ''' Everything after the first semicolon becomes the SQL Server connection string, so
    ''' "X;Server=s;Database=d" opens "Server=s;Database=d". On success the method returns the
    ''' result of ReloadRedlining. Any other string leaves the control uninitialized and returns
    ''' False. An exception during configuration or opening shows its text in a message box and also
    ''' returns False.
    ''' </summary>
    Public Function Init(ByVal tconnstr As String) As Boolean
        Try
            Me.Connstr = tconnstr
            If tconnstr.Contains(".mdb") = False AndAlso tconnstr.Contains(";") Then
                ' The property service is configured from the application base directory before
                ' the connection object is created.
                ISH.PropertyService.InitializeService(AppDomain.CurrentDomain.BaseDirectory, AppDomain.CurrentDomain.BaseDirectory, "rkvview_config.xml")
                ds = New ISHSqlServerDS
                ds.Name = "Redlining"
                ' IndexOf finds the first semicolon, so only the leading segment is removed; later
                ' semicolons stay part of the SQL Server connection string.
                ds.ConnStr = tconnstr.Substring(tconnstr.IndexOf(";") + 1)
                ds.OpenConnection()
                ' The flag must be set before ReloadRedlining runs, because ReloadRedlining does
                ' nothing while it is False.
                initialized = True
                If ReloadRedlining() Then Return True Else Return False
            End If
            ' Reached for .mdb strings and for strings without a semicolon; an earlier successful
            ' Init is not kept in this case.
            initialized = False
            Return False
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
#Region "DB Stuff"

    ''' <summary>
    ''' Rebuilds all eight context menus, hands seven of them to the tree control and refills the
    ''' tree from the database. Before Init has succeeded it returns True without doing anything.
    ''' Any exception hides the whole control and returns False.
    ''' </summary>
    Public Function ReloadRedlining() As Boolean
        Try
            If initialized Then
                Me.mnuHeaderNode = New ContextMenuStrip

                ' Header node items call MarkElAsSolved and UploadToCloud, which read the tree's
                ' selected node at click time.
                Me.mnuHeaderNode.Items.Add("Markup als erledigt markieren", Nothing, AddressOf MarkElAsSolved)
                Me.mnuHeaderNode.Items.Add("als erledigt markieren und in Cloud bereitstellen", Nothing, AddressOf UploadToCloud)
                Me.mnuLayer = New ContextMenuStrip
                Me.mnuMarkupFolderNode = New ContextMenuStrip
                ' Folder item draws every element of the selected folder through DrawMarkupFolder
                ' and DrawLayer.
                Me.mnuMarkupFolderNode.Items.Add("Alle Markierungen anzeigen", Nothing, AddressOf DrawMarkupFolder)
                Me.mnuMarkupElement = New ContextMenuStrip
                ' Element items zoom to the selected markup or draw it onto the markup layer; both
                ' read uc_Markup.SelectedTreeNode when clicked.
                Me.mnuMarkupElement.Items.Add("Zoom auf Markierung", Nothing, AddressOf Zoom2Element)
                Me.mnuMarkupElement.Items.Add("Markierung zeichnen", Nothing, AddressOf DrawMarkupElement)

                Me.mnuFolderChangeNode = New ContextMenuStrip
                ' Folder change items preview or apply every child of the selected folder in one
                ' transaction each.
                Me.mnuFolderChangeNode.Items.Add("Änderungen anzeigen", Nothing, AddressOf FolderChanged_Mark)
                Me.mnuFolderChangeNode.Items.Add("Änderungen durchführen", Nothing, AddressOf FolderChanged_Execute)

                Me.mnuElementChangeNode = New ContextMenuStrip
                ' Element change items preview or apply the single selected change, or zoom to it.
                Me.mnuElementChangeNode.Items.Add("Änderung anzeigen", Nothing, AddressOf ElementChanged_Mark)
                Me.mnuElementChangeNode.Items.Add("Änderung durchführen", Nothing, AddressOf ElementChanged_Execute)
                Me.mnuElementChangeNode.Items.Add("Zoom auf Element durchführen", Nothing, AddressOf Zoom2Element)

                ' New-item element nodes share the change handlers. ElementChanged_Mark and
                ' ElementChanged_Execute pass the node to DrawChange and ExecuteChange, which
                ' branch on MarkupElementNewItemNode themselves.
                Me.mnuElementNewNode = New ContextMenuStrip
                Me.mnuElementNewNode.Items.Add("Änderung anzeigen", Nothing, AddressOf ElementChanged_Mark)
                Me.mnuElementNewNode.Items.Add("Änderung durchführen", Nothing, AddressOf ElementChanged_Execute)
                Me.mnuElementNewNode.Items.Add("Zoom auf Element durchführen", Nothing, AddressOf Zoom2Element)

                Me.mnuFolderNewNode = New ContextMenuStrip
                ' New-item folders also reuse the change-folder handlers, since DrawChange and
                ' ExecuteChange handle both node kinds per child.
                Me.mnuFolderNewNode.Items.Add("Änderungen anzeigen", Nothing, AddressOf FolderChanged_Mark)
                Me.mnuFolderNewNode.Items.Add("Änderungen durchführen", Nothing, AddressOf FolderChanged_Execute)
                ' The menus are handed to the tree control before BuildTree fills it.
                uc_Markup.HeaderNodeContextMenu = Me.mnuHeaderNode
                uc_Markup.FolderNodeContextMenu = Me.mnuMarkupFolderNode
                uc_Markup.ElementNodeContextMenu = Me.mnuMarkupElement
                uc_Markup.FolderChangeNodeContextMenu = Me.mnuFolderChangeNode
                uc_Markup.ElementChangeNodeContextMenu = Me.mnuElementChangeNode
                uc_Markup.ElementNewItemNodeContextMenu = Me.mnuElementNewNode
                uc_Markup.FolderNewItemContextMenu = Me.mnuFolderNewNode
                uc_Markup.BuildTree(Me.ds, secPol, 0, False)
            End If
            Return True
        Catch ex As Exception
            ' A failed reload hides the panel instead of showing an error.
            Me.Visible = False
            Return False
        End Try
    End Function
    Private Sub cmdReload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReload.Click
        ' The Boolean result is ignored here, so a failure shows only as the hidden control.
        ReloadRedlining()
    End Sub
#End Region
#Region "Tree-Contextmenüs"
    ''' <summary>
    ''' Sets the selected header's state to "REVIEW" in the database. The selection is assigned
    ''' straight to a MarkupHeaderNode variable, so this handler is meant only for header nodes. The
    ''' tree is not reloaded afterwards.
    ''' </summary>
    Private Sub MarkElAsSolved(ByVal sender As Object, ByVal e As Object)

        Dim tHead As MarkupHeaderNode = Me.uc_Markup.SelectedTreeNode
        DBLayer.UpdateHeaderState(Me.ds, tHead.Uid, "REVIEW", 0)
    End Sub
    ''' <summary>
    ''' Publishes the selected header under a fixed name, with the header's description as the
    ''' default text. CloudUpload closes the header and its layers and reloads the tree only after a
    ''' successful upload.
    ''' </summary>
    Private Sub UploadToCloud(ByVal sender As Object, ByVal e As Object)

        Dim tHead As MarkupHeaderNode = Me.uc_Markup.SelectedTreeNode
        CloudUpload(tHead.Uid, "Markup abgeschlossen", tHead.Description)

    End Sub
    ''' <summary>
    ''' Computes a square zoom window for the selected element, change or new-item node and zooms
    ''' the model space view onto it. The drawing is chosen by node type and resolved through
    ''' GetDrawing, and the zoom is skipped if the user declines. The center and edge length come
    ''' from the stored markup geometry, from the live CAD entity found by its hex handle, or from
    ''' the recorded old and new positions, depending on the node kind and the kind of change.
    ''' Errors are logged and shown once in Finally.
    ''' </summary>
    Private Sub Zoom2Element(ByVal sender As Object, ByVal e As Object)
        ' Id of the last message before this action; Finally shows only errors logged after it.
        Dim tmsgID As Long = MessagesLastID(MsgTypes.All)
        Dim dcorner1(2) As Double, dcorner2(2) As Double
        ' Center and size stay at the origin and zero when no branch below sets them.
        Dim zoomcenter As Teigha.Geometry.Point3d = New Teigha.Geometry.Point3d
        Dim zoomSize As Double
        Try
            Dim tDrawNode As ISH.ISH2DEngine.ISHGraphObjects.ISHGBase = Nothing
            Dim tDWG As String = ""
            Dim DWGFound As Boolean
            ' Nodes are matched by type name. A node of any other type leaves tDWG empty, so
            ' GetDrawing asks whether to use the current drawing.
            Select Case uc_Markup.SelectedTreeNode.GetType.Name
                Case GetType(Markup.Core.MarkupElementNode).Name
                    tDWG = CType(uc_Markup.SelectedTreeNode(), Markup.Core.MarkupElementNode).DWGName
                Case GetType(Markup.Core.MarkupElementChangeNode).Name
                    tDWG = CType(uc_Markup.SelectedTreeNode(), Markup.Core.MarkupElementChangeNode).DWGName
                Case GetType(Markup.Core.MarkupElementNewItemNode).Name
                    tDWG = CType(uc_Markup.SelectedTreeNode(), Markup.Core.MarkupElementNewItemNode).DWGName
            End Select
            ' When GetDrawing returns False the whole zoom is skipped. When it opened another
            ' drawing, that drawing is now the active document used below.
            DWGFound = GetDrawing(tDWG)

            If DWGFound Then
                Dim ta As Teigha.DatabaseServices.Transaction = Nothing
                Dim doc As Bricscad.ApplicationServices.Document = Nothing
                Dim ld As Bricscad.ApplicationServices.DocumentLock = Nothing


                ' Plain markup: the window comes from the stored graph object. A graph object that
                ' is neither text, polyline nor circle leaves the center at the origin and the
                ' size at zero.
                If TypeOf (uc_Markup.SelectedTreeNode) Is Markup.Core.MarkupElementNode Then
                    tDrawNode = CType(uc_Markup.SelectedTreeNode(), Markup.Core.MarkupElementNode).Base
                    If TypeOf (tDrawNode) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGText Then
                        Dim tText As ISH.ISH2DEngine.ISHGraphObjects.ISHGText = CType(tDrawNode, ISH.ISH2DEngine.ISHGraphObjects.ISHGText)
                        zoomcenter = New Teigha.Geometry.Point3d(tText.X, tText.Y, tText.Z)
                        ' Text uses ten times its CAD height with no minimum, so text of height
                        ' 2.5 gives a 25 unit window.
                        zoomSize = tText.CadHeight * 10
                    ElseIf TypeOf (tDrawNode) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGPolyLine Then
                        Dim tPol As ISH.ISH2DEngine.ISHGraphObjects.ISHGPolyLine = CType(tDrawNode, ISH.ISH2DEngine.ISHGraphObjects.ISHGPolyLine)
                        ' Extends returns two corner points. The center is their midpoint, and the
                        ' window is five times their distance, raised to at least the
                        ' us_MinZoomSize setting. Corners (0,0) and (30,40) give center (15,20)
                        ' and size 250.
                        zoomcenter = New Teigha.Geometry.Point3d((tPol.Extends()(0).X + tPol.Extends()(1).X) / 2, (tPol.Extends()(0).Y + tPol.Extends()(1).Y) / 2, 0)
                        zoomSize = ISH.ISHGeometrics.mMath.GetDist2d(tPol.Extends()(0), tPol.Extends()(1)) * 5
                        If zoomSize < My.Settings.us_MinZoomSize Then zoomSize = My.Settings.us_MinZoomSize
                    ElseIf TypeOf (tDrawNode) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGCircle Then
                        Dim tCirc As ISH.ISH2DEngine.ISHGraphObjects.ISHGCircle = CType(tDrawNode, ISH.ISH2DEngine.ISHGraphObjects.ISHGCircle)
                        zoomcenter = New Teigha.Geometry.Point3d(tCirc.X, tCirc.Y, 0)
                        ' Circle: four radii, so radius 10 gives 40, again raised to at least
                        ' us_MinZoomSize.
                        zoomSize = tCirc.Radius * 4
                        If zoomSize < My.Settings.us_MinZoomSize Then zoomSize = My.Settings.us_MinZoomSize
                    End If
                ElseIf TypeOf (uc_Markup.SelectedTreeNode) Is Markup.Core.MarkupElementChangeNode Then
                    Dim tchg As Markup.Core.MarkupElementChangeNode = CType(uc_Markup.SelectedTreeNode(), Markup.Core.MarkupElementChangeNode)
                    ' A non-empty property name marks an attribute value change. The window is
                    ' fitted to the live entity found by its handle in the active drawing.
                    If tchg.ChangedData.PropertyName <> String.Empty Then


                        ta = Nothing
                        doc = Nothing
                        ld = Nothing
                        Dim tID As Teigha.DatabaseServices.ObjectId

                        Dim success As Boolean = False
                        Try
                            ' The active document is read again here, because GetDrawing may have
                            ' switched it.
                            doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
                            ta = doc.Database.TransactionManager.StartTransaction()
                            ld = doc.LockDocument
                            Try
                                ' The stored handle is a hex string; prefixing "&h" lets CLng
                                ' parse it, so "2A" becomes 42. A handle that cannot be parsed or
                                ' resolved only clears success and leaves center and size
                                ' unchanged.
                                tID = doc.Database.GetObjectId(False, New Teigha.DatabaseServices.Handle(CLng("&h" & tchg.ChangedData.GraphObject.AcadHandle)), 0)
                                success = True
                            Catch ex As Exception
                                success = False
                            End Try

                            If success Then
                                Try
                                    ' The entity is also made the implied selection so it is
                                    ' highlighted. A failure there is ignored and the zoom still
                                    ' goes on.
                                    doc.Editor.SetImpliedSelection(New Teigha.DatabaseServices.ObjectId() {tID})
                                Catch ex As Exception

                                End Try

                                ' Opened for read only; the entity is needed just for its
                                ' geometric extents.
                                Dim tEntity As Teigha.DatabaseServices.Entity = ta.GetObject(tID, Teigha.DatabaseServices.OpenMode.ForRead)
                                ' Block references get four times their extents diagonal, other
                                ' entities twice. A block whose extents run from (0,0) to (3,4)
                                ' gives size 20, centered at (1.5,2).
                                If TypeOf (tEntity) Is Teigha.DatabaseServices.BlockReference Then
                                    Dim tBref As Teigha.DatabaseServices.BlockReference = tEntity
                                    If (Not tBref Is Nothing) AndAlso TypeOf (tBref) Is Teigha.DatabaseServices.BlockReference Then
                                        Dim pMin, pMax As Teigha.Geometry.Point3d
                                        pMin = tBref.GeometricExtents.MinPoint
                                        pMax = tBref.GeometricExtents.MaxPoint

                                        zoomSize = ISH.ISHGeometrics.mMath.GetDist2d(pMin, pMax) * 4
                                        zoomcenter = New Teigha.Geometry.Point3d((pMin.X + pMax.X) / 2, (pMin.Y + pMax.Y) / 2, 0)
                                    End If
                                Else
                                    Dim pMin, pMax As Teigha.Geometry.Point3d
                                    pMin = tEntity.GeometricExtents.MinPoint
                                    pMax = tEntity.GeometricExtents.MaxPoint
                                    ' Non-block entities get only twice their diagonal, so lines
                                    ' and texts fill more of the view than blocks do.
                                    zoomSize = ISH.ISHGeometrics.mMath.GetDist2d(pMin, pMax) * 2
                                    zoomcenter = New Teigha.Geometry.Point3d((pMin.X + pMax.X) / 2, (pMin.Y + pMax.Y) / 2, 0)
                                End If

                            End If


                            ' The transaction only reads, so it is disposed without commit and the
                            ' document lock is released.
                            ta.Dispose()
                            ld.Dispose()
                        Catch ex As Exception
                            If Not ta Is Nothing Then ta.Dispose()
                            If Not ld Is Nothing Then ld.Dispose()
                        End Try
                    Else
                        'Block-Membervorgang, hier den Rahmen auf das Block-Member heranzoomen
                        If TypeOf (tchg.ChangedData.GraphObject) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGAttribute Then
                            Try
                                doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
                                ta = doc.Database.TransactionManager.StartTransaction()
                                ld = doc.LockDocument

                                Dim attref As Teigha.DatabaseServices.AttributeReference = CType(ta.GetObject(doc.Database.GetObjectId(False, New Teigha.DatabaseServices.Handle(CLng("&h" & tchg.ChangedData.GraphObject.AcadHandle)), 0), Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.AttributeReference)
                                Dim bref As Teigha.DatabaseServices.BlockReference = CType(ta.GetObject(attref.OwnerId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockReference)
                                If (Not bref Is Nothing) AndAlso TypeOf (bref) Is Teigha.DatabaseServices.BlockReference Then
                                    ' Unchanged rotation means the attribute was moved. Old and
                                    ' new positions are relative to the block, so the center is
                                    ' the block position plus their midpoint. A block at (100,50)
                                    ' with old (2,0) and new (6,0) gives center (104,50) and size
                                    ' 8, twice the distance moved.
                                    If tchg.ChangedData.NewRotation = tchg.ChangedData.OldRotation Then

                                        Dim pMin, pMax As Teigha.Geometry.Point3d
                                        pMin = bref.GeometricExtents.MinPoint
                                        pMax = bref.GeometricExtents.MaxPoint
                                        zoomSize = ISH.ISHGeometrics.mMath.GetDist2d(tchg.ChangedData.OldPosition, tchg.ChangedData.NewPosition) * 2
                                        Dim cenX As Double, cenY As Double
                                        cenX = (bref.Position.X + tchg.ChangedData.OldPosition.X + (bref.Position.X + tchg.ChangedData.NewPosition.X)) / 2
                                        cenY = (bref.Position.Y + tchg.ChangedData.OldPosition.Y + (bref.Position.Y + tchg.ChangedData.NewPosition.Y)) / 2
                                        zoomcenter = New Teigha.Geometry.Point3d(cenX, cenY, 0)

                                    Else
                                        ' A rotation change centers on the block's insertion point
                                        ' and uses five times the block extents diagonal.
                                        Dim pMin, pMax As Teigha.Geometry.Point3d
                                        pMin = bref.GeometricExtents.MinPoint
                                        pMax = bref.GeometricExtents.MaxPoint
                                        Dim cenX As Double, cenY As Double
                                        cenX = bref.Position.X
                                        cenY = bref.Position.Y
                                        zoomcenter = New Teigha.Geometry.Point3d(cenX, cenY, 0)
                                        zoomSize = ISH.ISHGeometrics.mMath.GetDist2d(pMin, pMax) * 5
                                    End If
                                End If

                            Catch ex As Exception
                            Finally
                                ' The transaction is disposed uncommitted here as well. Errors in
                                ' this branch are swallowed, leaving whatever center and size were
                                ' set before the failure.
                                If Not ta Is Nothing Then ta.Dispose()
                                If Not ld Is Nothing Then ld.Dispose()


                            End Try

                        Else
                            ' Other moved objects: the window is centered between the old and new
                            ' positions and is five times their distance. An object that did not
                            ' move gets size 10 instead of zero.
                            If Not tchg.ChangedData.OldPosition Is Nothing Then
                                Dim pOP As Teigha.Geometry.Point2d = ISH.ISHGeometrics.mMath.ISHPnt2P2D(tchg.ChangedData.OldPosition)
                                Dim pNP As Teigha.Geometry.Point2d = ISH.ISHGeometrics.mMath.ISHPnt2P2D(tchg.ChangedData.NewPosition)

                                zoomSize = ISH.ISHGeometrics.mMath.GetDist2d(pNP, pOP) * 5
                                If zoomSize = 0 Then zoomSize = 10
                                zoomcenter = New Teigha.Geometry.Point3d((pOP.X + pNP.X) / 2, (pOP.Y + pNP.Y) / 2, 0)
                            Else
                                ' Without an old position, the graph object itself is read as an
                                ' ISHPoint and a fixed size of 5 is used.
                                Dim cenP As New Teigha.Geometry.Point2d(
                              CType(tchg.ChangedData.GraphObject, ISH.ISHGeometrics.ISHPoint).X,
                              CType(tchg.ChangedData.GraphObject, ISH.ISHGeometrics.ISHPoint).Y)
                                zoomSize = 5
                                If zoomSize = 0 Then zoomSize = 10
                                zoomcenter = New Teigha.Geometry.Point3d(cenP.X, cenP.Y, 0)
                            End If
                        End If
                    End If
                ElseIf TypeOf (uc_Markup.SelectedTreeNode) Is Markup.Core.MarkupElementNewItemNode Then
                    Dim tNew As Markup.Core.MarkupElementNewItemNode = CType(uc_Markup.SelectedTreeNode(), Markup.Core.MarkupElementNewItemNode)
                    Dim tChangedData As Markup.Core.MarkupNewItem = tNew.ChangedData
                    ' New items use five times the diagonal of their definition extents, centered
                    ' on the insert position of the new graph object.
                    zoomSize = ISH.ISHGeometrics.mMath.GetDist2d(tChangedData.Definition.Extents(0), tChangedData.Definition.Extents(1)) * 5
                    zoomcenter = New Teigha.Geometry.Point3d(tChangedData.GraphObject.X, tChangedData.GraphObject.Y, 0)

                End If

                ' The COM document of the active drawing is needed to switch layouts.
                Dim acaddoc As BricscadApp.AcadDocument = ISH.ISHAcadConn.AcadVersionSpecific.getAcadDocCOM(Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument, True)
                ' ZoomWindow works on the active layout, so the model layout is activated first.
                If acaddoc.ActiveLayout.Name <> "Model" Then acaddoc.ActiveLayout = acaddoc.Layouts.Item("Model")
                ' The window is a square of edge zoomSize around the center. Center (100,200) with
                ' size 40 gives corners (80,180) and (120,220); the Z entries stay zero.
                dcorner1(0) = zoomcenter.X - zoomSize / 2
                dcorner1(1) = zoomcenter.Y - zoomSize / 2
                dcorner2(0) = zoomcenter.X + zoomSize / 2
                dcorner2(1) = zoomcenter.Y + zoomSize / 2
                Dim ocad As BricscadApp.AcadApplication = Bricscad.ApplicationServices.Application.AcadApplication
                ocad.ZoomWindow(dcorner1, dcorner2)
            End If

        Catch ex As Exception
            ' Errors from any branch above end up in the message log and are shown by Finally.
            ISH.ISHTools.ISHMessaging.MessageAdd("Fehler beim Zoomen auf Objekt", "Zoom2Element", ex, MsgTypes.All, False, Nothing)
        Finally
            ' The window opens only when an error was logged after tmsgID, including errors added
            ' without an exception.
            If ISH.ISHTools.ISHMessaging.MessagesErrOccured(tmsgID) Then
                ISH.ISHTools.ISHMessaging.MessagesShow(tmsgID, MsgTypes.All, Nothing, False, False, False)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Decides whether a markup can be shown, and makes its drawing active. An empty name or a
    ''' missing file asks whether to use the current drawing instead. An existing file that is not
    ''' the active document asks whether to open it and makes it active. A name equal to the active
    ''' document's name, compared case-insensitively, is accepted without asking. The result is True
    ''' only when drawing should go on, and any exception returns False.
    ''' </summary>
    Private Function GetDrawing(ByVal dwgname As String) As Boolean
        Try
            ' The result starts as False, so an exception thrown before a branch assigns it
            ' returns False.
            GetDrawing = False
            If dwgname = String.Empty Then
                If MsgBox("Zu diesem Markup ist keine Zeichnung definiert." & vbNewLine & _
                         "Möchten Sie es in der aktuellen Zeichnung anzeigen?", MsgBoxStyle.YesNo, "Keine Zeichnung definiert") = MsgBoxResult.No Then
                    GetDrawing = False
                Else
                    GetDrawing = True
                End If
            ElseIf dwgname <> String.Empty AndAlso Not IO.File.Exists(dwgname) Then
                If MsgBox("Die Zeichnung zu diesem Markup kann nicht gefunden werden." & vbNewLine & _
                         "Möchten Sie es in der aktuellen Zeichnung anzeigen?" & vbNewLine & vbNewLine & dwgname, MsgBoxStyle.YesNo, "Zeichnung nicht gefunden") = MsgBoxResult.No Then
                    GetDrawing = False
                Else
                    GetDrawing = True
                End If
            ElseIf dwgname <> String.Empty AndAlso IO.File.Exists(dwgname) AndAlso dwgname.ToLower <> Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Name.ToLower Then
                If MsgBox("Dieses Markup verweist auf eine andere Zeichnung." & vbNewLine & dwgname & vbNewLine & "Möchten Sie diese öffnen?", MsgBoxStyle.YesNo, "Zeichnung öffnen?") = MsgBoxResult.No Then
                    GetDrawing = False
                Else
                    ' The opened document is set as the active one so that callers reading
                    ' MdiActiveDocument afterwards work on it.
                    Dim tdoc As Bricscad.ApplicationServices.Document = ISH.ISHAcadConn.AcadVersionSpecific.openAcadDocument(ISH.ISHAcadConn.ISHAcConn.AcadDocCOLL, dwgname, False)
                    Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument = tdoc
                    GetDrawing = True
                End If
            ElseIf Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Name.ToLower = dwgname.ToLower Then
                GetDrawing = True
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Draws all markups of the selected folder. The drawing name is read from the first child; an
    ''' empty folder or a first child that is not an element node leaves the name empty, so
    ''' GetDrawing asks the user. All errors are swallowed without a message.
    ''' </summary>
    Private Sub DrawMarkupFolder(ByVal sender As Object, ByVal e As Object)
        Try
            Dim folder As MarkupFolderNode = Me.uc_Markup.SelectedTreeNode
            Dim DWGFound As Boolean = True
            Dim dwgname As String = ""
            Try
                dwgname = CType(folder.Nodes(0), Markup.Core.MarkupElementNode).DWGName
            Catch ex As Exception

            End Try
            DWGFound = GetDrawing(dwgname)

            ' DrawLayer draws every child in one transaction.
            If DWGFound Then DrawLayer(folder)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same flow for a single element node, using DrawMarkup. Errors, including a selection that is
    ''' not an element node, are swallowed without a message.
    ''' </summary>
    Private Sub DrawMarkupElement(ByVal sender As Object, ByVal e As Object)
        Try
            Dim MElement As MarkupElementNode = uc_Markup.SelectedTreeNode
            Dim DWGFound As Boolean = True
            Dim dwgname As String = ""
            Try
                dwgname = MElement.DWGName
            Catch ex As Exception

            End Try

            DWGFound = GetDrawing(dwgname)
            If DWGFound Then DrawMarkup(MElement)
        Catch ex As Exception

        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Previews the selected change or new item on the change layer without altering the drawing's
    ''' own entities. The transaction is started, the markup layers unlocked and relocked, and the
    ''' transaction committed even when GetDrawing returned False; only DrawChange is skipped in
    ''' that case. On an exception the transaction is disposed without commit, so nothing from this
    ''' call stays in the drawing.
    ''' </summary>
    Private Sub ElementChanged_Mark(ByVal sender As Object, ByVal e As Object)
        Dim ta As Teigha.DatabaseServices.Transaction = Nothing
        Dim doc As Bricscad.ApplicationServices.Document = Nothing
        Dim ld As Bricscad.ApplicationServices.DocumentLock = Nothing
        ' Messages logged after this id are shown together in Finally, so one window lists every
        ' error of this action, including those DrawChange logs without throwing.
        Dim lastID As Long = MessagesLastID(MsgTypes.All)
        Try
            Dim tnode As MarkupBaseNode = uc_Markup.SelectedTreeNode
            Dim DWGFound As Boolean = False
            Dim dwgname As String = ""
            Try
                ' A failure while reading the name is swallowed and leaves it empty, which makes
                ' GetDrawing ask the user.
                Select Case uc_Markup.SelectedTreeNode.GetType.Name
                    Case GetType(Markup.Core.MarkupElementNode).Name
                        dwgname = CType(uc_Markup.SelectedTreeNode(), Markup.Core.MarkupElementNode).DWGName
                    Case GetType(Markup.Core.MarkupElementChangeNode).Name
                        dwgname = CType(uc_Markup.SelectedTreeNode(), Markup.Core.MarkupElementChangeNode).DWGName
                    Case GetType(Markup.Core.MarkupElementNewItemNode).Name
                        dwgname = CType(uc_Markup.SelectedTreeNode(), Markup.Core.MarkupElementNewItemNode).DWGName
                End Select
            Catch ex As Exception

            End Try

            DWGFound = GetDrawing(dwgname)

            ' GetDrawing may have switched the active document, so the document is read only after
            ' that call.
            doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            ta = doc.Database.TransactionManager.StartTransaction()
            ld = doc.LockDocument
            ' Markup layers stay locked between actions. They are unlocked in the same transaction
            ' for the drawing step and locked again before the commit.
            unlockMarkupLayer(doc, ta)
            If DWGFound Then DrawChange(doc, ta, tnode)
            lockMarkupLayer(doc, ta)
            ta.Commit()
            ld.Dispose()
        Catch ex As Exception
            ISH.ISHTools.ISHMessaging.MessageAdd("Fehler beim Darstellen von Änderungen", "ElementChanged_Mark", ex, MsgTypes.All, False, Nothing)
            If Not ta Is Nothing Then ta.Dispose()
            If Not ld Is Nothing Then ld.Dispose()
            ta = Nothing
        Finally
            If ISH.ISHTools.ISHMessaging.MessagesErrOccured(lastID) Then
                ISH.ISHTools.ISHMessaging.MessagesShow(lastID, MsgTypes.All, Nothing, False, False, False)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Applies the selected change to the real drawing entities through ExecuteChange and commits
    ''' it. ExecuteChange catches its own errors, so whatever part was applied before a failure is
    ''' still committed, and the message window shows what failed.
    ''' </summary>
    Private Sub ElementChanged_Execute(ByVal sender As Object, ByVal e As Object)
        Dim ta As Teigha.DatabaseServices.Transaction = Nothing
        Dim doc As Bricscad.ApplicationServices.Document = Nothing
        Dim ld As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim lastID As Long = MessagesLastID(MsgTypes.All)
        Try
            Dim tnode As MarkupBaseNode = uc_Markup.SelectedTreeNode
            Dim DWGFound As Boolean = True
            Dim dwgname As String = ""
            Try
                Select Case uc_Markup.SelectedTreeNode.GetType.Name
                    Case GetType(Markup.Core.MarkupElementNode).Name
                        dwgname = CType(uc_Markup.SelectedTreeNode(), Markup.Core.MarkupElementNode).DWGName
                    Case GetType(Markup.Core.MarkupElementChangeNode).Name
                        dwgname = CType(uc_Markup.SelectedTreeNode(), Markup.Core.MarkupElementChangeNode).DWGName
                    Case GetType(Markup.Core.MarkupElementNewItemNode).Name
                        dwgname = CType(uc_Markup.SelectedTreeNode(), Markup.Core.MarkupElementNewItemNode).DWGName
                End Select
            Catch ex As Exception

            End Try

            ' DWGFound starts as True, but this call decides it; a declined drawing still runs the
            ' unlock, relock and commit.
            DWGFound = GetDrawing(dwgname)
            doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument

            ta = doc.Database.TransactionManager.StartTransaction()
            ld = doc.LockDocument
            unlockMarkupLayer(doc, ta)
            If DWGFound Then ExecuteChange(doc, ta, tnode)
            lockMarkupLayer(doc, ta)
            ta.Commit()
            ld.Dispose()
        Catch ex As Exception
            ISH.ISHTools.ISHMessaging.MessageAdd("Es ist ein Fehler beim ausführen der Änderungen aufgetreten", "ElementChanged_Execute", ex, MsgTypes.All, False, Nothing)
            If Not ta Is Nothing Then ta.Dispose()
            If Not ld Is Nothing Then ld.Dispose()
            ta = Nothing
        Finally
            If ISH.ISHTools.ISHMessaging.MessagesErrOccured(lastID) Then
                ISH.ISHTools.ISHMessaging.MessagesShow(lastID, MsgTypes.All, Nothing, False, False, False)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Preview for a new-item node, using the same sequence as ElementChanged_Mark but reading the
    ''' drawing name from the node directly.
    ''' </summary>
    Private Sub ElementNew_Mark(ByVal sender As Object, ByVal e As Object)
        Dim ta As Teigha.DatabaseServices.Transaction = Nothing
        Dim doc As Bricscad.ApplicationServices.Document = Nothing
        Dim ld As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim lastID As Long = MessagesLastID(MsgTypes.All)
        Try
            Dim tnode As Markup.Core.MarkupElementNewItemNode = uc_Markup.SelectedTreeNode
            Dim DWGFound As Boolean = False
            Dim dwgname As String = ""
            Try
                dwgname = tnode.DWGName
            Catch ex As Exception

            End Try
            DWGFound = GetDrawing(dwgname)

            doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            ta = doc.Database.TransactionManager.StartTransaction()
            ld = doc.LockDocument
            unlockMarkupLayer(doc, ta)
            If DWGFound Then DrawChange(doc, ta, tnode)
            lockMarkupLayer(doc, ta)
            ta.Commit()
            ld.Dispose()
        Catch ex As Exception
            ISH.ISHTools.ISHMessaging.MessageAdd("Fehler beim Darstellen von Änderungen", "ElementChanged_Mark", ex, MsgTypes.All, False, Nothing)
            If Not ta Is Nothing Then ta.Dispose()
            If Not ld Is Nothing Then ld.Dispose()
            ta = Nothing
        Finally
            If ISH.ISHTools.ISHMessaging.MessagesErrOccured(lastID) Then
                ISH.ISHTools.ISHMessaging.MessagesShow(lastID, MsgTypes.All, Nothing, False, False, False)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Same sequence as ElementChanged_Execute, with the drawing name read from the node directly.
    ''' </summary>
    Private Sub ElementNew_Execute(ByVal sender As Object, ByVal e As Object)
        Dim ta As Teigha.DatabaseServices.Transaction = Nothing
        Dim doc As Bricscad.ApplicationServices.Document = Nothing
        Dim ld As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim lastID As Long = MessagesLastID(MsgTypes.All)
        Try
            Dim tnode As Markup.Core.MarkupElementChangeNode = uc_Markup.SelectedTreeNode
            Dim DWGFound As Boolean = True
            Dim dwgname As String = ""
            Try
                dwgname = tnode.DWGName
            Catch ex As Exception

            End Try
            DWGFound = GetDrawing(dwgname)

            doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            ta = doc.Database.TransactionManager.StartTransaction()
            ld = doc.LockDocument
            unlockMarkupLayer(doc, ta)
            If DWGFound Then ExecuteChange(doc, ta, tnode)
            lockMarkupLayer(doc, ta)
            ta.Commit()
            ld.Dispose()
        Catch ex As Exception
            ISH.ISHTools.ISHMessaging.MessageAdd("Es ist ein Fehler beim ausführen der Änderungen aufgetreten", "ElementChanged_Execute", ex, MsgTypes.All, False, Nothing)
            If Not ta Is Nothing Then ta.Dispose()
            If Not ld Is Nothing Then ld.Dispose()
            ta = Nothing
        Finally
            If ISH.ISHTools.ISHMessaging.MessagesErrOccured(lastID) Then
                ISH.ISHTools.ISHMessaging.MessagesShow(lastID, MsgTypes.All, Nothing, False, False, False)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Previews every child of the selected folder in one transaction. The drawing name comes from
    ''' the first child: a change node is read as such, and anything else is cast to a new-item
    ''' node. A failed cast or an empty folder leaves the name empty.
    ''' </summary>
    Private Sub FolderChanged_Mark(ByVal sender As Object, ByVal e As Object)
        Dim ta As Teigha.DatabaseServices.Transaction = Nothing
        Dim doc As Bricscad.ApplicationServices.Document = Nothing
        Dim ld As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim lastID As Long = MessagesLastID(MsgTypes.All)
        Try
            Dim tfolder As MarkupFolderNode = uc_Markup.SelectedTreeNode
            Dim DWGFound As Boolean = True
            Dim dwgname As String = ""
            Try
                If TypeOf (tfolder.Nodes(0)) Is Markup.Core.MarkupElementChangeNode Then
                    dwgname = CType(tfolder.Nodes(0), Markup.Core.MarkupElementChangeNode).DWGName
                Else
                    dwgname = CType(tfolder.Nodes(0), Markup.Core.MarkupElementNewItemNode).DWGName
                End If
            Catch ex As Exception

            End Try
            DWGFound = GetDrawing(dwgname)

            doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            ta = doc.Database.TransactionManager.StartTransaction()
            ld = doc.LockDocument
            unlockMarkupLayer(doc, ta)
            If DWGFound Then
                ' Each child is drawn on its own. DrawChange catches its own errors, so one
                ' failing child does not stop the others and the rest is still committed.
                For Each tMarkupNode As MarkupBaseNode In tfolder.Nodes()
                    DrawChange(doc, ta, tMarkupNode)
                Next
            End If
            lockMarkupLayer(doc, ta)
            ta.Commit()
            ld.Dispose()
        Catch ex As Exception
            ISH.ISHTools.ISHMessaging.MessageAdd("Fehler beim Darstellen von Änderungen", "ElementChanged_Mark", ex, MsgTypes.All, False, Nothing)
            If Not ta Is Nothing Then ta.Dispose()
            If Not ld Is Nothing Then ld.Dispose()
            ta = Nothing
        Finally
            If ISH.ISHTools.ISHMessaging.MessagesErrOccured(lastID) Then
                ISH.ISHTools.ISHMessaging.MessagesShow(lastID, MsgTypes.All, Nothing, False, False, False)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Applies every change of the selected folder in one committed transaction. When reading the
    ''' drawing name, the first child may here also be a plain element node.
    ''' </summary>
    Private Sub FolderChanged_Execute(ByVal sender As Object, ByVal e As Object)
        Dim ta As Teigha.DatabaseServices.Transaction = Nothing
        Dim doc As Bricscad.ApplicationServices.Document = Nothing
        Dim ld As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim lastID As Long = MessagesLastID(MsgTypes.All)
        Try
            Dim tfolder As MarkupFolderNode = uc_Markup.SelectedTreeNode
            Dim DWGFound As Boolean = True
            Dim dwgname As String = ""
            Try
                Select Case tfolder.Nodes(0).GetType.Name
                    Case GetType(Markup.Core.MarkupElementNode).Name
                        dwgname = CType(tfolder.Nodes(0), Markup.Core.MarkupElementNode).DWGName
                    Case GetType(Markup.Core.MarkupElementChangeNode).Name
                        dwgname = CType(tfolder.Nodes(0), Markup.Core.MarkupElementChangeNode).DWGName
                    Case GetType(Markup.Core.MarkupElementNewItemNode).Name
                        dwgname = CType(tfolder.Nodes(0), Markup.Core.MarkupElementNewItemNode).DWGName
                End Select
            Catch ex As Exception

            End Try
            DWGFound = GetDrawing(dwgname)

            doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            ta = doc.Database.TransactionManager.StartTransaction()
            ld = doc.LockDocument
            unlockMarkupLayer(doc, ta)
            If DWGFound Then
                ' Children are applied in tree order. Because ExecuteChange catches its own
                ' errors, a failing child is logged and the loop continues.
                For Each tMarkupNode As MarkupBaseNode In tfolder.Nodes()
                    ExecuteChange(doc, ta, tMarkupNode)
                Next
            End If
            lockMarkupLayer(doc, ta)
            ta.Commit()
            ld.Dispose()
        Catch ex As Exception
            ISH.ISHTools.ISHMessaging.MessageAdd("Fehler beim Darstellen von Änderungen", "ElementChanged_Mark", ex, MsgTypes.All, False, Nothing)
            If Not ta Is Nothing Then ta.Dispose()
            If Not ld Is Nothing Then ld.Dispose()
            ta = Nothing
        Finally
            If ISH.ISHTools.ISHMessaging.MessagesErrOccured(lastID) Then
                ISH.ISHTools.ISHMessaging.MessagesShow(lastID, MsgTypes.All, Nothing, False, False, False)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Applies one change node to the entities of the active drawing inside the caller's
    ''' transaction. A change node can carry a move or a delete, then a rotation, then an attribute
    ''' value change, each handled in its own step. A new-item node instead inserts a block from the
    ''' template folder with its layer, attribute layout and values. Entities are found by their hex
    ''' handle strings. Exceptions are logged and not rethrown, so the caller commits whatever was
    ''' applied up to the failure.
    ''' </summary>
    Private Sub ExecuteChange(ByVal doc As Bricscad.ApplicationServices.Document, ByVal ta As Teigha.DatabaseServices.Transaction,
                              ByVal tnode As MarkupBaseNode)
        Try
            ' Model space is opened for write because new-item blocks are appended to it.
            Dim btr As Teigha.DatabaseServices.BlockTableRecord = ISH.ISHAcadConn.ISHAcTools.getModelSpace(ta, doc.Database(), Teigha.DatabaseServices.OpenMode.ForWrite)
            If TypeOf (tnode) Is Markup.Core.MarkupElementChangeNode Then
                Dim tChg As Markup.Core.MarkupElementChangeNode = CType(tnode, Markup.Core.MarkupElementChangeNode)
                If tChg.ChangedData.NewPosition IsNot Nothing Then
                    ' Block references and icons are moved by the vector from their current
                    ' position to the new position, so the target is absolute. Position (10,10)
                    ' with new position (12,15) moves by (2,5), and applying it again moves by
                    ' zero.
                    If TypeOf (tChg.ChangedData.GraphObject) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGGroupInstance OrElse TypeOf (tChg.ChangedData.GraphObject) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGIcon Then
                        Dim tChangeEntity As Teigha.DatabaseServices.Entity = ta.GetObject(doc.Database.GetObjectId(False, New Teigha.DatabaseServices.Handle(CLng("&h" & tChg.ChangedData.GraphObject.AcadHandle)), 0), Teigha.DatabaseServices.OpenMode.ForWrite)
                        Dim tChangeBRef As Teigha.DatabaseServices.BlockReference = tChangeEntity
                        If (Not tChangeBRef Is Nothing) AndAlso TypeOf (tChangeBRef) Is Teigha.DatabaseServices.BlockReference Then
                            Dim NewPos As Teigha.Geometry.Point3d = ISH.ISHGeometrics.mMath.ISHPnt2P3D(tChg.ChangedData.NewPosition)
                            Dim Pointdifference As New Teigha.Geometry.Vector3d(NewPos.X - tChangeBRef.Position.X, NewPos.Y - tChangeBRef.Position.Y, 0)
                            Dim matDispl As Teigha.Geometry.Matrix3d = Teigha.Geometry.Matrix3d.Displacement(Pointdifference)
                            tChangeBRef.TransformBy(matDispl)
                        End If
                    ElseIf TypeOf (tChg.ChangedData.GraphObject) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGAttribute Then
                        Dim AttRef As Teigha.DatabaseServices.AttributeReference = CType(ta.GetObject(doc.Database.GetObjectId(False, New Teigha.DatabaseServices.Handle(CLng("&h" & tChg.ChangedData.GraphObject.AcadHandle)), 0), Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.AttributeReference)
                        Dim bref As Teigha.DatabaseServices.BlockReference = CType(ta.GetObject(AttRef.OwnerId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockReference)
                        If (Not bref Is Nothing) AndAlso TypeOf (bref) Is Teigha.DatabaseServices.BlockReference Then
                            Dim Pointdifference As New Teigha.Geometry.Vector3d(tChg.ChangedData.NewPosition.X - tChg.ChangedData.OldPosition.X, tChg.ChangedData.NewPosition.Y - tChg.ChangedData.OldPosition.Y, 0)
                            Dim matDispl As Teigha.Geometry.Matrix3d = Teigha.Geometry.Matrix3d.Displacement(Pointdifference)
                            AttRef.TransformBy(matDispl)

                        End If
                    End If
                ElseIf tChg.ChangedData.IsDeleted Then
                    Dim tEraseEntity As Teigha.DatabaseServices.Entity = ta.GetObject(doc.Database.GetObjectId(False, New Teigha.DatabaseServices.Handle(CLng("&h" & tChg.ChangedData.GraphObject.AcadHandle)), 0), Teigha.DatabaseServices.OpenMode.ForWrite)
                    tEraseEntity.Erase()
                End If

                ' Rotation is applied as new minus old degrees, converted to radians. Group
                ' instances turn around their block position and attributes around their own
                ' position; old 30 and new 75 turn by 45 degrees.
                If tChg.ChangedData.NewRotation <> tChg.ChangedData.OldRotation Then
                    If TypeOf (tChg.ChangedData.GraphObject) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGGroupInstance Then
                        Dim tChangeEntity As Teigha.DatabaseServices.Entity = ta.GetObject(doc.Database.GetObjectId(False, New Teigha.DatabaseServices.Handle(CLng("&h" & tChg.ChangedData.GraphObject.AcadHandle)), 0), Teigha.DatabaseServices.OpenMode.ForWrite)
                        Dim tChangeBRef As Teigha.DatabaseServices.BlockReference = tChangeEntity
                        If (Not tChangeBRef Is Nothing) AndAlso TypeOf (tChangeBRef) Is Teigha.DatabaseServices.BlockReference Then
                            Dim RotationDiff As Teigha.Geometry.Matrix3d = Teigha.Geometry.Matrix3d.Rotation((tChg.ChangedData.NewRotation - tChg.ChangedData.OldRotation) / 180 * Math.PI, New Teigha.Geometry.Vector3d(0, 0, 1), tChangeBRef.Position)
                            tChangeBRef.TransformBy(RotationDiff)
                        End If
                    ElseIf TypeOf (tChg.ChangedData.GraphObject) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGAttribute Then
                        Dim AttRef As Teigha.DatabaseServices.AttributeReference = CType(ta.GetObject(doc.Database.GetObjectId(False, New Teigha.DatabaseServices.Handle(CLng("&h" & tChg.ChangedData.GraphObject.AcadHandle)), 0), Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.AttributeReference)
                        Dim bref As Teigha.DatabaseServices.BlockReference = CType(ta.GetObject(AttRef.OwnerId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockReference)
                        If (Not bref Is Nothing) AndAlso TypeOf (bref) Is Teigha.DatabaseServices.BlockReference Then
                            Dim RotationDiff As Teigha.Geometry.Matrix3d = Teigha.Geometry.Matrix3d.Rotation((tChg.ChangedData.NewRotation - tChg.ChangedData.OldRotation) / 180 * Math.PI, New Teigha.Geometry.Vector3d(0, 0, 1), AttRef.Position)
                            AttRef.TransformBy(RotationDiff)
                        End If
                    End If
                End If


                ' Attribute value change: group instances and objects without a block handle are
                ' looked up by their own handle, all others by the handle of the block they belong
                ' to.
                If tChg.ChangedData.PropertyName <> String.Empty Then
                    Dim tBlock As Teigha.DatabaseServices.Entity
                    If TypeOf (tChg.ChangedData.GraphObject) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGGroupInstance OrElse tChg.ChangedData.GraphObject.AcadBlockHandle Is Nothing Then
                        tBlock = ta.GetObject(doc.Database.GetObjectId(False, New Teigha.DatabaseServices.Handle(CLng("&h" & tChg.ChangedData.GraphObject.AcadHandle)), 0), Teigha.DatabaseServices.OpenMode.ForWrite)
                    Else
                        tBlock = ta.GetObject(doc.Database.GetObjectId(False, New Teigha.DatabaseServices.Handle(CLng("&h" & tChg.ChangedData.GraphObject.AcadBlockHandle)), 0), Teigha.DatabaseServices.OpenMode.ForWrite)
                    End If

                    Dim tBref As Teigha.DatabaseServices.BlockReference = tBlock
                    If (Not tBref Is Nothing) AndAlso TypeOf (tBref) Is Teigha.DatabaseServices.BlockReference Then
                        ' The attribute is found by the property name as its tag among the block's
                        ' attribute references.
                        Dim AttRef As Teigha.DatabaseServices.AttributeReference = ISH.ISHAcadConn.ISHAcTools.BlockRefGetAttRef(ta, tBref.AttributeCollection, tChg.ChangedData.PropertyName, Teigha.DatabaseServices.OpenMode.ForWrite)
                        If Not AttRef Is Nothing Then
                            If Not tChg.ChangedData.NewValue Is Nothing Then
                                ' For an attribute that is not left-aligned, setting the text lets
                                ' AdjustAlignment move its position. The attribute is then shifted
                                ' back by the difference to its old position, so it stays where it
                                ' was.
                                If Not AttRef.IsDefaultAlignment Then
                                    With AttRef
                                        Dim oldPos As Teigha.Geometry.Point3d = .Position
                                        .TextString = tChg.ChangedData.NewValue.ToString
                                        AttRef.AdjustAlignment(doc.Database)
                                        Dim matAdj As Teigha.Geometry.Matrix3d = Teigha.Geometry.Matrix3d.Displacement(New Teigha.Geometry.Vector3d(oldPos.X - .Position.X, oldPos.Y - .Position.Y, 0))
                                        AttRef.TransformBy(matAdj)

                                    End With
                                Else
                                    AttRef.TextString = tChg.ChangedData.NewValue.ToString
                                End If
                            Else
                                ' A Nothing new value clears the attribute text.
                                AttRef.TextString = ""
                            End If
                        Else
                            ' A missing attribute or block is logged without throwing, so the rest
                            ' of the transaction still commits.
                            MessageAdd("Altes Attribut(" & tChg.ChangedData.PropertyName & ") ist bei Block mit Handle '&H" & tChg.ChangedData.GraphObject.AcadHandle & "' nicht vorhanden.",
                                       "Drawchange", Nothing, MsgTypes.All, False, Nothing)
                        End If
                    Else
                        MessageAdd("Alter Block zu Handle '&H" & tChg.ChangedData.GraphObject.AcadHandle & "' konnte nicht gefunden werden.",
                                                             "Drawchange", Nothing, MsgTypes.All, False, Nothing)
                    End If
                End If
            ElseIf TypeOf (tnode) Is Markup.Core.MarkupElementNewItemNode Then
                Dim tNew As Markup.Core.MarkupElementNewItemNode = CType(tnode, Markup.Core.MarkupElementNewItemNode)
                Dim tChangedData As Markup.Core.MarkupNewItem = tNew.ChangedData
                Dim blockname As String = tChangedData.GraphObject.BlockName
                ' The template drawing is the SourceDWG file inside the us_TemplateFolder setting;
                ' it supplies both the block and the layer properties.
                Dim bdfile As String = IO.Path.Combine(My.Settings.us_TemplateFolder, tChangedData.SourceDWG)


                Dim layID As Teigha.DatabaseServices.ObjectId
                ' The layer is used as it is if the drawing already has it. Otherwise it is
                ' created with line weight, color and plot flag copied from the same layer in the
                ' template. If the template lacks the layer or cannot be read, layID keeps its
                ' default value.
                Dim layerdef As Teigha.DatabaseServices.LayerTableRecord = ISH.ISHAcadConn.ISHAcTools.getLayerDef(ta, doc.Database,
                                                                                                                  tChangedData.GraphObject.AcadLayer,
                                                                                                                  Teigha.DatabaseServices.OpenMode.ForRead)
                If layerdef Is Nothing Then
                    ' The template is read into a separate database without a document, and its
                    ' input is closed again once the layer properties have been copied. The
                    ' database and its transaction are disposed also when reading fails.
                    Using db As New Teigha.DatabaseServices.Database(False, True)
                        Try
                            db.ReadDwgFile(bdfile, IO.FileShare.None, True, "")
                            Using tx As Teigha.DatabaseServices.Transaction = db.TransactionManager.StartTransaction()
                                Dim lt As Teigha.DatabaseServices.LayerTable = tx.GetObject(db.LayerTableId, Teigha.DatabaseServices.OpenMode.ForRead)
                                If lt.Has(tChangedData.GraphObject.AcadLayer) Then
                                    Dim layrec As Teigha.DatabaseServices.LayerTableRecord = tx.GetObject(lt(tChangedData.GraphObject.AcadLayer), Teigha.DatabaseServices.OpenMode.ForRead)
                                    ' The new layer is created in the target drawing's
                                    ' transaction, while the source record is read through the
                                    ' template's own transaction.
                                    Dim newLay As Teigha.DatabaseServices.LayerTableRecord = ta.GetObject(ISH.ISHAcadConn.ISHAcTools.createLayer(ta, doc.Database, tChangedData.GraphObject.AcadLayer, 7, -1, 0, "", True, True, 0), Teigha.DatabaseServices.OpenMode.ForWrite)
                                    layID = newLay.ObjectId
                                    newLay.LineWeight = layrec.LineWeight
                                    newLay.Color = layrec.Color
                                    newLay.IsPlottable = layrec.IsPlottable
                                End If
                            End Using
                            db.CloseInput(True)
                        Catch ex As Exception

                        End Try
                    End Using
                Else
                    layID = layerdef.Id
                End If


                ' The casts assume a group instance; any other graph object type throws here and
                ' is logged by the Catch.
                Dim symbscale As New Teigha.Geometry.Scale3d(
                    CType(tChangedData.GraphObject, ISH.ISH2DEngine.ISHGraphObjects.ISHGGroupInstance).ScaleX, CType(tChangedData.GraphObject, ISH.ISH2DEngine.ISHGraphObjects.ISHGGroupInstance).ScaleY, 1)
                Dim tInsertID As Teigha.DatabaseServices.ObjectId = ISH.ISHAcadConn.ISHAcTools.BlockRefInsert(ta, btr, blockname, bdfile,
                                                                   New Teigha.Geometry.Point3d(tChangedData.GraphObject.X, tChangedData.GraphObject.Y, 0),
                                                                   layID,
                                                                   symbscale,
                                                                   CType(tChangedData.GraphObject, ISH.ISH2DEngine.ISHGraphObjects.ISHGGroupInstance).Rotation / 180 * Math.PI,
                                                                   True,
                                                                   MsgTypes.All
                              )
                ' The inserted reference is opened for write so its attributes can be
                ' repositioned.
                Dim tBref As Teigha.DatabaseServices.BlockReference = ta.GetObject(tInsertID, Teigha.DatabaseServices.OpenMode.ForWrite)
                ' Each stored attribute gets its width factor, height and rotation. Its X and Y
                ' are relative to the block, so it is moved to block position plus offset. A block
                ' at (50,20) with attribute offset (1,-2) places the attribute at (51,18).
                For Each tAtt As ISH.ISH2DEngine.ISHGraphObjects.ISHGAttribute In CType(tChangedData.GraphObject, ISH.ISH2DEngine.ISHGraphObjects.ISHGGroupInstance).Attributes()
                    Dim AttRef As Teigha.DatabaseServices.AttributeReference = ISH.ISHAcadConn.ISHAcTools.BlockRefGetAttRef(ta, tBref.AttributeCollection, tAtt.AcadTag.ToString, Teigha.DatabaseServices.OpenMode.ForWrite)
                    If Not AttRef Is Nothing Then
                        AttRef.WidthFactor = tAtt.WidthFactor
                        AttRef.Height = tAtt.TextHeight
                        AttRef.Rotation = tAtt.Rotation / 180 * Math.PI
                        Dim Pointdifference As New Teigha.Geometry.Vector3d(tBref.Position.X + tAtt.X - AttRef.Position.X, tBref.Position.Y + tAtt.Y - AttRef.Position.Y, 0)

                        Dim matDispl As Teigha.Geometry.Matrix3d = Teigha.Geometry.Matrix3d.Displacement(Pointdifference)
                        AttRef.TransformBy(matDispl)
                    End If
                Next
                ' Values come from the attached object's theme field collection, keyed by tag;
                ' keys without a matching attribute are skipped.
                Dim attached As ISHGraphNode = tChangedData.GraphObject.AttachedObjects
                For Each tAttrKey As String In attached.ThemeFieldValColl.Keys
                    Dim AttRef As Teigha.DatabaseServices.AttributeReference = ISH.ISHAcadConn.ISHAcTools.BlockRefGetAttRef(ta, tBref.AttributeCollection, tAttrKey, Teigha.DatabaseServices.OpenMode.ForWrite)
                    If Not AttRef Is Nothing Then
                        ' Same realignment as for value changes, keeping attributes that are not
                        ' left-aligned in place after the text changes.
                        If Not AttRef.IsDefaultAlignment Then
                            With AttRef
                                Dim oldPos As Teigha.Geometry.Point3d = .Position
                                .TextString = attached.ThemeFieldValColl.Item(tAttrKey)
                                AttRef.AdjustAlignment(doc.Database)
                                Dim matAdj As Teigha.Geometry.Matrix3d = Teigha.Geometry.Matrix3d.Displacement(New Teigha.Geometry.Vector3d(oldPos.X - .Position.X, oldPos.Y - .Position.Y, 0))
                                AttRef.TransformBy(matAdj)
                            End With
                        Else
                            AttRef.TextString = attached.ThemeFieldValColl.Item(tAttrKey)
                        End If
                    End If

                Next
            End If

        Catch ex As Exception
            ISH.ISHTools.ISHMessaging.MessageAdd("Fehler beim Ausführen von Änderungen", "DrawChange", ex, MsgTypes.All, False, Nothing)

        End Try


    End Sub
    ''' <summary>
    ''' Draws a preview of one change node onto the change layer without modifying the drawing's
    ''' existing entities. A move gets a straight arrow from old to new position, a rotation an arc
    ''' arrow, and an attribute value change a text with the new value. A new item is shown as an
    ''' inserted block marked by a circle. The steps run in that order and one node can produce
    ''' several of them. Exceptions are logged, not rethrown, so earlier preview entities stay in
    ''' the caller's transaction.
    ''' </summary>
    Private Sub DrawChange(ByVal doc As Bricscad.ApplicationServices.Document, ByVal ta As Teigha.DatabaseServices.Transaction,
                              ByVal tDrawNode As MarkupBaseNode)
        Try
            Dim idChange As Teigha.DatabaseServices.ObjectId
            Dim btr As Teigha.DatabaseServices.BlockTableRecord
            ' The preview layer name is the prefix plus "_CHANGE". Because the prefix already ends
            ' with an underscore, the result is "ELDATIAViewMarkup__CHANGE". It still starts with the
            ' prefix, so it is locked, unlocked and deleted together with the markup layer.
            idChange = ISH.ISHAcadConn.ISHAcTools.createLayer(ta, doc.Database, UC_RedliningTree.MarkupPraefix & "_CHANGE", 1, -1, 0, "", False, True, 50)
            ' Every preview entity is appended to model space and placed on the change layer.
            btr = ISH.ISHAcadConn.ISHAcTools.getModelSpace(ta, doc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)

            ' The arrow is drawn only when a new position is recorded, and only for group
            ' instances, icons and attributes.
            If TypeOf (tDrawNode) Is Markup.Core.MarkupElementChangeNode AndAlso CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.NewPosition IsNot Nothing Then
                If TypeOf (CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.GraphObject) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGGroupInstance OrElse TypeOf (CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.GraphObject) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGIcon Then


                    ' The arrow is a three-vertex polyline: a shaft of width dist/10 up to 75
                    ' percent of the way, then a head tapering from three times that width to
                    ' zero. Old (0,0) and new (20,0) give width 2 up to (15,0), then a head from
                    ' width 6 to a point at (20,0). A zero move gives a zero-width arrow.
                    Dim changeArrowStart2d As Teigha.Geometry.Point2d = ISH.ISHGeometrics.mMath.ISHPnt2P2D(CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.OldPosition)
                    Dim changeArrowEnd2d As Teigha.Geometry.Point2d = ISH.ISHGeometrics.mMath.ISHPnt2P2D(CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.NewPosition)
                    Dim second2d As New Teigha.Geometry.Point2d(changeArrowStart2d.X + (changeArrowEnd2d.X - changeArrowStart2d.X) * 0.75, changeArrowStart2d.Y + (changeArrowEnd2d.Y - changeArrowStart2d.Y) * 0.75)
                    Dim dist As Double = ISH.ISHGeometrics.mMath.GetDist2d(changeArrowStart2d, changeArrowEnd2d)
                    Dim factor As Double = dist / 10
                    Dim changeArrow As Teigha.DatabaseServices.Polyline = New Teigha.DatabaseServices.Polyline
                    changeArrow.AddVertexAt(0, changeArrowStart2d, 0, factor, factor)
                    changeArrow.AddVertexAt(1, second2d, 0, 3 * factor, 0)
                    changeArrow.AddVertexAt(2, changeArrowEnd2d, 0, 0, 0)

                    changeArrow.LayerId = idChange
                    btr.AppendEntity(changeArrow)
                    ta.AddNewlyCreatedDBObject(changeArrow, True)

                ElseIf TypeOf (CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.GraphObject) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGAttribute Then
                    ' Attribute positions are stored relative to the owning block, so both arrow
                    ' ends are offset by the block position before drawing.
                    Dim attid As Teigha.DatabaseServices.Handle = New Teigha.DatabaseServices.Handle(CLng("&h" & CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.GraphObject.AcadHandle))
                    Dim objId As Teigha.DatabaseServices.ObjectId = doc.Database.GetObjectId(False, attid, 0)
                    Dim attref As Teigha.DatabaseServices.AttributeReference = ta.GetObject(objId, Teigha.DatabaseServices.OpenMode.ForRead)
                    Dim bref As Teigha.DatabaseServices.BlockReference = ta.GetObject(attref.OwnerId, Teigha.DatabaseServices.OpenMode.ForRead)
                    Dim RelpointOffset As New Teigha.Geometry.Point2d(bref.Position.X, bref.Position.Y)
                    Dim changeArrowStart2d As Teigha.Geometry.Point2d = ISH.ISHGeometrics.mMath.ISHPnt2P2D(CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.OldPosition)
                    changeArrowStart2d = New Teigha.Geometry.Point2d(changeArrowStart2d.X + RelpointOffset.X, changeArrowStart2d.Y + RelpointOffset.Y)

                    Dim changeArrowEnd2d As Teigha.Geometry.Point2d = ISH.ISHGeometrics.mMath.ISHPnt2P2D(CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.NewPosition)
                    changeArrowEnd2d = New Teigha.Geometry.Point2d(changeArrowEnd2d.X + RelpointOffset.X, changeArrowEnd2d.Y + RelpointOffset.Y)
                    Dim second2d As New Teigha.Geometry.Point2d(changeArrowStart2d.X + (changeArrowEnd2d.X - changeArrowStart2d.X) * 0.75, changeArrowStart2d.Y + (changeArrowEnd2d.Y - changeArrowStart2d.Y) * 0.75)
                    Dim dist As Double = ISH.ISHGeometrics.mMath.GetDist2d(changeArrowStart2d, changeArrowEnd2d)
                    Dim factor As Double = dist / 10
                    Dim changeArrow As Teigha.DatabaseServices.Polyline = New Teigha.DatabaseServices.Polyline
                    changeArrow.AddVertexAt(0, changeArrowStart2d, 0, factor, factor)
                    changeArrow.AddVertexAt(1, second2d, 0, 3 * factor, 0)
                    changeArrow.AddVertexAt(2, changeArrowEnd2d, 0, 0, 0)

                    changeArrow.LayerId = idChange
                    btr.AppendEntity(changeArrow)
                    ta.AddNewlyCreatedDBObject(changeArrow, True)
                End If
            End If

            'draw an rotation arc around the object
            If TypeOf (tDrawNode) Is Markup.Core.MarkupElementChangeNode AndAlso Not CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.NewRotation = CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.OldRotation Then
                If TypeOf (CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.GraphObject) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGGroupInstance Then
                    Dim tChangeEntity As Teigha.DatabaseServices.Entity = ta.GetObject(doc.Database.GetObjectId(False, New Teigha.DatabaseServices.Handle(CLng("&h" & CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.GraphObject.AcadHandle)), 0), Teigha.DatabaseServices.OpenMode.ForWrite)
                    Dim tChangeBRef As Teigha.DatabaseServices.BlockReference = tChangeEntity
                    ' The default size of 5 is used when the block has no valid extents.
                    Dim selboxsize As Double = 5
                    Try
                        Dim p1 As Teigha.Geometry.Point3d = tChangeBRef.GeometricExtents.MinPoint
                        Dim p2 As Teigha.Geometry.Point3d = tChangeBRef.GeometricExtents.MaxPoint
                        selboxsize = ISH.ISHGeometrics.mMath.GetDist2d(p1, p2)
                    Catch ex As Exception

                    End Try
                    ' Line width is a thirtieth of the extents diagonal and the arc radius a third
                    ' of it. A diagonal of 30 gives width 1, head width 3 and radius 10.
                    Dim rad As Double = selboxsize / 30
                    Dim tmat As Teigha.Geometry.Matrix3d = Teigha.Geometry.Matrix3d.Rotation(CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.OldRotation / 180 * Math.PI, New Teigha.Geometry.Vector3d(0, 0, 1), tChangeBRef.Position)
                    Dim tmat2 As Teigha.Geometry.Matrix3d = Teigha.Geometry.Matrix3d.Rotation(CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.NewRotation / 180 * Math.PI, New Teigha.Geometry.Vector3d(0, 0, 1), tChangeBRef.Position)
                    Dim rotdiff As Double = CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.NewRotation - CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.OldRotation
                    ' The intermediate vertex sits at 75 percent of the turn. Old 0 and new 40
                    ' degrees place it at 30 degrees, so the first segment spans 30 degrees and
                    ' the head segment 10.
                    Dim MiddleRot As Double = CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.OldRotation + (CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.NewRotation - CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.OldRotation) * 0.75
                    Dim RotOffset As Double = MiddleRot - CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.OldRotation
                    Dim tmat3 As Teigha.Geometry.Matrix3d = Teigha.Geometry.Matrix3d.Rotation(MiddleRot / 180 * Math.PI, New Teigha.Geometry.Vector3d(0, 0, 1), tChangeBRef.Position)
                    Dim baseAng As Double = RotOffset / 180 * Math.PI
                    Dim diffAng As Double = (rotdiff - RotOffset) / 180 * Math.PI

                    ' p lies in the positive X direction from the insertion point. p0, p3 and p4 are
                    ' p turned by the absolute old, middle and new angle, so the arc starts at the old
                    ' angle.
                    Dim p As New Teigha.Geometry.Point3d(tChangeBRef.Position.X + selboxsize / 3, tChangeBRef.Position.Y, 0)
                    Dim p0 As Teigha.Geometry.Point3d = p.TransformBy(tmat)
                    Dim p3 As Teigha.Geometry.Point3d = p.TransformBy(tmat3)
                    Dim p4 As Teigha.Geometry.Point3d = p.TransformBy(tmat2)
                    Dim box As Teigha.DatabaseServices.Polyline = New Teigha.DatabaseServices.Polyline
                    ' A bulge of tan(angle/4) makes each segment a circular arc with that included
                    ' angle; positive angles run counterclockwise.
                    Dim sBulge As Double = Math.Tan(baseAng / 4)
                    Dim sBulge2 As Double = Math.Tan(diffAng / 4)
                    box.AddVertexAt(0, New Teigha.Geometry.Point2d(p0.X, p0.Y), sBulge, rad, rad)
                    box.AddVertexAt(1, New Teigha.Geometry.Point2d(p3.X, p3.Y), sBulge2, 3 * rad, 0)
                    box.AddVertexAt(2, New Teigha.Geometry.Point2d(p4.X, p4.Y), 0, 0, 0)
                    box.LayerId = idChange

                    btr.AppendEntity(box)
                    ta.AddNewlyCreatedDBObject(box, True)

                ElseIf TypeOf (CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.GraphObject) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGAttribute Then

                    ' For an attribute the arc starts at the attribute position plus a third of
                    ' the block diagonal in X, but is turned about the block position, so its
                    ' radius depends on where the attribute sits in the block.
                    Dim attid As Teigha.DatabaseServices.Handle = New Teigha.DatabaseServices.Handle(CLng("&h" & CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.GraphObject.AcadHandle))
                    Dim objId As Teigha.DatabaseServices.ObjectId = doc.Database.GetObjectId(False, attid, 0)
                    Dim attref As Teigha.DatabaseServices.AttributeReference = ta.GetObject(objId, Teigha.DatabaseServices.OpenMode.ForRead)
                    Dim bref As Teigha.DatabaseServices.BlockReference = ta.GetObject(attref.OwnerId, Teigha.DatabaseServices.OpenMode.ForRead)
                    Dim selboxsize As Double = 5
                    Try
                        Dim p1 As Teigha.Geometry.Point3d = bref.GeometricExtents.MinPoint
                        Dim p2 As Teigha.Geometry.Point3d = bref.GeometricExtents.MaxPoint
                        selboxsize = ISH.ISHGeometrics.mMath.GetDist2d(p1, p2)
                    Catch ex As Exception

                    End Try
                    Dim rad As Double = selboxsize / 30
                    Dim tmat As Teigha.Geometry.Matrix3d = Teigha.Geometry.Matrix3d.Rotation(CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.OldRotation / 180 * Math.PI, New Teigha.Geometry.Vector3d(0, 0, 1), bref.Position)
                    Dim tmat2 As Teigha.Geometry.Matrix3d = Teigha.Geometry.Matrix3d.Rotation(CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.NewRotation / 180 * Math.PI, New Teigha.Geometry.Vector3d(0, 0, 1), bref.Position)
                    Dim rotdiff As Double = CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.NewRotation - CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.OldRotation
                    Dim MiddleRot As Double = CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.OldRotation + (CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.NewRotation - CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.OldRotation) * 0.75
                    Dim RotOffset As Double = MiddleRot - CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.OldRotation
                    Dim tmat3 As Teigha.Geometry.Matrix3d = Teigha.Geometry.Matrix3d.Rotation(MiddleRot / 180 * Math.PI, New Teigha.Geometry.Vector3d(0, 0, 1), bref.Position)
                    Dim baseAng As Double = RotOffset / 180 * Math.PI
                    Dim diffAng As Double = (rotdiff - RotOffset) / 180 * Math.PI

                    Dim p As New Teigha.Geometry.Point3d(attref.Position.X + selboxsize / 3, attref.Position.Y, 0)
                    Dim p0 As Teigha.Geometry.Point3d = p.TransformBy(tmat)
                    Dim p3 As Teigha.Geometry.Point3d = p.TransformBy(tmat3)
                    Dim p4 As Teigha.Geometry.Point3d = p.TransformBy(tmat2)
                    Dim box As Teigha.DatabaseServices.Polyline = New Teigha.DatabaseServices.Polyline
                    Dim sBulge As Double = Math.Tan(baseAng / 4)
                    Dim sBulge2 As Double = Math.Tan(diffAng / 4)
                    box.AddVertexAt(0, New Teigha.Geometry.Point2d(p0.X, p0.Y), sBulge, rad, rad)
                    box.AddVertexAt(1, New Teigha.Geometry.Point2d(p3.X, p3.Y), sBulge2, 3 * rad, 0)
                    box.AddVertexAt(2, New Teigha.Geometry.Point2d(p4.X, p4.Y), 0, 0, 0)
                    box.LayerId = idChange

                    btr.AppendEntity(box)
                    ta.AddNewlyCreatedDBObject(box, True)
                End If
            End If

            ' Attribute value preview: a text with the new value placed over the existing
            ' attribute, copying its style, height, rotation and position. Nothing is drawn when
            ' the new value is Nothing.
            If TypeOf (tDrawNode) Is Markup.Core.MarkupElementChangeNode AndAlso CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.PropertyName <> String.Empty Then
                'Block-Member-Change
                Dim nodechg As Markup.Core.MarkupElementChangeNode = CType(tDrawNode, Markup.Core.MarkupElementChangeNode)
                If Not nodechg.ChangedData.NewValue Is Nothing Then
                    Dim tBlockId As Teigha.DatabaseServices.ObjectId
                    Dim tisOK As Boolean = False
                    Try
                        ' Group instances and objects with an empty block handle are resolved by
                        ' their own handle, all others by the owning block's handle. A parse or
                        ' lookup failure sets tisOK to False.
                        If TypeOf (nodechg.ChangedData.GraphObject) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGGroupInstance OrElse nodechg.ChangedData.GraphObject.AcadBlockHandle = String.Empty Then
                            tBlockId = doc.Database.GetObjectId(False, New Teigha.DatabaseServices.Handle(CLng("&h" & nodechg.ChangedData.GraphObject.AcadHandle)), 0)
                        Else
                            tBlockId = doc.Database.GetObjectId(False, New Teigha.DatabaseServices.Handle(CLng("&h" & nodechg.ChangedData.GraphObject.AcadBlockHandle)), 0)
                        End If
                        tisOK = True
                        If nodechg.ChangedData.NewValue Is Nothing Then tisOK = False
                    Catch ex As Exception
                        tisOK = False
                    End Try

                    ' The entity must be a block reference that owns an attribute with the changed
                    ' tag; otherwise a message is logged and nothing is drawn.
                    If tisOK Then
                        Dim CheckingEntity As Teigha.DatabaseServices.Entity = ta.GetObject(tBlockId, Teigha.DatabaseServices.OpenMode.ForRead)
                        Dim ChBref As Teigha.DatabaseServices.BlockReference = CheckingEntity
                        If (Not ChBref Is Nothing) AndAlso TypeOf (ChBref) Is Teigha.DatabaseServices.BlockReference Then
                            Dim AttRef As Teigha.DatabaseServices.AttributeReference = ISH.ISHAcadConn.ISHAcTools.BlockRefGetAttRef(ta, ChBref.AttributeCollection, CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.PropertyName, Teigha.DatabaseServices.OpenMode.ForRead)
                            If Not AttRef Is Nothing Then
                                Dim Newtext As New Teigha.DatabaseServices.DBText
                                Newtext.TextStyleId = AttRef.TextStyleId
                                Newtext.TextString = nodechg.ChangedData.NewValue.ToString
                                Newtext.LayerId = idChange
                                Newtext.Height = AttRef.Height
                                Newtext.Rotation = AttRef.Rotation
                                Newtext.Position = AttRef.Position
                                btr.AppendEntity(Newtext)
                                ta.AddNewlyCreatedDBObject(Newtext, True)
                            Else
                                MessageAdd("Altes Attribut(" & nodechg.ChangedData.PropertyName & ") ist bei Block mit Handle '&H" & nodechg.ChangedData.GraphObject.AcadHandle & "' nicht vorhanden.",
                                           "Drawchange", Nothing, MsgTypes.All, False, Nothing)
                            End If
                        Else
                            MessageAdd("Alter Block zu Handle '&H" & nodechg.ChangedData.GraphObject.AcadHandle & "' konnte nicht gefunden werden.",
                                       "Drawchange", Nothing, MsgTypes.All, False, Nothing)


                        End If
                    Else
                        ' This branch runs only when the handle could not be resolved, and it ends
                        ' in the not-found message.
                        If tisOK Then
                            Dim CheckingEntity As Teigha.DatabaseServices.Entity = ta.GetObject(tBlockId, Teigha.DatabaseServices.OpenMode.ForRead)
                            Dim ChBref As Teigha.DatabaseServices.BlockReference = CheckingEntity
                            If (Not ChBref Is Nothing) AndAlso TypeOf (ChBref) Is Teigha.DatabaseServices.BlockReference Then
                                Dim AttRef As Teigha.DatabaseServices.AttributeReference = ISH.ISHAcadConn.ISHAcTools.BlockRefGetAttRef(ta, ChBref.AttributeCollection, CType(tDrawNode, Markup.Core.MarkupElementChangeNode).ChangedData.PropertyName, Teigha.DatabaseServices.OpenMode.ForRead)
                                If Not AttRef Is Nothing Then
                                    Dim Newtext As New Teigha.DatabaseServices.DBText
                                    Newtext.TextStyleId = AttRef.TextStyleId
                                    Newtext.TextString = nodechg.ChangedData.NewValue.ToString
                                    Newtext.LayerId = idChange
                                    Newtext.Height = AttRef.Height
                                    Newtext.Rotation = AttRef.Rotation
                                    Newtext.Position = AttRef.Position
                                    btr.AppendEntity(Newtext)
                                    ta.AddNewlyCreatedDBObject(Newtext, True)
                                Else

                                    MessageAdd("Altes Attribut(" & nodechg.ChangedData.PropertyName & ") ist bei Block mit Handle '&H" & nodechg.ChangedData.GraphObject.AcadHandle & "' nicht vorhanden.",
                                               "Drawchange", Nothing, MsgTypes.All, False, Nothing)
                                End If
                            Else
                                MessageAdd("Alter Block zu Handle '&H" & nodechg.ChangedData.GraphObject.AcadHandle & "' konnte nicht gefunden werden.",
                                           "Drawchange", Nothing, MsgTypes.All, False, Nothing)
                            End If
                        Else
                            MessageAdd("Alter Block zu Handle '&H" & nodechg.ChangedData.GraphObject.AcadHandle & "' konnte nicht gefunden werden.",
                                       "Drawchange", Nothing, MsgTypes.All, False, Nothing)
                        End If
                    End If
                End If
            End If
            ' New item preview: the block is inserted on the change layer, circled and given the
            ' attribute values. Unlike ExecuteChange, it keeps the attribute layout of the block
            ' definition.
            If TypeOf (tDrawNode) Is Markup.Core.MarkupElementNewItemNode Then
                Dim tNew As Markup.Core.MarkupElementNewItemNode = CType(tDrawNode, Markup.Core.MarkupElementNewItemNode)
                Dim tChangedData As Markup.Core.MarkupNewItem = tNew.ChangedData
                Dim blockname As String = tChangedData.GraphObject.BlockName
                Dim bdfile As String = IO.Path.Combine(My.Settings.us_TemplateFolder, tChangedData.SourceDWG)

                Dim symbscale As New Teigha.Geometry.Scale3d(
                    CType(tChangedData.GraphObject, ISH.ISH2DEngine.ISHGraphObjects.ISHGGroupInstance).ScaleX, CType(tChangedData.GraphObject, ISH.ISH2DEngine.ISHGraphObjects.ISHGGroupInstance).ScaleY, 1)
                Dim tInsertID As Teigha.DatabaseServices.ObjectId = ISH.ISHAcadConn.ISHAcTools.BlockRefInsert(ta, btr, blockname, bdfile,
                                                                   New Teigha.Geometry.Point3d(tChangedData.GraphObject.X, tChangedData.GraphObject.Y, 0),
                                                                   idChange,
                                                                   symbscale,
                                                                   CType(tChangedData.GraphObject, ISH.ISH2DEngine.ISHGraphObjects.ISHGGroupInstance).Rotation / 180 * Math.PI,
                                                                   True,
                                                                   MsgTypes.All)
                Dim tBref As Teigha.DatabaseServices.BlockReference = ta.GetObject(tInsertID, Teigha.DatabaseServices.OpenMode.ForWrite)
                Dim middle As Teigha.Geometry.Point3d = tBref.Position
                Dim circlenormalvec3d As New Teigha.Geometry.Vector3d(0, 0, 1)
                ' The radius equals the full diagonal of the block extents, so a block with
                ' extents (0,0) to (3,4) is circled with radius 5 around its insertion point.
                Dim cir1 As New Teigha.DatabaseServices.Circle(middle, circlenormalvec3d, ISH.ISHGeometrics.mMath.GetDist2d(tBref.GeometricExtents.MinPoint, tBref.GeometricExtents.MaxPoint))
                cir1.LayerId = idChange
                btr.AppendEntity(cir1)
                ta.AddNewlyCreatedDBObject(cir1, True)
                Dim attached As ISHGraphNode = tChangedData.GraphObject.AttachedObjects
                For Each tAttrKey As String In attached.ThemeFieldValColl.Keys
                    ' Values are written by tag from the attached object's theme field collection.
                    ISH.ISHAcadConn.ISHAcTools.BlockRefSetAttValue(ta, tBref.AttributeCollection, tAttrKey, attached.ThemeFieldValColl.Item(tAttrKey), False, False)

                Next
            End If
        Catch ex As Exception
            ISH.ISHTools.ISHMessaging.MessageAdd("Fehler beim Darstellen von Änderungen", "DrawChange", ex, MsgTypes.All, False, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Draws every element of a markup folder onto the markup layer in one transaction, setting the
    ''' layer to non-plottable with transparency 40 each time. Every child must be a
    ''' MarkupElementNode: any other child throws, the transaction is disposed without commit, and
    ''' nothing from the folder remains.
    ''' </summary>
    Private Sub DrawLayer(ByVal tMarkupFolder As MarkupFolderNode)
        Dim ta As Teigha.DatabaseServices.Transaction = Nothing
        Dim doc As Bricscad.ApplicationServices.Document = Nothing
        Dim ld As Bricscad.ApplicationServices.DocumentLock = Nothing
        Try
            doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            ta = doc.Database.TransactionManager.StartTransaction()
            ld = doc.LockDocument
            unlockMarkupLayer(doc, ta)
            ' The layer is named exactly after the prefix, so it falls under the prefix match of
            ' the lock, unlock and delete routines.
            Dim Layerid As Teigha.DatabaseServices.ObjectId = ISH.ISHAcadConn.ISHAcTools.createLayer(ta, doc.Database, UC_RedliningTree.MarkupPraefix, 1, -1, 0, "", True, True, 0)
            With CType(ta.GetObject(Layerid, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.LayerTableRecord)
                .IsPlottable = False
                .Transparency = New Teigha.Colors.Transparency(40)
            End With


            For li As Integer = 0 To (tMarkupFolder.Nodes.Count - 1)
                ' The cast sits outside DrawGrNode's own error handling, so a mismatched child
                ' aborts the whole folder.
                Dim tdrawnode As ISH.ISH2DEngine.ISHGraphObjects.ISHGBase = CType(tMarkupFolder.Nodes()(li), Markup.Core.MarkupElementNode).Base
                DrawGrNode(tdrawnode, doc, ta, Layerid)
            Next
            lockMarkupLayer(doc, ta)
            ta.Commit()
            ld.Dispose()
        Catch ex As Exception
            ISH.ISHTools.ISHMessaging.MessageAdd("Fehler beim Zeichnen des Markuplayers.", "DrawLayer", ex, MsgTypes.All, False, Nothing)
            If Not ta Is Nothing Then ta.Dispose()
            If Not ld Is Nothing Then ld.Dispose()
            ta = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Single-element variant of DrawLayer with the same layer setup and commit; its error message
    ''' also names DrawLayer as the source.
    ''' </summary>
    Private Sub DrawMarkup(ByVal tMarkup As MarkupElementNode)
        Dim ta As Teigha.DatabaseServices.Transaction = Nothing
        Dim doc As Bricscad.ApplicationServices.Document = Nothing
        Dim ld As Bricscad.ApplicationServices.DocumentLock = Nothing
        Try
            doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            ta = doc.Database.TransactionManager.StartTransaction()
            ld = doc.LockDocument()

            unlockMarkupLayer(doc, ta)

            Dim Layerid As Teigha.DatabaseServices.ObjectId = ISH.ISHAcadConn.ISHAcTools.createLayer(ta, doc.Database, UC_RedliningTree.MarkupPraefix, 1, -1, 0, "", True, True, 0)
            With CType(ta.GetObject(Layerid, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.LayerTableRecord)
                .IsPlottable = False
                .Transparency = New Teigha.Colors.Transparency(40)
            End With

            Dim tdrawnode As ISH.ISH2DEngine.ISHGraphObjects.ISHGBase = tMarkup.Base
            DrawGrNode(tdrawnode, doc, ta, Layerid)

            lockMarkupLayer(doc, ta)
            ta.Commit()
            ld.Dispose()
        Catch ex As Exception
            ISH.ISHTools.ISHMessaging.MessageAdd("Fehler beim Zeichnen des Markuplayers.", "DrawLayer", ex, MsgTypes.All, False, Nothing)
            If Not ta Is Nothing Then ta.Dispose()
            If Not ld Is Nothing Then ld.Dispose()
            ta = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Turns one stored markup graph object into CAD entities on the given layer inside the
    ''' caller's transaction. Polylines and circles each get an optional solid hatch, texts become
    ''' single-line texts and icons become block references. Other graph types add nothing.
    ''' Exceptions are swallowed, so entities already appended for this node stay in the
    ''' transaction.
    ''' </summary>
    Public Sub DrawGrNode(ByVal grnode As ISH.ISH2DEngine.ISHGraphObjects.ISHGBase, ByVal doc As Bricscad.ApplicationServices.Document, ByVal ta As Teigha.DatabaseServices.Transaction, ByVal tLayID As Teigha.DatabaseServices.ObjectId)

        Try
            Dim btr As Teigha.DatabaseServices.BlockTableRecord = ISH.ISHAcadConn.ISHAcTools.getModelSpace(ta, doc.Database(), Teigha.DatabaseServices.OpenMode.ForWrite)

            If TypeOf (grnode) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGPolyLine Then
                Dim tGPoly As ISH.ISH2DEngine.ISHGraphObjects.ISHGPolyLine = CType(grnode, ISH.ISH2DEngine.ISHGraphObjects.ISHGPolyLine)
                Dim newpoly As Teigha.DatabaseServices.Polyline = New Teigha.DatabaseServices.Polyline
                For Each tpoint As ISH.ISHGeometrics.ISHPoint In tGPoly.Points
                    ' Each point is inserted at index 0, so the vertices end up in reverse order
                    ' of the stored points; the outline is the same.
                    newpoly.AddVertexAt(0, New Teigha.Geometry.Point2d(tpoint.X, tpoint.Y), 0, 0, 0)
                Next
                newpoly.LayerId = tLayID
                newpoly.Closed = tGPoly.Closed
                ' The boundary must be in the database before the hatch loop is built from its
                ' ObjectId, so the outline is appended and registered first.
                btr.AppendEntity(newpoly)
                ta.AddNewlyCreatedDBObject(newpoly, True)
                If tGPoly.Filled Then
                    Dim hatch1 As Teigha.DatabaseServices.Hatch = New Teigha.DatabaseServices.Hatch()
                    hatch1.LayerId = tLayID

                    Dim ids1 As Teigha.DatabaseServices.ObjectIdCollection = New Teigha.DatabaseServices.ObjectIdCollection()
                    ids1.Add(newpoly.ObjectId)

                    hatch1.AppendLoop(Teigha.DatabaseServices.HatchLoopTypes.[Default], ids1)
                    hatch1.HatchStyle = Teigha.DatabaseServices.HatchStyle.Normal
                    ' A predefined SOLID pattern fills the closed boundary completely.
                    hatch1.SetHatchPattern(Teigha.DatabaseServices.HatchPatternType.PreDefined, "SOLID")

                    btr.AppendEntity(hatch1)
                    ta.AddNewlyCreatedDBObject(hatch1, True)

                End If
            ElseIf TypeOf (grnode) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGCircle Then

                Dim tGCirc As ISH.ISH2DEngine.ISHGraphObjects.ISHGCircle = CType(grnode, ISH.ISH2DEngine.ISHGraphObjects.ISHGCircle)
                Dim newcircle As Teigha.DatabaseServices.Circle = New Teigha.DatabaseServices.Circle(
                    New Teigha.Geometry.Point3d(tGCirc.X, tGCirc.Y, 0),
                    New Teigha.Geometry.Vector3d(0, 0, 1),
                    tGCirc.Radius
                )
                newcircle.LayerId = tLayID
                btr.AppendEntity(newcircle)
                ta.AddNewlyCreatedDBObject(newcircle, True)
                ' Same hatch sequence as for polylines: the circle is registered first and then
                ' used as the loop.
                If tGCirc.Filled Then
                    Dim hatch1 As Teigha.DatabaseServices.Hatch = New Teigha.DatabaseServices.Hatch()
                    hatch1.LayerId = tLayID

                    Dim ids1 As Teigha.DatabaseServices.ObjectIdCollection = New Teigha.DatabaseServices.ObjectIdCollection()
                    ids1.Add(newcircle.ObjectId)

                    hatch1.AppendLoop(Teigha.DatabaseServices.HatchLoopTypes.[Default], ids1)
                    hatch1.HatchStyle = Teigha.DatabaseServices.HatchStyle.Normal
                    hatch1.SetHatchPattern(Teigha.DatabaseServices.HatchPatternType.PreDefined, "SOLID")

                    btr.AppendEntity(hatch1)
                    ta.AddNewlyCreatedDBObject(hatch1, True)

                End If
            ElseIf TypeOf (grnode) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGText Then
                Dim tGtxt As ISH.ISH2DEngine.ISHGraphObjects.ISHGText = CType(grnode, ISH.ISH2DEngine.ISHGraphObjects.ISHGText)

                Dim newText As Teigha.DatabaseServices.DBText = New Teigha.DatabaseServices.DBText()
                newText.TextString = tGtxt.Text
                newText.LayerId = tLayID
                newText.Position = New Teigha.Geometry.Point3d(tGtxt.X, tGtxt.Y, 0)
                ' The rotation is stored in degrees, so 90 becomes pi/2.
                newText.Rotation = tGtxt.Rotation / 180 * Math.PI
                ' With top-left justification the text is placed by its alignment point, which is
                ' set to the same point as its position.
                newText.VerticalMode = Teigha.DatabaseServices.TextVerticalMode.TextTop
                newText.HorizontalMode = Teigha.DatabaseServices.TextHorizontalMode.TextLeft
                newText.AlignmentPoint = New Teigha.Geometry.Point3d(tGtxt.X, tGtxt.Y, 0)
                If tGtxt.Scaled Then
                    newText.Height = tGtxt.CadHeight
                Else
                    ' Unscaled texts get a fixed height of 0.1 drawing units.
                    newText.Height = 0.1
                End If
                btr.AppendEntity(newText)
                ta.AddNewlyCreatedDBObject(newText, True)

            ElseIf TypeOf (grnode) Is ISH.ISH2DEngine.ISHGraphObjects.ISHGIcon Then
                Dim tGIcon As ISH.ISH2DEngine.ISHGraphObjects.ISHGIcon = CType(grnode, ISH.ISH2DEngine.ISHGraphObjects.ISHGIcon)
                ' Icons are inserted only when their block is already defined in the document;
                ' otherwise nothing is drawn for them.
                If ISH.ISHAcadConn.ISHAcTools.BlockExistsInDocument(ta, doc, grnode.BlockName) Then
                    Dim insIds As Teigha.DatabaseServices.ObjectId = ISH.ISHAcadConn.ISHAcTools.BlockRefInsert(ta, doc, Nothing, grnode.BlockName,
                                    New Teigha.Geometry.Point3d(tGIcon.X, tGIcon.Y, tGIcon.Z), tLayID,
                                    New Teigha.Geometry.Scale3d(tGIcon.Scale, tGIcon.Scale, tGIcon.Scale),
                                    tGIcon.Rotation / 180 * Math.PI, True, MsgTypes.All)
                    Dim tBref As Teigha.DatabaseServices.BlockReference = ta.GetObject(insIds, Teigha.DatabaseServices.OpenMode.ForWrite)

                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Opens the layer table and every layer record for write, and clears the lock on each layer
    ''' whose name matches the prefix pattern. Errors are logged, not thrown, so callers go on with
    ''' the layers as they were. Like treats characters such as ?, # and [ as pattern characters, so
    ''' the prefix must avoid them to match literally.
    ''' </summary>
    Public Shared Sub unlockMarkupLayer(ByVal doc As Bricscad.ApplicationServices.Document, ByVal ta As Teigha.DatabaseServices.Transaction)
        Try
            Dim tlaytableBR As Teigha.DatabaseServices.LayerTable = CType(ta.GetObject(doc.Database.LayerTableId, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.LayerTable)
            With tlaytableBR
                For Each tid As Teigha.DatabaseServices.ObjectId In tlaytableBR
                    Dim trec As Teigha.DatabaseServices.LayerTableRecord = ta.GetObject(tid, Teigha.DatabaseServices.OpenMode.ForWrite)
                    If trec.Name Like UC_RedliningTree.MarkupPraefix & "*" Then
                        trec.IsLocked = False
                    End If
                Next
            End With
        Catch ex As Exception
            ISH.ISHTools.ISHMessaging.MessageAdd("Fehler beim Entsperren der MArkuplayer", "unlockMarkupLayer", ex, MsgTypes.All, False, Nothing)
        End Try

    End Sub
    ''' <summary>
    ''' Mirror of unlockMarkupLayer: sets the lock on every layer matching the prefix pattern, in
    ''' the caller's transaction, before that transaction is committed.
    ''' </summary>
    Public Shared Sub lockMarkupLayer(ByVal doc As Bricscad.ApplicationServices.Document, ByVal ta As Teigha.DatabaseServices.Transaction)
        Try
            Dim tlaytableBR As Teigha.DatabaseServices.LayerTable = CType(ta.GetObject(doc.Database.LayerTableId, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.LayerTable)
            With tlaytableBR
                For Each tid As Teigha.DatabaseServices.ObjectId In tlaytableBR
                    Dim trec As Teigha.DatabaseServices.LayerTableRecord = ta.GetObject(tid, Teigha.DatabaseServices.OpenMode.ForWrite)
                    If trec.Name Like UC_RedliningTree.MarkupPraefix & "*" Then
                        trec.IsLocked = True
                    End If
                Next
            End With
        Catch ex As Exception
            ISH.ISHTools.ISHMessaging.MessageAdd("Fehler beim Sperren der MArkuplayer", "lockMarkupLayer", ex, MsgTypes.All, False, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Removes all markup content from a document in one transaction. The markup layers are
    ''' unlocked, the entities selected through the prefix pattern are erased, and then every layer
    ''' whose name matches the prefix is erased. Unlocking comes first so the entities on those
    ''' layers can be erased. Any failure disposes the transaction, so nothing is removed.
    ''' </summary>
    Public Shared Sub DeleteOldMarkups(ByVal doc As Bricscad.ApplicationServices.Document)
        Dim ta As Teigha.DatabaseServices.Transaction = Nothing
        Dim ld As Bricscad.ApplicationServices.DocumentLock = Nothing
        Try
            Dim laytable As Teigha.DatabaseServices.LayerTable

            ta = doc.Database.TransactionManager.StartTransaction()
            ld = doc.LockDocument
            unlockMarkupLayer(doc, ta)
            Dim SelSet As Bricscad.EditorInput.SelectionSet = ISH.ISHAcadConn.ISHAcTools.getSelectionSet(doc.Editor, UC_RedliningTree.MarkupPraefix & "*", False, False, "")
            ' An empty or missing selection skips the entity erase; the matching layer records are
            ' still erased.
            If Not SelSet Is Nothing AndAlso SelSet.Count > 0 Then
                Dim coll As Teigha.DatabaseServices.DBObjectCollection = ISH.ISHAcadConn.ISHAcTools.SelectionSet_to_DBObjectCollection(SelSet, ta, Teigha.DatabaseServices.OpenMode.ForWrite)
                For Each dobj As Teigha.DatabaseServices.DBObject In coll
                    dobj.Erase()
                Next
            End If

            laytable = ta.GetObject(doc.Database.LayerTableId, Teigha.DatabaseServices.OpenMode.ForWrite)
            For Each tid As Teigha.DatabaseServices.ObjectId In laytable
                Dim trec As Teigha.DatabaseServices.LayerTableRecord = ta.GetObject(tid, Teigha.DatabaseServices.OpenMode.ForWrite)
                If trec.Name Like UC_RedliningTree.MarkupPraefix & "*" Then trec.Erase()
            Next

            ta.Commit()
            ld.Dispose()
        Catch ex As Exception
            ISH.ISHTools.ISHMessaging.MessageAdd("Fehler beim Löschen Alter MArkUps", "DeleteOldMarkups", ex, MsgTypes.All, False, Nothing)
            If Not ta Is Nothing Then ta.Dispose()
            If Not ld Is Nothing Then ld.Dispose()
        End Try

    End Sub

    Private Sub CMD_Erase_Markups_Click(sender As Object, e As EventArgs) Handles CMD_Erase_Markups.Click
        ' Clears the markups from whichever drawing is active, without checking which markup it
        ' belongs to.
        DeleteOldMarkups(Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument)

    End Sub

    Private Sub UC_RedliningTree_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed

    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim btn As MahApps.Metro.Controls.DropDownButton = New MahApps.Metro.Controls.DropDownButton
    End Sub

    ''' <summary>
    ''' With zoom-on-select checked, selecting a change or new-item node zooms to it right away;
    ''' plain element nodes zoom only through the menu.
    ''' </summary>
    Private Sub uc_Markup_SelectionChanged(sender As Object, e As EventArgs) Handles uc_Markup.SelectionChanged
        If chk_ZoomOnSelect.Checked Then
            If TypeOf (uc_Markup.SelectedTreeNode) Is Markup.Core.MarkupElementChangeNode OrElse
                TypeOf (uc_Markup.SelectedTreeNode) Is Markup.Core.MarkupElementNewItemNode Then
                Zoom2Element(sender, e)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Inserts imported header rows keyed by their UID column. On the first UID already present it
    ''' returns False at once, so headers earlier in the table stay inserted and later ones are
    ''' skipped. Otherwise it returns True, also for a Nothing or empty table. A UID that is not a
    ''' GUID throws to the caller.
    ''' </summary>
    Public Function AddHeaders(data As DataTable) As Boolean
        If Not data Is Nothing AndAlso data.Rows.Count > 0 Then

            For Each row As DataRow In data.Rows
                Dim existing = Markup.Core.DBLayer.SelectHeader(ds, New Guid(row("UID").ToString()))
                If Not existing Is Nothing AndAlso existing.Rows.Count > 0 Then
                    Return False
                Else
                    Markup.Core.DBLayer.InsertHeader(ds, New Guid(row("UID").ToString()), row("DESCRIPTION").ToString(), row("USERNAME").ToString(), row("LOGONNAME").ToString(), row("CHUID"), row("STATE").ToString(), Nothing)
                End If
            Next
        End If

        Return True
    End Function
    ''' <summary>
    ''' Inserts or updates every imported layer row, with DATA read as a byte array and the three
    ''' flag columns converted to Boolean. It always returns True; a missing column or a UID that is
    ''' not a GUID throws to the caller.
    ''' </summary>
    Public Function AddLayers(data As DataTable) As Boolean
        If Not data Is Nothing AndAlso data.Rows.Count > 0 Then
            For Each row As DataRow In data.Rows
                Markup.Core.DBLayer.InsertUpdateLayer(ds, New Guid(row("UID").ToString()), New Guid(row("HEADER_UID").ToString()), row("DWG_NAME").ToString(), row("DWF_NAME").ToString(), row("LAYER_NAME").ToString(),
                                                      DirectCast(row("DATA"), Byte()), row("STATE").ToString(), row("CHUID"), CBool(row("IS_CHANGE")), CBool(row("IS_COPY")), CBool(row("IS_NEW")), row("COMMENT").ToString(), row("SORT_NUMBER"))
            Next
        End If

        Return True
    End Function
    Private Sub cmdSchoCloudDocs_Click(sender As Object, e As EventArgs) Handles cmdSchoCloudDocs.Click
        CloudDownload()

    End Sub
    ''' <summary>
    ''' Lets the user pick a cloud document, reads its bytes as an XML DataSet, imports the header
    ''' and layer tables into the database and reloads the tree. Without a current cloud user only a
    ''' message is shown. An error text from the dialog is rethrown and ends in the error message
    ''' box.
    ''' </summary>
    Private Sub CloudDownload()
        Try
            If CloudServices.CloudServices.CurrentUser IsNot Nothing Then

                Dim URL As String = CloudServices.CloudServices.CurrentUser.URL
                Dim user As String = CloudServices.CloudServices.CurrentUser.UserName
                Dim pw As String = CloudServices.CloudServices.CurrentUser.Password

                Dim errResult As String = Nothing
                Dim csManager As CloudServices.CloudServices  'Unser Dienst
                csManager = New CloudServices.CloudServices(URL)
                Dim vDoku As ISH.BLL.Documents.Document = Nothing
                vDoku = CloudServices.Dialogs.GetDocumentDialog_SelectHID(csManager, user, pw, 4224, 13, errResult, Nothing)

                ' When the dialog returns neither a document nor an error text, nothing is
                ' imported.
                If errResult Is Nothing AndAlso vDoku IsNot Nothing Then

                    Dim ss As New IO.MemoryStream(vDoku.Data)

                    Dim markupData As New DataSet
                    markupData.ReadXml(ss)
                    Dim result As Boolean

                    result = True

                    ' Tables are matched by name ignoring case and handled in DataSet order. After
                    ' the first False result the loop stops, so a layer table that follows a
                    ' duplicate header is not imported. Other tables are ignored.
                    For Each dt As DataTable In markupData.Tables
                        If result = False Then
                            Exit For
                        End If
                        If Not dt Is Nothing Then
                            Select Case dt.TableName.ToLower
                                Case "T_MARKUP_HEADER".ToLower
                                    'Insert HEADER
                                    result = AddHeaders(dt)

                                Case "T_MARKUP_LAYER".ToLower
                                    result = AddLayers(dt)
                            End Select
                        End If
                    Next
                    If result = False Then
                        MsgBox("Das Markup existiert bereits!", MsgBoxStyle.Information, Nothing)
                    End If
                    ' The tree is reloaded even after a duplicate, so it shows whatever was
                    ' inserted before the stop.
                    ReloadRedlining()

                ElseIf errResult IsNot Nothing Then
                    Throw New Exception(errResult)
                End If

            Else
                MsgBox("Es konnte keine Verbindung zu den CloudServices hergestellt werden, überprüfen Sie Ihre Einstellungen!",
                       MsgBoxStyle.Exclamation, Nothing)
            End If

        Catch ex As Exception
            MsgBox("Es ist ein Fehler beim Importieren aufgetreten." & vbNewLine &
                    ex.ToString, MsgBoxStyle.Exclamation, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Lets the user choose the target through the cloud save dialog, then uploads under the given
    ''' header id. The dialog returns name, description, HID and the string "True" when save was
    ''' clicked; a Nothing result is treated as a connection problem. Only when the upload result is
    ''' not -1 are the header and all its layers set to "CLOSED" and the tree reloaded.
    ''' </summary>
    Private Sub CloudUpload(headerId As Guid, name As String, description As String)
        Try

            If CloudServices.CloudServices.CurrentUser IsNot Nothing Then

                Dim cs As CloudServices.CloudServices 'Unser Dienst
                cs = New CloudServices.CloudServices(CloudServices.CloudServices.CurrentUser.URL)
                Dim result As String() = CloudServices.Dialogs.GetSaveDialog(cs,
                                               CloudServices.CloudServices.CurrentUser.UserName,
                                               CloudServices.CloudServices.CurrentUser.Password,
                                               Nothing,
                                               name, description, "Bereitstellen")
                If result Is Nothing Then
                    MsgBox("Es konnte keine Verbindung zu den CloudServices hergestellt werden, überprüfen Sie Ihre Einstellungen!",
                       MsgBoxStyle.Exclamation, Nothing)
                    Return
                End If
                Dim FileName As String = result(0)
                Dim FileDescription As String = result(1)
                Dim HID As String = result(2)
                Dim SaveClicked As String = result(3)


                If SaveClicked = "True" Then

                    ' An empty or whitespace HID stops the export with a message before any login.
                    If HID Is Nothing OrElse String.IsNullOrWhiteSpace(HID) Then
                        MsgBox("Es wurde keine HID ausgewählt!", MsgBoxStyle.Exclamation, Nothing)
                        Return
                    Else
                        ' Logs in with the current user's stored credentials before the upload.
                        cs.Login(CloudServices.CloudServices.CurrentUser.UserName, CloudServices.CloudServices.CurrentUser.Password, "")

                        Dim res As Integer
                        Dim upl As Byte() = New Byte() {}
                        res = cs.UploadFile(upl, HID, FileName, FileDescription, 4224, 14, headerId.ToString, False, "")

                        If res <> -1 Then

                            ' Header and layers are closed only after the upload reported success,
                            ' so a failed upload leaves their states unchanged.
                            UpdateHeaderState(Me.ds, headerId, "CLOSED", 0)
                            UpdateLayerStateByHeaderUid(Me.ds, headerId, "CLOSED", 0)
                            MsgBox("Die Daten wurden erfolgreich exportiert.", MsgBoxStyle.Information, Nothing)
                            ReloadRedlining()
                        Else
                            MsgBox("Der Export ist fehlgeschlagen!", MsgBoxStyle.Exclamation, Nothing)
                        End If
                    End If

                End If

            Else
                MsgBox("Es konnte keine Verbindung zu den CloudServices hergestellt werden, überprüfen Sie Ihre Einstellungen!",
                       MsgBoxStyle.Exclamation, Nothing)
            End If

        Catch ex As Exception
            MsgBox("Es ist ein Fehler beim Exportieren aufgetreten." & vbNewLine &
                    ex.ToString, MsgBoxStyle.Exclamation, Nothing)
        End Try
    End Sub
End Class
