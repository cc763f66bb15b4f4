' The start: a short host program that does the host's part for the add-on and no more. It loads
' the add-on and its modules, opens a model file, imports the add-on's template, opens the default
' workspace and runs commands, one a line, from its arguments and then from standard input.
Imports System.Globalization
Imports System.IO
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.Columns
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.DataCube.Layers
Imports Datacubist.simplebim.Developer.Core.DataCube.Query
Imports Datacubist.simplebim.Developer.Desktop
Imports Datacubist.simplebim.Developer.Desktop.Players
Imports Datacubist.simplebim.Developer.Desktop.Ribbon
Imports Datacubist.simplebim.Developer.Desktop.Workspace
Imports Datacubist.simplebim.Editor.Core.Template
Imports Datacubist.simplebim.Editor.Desktop.Common
Imports Datacubist.simplebim.Editor.Desktop.Modules.Basic
Imports Seltator.Simplebim.Addon.SeltaDex

Module Program
    ''' <summary>
    ''' Number parsing and formatting go through the invariant culture, so "2.5" reads and prints
    ''' the same whatever the machine's locale.
    ''' </summary>
    Private ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture
    ''' <summary>
    ''' Holds one instance of each module type created in Main; the startup view, the workspace
    ''' modules and the workspace name in Dump are all looked up in this list.
    ''' </summary>
    Private ReadOnly _modules As New List(Of Object)
    Private _model As Model
    Private _view As IModelViewModule
    Private _player As SingleModelPlayer
    Private _tabs As List(Of RibbonTab)
    ''' <summary>
    ''' Holds the key of the tab last opened by a tab command, or the first tab at startup; the tool
    ''' command sends a key that matches no tool in any tab to this tab.
    ''' </summary>
    Private _openTab As String

    <STAThread>
    Function Main(args As String()) As Integer
        Dim addon As New AddonSeltaDex
        If Not addon.Enabled Then Return 1
        addon.ApplicationStartup()
        Broker.Frame.ModuleLoader.Register(addon)
        For Each type In addon.GetType().Assembly.GetTypes()
            ' Takes the concrete classes of the add-on's assembly that carry a Guid through either
            ' interface, leaving out desktop add-on modules, since the add-on itself was created
            ' above; each class needs a public parameterless constructor or CreateInstance throws.
            If type.IsClass AndAlso Not type.IsAbstract AndAlso Not GetType(IDesktopAddonModule).IsAssignableFrom(type) AndAlso
               (GetType(IIdentifiableModule).IsAssignableFrom(type) OrElse GetType(Guided).IsAssignableFrom(type)) Then
                _modules.Add(Activator.CreateInstance(type))
            End If
        Next
        ' Only modules that are template modules join the template engine, which the run command
        ' later searches by name.
        TemplateEngine.Modules.AddRange(_modules.OfType(Of ITemplateModule))

        ' args(0) is the model file; with no arguments this throws before any command runs.
        _model = Model.Load(args(0))
        Dim startup As String = Nothing
        addon.Configuration.TryGetValue("SIMPLEBIM3_STARTUP", startup)
        ' The configuration must hold SIMPLEBIM3_STARTUP as a Guid string of a loaded view module;
        ' if the key is missing, startup stays Nothing and New Guid throws, and if no module
        ' matches, First throws.
        _view = _modules.OfType(Of IModelViewModule).First(Function(item) item.Guid = New Guid(startup))
        _player = New SingleModelPlayer(_modules.OfType(Of IWorkspaceModule)) With {.ActiveModel = _model, .ActiveModelView = _view}
        _view.SetPlayer(_player)
        _view.ModelView.LoadModel(_model)
        ' Runs after LoadModel, so the template is applied to a view that already holds the model;
        ' the default workspace opens only afterwards.
        ImportTemplate(TemplateEngine.ImportTemplateKey)
        _player.OpenWorkspace(_view.DefaultWorkspaceGuid)
        ' The view must also implement IWithRibbonTabs, or DirectCast throws, and must have at
        ' least one tab, whose key becomes the open tab.
        _tabs = DirectCast(_view, IWithRibbonTabs).GetRibbonTabs()
        _openTab = _tabs.First().Key

        ' Commands in the arguments after the model path run first, then each non-blank line of
        ' standard input until it ends; each is echoed after "> ", so the output reads as a
        ' transcript.
        For Each line In args.Skip(1).Concat(ReadLines(Console.In))
            Console.WriteLine($"> {line}")
            ' An exception from one command is printed with its type name, and the loop goes on to
            ' the next line.
            Try
                Run(line.Trim())
            Catch ex As Exception
                Console.WriteLine($"Exception: {ex.GetType().Name}: {ex.Message}")
            End Try
        Next
        addon.ApplicationClose()
        Return 0
    End Function

    ''' <summary>
    ''' Yields lines lazily and skips empty or whitespace-only ones; lines come back untrimmed, and
    ''' Main trims them before Run.
    ''' </summary>
    Private Iterator Function ReadLines(reader As TextReader) As IEnumerable(Of String)
        Dim line = reader.ReadLine()
        While line IsNot Nothing
            If line.Trim() <> String.Empty Then Yield line
            line = reader.ReadLine()
        End While
    End Function

    ''' <summary>Applies the template file in Add-on Templates whose key line names the key.</summary>
    Private Sub ImportTemplate(key As String)
        Dim folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Add-on Templates")
        For Each file In Directory.GetFiles(folder)
            ' A file matches when one of its lines is exactly "key", a tab and the key, with no
            ' trimming; every matching file is applied in the order GetFiles returns, and a
            ' missing folder throws.
            If IO.File.ReadLines(file).Any(Function(line) line = $"key{vbTab}{key}") Then
                TemplateEngine.ApplyTemplateFromFile(_view.ModelView, file)
                Console.WriteLine($"Template imported: {key}")
            End If
        Next
    End Sub

    ''' <summary>
    ''' The first word is the command and the rest is its argument; parts splits that argument once
    ''' more, so "text NAME some words" gives the key NAME and the text "some words".
    ''' </summary>
    Private Sub Run(line As String)
        Dim words = line.Split({" "c}, 2)
        Dim rest = If(words.Length > 1, words(1), String.Empty)
        Dim parts = rest.Split({" "c}, 2)
        Select Case words(0)
            Case "tab"
                _openTab = rest
                DirectCast(_view, IWithRibbonTabs).RibbonTabClick(rest)
            Case "tool"
                ' Searches the tools of every tab, children included, for the key; a hit supplies
                ' its own tab key, and a miss falls back to the tab last opened.
                Dim hit = (From tab In _tabs From tool In ToolsOf(tab.Groups) Where tool.Item1.Key = rest Select tab.Key, tool).FirstOrDefault()
                Dim tabKey = If(hit Is Nothing, _openTab, hit.Key)
                ' A disabled hit stops here, so the add-on never hears of the click; a key found
                ' nowhere is still passed on unchecked.
                If hit IsNot Nothing AndAlso Not Press(hit.tool) Then Return
                DirectCast(_view, IWithRibbonTabs).RibbonToolClick(tabKey, rest)
            Case "group"
                Dim editor = DirectCast(_view.ModelView, ModelViewEditorBase)
                ' Searches the editor's own ribbon groups rather than the tabs, and then prints
                ' whether the editor handled the click.
                Dim tool = ToolsOf(editor.RibbonGroups).FirstOrDefault(Function(item) item.Item1.Key = rest)
                If tool IsNot Nothing AndAlso Not Press(tool) Then Return
                Console.WriteLine(If(editor.ClickRibbonTool(rest), "handled", "not handled"))
            Case "text"
                FindTool(Of RibbonTextBox)(parts(0)).Text = If(parts.Length > 1, parts(1), String.Empty)
            Case "check"
                ' "check KEY on" ticks the box and any other word unticks it; a missing second
                ' word throws.
                FindTool(Of RibbonCheckBox)(parts(0)).Checked = parts(1) = "on"
            Case "set"
                ' Splitting into at most three fields keeps the spaces in the text, so "set #1
                ' NAME two words" stores "two words".
                Dim fields = rest.Split({" "c}, 3)
                SetCell(fields(0), fields(1), If(fields.Length > 2, fields(2), String.Empty))
            Case "select"
                _player.SetSelection(RowViews(rest))
            Case "pick"
                Pick(RowViews(rest))
            Case "run"
                ' Applies the first template module whose current or former name equals the
                ' argument; when none matches, First throws.
                TemplateEngine.Modules.First(Function(item) item.Name = rest OrElse item.OldNames.Contains(rest)).Apply(_view.ModelView)
            Case "dump"
                Dump()
            Case Else
                Console.WriteLine($"Unknown command: {words(0)}")
        End Select
    End Sub

    ''' <summary>Every tool of the groups with the tool that holds it: a button's menu items, an option set's options.</summary>
    Private Iterator Function ToolsOf(groups As IEnumerable(Of RibbonGroup)) As IEnumerable(Of Tuple(Of RibbonTool, RibbonTool))
        ' Each top-level tool comes first with Nothing as its holder, followed by its children,
        ' one level deep, with the tool as their holder.
        For Each tool In groups.SelectMany(Function(group) group.Tools)
            Yield Tuple.Create(tool, CType(Nothing, RibbonTool))
            ' Takes a button's menu items when they are not Nothing, else an option set's options;
            ' for any other tool this gives Nothing, which the next loop treats as no children.
            Dim children As IEnumerable(Of RibbonTool) = If(TryCast(tool, RibbonButton)?.MenuItems, TryCast(tool, RibbonOptionSet)?.Options)
            For Each child In If(children, Enumerable.Empty(Of RibbonTool))
                Yield Tuple.Create(child, tool)
            Next
        Next
    End Function

    Private Function FindTool(Of T As RibbonTool)(key As String) As T
        ' Throws when no tool of type T has the key; if several tools share the key, the first in
        ' tab and group order wins.
        Return (From tab In _tabs From tool In ToolsOf(tab.Groups) Select tool.Item1).OfType(Of T).First(Function(tool) tool.Key = key)
    End Function

    ''' <summary>What the ribbon does on a click before the add-on hears of it; False for a disabled tool.</summary>
    Private Function Press(tool As Tuple(Of RibbonTool, RibbonTool)) As Boolean
        ' A child counts as disabled when either it or its holder is disabled, so an option inside
        ' a disabled option set prints "KEY is disabled".
        If Not tool.Item1.Enabled OrElse (tool.Item2 IsNot Nothing AndAlso Not tool.Item2.Enabled) Then
            Console.WriteLine($"{tool.Item1.Key} is disabled")
            Return False
        End If
        ' A toggle button flips its own state, and an option becomes the selected key of its
        ' option set, before the click reaches the add-on.
        TryCast(tool.Item1, RibbonToggleButton)?.Click()
        Dim options = TryCast(tool.Item2, RibbonOptionSet)
        If options IsNot Nothing Then options.SelectedKey = tool.Item1.Key
        Return True
    End Function

    ''' <summary>A row by its id: #N for the Nth row of the material table, else the model file's id.</summary>
    Private Function FindRow(id As String) As Row
        ' An id starting with # is matched, # included, against the Id of the rows of the material
        ' table only; any other id searches every table; either way, no match throws.
        If id.StartsWith("#") Then Return _model.Tables("SELTATOR:MAT").Rows.First(Function(row) row.Id = id)
        Return (From table In _model.Tables From row In table.Rows Where row.Id = id Select row).First()
    End Function

    Private Function RowViews(ids As String) As RowViewCollection
        Dim rows As New RowViewCollection
        ' Ids are separated by spaces; a row that exists but is filtered out of the view is
        ' dropped silently, so the result can be empty.
        For Each id In ids.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim view As RowView = Nothing
            If _view.ModelView.TryGetFilteredInRow(FindRow(id).Reference, view) Then rows.Add(view)
        Next
        Return rows
    End Function

    ''' <summary>The user edits a cell of the material table.</summary>
    Private Sub SetCell(id As String, columnKey As String, text As String)
        Dim row = FindRow(id)
        ' Tries the column key as given, then with the material-table prefix, so "NAME" also finds
        ' SELTATOR:MAT:NAME.
        Dim column = If(row.Table.Columns(columnKey), row.Table.Columns($"SELTATOR:MAT:{columnKey}"))
        ' Measure and double columns take the text parsed with the invariant culture, so a decimal
        ' point is expected; any other column type stores the text as written.
        Select Case column.ColumnType
            Case ColumnType.MeasureValue : row.Cells.Add(column.Key, New MeasureValue(Double.Parse(text, Invariant)))
            Case ColumnType.DoubleValue : row.Cells.Add(column.Key, Double.Parse(text, Invariant))
            Case Else : row.Cells.Add(column.Key, text)
        End Select
    End Sub

    Private Sub Pick(candidates As RowViewCollection)
        Dim editor = DirectCast(_view.ModelView, ModelViewEditorBase)
        ' Runs each solver that is relevant to the editor; candidates.First() throws when no
        ' visible row was given, so pick needs at least one.
        For Each solver In editor.PickSolvers.Where(Function(item) item.IsRelevant(editor))
            Dim picked = solver.GetPickedRows(candidates)
            Dim data = solver.GetPickData(candidates.First(), picked, PickDataStyle.FromElementChild)
            Console.WriteLine($"Pick {solver.Name}: {data.Title} (single object: {solver.IsSingleObject})")
            Console.WriteLine($"  picked: {String.Join(" ", picked.Select(Function(row) row.ModelRow.Id))}")
            For Each section In data.Sections
                Console.WriteLine($"  {section.Title}: {String.Join(", ", section.Items.Select(Function(item) $"{item.Key}={item.Value}"))}")
            Next
        Next
    End Sub

    ''' <summary>
    ''' Prints doubles with at most six decimals and no trailing zeros (2.5000001 gives "2.5", 3
    ''' gives "3") and adds the unit symbol for a measure column; a Nothing column gets no unit.
    ''' </summary>
    Private Function Text(value As CellValueBase, column As ColumnBase) As String
        Dim measure = TryCast(column, MeasureValueColumn)
        If TypeOf value Is CellValueBase(Of Double) Then
            Dim number = DirectCast(value, CellValueBase(Of Double)).Value.ToString("0.######", Invariant)
            Return If(measure Is Nothing, number, $"{number} {measure.Unit.UnitSymbol}")
        End If
        Return value.ToString()
    End Function

    Private Sub Dump()
        Dim materials = _model.Tables("SELTATOR:MAT")
        ' A missing material table prints "0 rows" and no row lines instead of failing.
        Console.WriteLine($"Material table: {If(materials?.Rows.Count, 0)} rows")
        For Each row In If(materials?.Rows, Enumerable.Empty(Of Row))
            ' Lists only non-empty cells, as column name=text, joined with " | ".
            Dim cells = From column In materials.Columns Let cell = row.Cells(column) Where cell.HasNonEmptyValue
                        Select $"{column.Name}={Text(cell.Value, column)}"
            Console.WriteLine($"  {row.Id}: {String.Join(" | ", cells)}")
        Next

        Dim results = _model.Cube.Classifications("SELTATOR:CLASSIFICATION:RESULTS")
        Dim category As RowGroupCategory = Nothing
        ' Results groups print only when the classification exists and the model has a group
        ' category for it; properties whose resolved value is Nothing are left out.
        If results IsNot Nothing AndAlso _model.GroupCategories.TryGetCategory(results, category) Then
            Console.WriteLine("Results groups:")
            For Each group In _view.ModelView.FilteredInGroups.GetGroupsByClassification(results, False)
                Dim values = From identity In category.Properties Let value = group.ModelGroup.GroupProperties(identity).ResolvedValue
                             Where value IsNot Nothing Select $"{identity.Name}={Text(value, Nothing)}"
                Console.WriteLine($"  {group.Name}: rows {String.Join(" ", group.FilteredInRows.Select(Function(row) row.ModelRow.Id))}; {String.Join(" | ", values)}")
            Next
        End If

        Dim palette = _player.GetPaletteInstances(New Guid(Constants.Palette3D)).FirstOrDefault()
        If palette IsNot Nothing Then
            ' ShownActors of Nothing means everything is shown; otherwise a row is listed when any
            ' of its geometry keys is shown, and an empty list prints "none".
            Dim shown = If(palette.ShownActors Is Nothing, "all",
                String.Join(" ", From table In _model.Tables From row In table.Rows
                                 Where row.ReferenceGeometry.Any(Function(key) palette.ShownActors.Contains(key)) Select row.Id))
            Console.WriteLine($"3D: ghost {If(palette.IsGhosted, "on", "off")}; shown: {If(shown = String.Empty, "none", shown)}")
        End If
        For Each pair In _view.ModelView.RowAppearances
            Console.WriteLine($"  {pair.Key.Id}: colour {pair.Value.Color.R},{pair.Value.Color.G},{pair.Value.Color.B}; transparency {pair.Value.Transparency}")
        Next

        ' Names the loaded workspace module whose Guid equals the frame's current workspace; when
        ' none matches, the name prints empty.
        Dim workspace = _modules.OfType(Of IWorkspaceModule).FirstOrDefault(Function(item) item.Guid = Broker.Frame.Workspace.WorkspaceGuid)
        Console.WriteLine($"Workspace: {workspace?.Name}")
        Dim boxes = From tab In _tabs From tool In ToolsOf(tab.Groups) Select tool.Item1
        ' A masked box with a password character prints one asterisk per character ("abc" gives
        ' "***"); disabled tools of all tabs, children included, are listed by key.
        Console.WriteLine($"Ribbon: {String.Join(" | ", boxes.OfType(Of RibbonTextBox).Select(Function(box) $"{box.Key}={If(box.MaskText AndAlso box.PasswordChar <> Nothing, New String("*"c, If(box.Text, "").Length), box.Text)}"))}; disabled: {String.Join(" ", boxes.Where(Function(tool) Not tool.Enabled).Select(Function(tool) tool.Key))}")
        For Each browser In System.Windows.Forms.Application.OpenForms.OfType(Of FormMaterialBrowser)
            Console.WriteLine($"Material browser: {browser.Text} at {browser.Url}")
        Next
    End Sub
End Module
