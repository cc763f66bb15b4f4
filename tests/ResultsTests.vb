Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.DataCube.Query
Imports Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry
Imports Datacubist.simplebim.Developer.Desktop.Geometry3D
Imports Datacubist.simplebim.Developer.Desktop.Players
Imports Datacubist.simplebim.Developer.Desktop.Ribbon
Imports Datacubist.simplebim.Developer.Desktop.Workspace
Imports Datacubist.simplebim.Editor.Desktop.Common
Imports Infragistics.Documents.Excel
Imports Seltator.Simplebim.Addon.SeltaDex

''' <summary>
''' Results in 3D: six walls of one material each, results loaded from a sheet made by hand (impacts
''' of 40, 30, 20 and 10 for brick, concrete, steel and timber, glass unidentified, gypsum not in
''' the sheet), in a player with the add-on's workspaces, as the host runs it.
''' </summary>
Public Class ResultsTests
    ''' <summary>
    ''' Association column key, used twice: once to declare the wall table's references column, and
    ''' once in each wall's cell, where it names that wall's material row.
    ''' </summary>
    Private Const HA As String = "IFC:J:IfcObjectDefinition.HasAssociations"
    ''' <summary>
    ''' Built once in the constructor from a populate script; every test reads results, groups and
    ''' appearances through it.
    ''' </summary>
    Private ReadOnly _view As ModelViewSeltaDex
    Private ReadOnly _player As SingleModelPlayer
    ''' <summary>
    ''' All tools of every tab of the view, flattened, so Click can find a toggle by key wherever it
    ''' sits.
    ''' </summary>
    Private ReadOnly _tools As List(Of RibbonTool)

    ''' <summary>
    ''' Each entry is "wall id|material name"; an entry's position gives its material row id (M0 to
    ''' M5) and where its box sits.
    ''' </summary>
    Private Shared ReadOnly Walls As String() = {"W1|Brick", "W2|Concrete", "W3|Steel", "W4|Timber", "W5|Glass", "W6|Gypsum"}

    Public Sub New()
        ' Script header: a wall table, a references column for the associations, and a default
        ' wall appearance of 200,200,200. RESETCOLORS brings this appearance back.
        Dim lines As New List(Of String) From {"table|IFC4:IfcWall|Wall", $"column|IFC4:IfcWall|{HA}|Associations|references", "appearance|IFC4:IfcWall|200|200|200"}
        ' Splits each entry once into id and material and keeps its index, so material row M{i}
        ' and wall i stay paired.
        For Each wall In Walls.Select(Function(item, index) (Id:=item.Split("|"c)(0), Material:=item.Split("|"c)(1), Index:=index))
            ' For each wall: a named material row, a wall row whose association cell points at
            ' that material, and a box shifted along by the index so each wall has geometry of its
            ' own.
            lines.AddRange({$"row|IFC4:IfcMaterial|M{wall.Index}", $"cell|M{wall.Index}|IFC4:IfcMaterial.Name|{wall.Material}",
                            $"row|IFC4:IfcWall|{wall.Id}", $"cell|{wall.Id}|{HA}|M{wall.Index}", $"box|{wall.Id}|{wall.Index}|0|0|{wall.Index + 1}|1|1"})
        Next
        ' Overrides only W2 with a darker grey; the trailing 50 shows up as 50% transparency
        ' ("/50") once colours are reset.
        lines.Add("appearance|W2|90|90|90|50")
        _view = Populate(lines.ToArray())
        ' Both add-on workspaces are given to the player, and the model and view are made active,
        ' so the tabs and the 3D palette act as they do in the host.
        _player = New SingleModelPlayer({New WorkspaceSeltaDex, New WorkspaceSeltaDexResults}) With {.ActiveModel = _view.Model, .ActiveModelView = _view}
        _view.SetPlayer(_player)
        _player.OpenWorkspace(_view.DefaultWorkspaceGuid)
        ' Read after the workspace opens; Click relies on this list to flip toggles before the
        ' handler runs.
        _tools = _view.GetRibbonTabs().SelectMany(Function(tab) tab.Groups).SelectMany(Function(group) group.Tools).ToList()
        ' The four success rows carry absolute impacts that add up to 100, so their impact
        ' percentages equal their absolutes. Glass has no values, and Gypsum is absent, so it ends
        ' in the Ignored group.
        Import(ResultsSheet({"WALL", "Brick", "Success", 40, 400, "ID-BRICK"}, {"WALL", "Concrete", "Success", 30, 250, "ID-CONCRETE"},
                            {"WALL", "Steel", "Success", 20, 9000, "ID-STEEL"}, {"WALL", "Timber", "Success", 10, 100, "ID-TIMBER"},
                            {"WALL", "Glass", "Unidentified", Nothing, Nothing, Nothing}))
    End Sub

    ''' <summary>A results sheet as the service writes it: class, material, status, absolute, by volume and data id.</summary>
    Friend Shared Function ResultsSheet(ParamArray rows As Object()()) As String
        ' The format is the older binary one, to match the .xls name the import is handed.
        Dim workbook As New Workbook(WorkbookFormat.Excel97To2003)
        Dim sheet = workbook.Worksheets.Add("RESULTS")
        Dim header As Object() = {"CLASS", "IFCMATERIAL", "RESULT_STATUS", "RESULT_ABSOLUTE", "RESULT_BY_VOLUME", "DATA_ID", "FULL_NAME", "EPD_NUMBER"}
        ' The header is put first, so data rows start at sheet row 1. A data row may be shorter
        ' than the header; here six values leave FULL_NAME and EPD_NUMBER empty.
        For Each row In {header}.Concat(rows).Select(Function(values, index) (Values:=values, Index:=index))
            For column = 0 To row.Values.Length - 1
                sheet.Rows(row.Index).Cells(column).Value = row.Values(column)
            Next
        Next
        ' Each call writes into its own folder from Host.NewFolder, so repeated imports in one
        ' test do not overwrite an open file.
        Dim file = Path.Combine(Host.NewFolder(), "results.xls")
        workbook.Save(file, Nothing)
        Return file
    End Function

    ''' <summary>What the Load Results button does once the open dialog is answered with the file.</summary>
    Private Sub Import(file As String)
        ' The method is non-public, so it is found by name and by its single String parameter. An
        ' exception thrown inside it reaches the caller wrapped in a TargetInvocationException.
        GetType(ModelViewSeltaDex).GetMethod("ImportResultsFromExcel", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(String)}, Nothing).Invoke(_view, {file})
    End Sub

    ''' <summary>A click on a tool of the add-on's tabs; a toggle flips first, as the ribbon does.</summary>
    Private Sub Click(key As String)
        ' TryCast gives Nothing for tools that are not toggles, so only toggles are flipped; the
        ' handler then sees the new toggle state, as after a real click.
        TryCast(_tools.FirstOrDefault(Function(tool) tool.Key = key), RibbonToggleButton)?.Click()
        ' Every key is routed with the results tab key, including tools that sit on the prepare
        ' tab.
        _view.RibbonToolClick("SELTADEX_RESULTS", key)
    End Sub

    Private ReadOnly Property Palette As palette3DBase
        Get
            ' Single throws unless the player holds exactly one 3D palette instance.
            Return _player.GetPaletteInstances(New Guid(Datacubist.simplebim.Editor.Desktop.Common.Constants.Palette3D)).Single()
        End Get
    End Property

    ''' <summary>The walls the 3D view shows, or "all".</summary>
    Private Function Shown() As String
        ' Nothing means no isolation is active; SHOWALL brings the view back to this state.
        If Palette.ShownActors Is Nothing Then Return "all"
        ' A wall counts as shown when any of its reference geometry is among the shown actors. Ids
        ' come in table order, and the result is "" when none is shown.
        Return String.Join(" ", _view.Model.Tables("IFC4:IfcWall").Rows.Where(Function(row) row.ReferenceGeometry.Any(AddressOf Palette.ShownActors.Contains)).Select(Function(row) row.Id))
    End Function

    ''' <summary>The colour and transparency the 3D view shows for each wall.</summary>
    Private Function Colours() As String
        ' Walls without an appearance entry are left out, so an unloaded view yields "". Only the
        ' 50% transparency type is marked, as "/50".
        Return String.Join(" ", From row In _view.Model.Tables("IFC4:IfcWall").Rows Where _view.RowAppearances.ContainsKey(row)
                                Let look = _view.RowAppearances(row) Select $"{row.Id}:{look.Color.R},{look.Color.G},{look.Color.B}{If(look.Transparency.Type = TransparencyType.Percentage50, "/50", "")}")
    End Function

    Private Function Groups() As String
        Dim results = _view.Cube.Classifications("SELTATOR:CLASSIFICATION:RESULTS")
        ' Each group gives its name, its filtered-in row ids, then absolute, impact percentage, by
        ' volume and intensity cluster; a missing value prints as empty through ?.ToString. For
        ' example Glass gives ",0,,No Value".
        Return String.Join(" | ", _view.FilteredInGroups.GetGroupsByClassification(results, False).Select(
            Function(group) $"{group.Name}: {String.Join(" ", group.FilteredInRows.Select(Function(row) row.ModelRow.Id))} " &
                            String.Join(",", {"ABSOLUTE", "IMPACTPERCENTAGE", "BYVOLUME", "INTENSITYCLUSTER"}.Select(
                                Function(key) group.ModelGroup.GroupProperties(_view.Cube.Identities($"SELTATOR:RESULTS:{key}")).ResolvedValue?.ToString()))))
    End Function

    <Fact>
    Public Sub ImportingMakesAGroupPerResultAndAnIgnoredGroupAndABadFileKeepsThem()
        ' Each impact percentage is its absolute over the total of 100, so Brick's 40 gives 40.
        ' Glass, which is Unidentified, gets 0 and no cluster; Gypsum, with no row in the sheet,
        ' falls into Ignored.
        Dim expected = "WALL / Brick: #1 40,40,400,Lowest | WALL / Concrete: #2 30,30,250,Lowest | WALL / Steel: #3 20,20,9000,Lowest | " &
                       "WALL / Timber: #4 10,10,100,Lowest | WALL / Glass: #5 ,0,,No Value | Ignored: #6 ,0,,No Value"
        Assert.Equal(expected, Groups())
        ' Loading the same sheet again must replace the groups rather than add a second set.
        Import(ResultsSheet({"WALL", "Brick", "Success", 40, 400, "ID-BRICK"}, {"WALL", "Concrete", "Success", 30, 250, "ID-CONCRETE"},
                            {"WALL", "Steel", "Success", 20, 9000, "ID-STEEL"}, {"WALL", "Timber", "Success", 10, 100, "ID-TIMBER"},
                            {"WALL", "Glass", "Unidentified", Nothing, Nothing, Nothing}))
        Assert.Equal(expected, Groups())

        ' The file has an .xls name but holds plain text, so the workbook reader cannot open it.
        Dim notExcel = Path.Combine(Host.NewFolder(), "results.xls")
        File.WriteAllText(notExcel, "CLASS;IFCMATERIAL")
        Dim console As New StringWriter
        ' The failure is reported on the console, so output is captured; Finally restores the real
        ' writer even if Import throws.
        Dim output = System.Console.Out
        System.Console.SetOut(console)
        Try
            Import(notExcel)
        Finally
            System.Console.SetOut(output)
        End Try
        Assert.Contains("Sorry, failed to open the specified Excel file.", console.ToString())
        ' A file that fails to open must leave the loaded groups as they were.
        Assert.Equal(expected, Groups())
    End Sub

    <Fact>
    Public Sub VisualizingColoursTheObjectsByBandGreysThoseWithoutValueAndColoursNothingWithoutResults()
        ' Absolute colours W1 to W4 in separate bands, highest impact first. W5 and W6 end with
        ' the same colour as W4.
        Click("VISUALIZE_ABSOLUTE")
        Assert.Equal("W1:255,93,0 W2:254,176,5 W3:223,254,0 W4:118,205,2 W5:118,205,2 W6:118,205,2", Colours())
        Click("VISUALIZE_INTENSITY")
        ' Under intensity, the four results share the lowest cluster's colour; walls whose group
        ' has no value are greyed and made half transparent.
        Assert.Equal("W1:118,205,2 W2:118,205,2 W3:118,205,2 W4:118,205,2 W5:125,125,125/50 W6:125,125,125/50", Colours())
        Click("VISUALIZE_STATUS")
        ' Under status, Glass gets the success colour but half transparent, while Ignored Gypsum
        ' is greyed.
        Assert.Equal("W1:0,255,0 W2:0,255,0 W3:0,255,0 W4:0,255,0 W5:0,255,0/50 W6:125,125,125/50", Colours())

        ' Before any results are loaded no results group holds a value, and nothing is coloured.
        Dim unloaded = Populate("table|IFC4:IfcWall|Wall", "row|IFC4:IfcWall|W1")
        ' A player with only the prepare workspace, over a view that never had results loaded.
        unloaded.SetPlayer(New SingleModelPlayer({New WorkspaceSeltaDex}) With {.ActiveModel = unloaded.Model, .ActiveModelView = unloaded})
        unloaded.RibbonToolClick("SELTADEX_RESULTS", "VISUALIZE_INTENSITY")
        Assert.Empty(unloaded.RowAppearances)
    End Sub

    <Fact>
    Public Sub IntensityBandsNameTheClustersAndColourTheObjectsAlike()
        ' Six success rows with absolute and by-volume values of 1 to 6 and no data id; Gypsum is
        ' now present, so no Ignored group forms.
        Import(ResultsSheet(Walls.Select(Function(wall, index) New Object() {"WALL", wall.Split("|"c)(1), "Success", index + 1, index + 1, Nothing}).ToArray()))

        ' The total is 21, so Brick's impact is 1/21 = 4.76, shown as 4.8, and Gypsum's 6/21 =
        ' 28.57 gives 28.6.
        Assert.Equal("WALL / Brick: #1 1,4.8,1,Lowest | WALL / Concrete: #2 2,9.5,2,Lowest | WALL / Steel: #3 3,14.3,3,Lowest | " &
                     "WALL / Timber: #4 4,19,4,2nd Lowest | WALL / Glass: #5 5,23.8,5,2nd Lowest | WALL / Gypsum: #6 6,28.6,6,2nd Highest", Groups())
        Click("VISUALIZE_INTENSITY")
        Assert.Equal("W1:118,205,2 W2:118,205,2 W3:223,254,0 W4:255,215,5 W5:254,176,5 W6:234,121,3", Colours())
        ' With these results, band 2 holds only the 2nd Highest group (W6), and band 3 the 2nd
        ' Lowest groups (W4, W5).
        Click("SELECTINTENSITY_2")
        Assert.Equal("W6", Shown())
        Click("SELECTINTENSITY_3")
        Assert.Equal("W4 W5", Shown())
    End Sub

    <Fact>
    Public Sub SelectingIsolatesTheObjectsOfTheMatchingGroupsOrHidesAll()
        ' Each key is distinct, so each click adds one entry, and the assertion reads the values
        ' in the order the clicks added them.
        Dim isolated = New Dictionary(Of String, String)
        For Each key In {"SELECTIMPACT_HIGHEST", "SELECTIMPACT_2", "SELECTIMPACT_3", "SELECTIMPACT_LOWEST", "SELECTINTENSITY_HIGHEST",
                         "SELECTINTENSITY_LOWEST", "SELECTSTATUS_SUCCESS", "SELECTSTATUS_IGNORED"}
            Click(key)
            isolated(key) = Shown()
        Next
        ' The impact selections grow from the highest down (W1, then W1 W2, ...), while no group
        ' is in the highest intensity cluster, so that click hides every wall.
        Assert.Equal({"W1", "W1 W2", "W1 W2 W3", "W4 W5 W6", "", "W1 W2 W3 W4", "W1 W2 W3 W4 W5", "W6"}, isolated.Values)
    End Sub

    <Fact>
    Public Sub GhostingShowingAllAndResettingColoursChangeThe3DView()
        ' GHOSTOBJECTS is a toggle, flipped by Click, so two clicks return to unghosted;
        ' GHOSTOBJECTS1 ghosts as well.
        Click("GHOSTOBJECTS")
        Assert.True(Palette.IsGhosted)
        Click("GHOSTOBJECTS")
        Assert.False(Palette.IsGhosted)
        Click("GHOSTOBJECTS1")
        Assert.True(Palette.IsGhosted)
        ' An isolation first, so that SHOWALL has something to undo.
        Click("SELECTSTATUS_IGNORED")
        Click("SHOWALL")
        Assert.Equal("all", Shown())
        Click("RESETCOLORS")
        ' Reset restores the populate script's appearances, including W2's own darker,
        ' half-transparent look.
        Assert.Equal("W1:200,200,200 W2:90,90,90/50 W3:200,200,200 W4:200,200,200 W5:200,200,200 W6:200,200,200", Colours())
    End Sub

    <Fact>
    Public Sub TheMaterialBrowserShowsTheDetailsOfTheSelectedMaterial()
        ' After these two clicks exactly one browser form must be open, which Single checks.
        Click("BROWSEMATERIAL")
        Click("BROWSEMATERIAL")
        Dim browser = Application.OpenForms.OfType(Of FormMaterialBrowser).Single()
        ' Finally closes the form, so no browser is left among the open forms for later tests.
        Try
            Dim rows = _view.InScopeTables("SELTATOR:MAT").InScopeRows
            ' The second material row is Concrete; the browser title takes its name, and the
            ' address carries the sheet's data id for it.
            _player.SetSelection(New RowViewCollection(rows(1)))
            Assert.Equal("Concrete at http://127.0.0.1:8471/material?id=ID-CONCRETE&bearerToken=", $"{browser.Text} at {browser.Url}")
            ' A row the user adds without a class is no material of its own and matches no other row.
            _view.Model.Tables("SELTATOR:MAT").Rows.Add().Cells.Add("SELTATOR:MAT:MATERIAL_NAME", "Concrete")
            ' The row just added is the last in scope.
            Dim handMade = _view.InScopeTables("SELTATOR:MAT").InScopeRows.Last()
            ' Whichever order the selection has, the hand-made row must not replace or blank the
            ' Concrete details.
            _player.SetSelection(New RowViewCollection({rows(1), handMade}))
            _player.SetSelection(New RowViewCollection({handMade, rows(1)}))
            Assert.Equal("Concrete at http://127.0.0.1:8471/material?id=ID-CONCRETE&bearerToken=", $"{browser.Text} at {browser.Url}")
            ' This row's result has no details, so the browser shows the message and a blank page.
            _player.SetSelection(New RowViewCollection(rows(4)))
            Assert.Equal("No material details were found. at about:blank", $"{browser.Text} at {browser.Url}")
        Finally
            browser.Close()
        End Try
    End Sub

    <Fact>
    Public Sub PickingAnObjectPicksTheMaterialRowsThatReferToIt()
        ' Single throws unless the view offers exactly one pick solver.
        Dim solver = _view.PickSolvers.Single()
        Dim walls = _view.InScopeTables("IFC4:IfcWall").InScopeRows

        ' Picking one wall yields the material row that refers to it, and the title names that
        ' single material.
        Dim picked = solver.GetPickedRows(New RowViewCollection(walls(0)))
        Assert.Equal({"#1"}, picked.Select(Function(row) row.ModelRow.Id))
        Assert.Equal("SeltaDex Materials : Brick", solver.GetPickData(walls(0), picked, PickDataStyle.FromElementChild).Title)
        ' With two walls the title shows the count, and the one section lists each material with
        ' how many picked rows carry it.
        Dim two = solver.GetPickedRows(New RowViewCollection(walls.Take(2)))
        Dim data = solver.GetPickData(walls(0), two, PickDataStyle.FromElementChild)
        Assert.Equal("SeltaDex Materials : 2", data.Title)
        Assert.Equal({"Brick=1", "Concrete=1"}, data.Sections.Single().Items.Select(Function(item) $"{item.Key}={item.Value}"))
        Assert.False(solver.IsSingleObject)
        Dim material = _view.Model.Tables("IFC4:IfcMaterial").Rows(0)
        Dim materialView As RowView = Nothing
        ' TryGetFilteredInRow fills materialView through its ByRef argument.
        _view.TryGetFilteredInRow(material.Reference, materialView)
        ' A material row passed in comes back as itself rather than being resolved through walls.
        Assert.Equal({materialView}, solver.GetPickedRows(New RowViewCollection(materialView)))
    End Sub

    <Fact>
    Public Sub TheTabsAndTheWorkspaceToolOpenTheTwoWorkspaces()
        ' Fresh instances are made only to read each workspace's Guid for comparison with the
        ' frame.
        Dim results = New WorkspaceSeltaDexResults().Guid
        Dim prepare = New WorkspaceSeltaDex().Guid

        _view.RibbonTabClick("SELTADEX_RESULTS")
        Assert.Equal(results, Broker.Frame.Workspace.WorkspaceGuid)
        ' The results workspace splits its right area at a relative extent of 50.
        Assert.Equal(50, DirectCast(Broker.Frame.Workspace.Layout, SimpleWorkspaceLayout).AreaRight.InitialExtents.RelativeExtent)
        _view.RibbonTabClick("SELTADEX_PREPARE")
        Assert.Equal(prepare, Broker.Frame.Workspace.WorkspaceGuid)
        ' The same tool switches between the two workspaces, and it returns True because the view
        ' handled it.
        Assert.True(_view.ClickRibbonTool("WORKSPACERESULTS"))
        Assert.Equal(results, Broker.Frame.Workspace.WorkspaceGuid)
        Assert.True(_view.ClickRibbonTool("WORKSPACERESULTS"))
        Assert.Equal(prepare, Broker.Frame.Workspace.WorkspaceGuid)
    End Sub

    <Fact>
    Public Sub TheModelViewsOwnRibbonGroupsHandleTheirTools()
        ' The view owns exactly these two groups, in this order.
        Assert.Equal({"PUBLISH", "RESULTS"}, _view.RibbonGroups.Select(Function(group) group.Key))
        Assert.True(_view.ClickRibbonTool("VISUALIZE_ABSOLUTE"))
        ' Going through ClickRibbonTool flips no toggle, and here W5 and W6 come out greyed and
        ' half transparent, unlike through Click.
        Assert.Equal("W1:255,93,0 W2:254,176,5 W3:223,254,0 W4:118,205,2 W5:125,125,125/50 W6:125,125,125/50", Colours())
        Assert.True(_view.ClickRibbonTool("SELECTSTATUS_AMBIGUOUS"))
        ' No group has an ambiguous status, so selecting it hides every wall.
        Assert.Equal("", Shown())
        ' SHOWALL is not in the view's own groups, so the call reports the tool as unhandled.
        Assert.False(_view.ClickRibbonTool("SHOWALL"))
    End Sub

End Class
