' Stand-in for the host's data model: the cube with its identities and classifications, the model
' with tables, columns, rows, cells and cell values, and row groups. Plain and in memory.
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.Columns
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.Helpers
Imports Datacubist.simplebim.Developer.Core.DataCube.Identification
Imports Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry
Imports Datacubist.simplebim.Developer.Core.Units

Namespace Datacubist.simplebim.Developer.Core.DataCube

    ''' <summary>
    ''' Holds a cube of identities and classifications and a model of tables, columns, rows, cells
    ''' and row groups, all kept in lists and dictionaries looked up by key. A missing key gives
    ''' Nothing rather than an error. A row stores its values by column key, and each cell read
    ''' builds a new Cell, so a column with no value gives a Cell whose value is Nothing. RowHelper
    ''' turns a column, an identity or a plain string into that key and returns the value only when
    ''' it is of the requested type. ReferencedBy scans every row of every table for a cell that
    ''' points at the row, so its cost grows with the model. A group property can be set only for an
    ''' identity that the category of the group's classification lists.
    ''' </summary>
    Public Enum AggregationType
        None
        Max
        All
    End Enum

    Public Class Cube
        Public ReadOnly Property Identities As New IdentityCollection
        Public ReadOnly Property Classifications As New ClassificationCollection

        Public Shared Function GetTempFolder(create As Boolean) As String
            Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "Datacubist")
            If create Then IO.Directory.CreateDirectory(folder)
            Return folder
        End Function
    End Class

End Namespace

Namespace Datacubist.simplebim.Developer.Core.DataCube.Collections

    Public Class ChainedList(Of T)
        Inherits List(Of T)
    End Class

End Namespace

Namespace Datacubist.simplebim.Developer.Core.DataCube.Identification

    Public Class IdentificationSource
        Public Sub New(key As String)
            Me.Key = key
        End Sub
        Public ReadOnly Property Key As String
    End Class

    Public Class IdentityBase
        Public Sub New(key As String, name As String)
            Me.Key = key
            Me.Name = name
        End Sub

        Public ReadOnly Property Key As String
        Public ReadOnly Property Name As String

        Public ReadOnly Property SourceKey As String
            Get
                Return Key
            End Get
        End Property
    End Class

    Public Class ClassificationBase
        Inherits IdentityBase
        Public Sub New(key As String, name As String, description As String)
            MyBase.New(key, name)
            Me.Description = description
        End Sub
        Public ReadOnly Property Description As String
    End Class

    ''' <summary>Identities by key; a key that is not there gives Nothing.</summary>
    Public Class IdentityCollection
        Inherits List(Of IdentityBase)

        Default Public Overloads ReadOnly Property Item(key As String) As IdentityBase
            Get
                Return Find(Function(identity) identity.Key = key)
            End Get
        End Property

        Public Overloads Function Contains(key As String) As Boolean
            Return Item(key) IsNot Nothing
        End Function

        ''' <summary>Adds an identity, or gives the one already there under that key.</summary>
        Public Overloads Function Add(key As String, name As String) As IdentityBase
            If Not Contains(key) Then Add(New IdentityBase(key, name))
            Return Item(key)
        End Function
    End Class

    Public Class ClassificationCollection
        Inherits List(Of ClassificationBase)

        Default Public Overloads ReadOnly Property Item(key As String) As ClassificationBase
            Get
                Return Find(Function(classification) classification.Key = key)
            End Get
        End Property

        Public Overloads Function Contains(key As String) As Boolean
            Return Item(key) IsNot Nothing
        End Function

        Public Function TryGetValue(key As String, ByRef classification As ClassificationBase) As Boolean
            classification = Item(key)
            Return classification IsNot Nothing
        End Function

        ''' <summary>Adds a classification, or gives the one already there under that key.</summary>
        Public Overloads Function Add(key As String, name As String, description As String, isUserDefined As Boolean) As ClassificationBase
            If Not Contains(key) Then Add(New ClassificationBase(key, name, description))
            Return Item(key)
        End Function

        Public Overloads Function Add(key As String, name As String, description As String, source As IdentificationSource, parent As ClassificationBase) As ClassificationBase
            Return Add(key, name, description, False)
        End Function
    End Class

End Namespace

Namespace Datacubist.simplebim.Developer.Core.DataCube.DataModel

    Public Class ModelUnits
        Public Property LengthUnit As New LengthUnit(DimensionalUnitName.Millimeter)
    End Class

    Public Class Model
        Public Sub New(cube As Cube)
            Me.Cube = cube
            Tables = New TableCollection(Me)
            Groups = New RowGroupCollection(Me)
            Helper = New ModelHelper(Me)
        End Sub

        Public Property Name As String
        Public ReadOnly Property Cube As Cube
        Public ReadOnly Property Tables As TableCollection
        Public ReadOnly Property Groups As RowGroupCollection
        Public ReadOnly Property GroupCategories As New RowGroupCategoryCollection
        Public ReadOnly Property Units As New ModelUnits
        Public ReadOnly Property ReferenceGeometry As New ReferenceGeometryBase
        Public ReadOnly Property Helper As ModelHelper
        Public ReadOnly Property IsSuspendedEvents As Boolean

        Public Sub SuspendEvents(suspend As Boolean)
            _IsSuspendedEvents = suspend
        End Sub

        Public Sub ResumeEvents()
            _IsSuspendedEvents = False
        End Sub

        ''' <summary>Opens a model file (the line format that ModelFile reads).</summary>
        Public Shared Function Load(path As String) As Model
            Dim model As New Model(New Cube) With {.Name = IO.Path.GetFileName(path)}
            Dim reader As New ModelFile(model)
            For Each line In IO.File.ReadAllLines(path)
                Dim fields = ModelFile.Split(line)
                If fields.Length > 0 AndAlso Not reader.Read(fields) Then Throw New FormatException($"Unknown line: {line}")
            Next
            ' The host's IFC data model holds these tables, empty when the file has none of their objects.
            For Each key In {"IFC4:IfcBeam", "IFC4:IfcColumn", "IFC4:IfcMember", "IFC4:IfcBuildingElementPart"}
                If Not model.Tables.Contains(key) Then reader.Read({"table", key, key.Substring(5)})
            Next
            Return model
        End Function
    End Class

    ''' <summary>Tables by key; a key that is not there gives Nothing.</summary>
    Public Class TableCollection
        Inherits List(Of Table)
        Private ReadOnly _model As Model

        Friend Sub New(model As Model)
            _model = model
        End Sub

        Default Public Overloads ReadOnly Property Item(key As String) As Table
            Get
                Return Find(Function(table) table.Key = key)
            End Get
        End Property

        Public Overloads Function Contains(key As String) As Boolean
            Return Item(key) IsNot Nothing
        End Function

        ''' <summary>Adds a table for the cube's identity of that key.</summary>
        Public Overloads Function Add(key As String) As Table
            Dim table As New Table(_model, If(_model.Cube.Identities(key), _model.Cube.Identities.Add(key, key)))
            Add(table)
            Return table
        End Function
    End Class

    Public Class Table
        Friend Sub New(model As Model, identity As IdentityBase)
            Me.Model = model
            SourceIdentity = identity
            Identities.Add(identity)
            Columns = New ColumnCollection(Me)
            Rows = New TableRowCollection(Me)
        End Sub

        Public ReadOnly Property Model As Model
        Public ReadOnly Property SourceIdentity As IdentityBase
        Public ReadOnly Property Identities As New IdentityCollection
        Public ReadOnly Property Classifications As New ClassificationCollection
        Public ReadOnly Property Columns As ColumnCollection
        Public ReadOnly Property Rows As TableRowCollection
        Public Property Appearance3DOverride As Appearance3D

        Public ReadOnly Property Key As String
            Get
                Return SourceIdentity.Key
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return SourceIdentity.Name
            End Get
        End Property

        Public ReadOnly Property HasAppearance3DOverride As Boolean
            Get
                Return Appearance3DOverride IsNot Nothing
            End Get
        End Property

        Public Function TryGetColumn(key As String, ByRef column As ColumnBase) As Boolean
            column = Columns(key)
            Return column IsNot Nothing
        End Function
    End Class

    Public Class TableRowCollection
        Inherits List(Of Row)
        Private ReadOnly _table As Table

        Friend Sub New(table As Table)
            _table = table
        End Sub

        ''' <summary>Adds an empty row, named by its place in the table: #1, #2 and on.</summary>
        Public Overloads Function Add() As Row
            Dim row As New Row(_table, $"#{Count + 1}")
            Add(row)
            Return row
        End Function
    End Class

    Public Class ColumnBase
        Public Sub New(table As Table, identity As IdentityBase, columnType As ColumnType)
            Me.Table = table
            Identities.Add(identity)
            Me.ColumnType = columnType
        End Sub

        Public ReadOnly Property Table As Table
        Public ReadOnly Property Identities As New IdentityCollection
        Public ReadOnly Property Classifications As New ClassificationCollection
        Public ReadOnly Property ColumnType As ColumnType
        Public Property AggregationType As AggregationType
        ''' <summary>Marked excluded from the model view by the user.</summary>
        Public Property IsExcluded As Boolean

        Public ReadOnly Property Key As String
            Get
                Return Identities(0).Key
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Identities(0).Name
            End Get
        End Property

        Public ReadOnly Property Model As Model
            Get
                Return Table.Model
            End Get
        End Property
    End Class

    Public Class Row
        Friend Sub New(table As Table, id As String)
            Me.Table = table
            Me.Id = id
            Cells = New CellCollection(Me)
            Helper = New RowHelper(Me)
            Reference = New ReferenceValue(Me)
        End Sub

        Private _name As String

        ''' <summary>The row's id in the model file it came from.</summary>
        Public ReadOnly Property Id As String

        ''' <summary>The name the row was given, else the text of its table's first text column that has one.</summary>
        Public Property Name As String
            Get
                If _name IsNot Nothing Then Return _name
                For Each column In Table.Columns.Where(Function(item) item.ColumnType = ColumnType.Simple)
                    Dim text As String = Nothing
                    If Helper.TryGetString(column, text) Then Return text
                Next
                Return Nothing
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property
        ''' <summary>Marked excluded from the model view by the user.</summary>
        Public Property IsExcluded As Boolean
        Public ReadOnly Property Table As Table
        Public ReadOnly Property Cells As CellCollection
        Public ReadOnly Property Helper As RowHelper
        Public ReadOnly Property Reference As ReferenceValue
        Public ReadOnly Property ReferenceGeometry As New ActorKeyCollection
        Public Property Appearance3DOverride As Appearance3D

        Public ReadOnly Property Model As Model
            Get
                Return Table.Model
            End Get
        End Property

        Public ReadOnly Property HasReferenceGeometry As Boolean
            Get
                Return ReferenceGeometry.Count > 0
            End Get
        End Property

        Public ReadOnly Property HasAppearance3DOverride As Boolean
            Get
                Return Appearance3DOverride IsNot Nothing
            End Get
        End Property

        ''' <summary>The rows of the model whose cells refer to this row.</summary>
        Public ReadOnly Property ReferencedBy As ReferenceValueList
            Get
                Return New ReferenceValueList(
                    From table In Model.Tables From row In table.Rows
                    Where row.Cells.Values.Any(Function(value) value.RefersTo(Me))
                    Select row.Reference)
            End Get
        End Property
    End Class

    Public Class Cell
        Friend Sub New(column As ColumnBase, value As CellValueBase)
            Me.Column = column
            Me.Value = value
        End Sub

        Public ReadOnly Property Column As ColumnBase
        Public ReadOnly Property Value As CellValueBase

        Public ReadOnly Property HasNonEmptyValue As Boolean
            Get
                Return Value IsNot Nothing AndAlso Not Value.Equals(New StringValue(String.Empty))
            End Get
        End Property
    End Class

    ''' <summary>A row's values by column key; a column with no value gives an empty cell.</summary>
    Public Class CellCollection
        Private ReadOnly _row As Row
        Private ReadOnly _values As New Dictionary(Of String, CellValueBase)

        Friend Sub New(row As Row)
            _row = row
        End Sub

        Default Public ReadOnly Property Item(key As String) As Cell
            Get
                Dim value As CellValueBase = Nothing
                _values.TryGetValue(key, value)
                Return New Cell(_row.Table.Columns(key), value)
            End Get
        End Property

        Default Public ReadOnly Property Item(column As ColumnBase) As Cell
            Get
                Return Item(column.Key)
            End Get
        End Property

        Friend ReadOnly Property Values As IEnumerable(Of CellValueBase)
            Get
                Return _values.Values
            End Get
        End Property

        ''' <summary>Sets a value: a String, Boolean, Integer, Double or any cell value.</summary>
        Public Sub Add(key As String, value As Object)
            Select Case True
                Case TypeOf value Is CellValueBase : _values(key) = DirectCast(value, CellValueBase)
                Case TypeOf value Is String : _values(key) = New StringValue(CStr(value))
                Case TypeOf value Is Boolean : _values(key) = New BooleanValue(CBool(value))
                Case TypeOf value Is Integer : _values(key) = New IntegerValue(CInt(value))
                Case Else : _values(key) = New DoubleValue(CDbl(value))
            End Select
        End Sub
    End Class

    Public Class RowCollection
        Inherits List(Of Row)

        Public Sub Merge(rows As IEnumerable(Of Row))
            For Each row In rows
                If Not Contains(row) Then Add(row)
            Next
        End Sub
    End Class

    Public Enum RowGroupType
        Manual
    End Enum

    Public MustInherit Class RowGroupBase
        Friend Sub New(model As Model, name As String, classification As ClassificationBase)
            Key = Guid.NewGuid().ToString()
            Me.Name = name
            Me.Classification = classification
            GroupProperties = New RowGroupPropertyCollection(model, Me)
        End Sub

        Public ReadOnly Property Key As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property Classification As ClassificationBase
        Public ReadOnly Property GroupProperties As RowGroupPropertyCollection
        Friend MustOverride ReadOnly Property Rows As RowCollection
    End Class

    Public Class ManualRowGroup
        Inherits RowGroupBase
        Private _rows As New RowCollection

        Friend Sub New(model As Model, name As String, classification As ClassificationBase)
            MyBase.New(model, name, classification)
        End Sub

        Public Sub SetRows(rows As RowCollection)
            _rows = New RowCollection
            _rows.Merge(rows)
        End Sub

        Friend Overrides ReadOnly Property Rows As RowCollection
            Get
                Return _rows
            End Get
        End Property
    End Class

    Public Class RowGroupCollection
        Inherits List(Of RowGroupBase)
        Private ReadOnly _model As Model

        Friend Sub New(model As Model)
            _model = model
        End Sub

        Public Overloads Function Add(name As String, type As RowGroupType, classification As ClassificationBase) As RowGroupBase
            Dim group As New ManualRowGroup(_model, name, classification)
            Add(group)
            Return group
        End Function

        Public Overloads Sub Remove(key As String)
            RemoveAll(Function(group) group.Key = key)
        End Sub

        Public Function GetGroupsByClassification(classification As ClassificationBase, includeSubClassifications As Boolean) As ObjectModel.ReadOnlyCollection(Of RowGroupBase)
            Return FindAll(Function(group) group.Classification.Key = classification.Key).AsReadOnly()
        End Function
    End Class

    Public Class RowGroupCategory
        Friend Sub New(classification As ClassificationBase)
            Me.Classification = classification
        End Sub

        Public ReadOnly Property Classification As ClassificationBase
        ''' <summary>The properties that every group of this category carries.</summary>
        Public ReadOnly Property Properties As New RowGroupCategoryProperties
    End Class

    Public Class RowGroupCategoryProperties
        Inherits IdentityCollection

        Public Overloads Sub Add(identity As IdentityBase, columnType As ColumnType, aggregation As AggregationType)
            Add(identity)
        End Sub
    End Class

    Public Class RowGroupCategoryCollection
        Inherits List(Of RowGroupCategory)

        Public Function TryGetCategory(classification As ClassificationBase, ByRef category As RowGroupCategory) As Boolean
            category = Find(Function(item) item.Classification.Key = classification.Key)
            Return category IsNot Nothing
        End Function

        Public Overloads Function Add(classification As ClassificationBase) As RowGroupCategory
            Dim category As New RowGroupCategory(classification)
            Add(category)
            Return category
        End Function
    End Class

    Public Class RowGroupProperty
        Friend Sub New(identity As IdentityBase, value As CellValueBase)
            Me.Identity = identity
            ResolvedValue = value
        End Sub

        Public ReadOnly Property Identity As IdentityBase
        Public ReadOnly Property ResolvedValue As CellValueBase
    End Class

    ''' <summary>
    ''' A group's values of the properties that its category defines; a property not set yet has
    ''' no resolved value, and a property outside the category can't be set.
    ''' </summary>
    Public Class RowGroupPropertyCollection
        Private ReadOnly _model As Model
        Private ReadOnly _group As RowGroupBase
        Private ReadOnly _values As New Dictionary(Of String, CellValueBase)

        Friend Sub New(model As Model, group As RowGroupBase)
            _model = model
            _group = group
        End Sub

        Public Function Contains(key As String) As Boolean
            Dim category As RowGroupCategory = Nothing
            Return _model.GroupCategories.TryGetCategory(_group.Classification, category) AndAlso category.Properties.Contains(key)
        End Function

        Default Public ReadOnly Property Item(identity As IdentityBase) As RowGroupProperty
            Get
                Dim value As CellValueBase = Nothing
                _values.TryGetValue(identity.Key, value)
                Return New RowGroupProperty(identity, value)
            End Get
        End Property

        Public Function TrySetValue(identity As IdentityBase, value As CellValueBase) As Boolean
            If identity Is Nothing OrElse Not Contains(identity.Key) Then Return False
            _values(identity.Key) = value
            Return True
        End Function
    End Class

End Namespace

Namespace Datacubist.simplebim.Developer.Core.DataCube.DataModel.Columns

    Public Enum ColumnType
        Simple
        StringColumn = Simple
        SecondaryKey
        MeasureValue
        DoubleValue
        DoubleValueColumn = DoubleValue
        DoubleColumn = DoubleValue
    End Enum

    Public MustInherit Class MeasureValueColumnBase
        Inherits ColumnBase
        Protected Sub New(table As Table, identity As IdentityBase, unit As UnitDefinitionBase)
            MyBase.New(table, identity, ColumnType.MeasureValue)
            Me.Unit = unit
        End Sub

        Public ReadOnly Property Unit As UnitDefinitionBase

        Public ReadOnly Property UnitType As UnitType
            Get
                Return Unit.UnitType
            End Get
        End Property
    End Class

    Public Class MeasureValueColumn
        Inherits MeasureValueColumnBase
        Public Sub New(table As Table, identity As IdentityBase, unit As UnitDefinitionBase)
            MyBase.New(table, identity, unit)
        End Sub
    End Class

    ''' <summary>Columns by key; a key that is not there gives Nothing.</summary>
    Public Class ColumnCollection
        Inherits List(Of ColumnBase)
        Private ReadOnly _table As Table

        Friend Sub New(table As Table)
            _table = table
        End Sub

        Default Public Overloads ReadOnly Property Item(key As String) As ColumnBase
            Get
                Return Find(Function(column) column.Key = key)
            End Get
        End Property

        ''' <summary>Adds a column for the identity, or gives the one already there under its key.</summary>
        Public Overloads Function Add(identity As IdentityBase, columnType As ColumnType) As ColumnBase
            If Item(identity.Key) Is Nothing Then Add(New ColumnBase(_table, identity, columnType))
            Return Item(identity.Key)
        End Function
    End Class

End Namespace

Namespace Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues

    Public MustInherit Class CellValueBase
        Friend Overridable Function RefersTo(row As Row) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>A cell value that wraps one plain value; equal when the values are.</summary>
    Public MustInherit Class CellValueBase(Of T)
        Inherits CellValueBase

        Protected Sub New(value As T)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As T

        Public Overrides Function Equals(obj As Object) As Boolean
            Return obj IsNot Nothing AndAlso obj.GetType() Is [GetType]() AndAlso Object.Equals(DirectCast(obj, CellValueBase(Of T)).Value, Value)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(Value Is Nothing, 0, Value.GetHashCode())
        End Function

        Public Overrides Function ToString() As String
            Return Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class StringValue
        Inherits CellValueBase(Of String)
        Public Sub New(value As String)
            MyBase.New(value)
        End Sub
    End Class

    Public Class DoubleValue
        Inherits CellValueBase(Of Double)
        Public Sub New(value As Double)
            MyBase.New(value)
        End Sub
    End Class

    Public Class IntegerValue
        Inherits CellValueBase(Of Integer)
        Public Sub New(value As Integer)
            MyBase.New(value)
        End Sub
    End Class

    Public Class BooleanValue
        Inherits CellValueBase(Of Boolean)
        Public Sub New(value As Boolean)
            MyBase.New(value)
        End Sub
    End Class

    Public Class LogicalValue
        Inherits CellValueBase(Of Boolean)
        Public Sub New(value As Boolean)
            MyBase.New(value)
        End Sub
    End Class

    ''' <summary>A number in the unit of its column.</summary>
    Public Class MeasureValue
        Inherits CellValueBase(Of Double)
        Public Sub New(value As Double)
            MyBase.New(value)
        End Sub
    End Class

    Public Class ReferenceValue
        Inherits CellValueBase(Of Row)

        Friend Sub New(row As Row)
            MyBase.New(row)
        End Sub

        ''' <summary>False once the row has left its table, or for a row of another model.</summary>
        Public Function TryGetRow(model As Model, ByRef row As Row) As Boolean
            If Value.Model IsNot model OrElse Not Value.Table.Rows.Contains(Value) Then Return False
            row = Value
            Return True
        End Function

        Friend Overrides Function RefersTo(row As Row) As Boolean
            Return Value Is row
        End Function

        Public Overrides Function ToString() As String
            Return Value.Id
        End Function
    End Class

    Public Class ReferenceValueList
        Inherits CellValueBase(Of List(Of ReferenceValue))
        Implements IEnumerable(Of ReferenceValue)

        Public Sub New(references As IEnumerable(Of ReferenceValue))
            MyBase.New(references.ToList())
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Value.Count
            End Get
        End Property

        Public Function Rows(model As Model) As IEnumerable(Of Row)
            Dim result As New List(Of Row)
            For Each reference In Value
                Dim row As Row = Nothing
                If reference.TryGetRow(model, row) Then result.Add(row)
            Next
            Return result
        End Function

        Friend Overrides Function RefersTo(row As Row) As Boolean
            Return Value.Any(Function(reference) reference.RefersTo(row))
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ReferenceValueList AndAlso DirectCast(obj, ReferenceValueList).Value.SequenceEqual(Value)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Count
        End Function

        Public Overrides Function ToString() As String
            Return String.Join(",", Value)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ReferenceValue) Implements IEnumerable(Of ReferenceValue).GetEnumerator
            Return Value.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace

Namespace Datacubist.simplebim.Developer.Core.DataCube.DataModel.Helpers

    Public Class ModelHelper
        Private ReadOnly _model As Model

        Friend Sub New(model As Model)
            _model = model
        End Sub

        Public Function TryGetTableRow(reference As ReferenceValue, ByRef row As Row) As Boolean
            Return reference.TryGetRow(_model, row)
        End Function
    End Class

    ''' <summary>Reads a row's cells by column key, column or identity.</summary>
    Public Class RowHelper
        Private ReadOnly _row As Row

        Friend Sub New(row As Row)
            _row = row
        End Sub

        ''' <summary>The row's value in the column of that key, column or identity, when it is a T.</summary>
        Private Function Find(Of T As CellValueBase)(column As Object) As T
            Dim key = If(TryCast(column, ColumnBase)?.Key, If(TryCast(column, IdentityBase)?.Key, TryCast(column, String)))
            If key Is Nothing Then Return Nothing
            Return TryCast(_row.Cells(key).Value, T)
        End Function

        Private Function TryGet(Of T As CellValueBase)(column As Object, ByRef value As T) As Boolean
            value = Find(Of T)(column)
            Return value IsNot Nothing
        End Function

        Public Function TryGetString(column As Object, ByRef value As String) As Boolean
            Dim found = Find(Of StringValue)(column)
            If found Is Nothing Then Return False
            value = found.Value
            Return True
        End Function

        Public Function GetString(column As Object) As String
            Return Find(Of StringValue)(column)?.Value
        End Function

        Public Function GetStringValue(column As Object) As StringValue
            Return Find(Of StringValue)(column)
        End Function

        Public Function TryGetBooleanValue(column As Object, ByRef value As BooleanValue) As Boolean
            Return TryGet(column, value)
        End Function

        Public Function GetBooleanValue(column As Object) As BooleanValue
            Return Find(Of BooleanValue)(column)
        End Function

        Public Function TryGetDoubleValue(column As Object, ByRef value As DoubleValue) As Boolean
            Return TryGet(column, value)
        End Function

        Public Function TryGetMeasureValue(column As Object, ByRef value As MeasureValue) As Boolean
            Return TryGet(column, value)
        End Function

        Public Function GetMeasureValue(column As Object) As MeasureValue
            Return Find(Of MeasureValue)(column)
        End Function

        Public Function TryGetReferenceValue(column As Object, ByRef value As ReferenceValue) As Boolean
            Return TryGet(column, value)
        End Function

        Public Function TryGetReferenceValueList(column As Object, ByRef value As ReferenceValueList) As Boolean
            Return TryGet(column, value)
        End Function

        ''' <summary>The rows that a reference or a reference list of the row points at.</summary>
        Public Function TryGetReferencedRows(column As Object, ByRef rows As RowCollection) As Boolean
            Dim list = Find(Of ReferenceValueList)(column)
            Dim reference = Find(Of ReferenceValue)(column)
            If list Is Nothing AndAlso reference Is Nothing Then Return False
            If list Is Nothing Then list = New ReferenceValueList({reference})
            rows = New RowCollection
            rows.Merge(list.Rows(_row.Model))
            Return rows.Count > 0
        End Function
    End Class

End Namespace
