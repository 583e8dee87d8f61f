''' <summary>One test for each job of the panel, started where its user starts it.</summary>
Public Class JobTests
    Inherits PanelTest

    <Fact>
    Public Sub InitShowsHeadersFoldersAndElements()
        ' OpenDrawing must run before Connect, because AddLayer fills DWG_NAME from the active
        ' drawing's name. The elements below can only match Doc.Name when a drawing is already
        ' open.
        OpenDrawing(Blocks)
        Connect("Markierungen", Markups)
        ' Single fails unless the tree holds exactly one top node, which is the header that
        ' Connect inserts with HeaderUid.
        Dim header As Markup.Core.MarkupHeaderNode = Tree.Nodes.Cast(Of TreeNode).Single
        Assert.Equal(HeaderUid, header.Uid)
        Assert.Equal("Prüfung", header.Description)
        Dim folder As Markup.Core.MarkupFolderNode = header.Nodes.Cast(Of TreeNode).Single
        Assert.Equal("Markierungen", folder.Text)
        ' Markups holds five elements: a polyline, a circle, two texts and an icon. Each must
        ' appear as an element node that carries the active drawing's name.
        Assert.Equal(5, folder.Nodes.OfType(Of Markup.Core.MarkupElementNode).Count(Function(n) n.DWGName = Doc.Name))
    End Sub

    <Fact>
    Public Sub ReloadShowsRowsAddedMeanwhile()
        OpenDrawing(Blocks)
        Connect("Markierungen", Markups)
        ' This header is written after Init, so the tree can show it only once the reload button
        ' reads the database again.
        AddHeader(Guid.NewGuid, "Nachtrag")
        ClickButton("Aktualisieren")
        ' Each header node reads as its description followed by its state in parentheses, and the
        ' expected order puts the later header first.
        Assert.Equal({"Nachtrag (OPEN)", "Prüfung (OPEN)"}, Tree.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
    End Sub

    <Fact>
    Public Sub MarkDoneSetsHeaderToReview()
        OpenDrawing(Blocks)
        Connect("Markierungen", Markups)
        ' Node matches by prefix, so "Prüfung" finds the header node whose text is "Prüfung
        ' (OPEN)".
        Click("Prüfung", "Markup als erledigt markieren")
        ' The state is read straight from the database, so the check covers the stored row and not
        ' only the tree.
        Assert.Equal("REVIEW", Sql("SELECT STATE FROM T_MARKUP_HEADER WHERE UID = @p0", HeaderUid.ToString))
    End Sub

    <Fact>
    Public Sub HandOverUploadsAndClosesTheMarkup()
        ' SignIn leaves the store with a single folder, HID-7, so index 0 of the combo box below
        ' can only pick that folder.
        Dim store As String = SignIn()
        OpenDrawing(Blocks)
        Connect("Markierungen", Markups)
        ' Answers are used in queue order. The first modal dialog gets its only combo box set to
        ' index 0 and is confirmed with "Bereitstellen", and the second is closed with "OK".
        Answer("Bereitstellen", Sub(f) All(f).OfType(Of ComboBox).Single.SelectedIndex = 0)
        Answer("OK")
        Click("Prüfung", "als erledigt markieren und in Cloud bereitstellen")
        ' The first entry is the upload dialog's title and the second is the text of the message
        ' that follows it.
        Assert.Equal({"In Cloud bereitstellen", "Die Daten wurden erfolgreich exportiert."}, Shown)
        ' The upload writes a metadata file and a data file into the chosen folder, both named 1
        ' here.
        Dim meta As XElement = XElement.Load(IO.Path.Combine(store, "HID-7", "1.xml"))
        Assert.Equal({"Markup abgeschlossen", "Prüfung", HeaderUid.ToString}, {meta.@name, meta.@description, meta.@reference})
        Assert.Empty(IO.File.ReadAllBytes(IO.Path.Combine(store, "HID-7", "1.dat")))
        Assert.Equal("CLOSED", Sql("SELECT STATE FROM T_MARKUP_HEADER"))
        ' group_concat over the distinct states yields exactly "CLOSED" only when every layer row
        ' is closed, since one OPEN row would add a second value.
        Assert.Equal("CLOSED", Sql("SELECT group_concat(DISTINCT STATE) FROM T_MARKUP_LAYER"))
        ' A closed markup is no longer listed, so the tree ends empty.
        Assert.Empty(Tree.Nodes)
    End Sub

    <Fact>
    Public Sub DrawFolderDrawsEveryElementOnTheLockedMarkupLayer()
        OpenDrawing(Blocks)
        ' Sort 1 places this row after the "Markierungen" row. Its change element is no markup
        ' element, which sets up the failing click at the end.
        AddLayer("Gemischt", "<circle x='1' y='1' radius='1'/><change kind='group' handle='1A3' deleted='1'/>", sort:=1)
        Connect("Markierungen", Markups)
        Click("Markierungen", "Alle Markierungen anzeigen")
        ' An empty Shown means that drawing the valid folder raised no dialog at all.
        Assert.Empty(Shown)
        Dim poly As Polyline = OnLayer(Of Polyline)(MarkupLayer).Single
        ' The data lists the points as 0,0 3,4 6,0, and the drawn polyline is expected to hold
        ' them in reverse order.
        Assert.Equal("(6,0) (3,4) (0,0)", String.Join(" ", Enumerable.Range(0, poly.NumberOfVertices).Select(Function(i) poly.GetPoint2dAt(i))))
        Assert.True(poly.Closed)
        Dim circle As Circle = OnLayer(Of Circle)(MarkupLayer).Single
        ' The circle keeps its centre (10,10) and radius 2 from the data.
        Assert.Equal({10.0, 10, 2}, {circle.Center.X, circle.Center.Y, circle.Radius})
        Dim hatches As List(Of Hatch) = OnLayer(Of Hatch)(MarkupLayer)
        Assert.Equal({"SOLID", "SOLID"}, hatches.Select(Function(h) h.PatternName))
        ' Each filled element gets its own SOLID hatch, in the same order. That hatch's single
        ' loop holds the ObjectId of the polyline or circle it fills.
        Assert.Equal({poly.ObjectId, circle.ObjectId}, hatches.Select(Function(h) h.Loops.Single.Single))
        Dim texts As List(Of DBText) = OnLayer(Of DBText)(MarkupLayer)
        Assert.Equal({"Hallo", "klein"}, texts.Select(Function(t) t.TextString))
        ' Both texts are 2.5 high in the data. The scaled one keeps 2.5, while the one with
        ' scaled='0' is expected at 0.1.
        Assert.Equal({2.5, 0.1}, texts.Select(Function(t) t.Height))
        Assert.All(texts, Sub(t)
                              Assert.Equal(TextVerticalMode.TextTop, t.VerticalMode)
                              Assert.Equal(TextHorizontalMode.TextLeft, t.HorizontalMode)
                              ' Top-left justification makes AlignmentPoint coincide with
                              ' Position, so the point from the data is the text's upper left
                              ' corner.
                              Assert.Equal(t.Position, t.AlignmentPoint)
                          End Sub)
        Dim icon As BlockReference = OnLayer(Of BlockReference)(MarkupLayer).Single
        Assert.Equal({"PIN", "(1,2)"}, {icon.Name, icon.Position.ToString})
        ' rotation='90' in the data arrives as π/2 radians, compared to 6 decimals.
        Assert.Equal(Math.PI / 2, icon.Rotation, 6)
        With Layer(MarkupLayer)
            Assert.False(.IsPlottable)
            Assert.Equal(40, .Transparency.Alpha)
            ' After drawing, the markup layer must be non-plottable, have a transparency alpha of
            ' 40, and be locked.
            Assert.True(.IsLocked)
        End With
        ' A folder with a child that is no markup element fails, and gives the drawing's lock back.
        Click("Gemischt", "Alle Markierungen anzeigen")
        Assert.Equal(Bricscad.ApplicationServices.DocumentLockMode.NotLocked, Doc.LockMode())
    End Sub

    <Fact>
    Public Sub DrawElementDrawsOnlyThatElement()
        OpenDrawing(Blocks)
        Connect("Markierungen", Markups)
        ' The last message ID is read before the click and handed to the error check after it.
        Dim before As Long = ISH.ISHTools.ISHMessaging.MessagesLastID(0)
        Click("text Hallo", "Markierung zeichnen")
        Assert.False(ISH.ISHTools.ISHMessaging.MessagesErrOccured(before))
        ' Cast and Single demand that the layer holds one entity and that it is a text. Drawing
        ' one element must leave the other four undrawn.
        Dim text As DBText = OnLayer(Of Entity)(MarkupLayer).Cast(Of DBText).Single
        Assert.Equal({"Hallo", "(5,5)"}, {text.TextString, text.Position.ToString})
        Assert.True(Layer(MarkupLayer).IsLocked)
    End Sub

    <Fact>
    Public Sub ZoomToMarkupFramesThePolylineInModelSpace()
        ' The drawing opens on a paper space layout, so the zoom also has to switch to model
        ' space.
        OpenDrawing(Blocks, layout:="Layout1")
        Connect("Markierungen", Markups)
        Click("polyline", "Zoom auf Markierung")
        ' The polyline spans (0,0) to (6,4), with centre (3,2) and diagonal √52 ≈ 7.21. The
        ' expected window is five diagonals wide, so half ≈ 18.03 on each side of the centre.
        Dim half As Double = Math.Sqrt(6 * 6 + 4 * 4) * 5 / 2
        Near({3 - half, 2 - half, 3 + half, 2 + half}, View)
        Assert.Equal("Model", ISH.ISHAcadConn.AcadVersionSpecific.getAcadDocCOM(Doc, True).ActiveLayout.Name)
    End Sub

    <Fact>
    Public Sub ShowChangesDrawsPreviewsOnTheChangeLayer()
        ConnectChangesAndNewItem()
        ' Both folders are previewed, the six changes first and then the new item.
        Click("Änderungen", "Änderungen anzeigen")
        Click("Neu", "Änderungen anzeigen")
        Assert.Empty(Shown)
        Dim lines As List(Of Polyline) = OnLayer(Of Polyline)(ChangeLayer)
        ' There are three polylines with three vertices each, and each ends at its target. They
        ' preview the move of 1A3 from (100,50) to (110,50), the rotation of 2B0 around (200,50),
        ' and the move of attribute 4D1 from (400.5,51) by 2 units.
        Assert.Equal({"(100,50) (107.5,50) (110,50)", "(200.943,50) (200.361,50.871) (200,50.943)", "(400.5,51) (402,51) (402.5,51)"},
                     lines.Select(Function(p) String.Join(" ", Enumerable.Range(0, 3).Select(Function(i) p.GetPoint2dAt(i)))))
        ' The rotation preview's middle vertex lies at 67.5° around (200,50). A first segment
        ' spanning that angle as an arc has the bulge tan(67.5°/4) ≈ 0.3033.
        Assert.Equal(Math.Tan(67.5 / 4 * Math.PI / 180), lines(1).GetBulgeAt(0), 6)
        Dim value As DBText = OnLayer(Of DBText)(ChangeLayer).Single
        ' The value change of 2B1 shows its new value "18" at the attribute's place (200.5,51).
        Assert.Equal({"18", "(200.5,51)"}, {value.TextString, value.Position.ToString})
        Dim preview As BlockReference = OnLayer(Of BlockReference)(ChangeLayer).Single
        Assert.Equal({"TRAFO", "(500,50)"}, {preview.Name, preview.Position.ToString})
        Assert.Equal("T1", ISH.ISHAcadConn.ISHAcTools.BlockRefGetAttRef(New Transaction, preview.AttributeCollection, "NAME", 0).TextString)
        Dim ring As Circle = OnLayer(Of Circle)(ChangeLayer).Single
        Assert.Equal("(500,50)", ring.Center.ToString)
        ' The TRAFO extents -1..1 scaled by 2 give a 4 by 4 box. Its full diagonal √32 ≈ 5.657 is
        ' the expected ring radius around the insertion point.
        Assert.Equal(Math.Sqrt(32), ring.Radius, 6)
        ' Previews only draw: attribute 2B1 still reads 5, and block 1A3 still stands at (100,50).
        Assert.Equal({"5", "(100,50)"}, {ByHandle(Of AttributeReference)("2B1").TextString, ByHandle(Of BlockReference)("1A3").Position.ToString})
        Assert.True(Layer(ChangeLayer).IsLocked)
    End Sub

    <Fact>
    Public Sub CarryOutChangesAppliesThemToTheDrawing()
        ConnectChangesAndNewItem()
        Click("Änderungen", "Änderungen durchführen")
        ' Carrying out the new-item folder relies on the template drawing symbols.dwg that
        ' ConnectChangesAndNewItem opened.
        Click("Neu", "Änderungen durchführen")
        Assert.Empty(Shown)
        Assert.Equal("(110,50)", ByHandle(Of BlockReference)("1A3").Position.ToString)
        ' Attribute 1A4 moves with its block by the same 10 units, from (100.5,51) to (110.5,51).
        Assert.Equal("(110.5,51)", ByHandle(Of AttributeReference)("1A4").Position.ToString)
        Assert.Equal(Math.PI / 2, ByHandle(Of BlockReference)("2B0").Rotation, 6)
        ' Turning 2B0 by 90° around (200,50) turns the attribute offset (0.5,1) into (-1,0.5),
        ' which gives (199,50.5). The value change then sets "18".
        Assert.Equal({"18", "(199,50.5)"}, {ByHandle(Of AttributeReference)("2B1").TextString, ByHandle(Of AttributeReference)("2B1").Position.ToString})
        Assert.True(ByHandle(Of BlockReference)("3C0").IsErased)
        ' 3C0 was the only PIN on STROM, so erasing it leaves none.
        Assert.Empty(OnLayer(Of BlockReference)("STROM").Where(Function(b) b.Name = "PIN"))
        ' The NR change of 4D0 has no newvalue and empties the text. The relative attribute move
        ' shifts 4D1 by 2 from x 400.5 to 402.5.
        Assert.Equal({"", "(402.5,51)"}, {ByHandle(Of AttributeReference)("4D1").TextString, ByHandle(Of AttributeReference)("4D1").Position.ToString})
        Dim added As BlockReference = OnLayer(Of BlockReference)("NETZ").Single
        Assert.Equal({"TRAFO", "(500,50)"}, {added.Name, added.Position.ToString})
        Dim name As AttributeReference = ISH.ISHAcadConn.ISHAcTools.BlockRefGetAttRef(New Transaction, added.AttributeCollection, "NAME", 0)
        ' The attribute's offset (1,3) from the newitem data is added to the insertion point
        ' (500,50).
        Assert.Equal({"T1", "(501,53)"}, {name.TextString, name.Position.ToString})
        ' Height and width factor come from the newitem's attribute, not from the template's
        ' attdef with height 0.25.
        Assert.Equal({0.5, 0.8}, {name.Height, name.WidthFactor})
        With Layer("NETZ")
            ' Colour 5, lineweight 50 and plottable='0' of NETZ are taken over from the template
            ' drawing.
            Assert.Equal({5, 50}, {CInt(.Color.ColorIndex), CInt(.LineWeight)})
            Assert.False(.IsPlottable)
        End With
    End Sub

    <Fact>
    Public Sub ZoomToChangeFramesTheMove()
        OpenDrawing(Inserts)
        Connect("Änderungen", Changes, "change")
        Click("Änderung group 1A3", "Zoom auf Element durchführen")
        ' The window is 50 by 50 around (105,50), the midpoint between the old position (100,50)
        ' and the new position (110,50).
        Near({80, 25, 130, 75}, View)
    End Sub

    <Fact>
    Public Sub AutomaticZoomFollowsTheSelection()
        OpenDrawing(Inserts)
        Connect("Änderungen", Changes, "change")
        ' Ticking the box must write the shared setting, which the PanelTest constructor resets to
        ' False.
        Panel.Controls.OfType(Of CheckBox).Single(Function(c) c.Text = "Automatischer Zoom").Checked = True
        Assert.True(EvmeLio.My.MySettings.Default.as_ZoomOnSelect)
        ' Selecting the node alone, without a menu click, must give the same window as the
        ' explicit zoom.
        Tree.SelectedNode = Node("Änderung group 1A3")
        Near({80, 25, 130, 75}, View)
    End Sub

    <Fact>
    Public Sub EraseTakesEveryMarkupEntityAndLayer()
        ' Two PINs are added. One sits on a layer whose name extends the markup prefix without the
        ' underscore, and one sits on the change layer from the start.
        OpenDrawing(Blocks & "<layer name='ELDATIAViewMarkupAlt'/><insert handle='500' block='PIN' layer='ELDATIAViewMarkupAlt' x='0' y='0'/>
                               <insert handle='501' block='PIN' layer='ELDATIAViewMarkup__CHANGE' x='0' y='0'/>")
        Connect("Markierungen", Markups)
        ' Drawing the folder first creates the markup layer and its entities, so the erase has
        ' them to remove.
        Click("Markierungen", "Alle Markierungen anzeigen")
        ClickButton("CMD_Erase_Markups")
        Assert.Empty(OnLayer(Of Entity)(MarkupLayer))
        Assert.Empty(OnLayer(Of Entity)(ChangeLayer))
        ' Both layers must be deleted, not just emptied, and Layer gives Nothing for a layer that
        ' is gone.
        Assert.Null(Layer(MarkupLayer))
        Assert.Null(Layer(ChangeLayer))
        ' The "ELDATIAViewMarkupAlt" layer keeps its entity, so the erase goes by the exact layer
        ' names and not by their common start.
        Assert.Single(OnLayer(Of Entity)("ELDATIAViewMarkupAlt"))
    End Sub

    <Fact>
    Public Sub ImportFromCloudAddsTheMarkup()
        Dim uid As Guid = SignInWithDocument()
        OpenDrawing(Blocks)
        ' Init runs on a database without rows, so the tree starts empty.
        Init()
        ' The open dialog gets its only list box set to the first entry before "Öffnen" is
        ' clicked.
        Answer("Öffnen", Sub(f) All(f).OfType(Of ListBox).Single.SelectedIndex = 0)
        ClickButton("cmdSchoCloudDocs")
        Assert.Equal({"Dokument aus der Cloud"}, Shown)
        Assert.Equal("Import", Sql("SELECT DESCRIPTION FROM T_MARKUP_HEADER WHERE UID = @p0", uid.ToString))
        ' The True from the uploaded DataSet is stored in SQLite as the integer 1.
        Assert.Equal(1L, Sql("SELECT IS_CHANGE FROM T_MARKUP_LAYER WHERE HEADER_UID = @p0", uid.ToString))
        ' Nodes lists the tree depth first: the header, then its folder, then the change. TrimEnd
        ' drops trailing blanks of the node texts.
        Assert.Equal({"Import (OPEN)", "Wolke", "Änderung group 1A3"}, Nodes.Select(Function(n) n.Text.TrimEnd))
    End Sub

    <Fact>
    Public Sub AnotherDrawingIsOpenedOnRequest()
        OpenDrawing(Blocks)
        ' activate:=False keeps Doc on the first drawing while the second stays in the background.
        Dim other As Bricscad.ApplicationServices.Document = OpenDrawing(Blocks, "anderer.dwg", activate:=False)
        ' The layer row names the other drawing, so the drawing job asks to switch to it.
        Connect("Markierungen", Markups, dwg:=other.Name)
        Answer("Yes")
        Click("text Hallo", "Markierung zeichnen")
        Assert.Equal({"Dieses Markup verweist auf eine andere Zeichnung." & vbNewLine & other.Name & vbNewLine & "Möchten Sie diese öffnen?"}, Shown)
        Dim active As Bricscad.ApplicationServices.Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Assert.Equal(other.Name, active.Name)
        ' The text lands in the now active other drawing, while Doc's own markup layer stays
        ' empty.
        Assert.Single(OnLayer(Of DBText)(MarkupLayer, active))
        Assert.Empty(OnLayer(Of DBText)(MarkupLayer))
    End Sub
End Class
