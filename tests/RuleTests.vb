''' <summary>The rules, branches and error paths that the jobs rest on and no job test takes already.</summary>
Public Class RuleTests
    Inherits PanelTest

    Private Const NoConnection As String = "Es konnte keine Verbindung zu den CloudServices hergestellt werden, überprüfen Sie Ihre Einstellungen!"
    Private Const Upload As String = "als erledigt markieren und in Cloud bereitstellen"

    <Fact>
    Public Sub InitRefusesMdbAndStringsWithoutSemicolonAndReloadThenDoesNothing()
        OpenDrawing(Blocks)
        AddHeader(HeaderUid, "Prüfung")
        ' The .mdb file is refused even though the "ELDATIA;" part is there.
        Assert.False(Panel.Init("ELDATIA;Data Source=" & IO.Path.ChangeExtension(DbFile, ".mdb")))
        ' Without the "ELDATIA;" part, Init returns False as well.
        Assert.False(Panel.Init("Data Source=" & DbFile))
        ' After a failed Init, the reload shows no header and opens no dialog, although the
        ' database holds one.
        ClickButton("Aktualisieren")
        Assert.Empty(Tree.Nodes)
        Assert.Empty(Shown)
    End Sub

    <Fact>
    Public Sub ZoomToMarkupTakesTenTextHeightsWithoutMinimumAndFourRadiiAtLeastMinZoomSize()
        OpenDrawing(Blocks)
        Connect("Markierungen", "<text x='5' y='5' height='0.5' scaled='1'>a</text><circle x='10' y='10' radius='2'/>")
        Click("text", "Zoom auf Markierung")
        ' Ten heights of 0.5 make a window 5 wide around (5,5), from 2.5 to 7.5.
        Near({2.5, 2.5, 7.5, 7.5}, View)
        Click("circle", "Zoom auf Markierung")
        ' Four radii would make 8 units, but the expected window is 10 wide around (10,10).
        Near({5, 5, 15, 15}, View)
    End Sub

    <Fact>
    Public Sub ZoomToChangeFramesAttributeMovesValueChangesAndNewItems()
        OpenDrawing(Inserts)
        ' The attribute move is given relative to block 1A3, and NewItem sits inside this change
        ' folder.
        Connect("Änderungen", "<change kind='attribute' handle='1A4' blockhandle='1A3' oldx='2' oldy='0' newx='6' newy='0'/>
                               <change kind='group' handle='2B0' property='NR' newvalue='3'/>" & NewItem, "change")
        Click("Änderung attribute 1A4", "Zoom auf Element durchführen")
        ' From block 1A3 at x 100, the old and new attribute x lie at 102 and 106. The window is 8
        ' wide around their midpoint (104,50).
        Near({100, 46, 108, 54}, View)
        ' The MAST extents -1..1 have the diagonal √8 ≈ 2.83, and two diagonals on each side make
        ' half ≈ 5.66.
        Dim half As Double = Math.Sqrt(8) * 2
        Click("Änderung group 2B0", "Zoom auf Element durchführen")
        Near({200 - half, 50 - half, 200 + half, 50 + half}, View)
        ' For the TRAFO item, the half width is 2.5 × √8 ≈ 7.07.
        half = Math.Sqrt(8) * 2.5
        Click("Neu: TRAFO", "Zoom auf Element durchführen")
        Near({500 - half, 50 - half, 500 + half, 50 + half}, View)
        Assert.Empty(Shown)
    End Sub

    <Fact>
    Public Sub RunningChangesAgainKeepsTheBlockAtItsTargetButShiftsTheAttributeAgain()
        OpenDrawing(Inserts)
        Connect("Änderungen", "<change kind='group' handle='1A3' oldx='100' oldy='50' newx='110' newy='50'/>
                               <change kind='attribute' handle='4D1' blockhandle='4D0' oldx='0.5' oldy='1' newx='2.5' newy='1'/>", "change")
        For run As Integer = 1 To 2
            Click("Änderung group 1A3", "Änderung durchführen")
            Click("Änderung attribute 4D1", "Änderung durchführen")
        Next
        ' The block move sets the position absolutely, so the second run leaves 1A3 at (110,50).
        Assert.Equal("(110,50)", ByHandle(Of BlockReference)("1A3").Position.ToString)
        ' The attribute move adds its offset on each run: 400.5 + 2 + 2 = 404.5.
        Assert.Equal("(404.5,51)", ByHandle(Of AttributeReference)("4D1").Position.ToString)
    End Sub

    <Fact>
    Public Sub AFailingChangeIsReportedAndTheOthersInTheFolderAreStillCarriedOut()
        OpenDrawing(Inserts)
        ' Handle FFF is not in the drawing and FEHLT is no attribute of 2B0, so only the third
        ' change is valid.
        Connect("Änderungen", "<change kind='group' handle='FFF' oldx='0' oldy='0' newx='1' newy='1'/>
                               <change kind='group' handle='2B0' property='FEHLT' newvalue='1'/>
                               <change kind='group' handle='1A3' oldx='100' oldy='50' newx='110' newy='50'/>", "change")
        Click("Änderungen", "Änderungen durchführen")
        ' Both failures are reported in one dialog.
        Dim message As String = Shown.Single
        Assert.Contains("Fehler beim Ausführen von Änderungen", message)
        Assert.Contains("Altes Attribut(FEHLT) ist bei Block mit Handle '&H2B0' nicht vorhanden.", message)
        ' The valid change that follows the failures is still carried out.
        Assert.Equal("(110,50)", ByHandle(Of BlockReference)("1A3").Position.ToString)
    End Sub

    <Fact>
    Public Sub AMissingOrEmptyDrawingNameAsksWhetherToUseTheCurrentDrawing()
        OpenDrawing(Blocks)
        Dim missing As String = IO.Path.Combine(Folder, "fehlt.dwg")
        AddHeader(HeaderUid, "Prüfung")
        ' One layer names a drawing file that does not exist, and the other an empty name.
        AddLayer("Fehlt", "<text x='1' y='1' height='1' scaled='1'>fehlt</text>", dwg:=missing)
        AddLayer("Ohne", "<text x='2' y='2' height='1' scaled='1'>ohne</text>", dwg:="", sort:=1)
        Init()
        ' Answers are queued before each click: Yes draws in the current drawing, and No skips
        ' drawing.
        Answer("Yes")
        Click("text fehlt", "Markierung zeichnen")
        Answer("No")
        Click("text ohne", "Markierung zeichnen")
        Assert.Equal({"Die Zeichnung zu diesem Markup kann nicht gefunden werden." & vbNewLine & "Möchten Sie es in der aktuellen Zeichnung anzeigen?" & vbNewLine & vbNewLine & missing,
                      "Zu diesem Markup ist keine Zeichnung definiert." & vbNewLine & "Möchten Sie es in der aktuellen Zeichnung anzeigen?"}, Shown)
        ' Only the text answered with Yes was drawn.
        Assert.Equal({"fehlt"}, OnLayer(Of DBText)(MarkupLayer).Select(Function(t) t.TextString))
    End Sub

    <Fact>
    Public Sub ImportingAnExistingMarkupAgainSaysSoAndAddsNothing()
        SignInWithDocument()
        OpenDrawing(Blocks)
        Init()
        For import As Integer = 1 To 2
            Answer("Öffnen", Sub(f) All(f).OfType(Of ListBox).Single.SelectedIndex = 0)
            ClickButton("cmdSchoCloudDocs")
        Next
        ' The second import shows the dialog again and then reports that the markup exists.
        Assert.Equal({"Dokument aus der Cloud", "Dokument aus der Cloud", "Das Markup existiert bereits!"}, Shown)
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM T_MARKUP_HEADER"))
        ' Neither the header nor the layer row is doubled.
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM T_MARKUP_LAYER"))
    End Sub

    <Fact>
    Public Sub CloudJobsWithoutUserStoreOrHidOrOnCancelChangeNothing()
        OpenDrawing(Blocks)
        Connect("Markierungen", Markups)
        ' No user is signed in yet, so both cloud jobs report that no connection could be made.
        Click("Prüfung", Upload)
        ClickButton("cmdSchoCloudDocs")
        ' This user's store folder does not exist. The upload again reports no connection, and the
        ' import reports an error.
        CloudServices.CloudServices.CurrentUser = New CloudServices.CloudUser With {.URL = IO.Path.Combine(Folder, "fehlt")}
        Click("Prüfung", Upload)
        ClickButton("cmdSchoCloudDocs")
        Dim store As String = SignIn()
        ' The upload is confirmed without choosing a folder, which brings the no-HID message. The
        ' upload after it is cancelled.
        Answer("Bereitstellen")
        Click("Prüfung", Upload)
        Answer("Abbrechen")
        Click("Prüfung", Upload)
        ' Only the first line of each dialog is compared.
        Assert.Equal({NoConnection, NoConnection, NoConnection, "Es ist ein Fehler beim Importieren aufgetreten.",
                      "In Cloud bereitstellen", "Es wurde keine HID ausgewählt!", "In Cloud bereitstellen"},
                     Shown.Select(Function(s) s.Split({vbNewLine}, StringSplitOptions.None)(0)))
        ' None of these attempts closes the markup or writes a file to the store.
        Assert.Equal("OPEN", Sql("SELECT STATE FROM T_MARKUP_HEADER"))
        Assert.Empty(IO.Directory.GetFiles(store, "*", IO.SearchOption.AllDirectories))
    End Sub
End Class
