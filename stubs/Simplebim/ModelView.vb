' Stand-in for the host's model views (tables, rows, columns and groups as one view shows them),
' template modules, pick solvers and commands. Views are built through the overridable factory
' and filter methods, as the host builds them.
Imports System.Collections.ObjectModel
Imports Datacubist.simplebim.Developer.Core.DataCube.Commands
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.Columns
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.DataCube.Identification
Imports Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry
Imports Datacubist.simplebim.Developer.Core.Application
Imports Datacubist.simplebim.Developer.Core.Units

Namespace Datacubist.simplebim.Developer.Core.DataCube.DataModelView

    Public Class ModelViewReloadEventArgs
        Inherits EventArgs
    End Class

    Public Class ModelView
        Protected _model As Model
        Private _inScopeTables As ModelViewInscopeTableCollection

        Public Event ModelReloaded(source As ModelView, e As ModelViewReloadEventArgs)

        Public ReadOnly Property Model As Model
            Get
                Return _model
            End Get
        End Property

        Public ReadOnly Property Cube As Cube
            Get
                Return _model.Cube
            End Get
        End Property

        Public ReadOnly Property InScopeTables As ModelViewInscopeTableCollection
            Get
                Return _inScopeTables
            End Get
        End Property

        ''' <summary>The table views that pass TableFilter, for every table of the model now.</summary>
        Public ReadOnly Property FilteredInTables As ModelViewInscopeTableCollection
            Get
                Dim tables As New ModelViewInscopeTableCollection(Nothing)
                tables.AddRange(From table In _model.Tables Select view = _inScopeTables(table) Where TableFilter(view))
                Return tables
            End Get
        End Property

        Public ReadOnly Property InScopeGroups As ModelViewGroupCollection
        Public ReadOnly Property FilteredInGroups As ModelViewGroupCollection
        Public ReadOnly Property TableClassifications As New TableClassificationCollection
        ''' <summary>The colour and transparency that the 3D view shows for a row.</summary>
        Public ReadOnly Property RowAppearances As New Dictionary(Of Row, Appearance3D)

        Public ReadOnly Property IsSuspendedEvents As Boolean

        ''' <summary>The host loads a model into the view.</summary>
        Public Sub LoadModel(model As Model)
            _model = model
            CreateTables()
        End Sub

        Public Sub ReloadModel(keepSelection As Boolean, keepGroups As Boolean, keepAppearances As Boolean)
            CreateTables()
            RaiseEvent ModelReloaded(Me, New ModelViewReloadEventArgs)
        End Sub

        Private Sub CreateTables()
            _inScopeTables = New ModelViewInscopeTableCollection(Me)
            For Each table In _model.Tables
                _inScopeTables.GetOrAdd(table)
            Next
            AfterCreateTables(_inScopeTables)
        End Sub

        Friend Function CreateTable(table As Table) As TableView
            Return GetNewTable(table)
        End Function

        Protected Overridable Function GetNewTable(modelTable As Table) As TableView
            Return New TableView(Me, modelTable)
        End Function

        Protected Overridable Function TableFilter(item As TableView) As Boolean
            Return True
        End Function

        ''' <summary>Shows every group of the model once the tables are there.</summary>
        Protected Overridable Sub AfterCreateTables(inScopeTables As ModelViewInscopeTableCollection)
            _InScopeGroups = New ModelViewGroupCollection(Me)
            _FilteredInGroups = New ModelViewGroupCollection(Me)
            For Each group In _model.Groups
                _FilteredInGroups.Add(_InScopeGroups.Add(group))
            Next
        End Sub

        Protected Overridable Sub AddActorsReferencedByRow(item As RowView, actors As ActorKeyCollection)
            If item.ModelRow.HasReferenceGeometry Then actors.Merge(item.ModelRow.ReferenceGeometry)
        End Sub

        ''' <summary>The actors that the 3D view draws for these rows.</summary>
        Public Function GetActors(rows As IEnumerable(Of RowView)) As ActorKeyCollection
            Dim actors As New ActorKeyCollection
            For Each row In rows
                AddActorsReferencedByRow(row, actors)
            Next
            Return actors
        End Function

        Public Function TryGetFilteredInRow(reference As ReferenceValue, ByRef rowView As RowView) As Boolean
            Dim row As Row = Nothing
            If reference Is Nothing OrElse Not reference.TryGetRow(_model, row) Then Return False
            Dim tableView = _inScopeTables(row.Table)
            If Not TableFilter(tableView) Then Return False
            Dim view = tableView.GetRowView(row)
            If Not tableView.IsFilteredIn(view) Then Return False
            rowView = view
            Return True
        End Function

        Public Sub SuspendEvents(suspend As Boolean)
            _IsSuspendedEvents = suspend
        End Sub

        Public Sub ResumeEvents(raise As Boolean)
            _IsSuspendedEvents = False
        End Sub
    End Class

    ''' <summary>Table views by key or table; a table added to the model later gets its view on first use.</summary>
    Public Class ModelViewInscopeTableCollection
        Inherits List(Of TableView)
        Private ReadOnly _owner As ModelView

        Friend Sub New(owner As ModelView)
            _owner = owner
        End Sub

        Default Public Overloads ReadOnly Property Item(key As String) As TableView
            Get
                Dim view = Find(Function(candidate) candidate.Key = key)
                If view Is Nothing AndAlso _owner IsNot Nothing AndAlso _owner.Model.Tables.Contains(key) Then Return Item(_owner.Model.Tables(key))
                Return view
            End Get
        End Property

        Default Public Overloads ReadOnly Property Item(table As Table) As TableView
            Get
                Return GetOrAdd(table)
            End Get
        End Property

        Friend Function GetOrAdd(table As Table) As TableView
            Dim view = Find(Function(candidate) candidate.ModelTable Is table)
            If view Is Nothing AndAlso _owner IsNot Nothing Then
                view = _owner.CreateTable(table)
                Add(view)
            End If
            Return view
        End Function

        Public Function TryGetTable(table As Table, ByRef tableView As TableView) As Boolean
            tableView = Find(Function(view) view.ModelTable Is table)
            Return tableView IsNot Nothing
        End Function
    End Class

    Public Class TableClassificationCollection
        ''' <summary>Classifies the table that the view shows.</summary>
        Public Sub Add(classification As ClassificationBase, tableView As TableView)
            If Not tableView.ModelTable.Classifications.Contains(classification.Key) Then tableView.ModelTable.Classifications.Add(classification)
        End Sub
    End Class

    ''' <summary>
    ''' One table as a view shows it. Rows and columns get their views through GetNewRow and
    ''' GetNewColumn as the table gains them, and RowFilter and ColumnFilter say which are filtered in.
    ''' </summary>
    Public Class TableView
        Private ReadOnly _rowViews As New Dictionary(Of Row, RowView)
        Private ReadOnly _columnViews As New Dictionary(Of ColumnBase, ColumnView)

        Public Sub New(model As ModelView, modelTable As Table)
            ModelView = model
            Me.ModelTable = modelTable
        End Sub

        Public ReadOnly Property ModelView As ModelView
        Public ReadOnly Property ModelTable As Table

        Public ReadOnly Property Key As String
            Get
                Return ModelTable.Key
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return ModelTable.Name
            End Get
        End Property

        Public ReadOnly Property Identities As IdentityCollection
            Get
                Return ModelTable.Identities
            End Get
        End Property

        Public ReadOnly Property InScopeRows As RowViewCollection
            Get
                Return New RowViewCollection(ModelTable.Rows.Select(AddressOf GetRowView))
            End Get
        End Property

        Public ReadOnly Property FilteredInRows As RowViewCollection
            Get
                Return New RowViewCollection(InScopeRows.Where(AddressOf RowFilter))
            End Get
        End Property

        Public ReadOnly Property InScopeColumns As ColumnViewCollection
            Get
                Dim columns As New ColumnViewCollection
                For Each column In ModelTable.Columns
                    If Not _columnViews.ContainsKey(column) Then _columnViews.Add(column, GetNewColumn(column))
                    columns.Add(_columnViews(column))
                Next
                Return columns
            End Get
        End Property

        Public ReadOnly Property FilteredInColumns As ColumnViewCollection
            Get
                Dim columns As New ColumnViewCollection
                columns.AddRange(InScopeColumns.Where(AddressOf ColumnFilter))
                Return columns
            End Get
        End Property

        Friend Function GetRowView(row As Row) As RowView
            If Not _rowViews.ContainsKey(row) Then _rowViews.Add(row, GetNewRow(row))
            Return _rowViews(row)
        End Function

        Friend Function IsFilteredIn(row As RowView) As Boolean
            Return RowFilter(row)
        End Function

        Protected Overridable Function GetNewColumn(modelColumn As ColumnBase) As ColumnView
            Return New ColumnView(Me, modelColumn)
        End Function

        Protected Overridable Function GetNewRow(modelRow As Row) As RowView
            Return New RowView(Me, modelRow)
        End Function

        Protected Overridable Function ColumnFilter(item As ColumnView) As Boolean
            Return True
        End Function

        Protected Overridable Function RowFilter(item As RowView) As Boolean
            Return True
        End Function
    End Class

    Public Class ColumnView
        Public Sub New(table As TableView, modelColumn As ColumnBase)
            Me.Table = table
            Me.ModelColumn = modelColumn
        End Sub

        Public ReadOnly Property Table As TableView
        Public ReadOnly Property ModelColumn As ColumnBase

        Public ReadOnly Property Key As String
            Get
                Return ModelColumn.Key
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return ModelColumn.Name
            End Get
        End Property

        Public ReadOnly Property Identities As IdentityCollection
            Get
                Return ModelColumn.Identities
            End Get
        End Property

        Public ReadOnly Property ColumnType As ColumnType
            Get
                Return ModelColumn.ColumnType
            End Get
        End Property

        Public ReadOnly Property AggregationType As AggregationType
            Get
                Return ModelColumn.AggregationType
            End Get
        End Property
    End Class

    Public Class ColumnViewCollection
        Inherits List(Of ColumnView)

        Default Public Overloads ReadOnly Property Item(key As String) As ColumnView
            Get
                Return Find(Function(column) column.Key = key)
            End Get
        End Property
    End Class

    Public Class RowView
        Public Sub New(table As TableView, modelRow As Row)
            Me.Table = table
            Me.ModelRow = modelRow
        End Sub

        Public ReadOnly Property Table As TableView
        Public ReadOnly Property ModelRow As Row

        Public ReadOnly Property Name As String
            Get
                Return ModelRow.Name
            End Get
        End Property
    End Class

    Public Class RowViewCollection
        Inherits List(Of RowView)

        Public Sub New()
        End Sub

        Public Sub New(rows As IEnumerable(Of RowView))
            MyBase.New(rows)
        End Sub

        Public Sub New(row As RowView)
            Add(row)
        End Sub

        Public Sub Merge(rows As IEnumerable(Of RowView))
            For Each row In rows
                If Not Contains(row) Then Add(row)
            Next
        End Sub
    End Class

    ''' <summary>A row group as a view shows it: its rows that are filtered in.</summary>
    Public Class RowViewGroup
        Private ReadOnly _view As ModelView

        Friend Sub New(view As ModelView, group As RowGroupBase)
            _view = view
            ModelGroup = group
        End Sub

        Public ReadOnly Property ModelGroup As RowGroupBase

        Public ReadOnly Property Name As String
            Get
                Return ModelGroup.Name
            End Get
        End Property

        Public ReadOnly Property FilteredInRows As IEnumerable(Of RowView)
            Get
                Dim rows As New RowViewCollection
                For Each row In ModelGroup.Rows
                    Dim view As RowView = Nothing
                    If _view.TryGetFilteredInRow(row.Reference, view) Then rows.Add(view)
                Next
                Return rows
            End Get
        End Property

        Public ReadOnly Property HasFilteredInRows As Boolean
            Get
                Return FilteredInRows.Any()
            End Get
        End Property
    End Class

    ''' <summary>The same thing as RowViewGroup, under the name that InScopeGroups.Add gives.</summary>
    Public Class RowGroupView
        Inherits RowViewGroup

        Friend Sub New(view As ModelView, group As RowGroupBase)
            MyBase.New(view, group)
        End Sub
    End Class

    ''' <summary>Group views; a group that has left the model is no longer listed.</summary>
    Public Class ModelViewGroupCollection
        Inherits List(Of RowViewGroup)
        Private ReadOnly _view As ModelView

        Friend Sub New(view As ModelView)
            _view = view
        End Sub

        Public Overloads Function Add(group As RowGroupBase) As RowGroupView
            Dim view As New RowGroupView(_view, group)
            Add(view)
            Return view
        End Function

        Public Function GetGroupsByClassification(classification As ClassificationBase, includeSubClassifications As Boolean) As ReadOnlyCollection(Of RowViewGroup)
            Return FindAll(Function(group) _view.Model.Groups.Contains(group.ModelGroup) AndAlso
                               group.ModelGroup.Classification.Key = classification.Key).AsReadOnly()
        End Function
    End Class

End Namespace

Namespace Datacubist.simplebim.Developer.Core.DataCube.Layers

    Public Interface ITemplateModule
        Inherits Guided, Named, IDescribed, IImaged, IEnabled
        Sub Apply(modelView As ModelView)
        ReadOnly Property ModelChanged As Boolean
        ReadOnly Property ModelViewChanged As Boolean
        ReadOnly Property ReferenceGeometryChanged As Boolean
        ReadOnly Property IsUndoable As Boolean
    End Interface

    Public Interface ITemplateModule2
        Inherits ITemplateModule
    End Interface

End Namespace

Namespace Datacubist.simplebim.Developer.Core.DataCube.Query

    Public Enum PickDataStyle
        FromElementChild
        Flat
        ReversedPath
    End Enum

    ''' <summary>Turns the rows under a pick in 3D into the rows that are picked, and describes them.</summary>
    Public MustInherit Class PickSolverBase
        Protected Sub New(name As String, description As String)
            Me.Name = name
            Me.Description = description
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Description As String
        Public MustOverride ReadOnly Property IsSingleObject As Boolean
        Public MustOverride Function IsRelevant(modelView As ModelView) As Boolean
        Public MustOverride Function GetPickedRow(candidates As RowViewCollection) As RowView
        Public MustOverride Function GetPickedRows(candidates As RowViewCollection) As RowViewCollection
        Public MustOverride Function ExpandPickedRow(sampleRow As RowView) As RowViewCollection
        Public MustOverride Function GetPickData(sampleRow As RowView, pickedRows As RowViewCollection, style As PickDataStyle) As PickData
    End Class

    Public Class PickSolverCollection
        Inherits List(Of PickSolverBase)
    End Class

    Public Class PickData
        Public Sub New(title As String)
            Me.Title = title
        End Sub

        Public ReadOnly Property Title As String
        Public ReadOnly Property Sections As New List(Of PickDataSectionSingle)
    End Class

    Public Class PickDataSectionSingle
        Public Sub New(key As String, title As String, expanded As Boolean)
            Me.Key = key
            Me.Title = title
        End Sub

        Public ReadOnly Property Key As String
        Public ReadOnly Property Title As String
        Public ReadOnly Property Items As New Dictionary(Of String, String)
    End Class

    Public NotInheritable Class PickHelper

        ''' <summary>The table and name of a row; reversed puts the name first.</summary>
        Public Shared Function GetIdentificationSection(row As RowView, reversed As Boolean) As PickDataSectionSingle
            Dim section As New PickDataSectionSingle("ID", "Identification", True)
            Dim items = {New KeyValuePair(Of String, String)("Table", row.Table.Name), New KeyValuePair(Of String, String)("Name", row.Name)}
            For Each item In If(reversed, items.Reverse(), items)
                section.Items.Add(item.Key, item.Value)
            Next
            Return section
        End Function

        Public Shared Function GetIdentificationSection(rows As RowViewCollection, reversed As Boolean) As PickDataSectionSingle
            Dim section As New PickDataSectionSingle("ID", "Identification", True)
            section.Items.Add("Table", String.Join(", ", rows.Select(Function(row) row.Table.Name).Distinct()))
            section.Items.Add("Count", rows.Count.ToString())
            Return section
        End Function

        Public Shared Function GetMeasureValuesSection(row As RowView, reversed As Boolean) As PickDataSectionSingle
            Return GetMeasureValuesSection(New RowViewCollection(row), reversed)
        End Function

        ''' <summary>Each measure column of the rows with the sum of its values.</summary>
        Public Shared Function GetMeasureValuesSection(rows As RowViewCollection, reversed As Boolean) As PickDataSectionSingle
            Dim section As New PickDataSectionSingle("QTY", "Quantities", True)
            Dim columns = rows.SelectMany(Function(row) row.ModelRow.Table.Columns).OfType(Of MeasureValueColumn).Distinct().ToList()
            If reversed Then columns.Reverse()
            For Each column In columns
                Dim values = rows.Select(Function(row) row.ModelRow.Helper.GetMeasureValue(column)).Where(Function(value) value IsNot Nothing).ToList()
                If values.Count > 0 Then section.Items.Add(column.Name, UnitUtility.MeasureValueString(values.Sum(Function(value) value.Value), column.Unit))
            Next
            Return section
        End Function
    End Class

End Namespace

Namespace Datacubist.simplebim.Developer.Core.DataCube.Commands

    ''' <summary>Runs commands at once; undo scopes are only counted.</summary>
    Public Class CommandEngine
        Public Shared ReadOnly Property Create As New CommandEngine
        Public ReadOnly Property OpenUndoScopes As Integer

        Public Sub BeginUndoScope()
            _OpenUndoScopes += 1
        End Sub

        Public Sub EndUndoScope()
            _OpenUndoScopes -= 1
        End Sub

        Public Sub DoModelCommandWithUndo(model As Model, command As SetRowGroupPropertyValue)
            command.Execute()
        End Sub

        Public Sub DoModelViewCommandWithUndo(modelView As ModelView, command As SetRowViewAppearance)
            command.Execute(modelView)
        End Sub
    End Class

    Public Class SetRowGroupPropertyValue
        Private ReadOnly _group As RowGroupBase
        Private ReadOnly _identity As IdentityBase
        Private ReadOnly _value As CellValueBase

        Public Sub New(group As RowGroupBase, identity As IdentityBase, value As CellValueBase)
            _group = group
            _identity = identity
            _value = value
        End Sub

        Friend Sub Execute()
            _group.GroupProperties.TrySetValue(_identity, _value)
        End Sub
    End Class

    ''' <summary>Sets the colour, the transparency or both that the 3D view shows for the rows.</summary>
    Public Class SetRowViewAppearance
        Private ReadOnly _rows As RowViewCollection
        Private ReadOnly _color As Color?
        Private ReadOnly _transparency As Transparency?

        Public Sub New(rows As RowViewCollection, color As Color)
            _rows = rows
            _color = color
        End Sub

        Public Sub New(rows As RowViewCollection, transparency As Transparency)
            _rows = rows
            _transparency = transparency
        End Sub

        Public Sub New(rows As RowViewCollection, color As Color, transparency As Transparency)
            _rows = rows
            _color = color
            _transparency = transparency
        End Sub

        Friend Sub Execute(modelView As ModelView)
            For Each row In _rows
                Dim current As Appearance3D = Nothing
                modelView.RowAppearances.TryGetValue(row.ModelRow, current)
                modelView.RowAppearances(row.ModelRow) = New Appearance3D(
                    If(_color, If(current?.Color, Color.Empty)),
                    If(_transparency, If(current?.Transparency, New Transparency)))
            Next
        End Sub
    End Class

End Namespace
