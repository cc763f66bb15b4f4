' Stand-in for the host's editor services: add-on settings kept in the user's application-data
' folder, ini files, include/exclude marks, templates, and the plain-text model file that both the
' host's models and the add-on's template are written in.
Imports System.IO
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.Application
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.Columns
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.DataCube.Layers
Imports Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry
Imports Datacubist.simplebim.Developer.Core.Settings
Imports Datacubist.simplebim.Developer.Core.Units

Namespace Datacubist.simplebim.Editor.Core.Common

    ''' <summary>Each add-on's settings, in a file of its own that a later host process reads back.</summary>
    Public NotInheritable Class Settings

        Private Shared Function FilePath(guid As Guid) As String
            Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Datacubist", "Addons")
            Directory.CreateDirectory(folder)
            Return Path.Combine(folder, $"{guid}.settings")
        End Function

        Public Shared Function GetOrAddAddonSettingsNode(name As String, guid As Guid) As SettingsNode
            Dim node As SettingsNode = Nothing
            If TryGetAddonSettingsNode(guid, node) Then Return node
            Return SettingsNode.Create(name, FilePath(guid))
        End Function

        Public Shared Function TryGetAddonSettingsNode(guid As Guid, ByRef node As SettingsNode) As Boolean
            If Not File.Exists(FilePath(guid)) Then Return False
            node = SettingsNode.Open(FilePath(guid))
            Return True
        End Function
    End Class

    Public NotInheritable Class Tools
        ''' <summary>Reads the key=value lines of one [section]; False when the file or the section is missing.</summary>
        Public Shared Function TryReadConfigurationFromIniFile(path As String, section As String, configuration As ModuleConfiguration) As Boolean
            If Not File.Exists(path) Then Return False
            Dim inSection = False
            Dim found = False
            For Each line In File.ReadAllLines(path).Select(Function(text) text.Trim())
                If line.StartsWith("[") Then
                    inSection = line.Equals($"[{section}]", StringComparison.OrdinalIgnoreCase)
                    found = found OrElse inSection
                ElseIf inSection AndAlso line.Contains("=") AndAlso Not line.StartsWith(";") Then
                    Dim separator = line.IndexOf("="c)
                    configuration(line.Substring(0, separator).Trim()) = line.Substring(separator + 1).Trim()
                End If
            Next
            Return found
        End Function
    End Class

    ''' <summary>Which rows the model view includes: every row but those the user marked excluded.</summary>
    Public Class IncludeExcludeEngine
        Private ReadOnly _modelView As ModelView
        Private _excluded As New HashSet(Of Row)

        Private Sub New(modelView As ModelView)
            _modelView = modelView
        End Sub

        Public Shared Function CreateEngine(modelView As ModelView) As IncludeExcludeEngine
            Return New IncludeExcludeEngine(modelView)
        End Function

        Public Sub Reload()
            _excluded = New HashSet(Of Row)(From table In _modelView.Model.Tables From row In table.Rows Where row.IsExcluded Select row)
        End Sub

        Public Function IsRowViewIncluded(rowView As RowView) As Boolean
            Return Not _excluded.Contains(rowView.ModelRow)
        End Function

        Public Shared Sub ClassifyRowViewsAsIncluded(rows As RowViewCollection)
            For Each row In rows
                row.ModelRow.IsExcluded = False
            Next
        End Sub

        Public Shared Sub IncludeColumnView(column As ColumnView)
            column.ModelColumn.IsExcluded = False
        End Sub
    End Class

End Namespace

Namespace Datacubist.simplebim.Editor.Core.Template

    Public Class TemplateInfo
        Public Sub New(key As String, version As String)
            Me.Key = key
            Me.Version = version
        End Sub

        Public ReadOnly Property Key As String
        Public ReadOnly Property Version As String
    End Class

    ''' <summary>
    ''' Applies template files: model file lines plus key, version, identity and module lines, where
    ''' module runs the registered template module of that name.
    ''' </summary>
    Public NotInheritable Class TemplateEngine
        Public Shared Property ImportTemplateKey As String
        Public Shared Property ImportTemplateSilent As Boolean
        Public Shared ReadOnly Property Templates As New Dictionary(Of String, TemplateInfo)
        ''' <summary>The template modules that the host loaded.</summary>
        Public Shared ReadOnly Property Modules As New List(Of ITemplateModule)

        Public Shared Sub ApplyTemplateFromFile(modelView As ModelView, path As String)
            If Not File.Exists(path) Then
                Application.ReportError($"Template file not found: {path}")
                Return
            End If
            Dim reader As New ModelFile(modelView.Model)
            Dim key As String = Nothing
            Dim version As String = Nothing
            For Each line In File.ReadAllLines(path)
                Dim fields = ModelFile.Split(line)
                If fields.Length = 0 OrElse reader.Read(fields) Then Continue For
                Select Case fields(0)
                    Case "key" : key = fields(1)
                    Case "version" : version = fields(1)
                    Case "identity" : modelView.Cube.Identities.Add(fields(1), fields(2))
                    Case "module"
                        Modules.First(Function(item) item.Name = fields(1) OrElse item.OldNames.Contains(fields(1))).Apply(modelView)
                    Case Else : Throw New FormatException($"Unknown line: {line}")
                End Select
            Next
            If key IsNot Nothing Then Templates(key) = New TemplateInfo(key, version)
        End Sub
    End Class

End Namespace

Namespace Datacubist.simplebim.Developer.Core.DataCube.DataModel

    ''' <summary>
    ''' Reads the lines of a model file, tab-separated, where # starts a comment:
    ''' table KEY NAME [CLASSIFICATION...]; column TABLE KEY NAME TYPE [all]; row TABLE ID [NAME] [excluded];
    ''' cell ROW COLUMN VALUE; box ROW XMIN YMIN ZMIN XMAX YMAX ZMAX (metres); units length UNIT;
    ''' appearance ROW-OR-TABLE R G B [50] (the colour the host draws it in, 50 % transparent with 50).
    ''' TYPE is string, boolean, integer, double, reference, references (ids joined by commas) or
    ''' length:UNIT, area:UNIT, volume:UNIT with UNIT mm or m (mm2, m2, mm3, m3 alike).
    ''' </summary>
    Friend Class ModelFile
        Private ReadOnly _model As Model
        Private ReadOnly _types As New Dictionary(Of ColumnBase, String)

        Friend Sub New(model As Model)
            _model = model
        End Sub

        Friend Shared Function Split(line As String) As String()
            Return line.Split(ControlChars.Tab).Select(Function(field) field.Trim()).
                TakeWhile(Function(field) Not field.StartsWith("#")).ToArray().
                Reverse().SkipWhile(Function(field) field = String.Empty).Reverse().ToArray()
        End Function

        ''' <summary>False for a line that is not of the model file.</summary>
        Friend Function Read(fields As String()) As Boolean
            Select Case fields(0)
                Case "table"
                    _model.Cube.Identities.Add(fields(1), fields(2))
                    Dim table = _model.Tables.Add(fields(1))
                    For Each key In fields.Skip(3)
                        table.Classifications.Add(_model.Cube.Classifications.Add(key, key, String.Empty, False))
                    Next
                Case "column" : AddColumn(_model.Tables(fields(1)), fields(2), fields(3), fields(4), fields.Length > 5 AndAlso fields(5) = "all")
                Case "row"
                    Dim table = _model.Tables(fields(1))
                    Dim row As New Row(table, fields(2)) With {
                        .Name = If(fields.Length > 3 AndAlso fields(3) <> "excluded", fields(3), fields(2)),
                        .IsExcluded = fields.Last() = "excluded" AndAlso fields.Length > 3}
                    table.Rows.Add(row)
                Case "cell"
                    Dim row = FindRow(fields(1))
                    Dim column = row.Table.Columns(fields(2))
                    row.Cells.Add(column.Key, ParseValue(_types(column), If(fields.Length > 3, fields(3), String.Empty)))
                Case "box"
                    Dim c = fields.Skip(2).Select(Function(field) Double.Parse(field, Globalization.CultureInfo.InvariantCulture)).ToArray()
                    Dim actor As New Actor3D(New AxisAlignedBoundingBox(c(0), c(1), c(2), c(3), c(4), c(5)))
                    _model.ReferenceGeometry.Actors.Add(actor)
                    FindRow(fields(1)).ReferenceGeometry.Add(actor.Key)
                Case "units" : _model.Units.LengthUnit = New LengthUnit(ParseUnit(fields(2)))
                Case "appearance"
                    Dim appearance As New Appearance3D(Color.FromArgb(CInt(fields(2)), CInt(fields(3)), CInt(fields(4))),
                                                       New Transparency(If(fields.Length > 5, TransparencyType.Percentage50, TransparencyType.None)))
                    If _model.Tables.Contains(fields(1)) Then _model.Tables(fields(1)).Appearance3DOverride = appearance Else FindRow(fields(1)).Appearance3DOverride = appearance
                Case Else : Return False
            End Select
            Return True
        End Function

        Private Sub AddColumn(table As Table, key As String, name As String, type As String, all As Boolean)
            If table.Columns(key) IsNot Nothing Then Return
            Dim identity = _model.Cube.Identities.Add(key, name)
            Dim column As ColumnBase
            Dim kind = type.Split(":"c)
            Select Case kind(0)
                Case "length" : column = New MeasureValueColumn(table, identity, New LengthUnit(ParseUnit(kind(1))))
                Case "area" : column = New MeasureValueColumn(table, identity, New AreaUnit(ParseUnit(kind(1))))
                Case "volume" : column = New MeasureValueColumn(table, identity, New VolumeUnit(ParseUnit(kind(1))))
                Case "double" : column = New ColumnBase(table, identity, ColumnType.DoubleValue)
                Case "reference", "references" : column = New ColumnBase(table, identity, ColumnType.SecondaryKey)
                Case "string", "boolean", "integer" : column = New ColumnBase(table, identity, ColumnType.Simple)
                Case Else : Throw New FormatException($"Unknown column type: {type}")
            End Select
            If all Then column.AggregationType = DataCube.AggregationType.All
            table.Columns.Add(column)
            _types(column) = kind(0)
        End Sub

        Private Shared Function ParseUnit(text As String) As DimensionalUnitName
            Return If(text.TrimEnd("2"c, "3"c) = "mm", DimensionalUnitName.Millimeter, DimensionalUnitName.Meter)
        End Function

        Private Function FindRow(id As String) As Row
            Return (From table In _model.Tables From row In table.Rows Where row.Id = id Select row).First()
        End Function

        Private Function ParseValue(type As String, text As String) As CellValueBase
            Dim invariant = Globalization.CultureInfo.InvariantCulture
            Select Case type
                Case "string" : Return New StringValue(text)
                Case "boolean" : Return New BooleanValue(Boolean.Parse(text))
                Case "integer" : Return New IntegerValue(Integer.Parse(text, invariant))
                Case "double" : Return New DoubleValue(Double.Parse(text, invariant))
                Case "reference" : Return FindRow(text).Reference
                Case "references" : Return New ReferenceValueList(text.Split(","c).Select(Function(id) FindRow(id.Trim()).Reference))
                Case Else : Return New MeasureValue(Double.Parse(text, invariant))
            End Select
        End Function
    End Class

End Namespace
