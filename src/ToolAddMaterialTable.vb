' Template module that, when applied, creates the SELTATOR:MAT table with a secondary key column
' and classifies the table as DC:RESOURCE. Apply stores in _added whether it created the table,
' and ModelChanged and ModelViewChanged both return that flag, so they reflect only the latest
' Apply call.
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.DataCube
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.DataCube.Layers
Imports System.Collections.ObjectModel
Imports System.Collections.Generic

''' <summary>
''' Template module that adds the empty SELTATOR:MAT material table once per model. Its
''' configuration hides it from the ribbon.
''' </summary>
Public Class ToolAddMaterialTable
    Implements ITemplateModule2
    Implements IWithModuleConfiguration

    ''' <summary>
    ''' Reset by each Apply call; it is True only when that call created the table.
    ''' </summary>
    Private _added As Boolean
    Private _configuration As ModuleConfiguration

    Public ReadOnly Property Guid As Guid Implements ITemplateModule2.Guid
        Get
            ' A fixed GUID returned unchanged on every call to identify this module.
            Return New Guid("9CBE7E9D-7213-4181-BB1F-6046582DFAF1")
        End Get
    End Property

    Public ReadOnly Property Name As String Implements ITemplateModule2.Name
        Get
            Return "Add SeltaDex® Material Table"
        End Get
    End Property

    Public ReadOnly Property Description As String Implements ITemplateModule2.Description
        Get
            Return "This tool adds an empty SeltaDex® material table to the model if it is not already there"
        End Get
    End Property

    Public ReadOnly Property Image As Drawing.Bitmap Implements ITemplateModule2.Image
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean Implements ITemplateModule2.Enabled
        Get
            Return True
        End Get
    End Property

    Public Sub Apply(modelView As ModelView) Implements ITemplateModule2.Apply
        ' If the table already exists, nothing is changed, _added is False, and the model
        ' is reported as unchanged.
        _added = False
        If Not modelView.Model.Tables.Contains("SELTATOR:MAT") Then
            Dim t As Table = modelView.Model.Tables.Add("SELTATOR:MAT")

            ' SELTATOR:MAT:USEDBY is added as a secondary key column.
            t.Columns.Add(modelView.Cube.Identities("SELTATOR:MAT:USEDBY"), DataModel.Columns.ColumnType.SecondaryKey)
            ' The classification is attached to the table's view in the current scope, obtained
            ' from InScopeTables, rather than to the table itself.
            Dim tv As TableView = modelView.InScopeTables(t)
            modelView.TableClassifications.Add(
             Datacubist.simplebim.Developer.Core.Libraries.DC.Classifications.GetClassification("DC:RESOURCE", modelView.Cube), tv)

            _added = True
        End If

    End Sub
    Public ReadOnly Property ModelChanged As Boolean Implements ITemplateModule2.ModelChanged
        Get
            Return _added
        End Get
    End Property
    Public ReadOnly Property ModelViewChanged As Boolean Implements ITemplateModule2.ModelViewChanged
        Get
            Return _added
        End Get
    End Property
    Public ReadOnly Property ReferenceGeometryChanged As Boolean Implements ITemplateModule2.ReferenceGeometryChanged
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property IsUndoable As Boolean Implements ITemplateModule2.IsUndoable
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Returns two alternative names, building a new read-only list on every read.
    ''' </summary>
    Public ReadOnly Property OldNames As ReadOnlyCollection(Of String) Implements ITemplateModule2.OldNames
        Get
            Dim list As New List(Of String)
            list.Add("Add SeltaDex Material Table")
            list.Add("Add 360optimi Material Table")
            Return list.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Built on first read and then cached, so the HIDE_IN_RIBBON entry is added only once.
    ''' </summary>
    Public ReadOnly Property Configuration As ModuleConfiguration Implements IWithModuleConfiguration.Configuration
        Get
            If _configuration Is Nothing Then
                _configuration = New ModuleConfiguration
                _configuration.Add("HIDE_IN_RIBBON")
            End If

            Return _configuration
        End Get
    End Property
End Class
