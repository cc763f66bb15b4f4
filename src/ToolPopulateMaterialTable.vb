' Rebuilds a material table from scratch. Apply clears its rows, then walks every filtered-in,
' non-spatial row that has an IFC HasAssociations column, and writes one material-table row per
' material, per material list or per layer it finds. When it finds none, it writes a '[NO
' MATERIAL]' row instead. Associations are looked up on the instance first and on its type object
' second. The material kind found (single material, list, layer, layer set or layer set usage)
' decides whether a row carries a layer thickness, and that choice drives how volume, area and
' thickness are derived. Measure columns without a Datacubist identity feed the plain quantity
' columns, and those with one feed the (CALC) columns and the solidity check. Apply fills the
' shared fields before any helper runs and clears the model view and engine at the end, so the
' helpers only work inside Apply.
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.Identification
Imports Datacubist.simplebim.Developer.Core.DataCube.Query
Imports Datacubist.simplebim.Developer.Core.DataCube.Layers
Imports Datacubist.simplebim.Developer.Core.DataCube
Imports Datacubist.simplebim.Developer.Core
Imports System.IO
Imports Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.Columns
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.Helpers
Imports Datacubist.simplebim.Developer.Core.Units
Imports Datacubist.simplebim.Developer.Core.Libraries
Imports Datacubist.simplebim.Editor.Core
Imports Datacubist.simplebim.Editor.Core.Common

''' <summary>
''' Implements the template module contract with fixed metadata: the three change flags are constant
''' True and IsUndoable is False. All run-time state lives in the fields below and is reset by each
''' Apply call.
''' </summary>
Public Class ToolPopulateMaterialTable
    Implements Datacubist.simplebim.Developer.Core.DataCube.Layers.ITemplateModule2
    Implements Datacubist.simplebim.Developer.Core.IWithModuleConfiguration

#Region "Fields ModelView material table"

    ''' <summary>
    ''' The material table being rebuilt and its column handles. Every AddMaterial call writes cells
    ''' into the new row through these columns' Key values.
    ''' </summary>
    Dim _matTable As Table
    Dim _matTableView As TableView
    Dim _matColMaterialName As ColumnBase
    Dim _matColUsedBy As ColumnBase
    Dim _matColUsedByObjectClass As ColumnBase
    Dim _matColUsedByType As ColumnBase
    Dim _matColUsedByRole As ColumnBase
    Dim _matColThickness As ColumnBase
    Dim _matColThicknessCalc As ColumnBase
    Dim _matColNetArea As ColumnBase
    Dim _matColNetAreaCalc As ColumnBase
    Dim _matColNetVolume As ColumnBase
    Dim _matColNetVolumeCalc As ColumnBase
    Dim _matColComposite As ColumnBase
    Dim _matColQuantityType As ColumnBase
    Dim _matColBrokenGeometry As ColumnBase
    Dim _matColStructural As ColumnBase
    Dim _matFullName As ColumnBase
    Dim _matSolidity As ColumnBase

#End Region

#Region "Fields for element tables"

    ''' <summary>
    ''' These tables are compared by reference (Is) against a row's table in AddMaterial. The
    ''' comparison picks the profile-based thickness path for beams, columns and members, and the
    ''' part-specific area columns for building element parts.
    ''' </summary>
    Dim _beamTable As Table
    Dim _columnTable As Table
    Dim _memberTable As Table
    Dim _buildingElementPartTable As Table

#End Region

#Region "Fields for thickness calculations"

    ''' <summary>
    ''' Bounding-box profile dimensions used as a thickness estimate: AddMaterial takes the smaller
    ''' of width and height (or depth). It tests each beam, column and member handle for Nothing
    ''' before reading it.
    ''' </summary>
    Dim _beamWidth As ColumnBase
    Dim _beamHeight As ColumnBase
    Dim _memberWidth As ColumnBase
    Dim _memberHeight As ColumnBase
    Dim _columnWidth As ColumnBase
    Dim _columnDepth As ColumnBase
    Dim _buildingElementPartSlabArea As ColumnBase
    Dim _buildingElementPartWallArea As ColumnBase

#End Region
    ''' <summary>
    ''' Extra material-table columns created during this run, keyed by the ADD key from
    ''' GetAdditionalColumnKey. Equal keys from different source tables share one material column.
    ''' The dictionary is replaced with an empty one at the start of every Apply.
    ''' </summary>
    Dim _additionalColumns As Dictionary(Of String, ColumnBase)

    ''' <summary>
    ''' Both classifications are attached to each additional column created in AddMaterial. The
    ''' second one is added to the cube on every Apply.
    ''' </summary>
    Dim _addedFromTemplateClassification As ClassificationBase
    Dim _additionalClassification As ClassificationBase

    ''' <summary>
    ''' IsContainerRow uses the contains relation to drop spatial containers. GetContainerRow uses
    ''' the contained-by relation to find the row a component takes its descriptive values from.
    ''' </summary>
    Dim _containsIdentity As IdentityBase
    Dim _containedByIdentity As IdentityBase

    ''' <summary>
    ''' Inheritance hierarchy key tested against a table's classifications to detect component
    ''' tables, whose class, type and role come from their container.
    ''' </summary>
    Dim _buildingElementComponentClassificationKey As String

#Region "Fields for Solidity calculation"

    ''' <summary>
    ''' Unit of the reference-geometry bounding boxes. CheckVolume converts box volumes from it to
    ''' cubic metres before comparing them with element volumes.
    ''' </summary>
    Dim _refGeometryVolumeUnit As VolumeUnit
    ''' <summary>
    ''' Ratio limit for solidity: a row gets a solidity value only when box volume divided by
    ''' element volume is below it. It defaults to 25 and may be replaced from the ini file.
    ''' </summary>
    Dim _solitidyThreshold As Double

    ''' <summary>
    ''' Set at the start of Apply and cleared at its end. Every lookup helper dereferences
    ''' _modelView, so none of them may be called outside Apply.
    ''' </summary>
    Dim _modelView As ModelView
    Dim _includeExcludeEngine As IncludeExcludeEngine

#End Region

    Public ReadOnly Property Guid As System.Guid Implements Datacubist.simplebim.Developer.Core.Guided.Guid
        Get
            Return New System.Guid("18B5022C-C6F2-447B-845A-CC3A4E0FBB9E")
        End Get
    End Property

    Public ReadOnly Property Name As String Implements Datacubist.simplebim.Developer.Core.Named.Name
        Get
            Return "Populate SeltaDex® Material Table"
        End Get
    End Property

    Public ReadOnly Property Description As String Implements Datacubist.simplebim.Developer.Core.IDescribed.Description
        Get
            Return "This tool first wipes the SeltaDex® material table empty and then populates it"
        End Get
    End Property

    Public ReadOnly Property Image As System.Drawing.Bitmap Implements Datacubist.simplebim.Developer.Core.IImaged.Image
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean Implements Datacubist.simplebim.Developer.Core.IEnabled.Enabled
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' These constant True flags report on every run that the model, the model view and the
    ''' reference geometry may all have changed.
    ''' </summary>
    Public ReadOnly Property ModelChanged As Boolean Implements Datacubist.simplebim.Developer.Core.DataCube.Layers.ITemplateModule.ModelChanged
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ModelViewChanged As Boolean Implements Datacubist.simplebim.Developer.Core.DataCube.Layers.ITemplateModule.ModelViewChanged
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ReferenceGeometryChanged As Boolean Implements Datacubist.simplebim.Developer.Core.DataCube.Layers.ITemplateModule.ReferenceGeometryChanged
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsUndoable As Boolean Implements Datacubist.simplebim.Developer.Core.DataCube.Layers.ITemplateModule.IsUndoable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Builds and returns a new read-only list of two alternative names each time it is read.
    ''' </summary>
    Public ReadOnly Property OldNames As System.Collections.ObjectModel.ReadOnlyCollection(Of String) Implements Datacubist.simplebim.Developer.Core.Named.OldNames
        Get
            Dim names As New List(Of String)()
            names.Add("Populate SeltaDex Material Table")
            names.Add("Populate 360optimi Material Table")
            Return names.AsReadOnly()
        End Get
    End Property


    ''' <summary>
    ''' Runs the whole rebuild, and the order of its steps matters. It resolves all tables, columns
    ''' and identities; clears the rows; collects rows from the in-scope tables; resumes events;
    ''' reloads the model view; looks the material table view up again; includes new columns; and
    ''' marks columns read-only.
    ''' </summary>
    Public Sub Apply(modelView As Datacubist.simplebim.Developer.Core.DataCube.DataModelView.ModelView) Implements Datacubist.simplebim.Developer.Core.DataCube.Layers.ITemplateModule.Apply

        Dim hasAssociationsColumn As ColumnBase = Nothing
        Dim instanceRow As Row
        Dim tableView As TableView
        Dim cell As Cell
        Dim relationToTypeColumn As ColumnBase = Nothing
        Dim definedByReference As ReferenceValue
        Dim definedByReferences As ReferenceValueList
        Dim isHandled As Boolean
        Dim modelTable As Table
        Dim readOnlyColumnClassification As ClassificationBase
        Dim elementTypeRow As Row = Nothing
        Dim suspendedEvents As Boolean

        ' Events are suspended only when the caller had not done so already. suspendedEvents
        ' remembers this, so ResumeEvents later runs only for a suspension made here.
        If modelView.Model.IsSuspendedEvents Then
            suspendedEvents = True
        Else
            suspendedEvents = False
            modelView.Model.SuspendEvents(True)
        End If

        _modelView = modelView
        ' A fresh include/exclude engine is created for this view and reloaded before the row loop
        ' asks it whether each row is included.
        _includeExcludeEngine = IncludeExcludeEngine.CreateEngine(modelView)
        _includeExcludeEngine.Reload()

        ' Both classification handles must exist before AddMaterial creates any additional column,
        ' because each new column receives both.
        _addedFromTemplateClassification = Libraries.DC.Classifications.GetClassificationIdentity("DC:FROMTEMPLATE", modelView.Model)
        _additionalColumns = New Dictionary(Of String, ColumnBase)

        'IN CASE DATAMODEL IS NOT THE STANDARD TEMPLATE, SETUP ADDITIONAL CLASSIFICATION FOR THE ADDITIONAL COLUMNS
        'SELTATOR:CLASSIFICATION:ADDITIONAL MIGHT ALREADY EXIST FROM A PREVIOUS RUN OF THE TEMPLATE MODULE
        _additionalClassification = _modelView.Cube.Classifications.Add("SELTATOR:CLASSIFICATION:ADDITIONAL", "Additional Data", "Additional data for the 360optimi Cloud", False)

        '   MATERIAL TABLE IS FILLED WITH RELATED IFC-TABLE ROWS AS THE SOURCE
        _matTable = modelView.Model.Tables("SELTATOR:MAT")
        ' The in-scope view taken here is replaced after ReloadModel further down. Until then it
        ' is only used to classify the new rows as included.
        _matTableView = _modelView.InScopeTables(_matTable)

        'JUST IN CASE A USER HAS CHANGED THEMSELVES THE IDENTITY OR NAME OF COLUMNS AFTER TEMPLATE CREATION
        _matColUsedBy = _matTable.Columns("SELTATOR:MAT:USEDBY")
        ' Each handle is read by identity key, so these identities must exist in the material
        ' table. Every AddMaterial call writes through them.
        _matColMaterialName = _matTable.Columns("SELTATOR:MAT:MATERIAL_NAME")
        _matColUsedByObjectClass = _matTable.Columns("SELTATOR:MAT:BELONGS_TO_CLASS")
        _matColUsedByType = _matTable.Columns("SELTATOR:MAT:USED_BY_TYPE")
        _matColUsedByRole = _matTable.Columns("SELTATOR:MAT:USED_BY_ROLE")
        _matColComposite = _matTable.Columns("SELTATOR:MAT:COMPOSITE")
        _matColQuantityType = _matTable.Columns("SELTATOR:MAT:QUANTITY_TYPE")
        _matColBrokenGeometry = _matTable.Columns("SELTATOR:MAT:BROKEN_GEOMETRY")
        _matColStructural = _matTable.Columns("SELTATOR:MAT:STRUCTURAL")
        _matFullName = _matTable.Columns("SELTATOR:MAT:FULL_NAME_SELTADEX")
        _matSolidity = _matTable.Columns("SELTATOR:MAT:SOLIDITY")
        _matColThickness = _matTable.Columns("SELTATOR:MAT:THICKNESS")
        _matColNetArea = _matTable.Columns("SELTATOR:MAT:NET_AREA")
        _matColNetVolume = _matTable.Columns("SELTATOR:MAT:NET_VOLUME")
        _matColThicknessCalc = _matTable.Columns("SELTATOR:MAT:THICKNESS_(CALC)")
        _matColNetAreaCalc = _matTable.Columns("SELTATOR:MAT:NET_AREA_(CALC)")
        _matColNetVolumeCalc = _matTable.Columns("SELTATOR:MAT:NET_VOLUME_(CALC)")

        ' Identity handles used by IsContainerRow and GetContainerRow. They must be set before the
        ' row loop starts.
        _containsIdentity = Libraries.DC.Identities.GetIdentity("DC:CONTAINS", _modelView.Model)
        _containedByIdentity = Libraries.DC.Identities.GetIdentity("DC:CONTAINEDBY", _modelView.Model)

        ' Computed once per run and compared with each instance table's classifications inside
        ' AddMaterial.
        _buildingElementComponentClassificationKey = Libraries.IFC4.Classifications.GetInheritanceHierarchyKey("IfcBuildingElementComponent")

        ' Element tables are fetched by fixed identity. Their columns below feed the
        ' profile-thickness and part-area paths in AddMaterial.
        _beamTable = _modelView.Model.Tables("IFC4:IfcBeam")
        _columnTable = _modelView.Model.Tables("IFC4:IfcColumn")
        _memberTable = _modelView.Model.Tables("IFC4:IfcMember")
        _buildingElementPartTable = _modelView.Model.Tables("IFC4:IfcBuildingElementPart")

        ' Beams and members share the same profile column identities. Columns use width and depth
        ' instead of height.
        _beamWidth = _beamTable.Columns("DC:QTO:BEAM.PROFILE-WIDTH-BB")
        _beamHeight = _beamTable.Columns("DC:QTO:BEAM.PROFILE-HEIGHT-BB")
        _memberWidth = _memberTable.Columns("DC:QTO:BEAM.PROFILE-WIDTH-BB")
        _memberHeight = _memberTable.Columns("DC:QTO:BEAM.PROFILE-HEIGHT-BB")
        _columnWidth = _columnTable.Columns("DC:QTO:COLUMN.PROFILE-WIDTH-BB")
        _columnDepth = _columnTable.Columns("DC:QTO:COLUMN.PROFILE-DEPTH-BB")
        _buildingElementPartSlabArea = _buildingElementPartTable.Columns("DC:QTO:SLAB.AREA-TOP-NET")
        _buildingElementPartWallArea = _buildingElementPartTable.Columns("DC:QTO:ALL.AREA-LARGEST-SURFACE-NET")

        'FOR SOLIDITY
        _refGeometryVolumeUnit = CType(modelView.Model.ReferenceGeometry, Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry.ReferenceGeometryBase).VolumeUnit
        ' 25 is set before the call because the loader writes the ByRef argument only when it
        ' succeeds. The fallback after a failed load keeps the same default.
        _solitidyThreshold = 25
        If Not TryLoadSeltaDexSolidityThresholdSettingsFromFile(_solitidyThreshold) Then
            _solitidyThreshold = 25
        End If

        ' All existing material rows are removed before collection, so each run rebuilds the table
        ' instead of appending to it.
        _matTable.Rows.Clear()

        'TO COLLECT FROM INSCOPE TABLES
        For Each tableView In modelView.FilteredInTables

            ' Project, site, building and storey tables are skipped whole. So are tables without a
            ' HasAssociations column, because HandleAssociations reads that column for every row.
            modelTable = tableView.ModelTable
            If Not IsSpatialHierarchyTable(modelTable) Then
                If Not modelTable.TryGetColumn("IFC:J:IfcObjectDefinition.HasAssociations", hasAssociationsColumn) Then Continue For
                ' foreach instances in table 
                For Each rowView In tableView.FilteredInRows
                    ' Two filters apply to each row: rows the include/exclude engine excludes, and
                    ' rows whose contains list is non-empty (spatial containers).
                    If Not _includeExcludeEngine.IsRowViewIncluded(rowView) Then
                        'element row is excluded from the model view
                        Continue For
                    End If
                    If IsContainerRow(rowView)
                        ' Drop spatial container
                        Continue For
                    End If
                    
                    ' isHandled records whether HandleAssociations wrote at least one material row
                    ' for this element.
                    isHandled = False
                    ' 1. Handle relation among instances and types
                    instanceRow = rowView.ModelRow

                    ' Reset for every row, so a type found for an earlier instance never carries
                    ' over. The IsDefinedBy references are walked until one resolves to a row of
                    ' an IfcTypeObject-derived table. That row is kept and the loop stops; rows of
                    ' other tables are discarded.
                    elementTypeRow = Nothing
                    If modelTable.TryGetColumn("IFC:J:IfcObject.IsDefinedBy", relationToTypeColumn) Then
                        cell = instanceRow.Cells(relationToTypeColumn.Key)
                        If cell.HasNonEmptyValue Then
                            definedByReferences = CType(cell.Value, ReferenceValueList)
                            For Each definedByReference In definedByReferences
                                If _modelView.Model.Helper.TryGetTableRow(definedByReference, elementTypeRow) Then
                                    ' 2.3.1 Handle IfcTypeObject case
                                    If elementTypeRow.Table.Classifications.Contains(Libraries.IFC4.Classifications.GetInheritanceHierarchyKey("IfcTypeObject")) Then
                                        Exit For
                                    Else
                                        ' IfcObject
                                        elementTypeRow = Nothing
                                    End If
                                End If
                            Next
                        End If

                    End If

                    ' The instance's associations win. The type's associations are tried only when
                    ' the instance has none that HandleAssociations recognises. The type row's
                    ' cell is read with the instance table's HasAssociations key.
                    If HandleAssociations(hasAssociationsColumn, Nothing, instanceRow) Then
                        isHandled = True
                    ElseIf elementTypeRow IsNot Nothing AndAlso HandleAssociations(hasAssociationsColumn, elementTypeRow, instanceRow) Then
                        isHandled = True
                    End If

                    ' 2. Handle material from instance row
                    If Not isHandled Then
                        ' With no association handled, one row is still written with an empty
                        ' name, which becomes '[NO MATERIAL]'. It takes the plain area or volume
                        ' path, and the role can still fall back to elementTypeRow.
                        AddMaterial(String.Empty, Nothing, -1, False, elementTypeRow, instanceRow)
                    End If
                Next
            End If
        Next

        ' Resumed only when this method did the suspending. The view work below runs with events
        ' active.
        If Not suspendedEvents Then _modelView.Model.ResumeEvents()


        'SET SPATIAL COLUMNS ALL SET TO YES
        'SHOW THEM IF USER HAS FILTERED OUT ANY
        IncludeExcludeEngine.ClassifyRowViewsAsIncluded(_matTableView.InScopeRows)
        ' Reloaded so the view reflects the rebuilt rows and any columns added during the run. The
        ' table and column views are looked up again after this call instead of reusing those
        ' fetched before it.
        _modelView.ReloadModel(False, False, True)

        'UPDATE 23.8.2016 -> make sure new inscope material table is used and not the one before reloading the modelview
        _matTableView = _modelView.InScopeTables(_matTableView.Key)

        'INCLUDE COLUMNS IN THE MODELVIEW IF USER HAS EXCLUDED
        'ONLY DATAMODEL COLUMNS ARE MANAGED BY THE MODULE
        For Each additionalColumnPair As KeyValuePair(Of String, ColumnBase) In _additionalColumns
            'UPDATE 30.7 - Make sure the new columnView is used and not the one created before the reload
            Dim columnView As ColumnView = _matTableView.InScopeColumns(additionalColumnPair.Value.Key)
            ' Only columns created in this run are forced into the view, even if the user had
            ' excluded them.
            IncludeExcludeEngine.IncludeColumnView(columnView)
        Next

        ' Every material-table column except the seven identities listed below receives this
        ' read-only classification, so only those seven stay editable.
        readOnlyColumnClassification = Libraries.DC.Classifications.GetClassificationIdentity("DC:COLREADONLY", _modelView.Model)

        'UPDATE 25.1.2018 - Add extra columns read only in order to brush them black when exporting
        For Each columnView As ColumnView In _matTableView.InScopeColumns
            ' Matching is on column identities, not names. Additional ADD columns are therefore
            ' marked read-only too, except one whose identity is SELTATOR:MAT:ADD:NAME.
            If Not columnView.Identities.Contains("SELTATOR:MAT:MATERIAL_NAME") AndAlso
               Not columnView.Identities.Contains("SELTATOR:MAT:BELONGS_TO_CLASS") AndAlso
               Not columnView.Identities.Contains("SELTATOR:MAT:ADD:NAME") AndAlso
               Not columnView.Identities.Contains("SELTATOR:MAT:FULL_NAME_SELTADEX") AndAlso
               Not columnView.Identities.Contains("SELTATOR:MAT:EPDNUMBER") AndAlso
               Not columnView.Identities.Contains("SELTATOR:MAT:SOLIDITYUSER") AndAlso
               Not columnView.Identities.Contains("SELTATOR:MAT:MATERIAL_DESCRIPTION") Then

                columnView.ModelColumn.Classifications.Add(readOnlyColumnClassification)
            End If
        Next

        ' Both references are dropped so the module holds no model view between runs. Any helper
        ' that runs after this point would fail on _modelView.
        _includeExcludeEngine = Nothing
        _modelView = Nothing
    End Sub

    ''' <summary>
    ''' Reads solidity_threshold from the Calculation section of an ini file in the Modules folder
    ''' under My.Application.Info.DirectoryPath. It returns True only when the key is found and
    ''' converts to a double. Any exception, including a failed conversion, is caught and gives
    ''' False.
    ''' </summary>
    Private Function TryLoadSeltaDexSolidityThresholdSettingsFromFile(ByRef setting As Double) As Boolean

        Dim solidityThreshold As String
        Dim configuration As ModuleConfiguration = Nothing
        Dim success As Boolean

        solidityThreshold = Nothing
        Try
            Dim info As ApplicationServices.AssemblyInfo = My.Application.Info
            Dim executingAssemblyDirectoryPath As String

            executingAssemblyDirectoryPath = $"{info.DirectoryPath}\Modules"
            Dim iniFile As FileInfo = New FileInfo($"{executingAssemblyDirectoryPath}\SeltaDex.ini")


            configuration = New ModuleConfiguration

            If Tools.TryReadConfigurationFromIniFile(iniFile.FullName, "Calculation", configuration) Then
                If configuration.TryGetValue("solidity_threshold", solidityThreshold) Then
                    setting = Convert.ToDouble(solidityThreshold)
                    success = True
                End If
            End If
        Catch ex As Exception
            ' setting keeps the caller's value here, because the assignment is the step that
            ' throws or is never reached.
            success = False
        End Try

        Return success
    End Function

    Dim _configuration As ModuleConfiguration

    ''' <summary>
    ''' Created on first read with the single HIDE_IN_RIBBON entry, then returned as the same
    ''' instance on later reads.
    ''' </summary>
    Public ReadOnly Property Configuration As ModuleConfiguration Implements IWithModuleConfiguration.Configuration
        Get
            If _configuration Is Nothing Then
                _configuration = New ModuleConfiguration()
                _configuration.Add("HIDE_IN_RIBBON")

            End If

            Return _configuration
        End Get
    End Property

    ''' <summary>
    ''' The IfcTypeObject's hasassociations can have pointer to IfcMaterialLayerSetUsage -> IfcMaterialLayerSet -> IfcMaterialLayer (with different thicknesses, instance might replace the type thickness)
    ''' </summary>
    ''' <param name="hasAssociationsColumn"></param>
    ''' <param name="typeRow">No?: hasAssociationsColumn from its instance</param>
    ''' <param name="instanceRow">Yes: hasAssociationsColumn itself</param>
    ''' <returns></returns>
    Private Function HandleAssociations(hasAssociationsColumn As ColumnBase, typeRow As Row, instanceRow As Row) As Boolean

        ' Reads the HasAssociations cell from the type row when one is given, otherwise from the
        ' instance. It then dispatches on the source table of each referenced row. The first
        ' reference of a recognised kind is processed and ends the search with True. Constituent
        ' and profile kinds, unresolved references and unlisted kinds are passed over, so a later
        ' reference can still match. False means nothing was written for this row.
        Dim referenceValue As ReferenceValue
        Dim associationRow As Row = Nothing
        Dim cell As Cell

        If typeRow Is Nothing Then
            cell = instanceRow.Cells(hasAssociationsColumn.Key)
        Else
            cell = typeRow.Cells(hasAssociationsColumn.Key)
        End If

        If cell.HasNonEmptyValue Then
            Dim materialList As ReferenceValueList = CType(cell.Value, ReferenceValueList)

            For Each referenceValue In materialList
                If _modelView.Model.Helper.TryGetTableRow(referenceValue, associationRow) Then

                    ' Example: for references [IfcMaterialProfileSet, IfcMaterialLayerSetUsage],
                    ' the first is skipped and the usage writes one row per layer of its layer
                    ' set. A following IfcMaterial reference is then never seen.
                    Select Case associationRow.Table.SourceIdentity.SourceKey
                        Case "IFC4:IfcMaterial"
                            ' A direct material carries no layer thickness, so AddMaterial takes
                            ' the plain area or volume path.
                            AddMaterial(associationRow, Nothing, -1, typeRow, instanceRow)
                            Return True
                        Case "IFC4:IfcMaterialList"
                            AddMaterialList(associationRow, typeRow, instanceRow)
                            Return True
                        Case "IFC4:IfcMaterialLayer"
                            ' A lone layer passes -1 as its total thickness. If it has a positive
                            ' thickness of its own, AddMaterial therefore uses the estimate path:
                            ' area times layer thickness.
                            AddMaterialLayer(associationRow, typeRow, instanceRow, -1)
                            Return True
                        Case "IFC4:IfcMaterialLayerSet"
                            AddMaterialLayerSet(associationRow, typeRow, instanceRow)
                            Return True
                        Case "IFC4:IfcMaterialLayerSetUsage"
                            AddMaterialLayerSetUsage(associationRow, typeRow, instanceRow)
                            Return True

                        Case "IFC4:IfcMaterialConstituent"
                            Continue For
                        Case "IFC4:IfcMaterialConstituentSet"
                            Continue For
                        Case "IFC4:IfcMaterialProfile"
                            Continue For

                        Case "IFC4:IfcMaterialProfileSet"
                            Continue For
                    End Select

                End If
            Next

        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns the IfcMaterial Name, or an empty string when it is missing. AddMaterial later
    ''' writes an empty name as '[NO MATERIAL]'.
    ''' </summary>
    Private Function GetMaterialName(matRow As Row) As String
        Dim materialName As String = String.Empty

        If matRow.Helper.TryGetString("IFC4:IfcMaterial.Name", materialName) Then
            Return materialName
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Resolves the name from an IfcMaterial row and forwards with materialList False, so a single
    ''' material is never marked composite.
    ''' </summary>
    Private Sub AddMaterial(ifcMaterialRow As Row, layerThicknessInMM As MeasureValue, totalLayerThicknessInMM As Double, typeRow As Row, instanceRow As Row)
        AddMaterial(GetMaterialName(ifcMaterialRow), layerThicknessInMM, totalLayerThicknessInMM, False, typeRow, instanceRow)
    End Sub

    ''' <summary>
    ''' Writes exactly one material-table row for one material, or joined list, of one element.
    ''' Descriptive values (role, type, class, structural) come from materialRow, which is the
    ''' container for components. Quantities and additional columns come from instanceRow. With a
    ''' layer thickness and a positive total, the element's volume is split by layer share. With a
    ''' layer thickness but no positive total, volume is estimated as area times thickness. Without
    ''' a layer thickness, the element's own area or volume and a profile or geometric thickness are
    ''' written. Problems collect in errorMessage and end up in the broken-geometry column.
    ''' </summary>
    Private Sub AddMaterial(material As String, layerThicknessInMM As MeasureValue, totalLayerThicknessInMM As Double, materialList As Boolean, typeRow As Row, instanceRow As Row)
        Dim rowView As RowView = Nothing
        Dim area As MeasureValue = Nothing
        Dim additionalColumn As ColumnBase
        Dim areaOk As Boolean
        Dim errorMessage As String
        Dim materialVolume As MeasureValue = Nothing
        Dim cell As Cell
        Dim columnView As ColumnView
        Dim rowViewRow As RowView = Nothing
        Dim thickness As MeasureValue


        additionalColumn = Nothing
        Dim materialRow As Row
        Dim classification As String
        Dim addColumnKey As String
        Dim newIdentity As IdentityBase
        Dim geometricThickness As MeasureValue
        Dim thicknessDiff As Double
        Dim differentThicknessAsPercentageOfGeometricThickness As Integer
        Dim thicknessIssue As Boolean
        Dim calculationErrorMessage As String


        ' IsZeroThickness and the layer-sum comparison set these two values. A percentage of 100
        ' is reported as a zero-thickness object at the end.
        thicknessIssue = False
        differentThicknessAsPercentageOfGeometricThickness = 0

        ' Components take class, type, role, profile and load-bearing values from their container,
        ' or from themselves when they have none. Quantities and extra columns still come from the
        ' component itself.
        If instanceRow.Table.Classifications.Contains(_buildingElementComponentClassificationKey) Then
            ' instanceRow = IfcElement
            materialRow = If(GetContainerRow(instanceRow), instanceRow)
        Else
            materialRow = instanceRow
        End If


        ' The row is added before any value is known because TryGetDatacubistVolumeInM3 receives
        ' it and lets CheckVolume write the solidity cell into it.
        Dim newRow As Row = _matTable.Rows.Add()

        'UPDATE 30.8.2016 - Add missing USEDBY reference and USED_BY_TYPE value
        newRow.Cells.Add(_matColUsedBy.Key, instanceRow.Reference)
        'UPDATE 30102019 -> Used by role moved before material name setting, for thickness layer fix
        classification = GetObjectRole(typeRow, materialRow)
        ' The role has just been taken from materialRow first and the type row second. It is
        ' stored as the used-by role and then passed to GetResolvedClassName, whose result
        ' overwrites classification.
        If String.IsNullOrEmpty(material) Then
            newRow.Cells.Add(_matColMaterialName.Key, "[NO MATERIAL]")

        Else
            newRow.Cells.Add(_matColMaterialName.Key, material.Trim)
        End If

        ' GetObjectType gives the DC construction type string of materialRow, or an empty string
        ' when there is none.
        newRow.Cells.Add(_matColUsedByType.Key, GetObjectType(materialRow))
        newRow.Cells.Add(_matColUsedByRole.Key, classification)

        'UPDATE 11.10.2017 - SeltaDex wants area for objects with single layer (including materialList)/profilematerial
        'Modified on 30.10.2019 - Assembly detection fix. IFC source table defined elements such as Door, Roof, Window etc. have their own thicknesses, so they are specific assemblies, and not defined generically by their IfcType. 
        'Therefore they need to be looked at based also on their class, and not just their type
        classification = GetResolvedClassName(materialRow, classification)
        newRow.Cells.Add(_matColUsedByObjectClass.Key, classification)

        ' Composite is Yes only when AddMaterialList saw more than one material reference. Every
        ' layer row is written with No.
        If materialList Then
            newRow.Cells.Add(_matColComposite.Key, "Yes")
        Else
            newRow.Cells.Add(_matColComposite.Key, "No")
        End If

        'SET VOLUME/AREA TO MATERIAL ROW FOR OBJS USING THE SAME MATERIAL
        areaOk = False
        errorMessage = String.Empty

        ' With a layer thickness the quantity type is always Volume, and the layer thickness goes
        ' into both thickness columns unchanged, in millimetres.
        If layerThicknessInMM IsNot Nothing Then
            'layer thickness information
            newRow.Cells.Add(_matColQuantityType.Key, "Volume")
            '100% correct thickness from Materiallist
            newRow.Cells.Add(_matColThickness.Key, layerThicknessInMM)
            newRow.Cells.Add(_matColThicknessCalc.Key, layerThicknessInMM)

            ' Example: a 100 mm layer of a 300 mm set on a 9 m3 element gets 100 / 300 * 9 = 3 m3
            ' in each volume column that has a source value. When the total is -1 (lone layer) or
            ' 0 (no layer had thickness), the estimate branch runs instead: 100 mm on 12 m2 gives
            ' 0.1 * 12 = 1.2 m3.
            If totalLayerThicknessInMM > 0 Then
                'layer thickness as ration of total thickness
                If TryGetIfcVolumeInM3(instanceRow, materialVolume) Then
                    newRow.Cells.Add(_matColNetVolume.Key, New MeasureValue(layerThicknessInMM.Value / totalLayerThicknessInMM * materialVolume.Value))
                End If
                'Only add calculated volume if it is provided in instanceRow
                If TryGetDatacubistVolumeInM3(instanceRow, newRow, errorMessage, materialVolume) Then
                    'layer thickness as ration of total thickness
                    newRow.Cells.Add(_matColNetVolumeCalc.Key, New MeasureValue(layerThicknessInMM.Value / totalLayerThicknessInMM * materialVolume.Value))
                End If

                ' Cleared so a value from an earlier call cannot be compared. Only the first
                ' filtered-in DC length column of the instance is used as the geometric thickness.
                geometricThickness = Nothing

                If TryGetDatacubistLengthMM(instanceRow, newRow, geometricThickness) Then
                    ' A zero geometric thickness flags the issue with 100 and skips the
                    ' comparison, which also avoids dividing by zero below.
                    If Not IsZeroThickness(geometricThickness.Value, thicknessIssue, differentThicknessAsPercentageOfGeometricThickness) Then
                        'ELEMENT GEOMETRIC THICKNESS MODELED SMALLER THAN LAYER SET THICKNESS SUM ISSUE
                        thicknessDiff = totalLayerThicknessInMM - geometricThickness.Value
                        ' Difference as a percentage of the layer sum. Example: 300 mm of layers
                        ' on a 250 mm element gives 50 / 300 * 100, about 16.7, which is above 5,
                        ' so the issue is raised.
                        thicknessDiff = thicknessDiff / totalLayerThicknessInMM * 100
                        If Math.Abs(thicknessDiff) > 5 Then
                            ' The reported figure is the layer sum relative to the geometry. In
                            ' the example, CInt(300 / 250 * 100) = 120, which produces 'Total
                            ' material layer thicknesses 120 % of geometric thickness'.
                            differentThicknessAsPercentageOfGeometricThickness = CInt(totalLayerThicknessInMM / geometricThickness.Value * 100)
                            thicknessIssue = True
                        End If
                    End If
                End If

            Else
                'Layer thickness information is an estimate, when total thickness has not been modeled
                areaOk = True

                'Only set net area if it is provided in instanceRow
                If TryGetIfcAreaInM2(instanceRow, materialVolume) Then
                    'AREA
                    newRow.Cells.Add(_matColNetArea.Key, materialVolume)
                    'Volume
                    newRow.Cells.Add(_matColNetVolume.Key, New MeasureValue(layerThicknessInMM.Value / 1000 * materialVolume.Value))
                End If

                'Only add calculated area if it is provided in instanceRow
                If TryGetDatacubistAreaInM2(instanceRow, newRow, errorMessage, materialVolume) Then
                    'AREA
                    newRow.Cells.Add(_matColNetAreaCalc.Key, materialVolume)
                    'Volume
                    newRow.Cells.Add(_matColNetVolumeCalc.Key, New MeasureValue(layerThicknessInMM.Value / 1000 * materialVolume.Value))
                End If
                ' The estimate branch always flags a thickness issue with 100, so the row's
                ' message reads 'Object modeled with zero thickness'.
                thicknessIssue = True
                differentThicknessAsPercentageOfGeometricThickness = 100
            End If

        Else
            'AREA OR VOLUME ASSIGNED TO MATERIAL
            If IsAreaRow(instanceRow) Then
                ' Windows, doors and coverings get quantity type Area. areaOk stops the generic
                ' area block below from writing their area columns a second time.
                areaOk = True
                newRow.Cells.Add(_matColQuantityType.Key, "Area")

                'AREA
                'Only provide net area if it is available in instanceRow
                If TryGetIfcAreaInM2(instanceRow, materialVolume) Then
                    newRow.Cells.Add(_matColNetArea.Key, materialVolume)
                End If

                'Only add calculated area if it is provided in instanceRow
                If TryGetDatacubistAreaInM2(instanceRow, newRow, errorMessage, materialVolume) Then
                    'AREA
                    newRow.Cells.Add(_matColNetAreaCalc.Key, materialVolume)
                End If

            Else
                ' Every other element without layer thickness gets quantity type Volume. areaOk
                ' stays False, so the area block below also runs for it.
                newRow.Cells.Add(_matColQuantityType.Key, "Volume")

                'VOLUME
                'Only provide net volume if it is available in instanceRow
                If TryGetIfcVolumeInM3(instanceRow, materialVolume) Then
                    newRow.Cells.Add(_matColNetVolume.Key, materialVolume)
                End If

                'Only add calculated volume if it is provided in instanceRow
                If TryGetDatacubistVolumeInM3(instanceRow, newRow, errorMessage, materialVolume) Then
                    'VOLUME
                    newRow.Cells.Add(_matColNetVolumeCalc.Key, materialVolume)
                End If
            End If

            'Assume geometric thickness information is not correct, if is zero or different when compared to uniformly layered thickness
            thickness = Nothing

            ' Profile thickness for beams, columns and members is the smaller bounding-box
            ' dimension, compared in millimetres. For example, width 200 and height 400 give 200,
            ' and equal values take the height. A zero choice flags the issue instead of writing.
            ' Other tables use the instance's first DC length column. The comparison uses
            ' materialRow, so a component reads its container's profile.
            If materialRow.Table Is _beamTable Then
                If _beamWidth IsNot Nothing AndAlso materialRow.Helper.TryGetMeasureValue(_beamWidth, thickness) Then
                    'MM
                    Dim height As MeasureValue = Nothing
                    If _beamHeight IsNot Nothing AndAlso materialRow.Helper.TryGetMeasureValue(_beamHeight, height) Then
                        'MM
                        If thickness.Value < height.Value Then
                            If Not IsZeroThickness(thickness.Value, thicknessIssue, differentThicknessAsPercentageOfGeometricThickness) Then
                                'MM
                                newRow.Cells.Add(_matColThicknessCalc.Key, thickness)
                            End If
                        Else
                            If Not IsZeroThickness(height.Value, thicknessIssue, differentThicknessAsPercentageOfGeometricThickness) Then
                                'MM
                                newRow.Cells.Add(_matColThicknessCalc.Key, height)
                            End If
                        End If
                    End If
                End If

            ElseIf materialRow.Table Is _columnTable Then
                If _columnWidth IsNot Nothing AndAlso materialRow.Helper.TryGetMeasureValue(_columnWidth, thickness) Then
                    'MM
                    Dim depth As MeasureValue = Nothing
                    If _columnDepth IsNot Nothing AndAlso materialRow.Helper.TryGetMeasureValue(_columnDepth, depth) Then
                        'MM
                        If thickness.Value < depth.Value Then
                            'MM
                            If Not IsZeroThickness(thickness.Value, thicknessIssue, differentThicknessAsPercentageOfGeometricThickness) Then
                                newRow.Cells.Add(_matColThicknessCalc.Key, thickness)
                            End If
                        Else
                            If Not IsZeroThickness(depth.Value, thicknessIssue, differentThicknessAsPercentageOfGeometricThickness) Then
                                'MM
                                newRow.Cells.Add(_matColThicknessCalc.Key, depth)
                            End If
                        End If
                    End If
                End If

            ElseIf materialRow.Table Is _memberTable Then
                If _memberWidth IsNot Nothing AndAlso materialRow.Helper.TryGetMeasureValue(_memberWidth, thickness) Then
                    'MM
                    Dim height As MeasureValue = Nothing
                    If _memberHeight IsNot Nothing AndAlso materialRow.Helper.TryGetMeasureValue(_memberHeight, height) Then
                        'MM
                        If thickness.Value < height.Value Then
                            'MM
                            If Not IsZeroThickness(thickness.Value, thicknessIssue, differentThicknessAsPercentageOfGeometricThickness) Then
                                newRow.Cells.Add(_matColThicknessCalc.Key, thickness)
                            End If
                        Else
                            If Not IsZeroThickness(height.Value, thicknessIssue, differentThicknessAsPercentageOfGeometricThickness) Then
                                'MM
                                newRow.Cells.Add(_matColThicknessCalc.Key, height)
                            End If
                        End If
                    End If
                End If

            ElseIf TryGetDatacubistLengthMM(instanceRow, newRow, thickness) Then
                'MM
                If Not IsZeroThickness(thickness.Value, thicknessIssue, differentThicknessAsPercentageOfGeometricThickness) Then
                    newRow.Cells.Add(_matColThicknessCalc.Key, thickness)
                End If
            End If

            ' The plain thickness is the first filtered-in length column without a DC identity,
            ' converted to millimetres. It is written whether or not a calculated thickness was
            ' found above.
            If TryGetIfcLengthInMM(instanceRow, thickness) Then
                'MM
                newRow.Cells.Add(_matColThickness.Key, thickness)
            End If

        End If

        ' .. NET AREA IS NOT AFFECTED BY NUMBER OF VIEWS (PROVIDED THE GEOMETRY MEET THE REQUIREMENTS DEFINED IN THE VIEW)
        If Not areaOk Then
            ' AREA
            If materialRow.Table Is _buildingElementPartTable Then
                ' Building element parts prefer the slab top area and fall back to the
                ' largest-surface area. Other tables use the instance's first DC area column, and
                ' an empty value there appends 'Area calculation error'.
                Dim area2 As MeasureValue = Nothing
                If materialRow.Helper.TryGetMeasureValue(_buildingElementPartSlabArea, area) Then
                    newRow.Cells.Add(_matColNetAreaCalc.Key, area)
                ElseIf materialRow.Helper.TryGetMeasureValue(_buildingElementPartWallArea, area2) Then
                    newRow.Cells.Add(_matColNetAreaCalc.Key, area2)
                End If
            Else
                If TryGetDatacubistAreaInM2(instanceRow, newRow, errorMessage, materialVolume) Then
                    newRow.Cells.Add(_matColNetAreaCalc.Key, materialVolume)
                End If
            End If

            ' IFC COLUMN
            If TryGetIfcAreaInM2(instanceRow, materialVolume) Then
                ' AREA
                newRow.Cells.Add(_matColNetArea.Key, materialVolume)
            End If
        End If

        'New to the table
        'Is WALL LOADBEARING OR STRUCTURAL?
        Dim loadBearingColumn As ColumnBase = Nothing
        ' Structural is False when materialRow's table has no loadbearing column or the row holds
        ' no boolean in it; otherwise the value is copied. A component therefore takes its
        ' container's flag.
        Dim loadbearingValue As BooleanValue = Nothing

        If Not materialRow.Table.TryGetColumn("DC:COL:LOADBEARING", loadBearingColumn) Then
            newRow.Cells.Add(_matColStructural.Key, False)
        Else
            If Not materialRow.Helper.TryGetBooleanValue(loadBearingColumn, loadbearingValue) Then
                newRow.Cells.Add(_matColStructural.Key, False)
            Else
                newRow.Cells.Add(_matColStructural.Key, loadbearingValue.Value)
            End If
        End If

        'ADDITIONAL COLUMNS
        If _modelView.TryGetFilteredInRow(instanceRow.Reference, rowViewRow) Then
            ' Every filtered-in simple column with aggregation All that holds a value on this
            ' instance is copied into an ADD column of the material table.
            For Each columnView In rowViewRow.Table.FilteredInColumns
                'FOR THE SPATIAL HIERARCHY COLUMNS
                If columnView.ColumnType = ColumnType.Simple AndAlso columnView.AggregationType = Datacubist.simplebim.Developer.Core.DataCube.AggregationType.All Then

                    'SPATIAL HIERARCHY COLUMNS ONLY PROVIDED FOR SIMPLE COLUMNS
                    'THERE SHOULD NOT BE COLUMNS EXISTING WITH SIMPLE TYPE AND OTHER AGGREGATION OTHER ALL IN THE STANDARD TEMPLATE
                    cell = instanceRow.Cells(columnView.ModelColumn)
                    'ONE WON'T ALWAYS EXIST IN VIEW BEFORE ADD
                    If cell.HasNonEmptyValue Then
                        ' Source columns whose names differ only in case, or in a space versus an
                        ' underscore, map to the same material column. For example, "Fire Rating"
                        ' becomes SELTATOR:MAT:ADD:FIRE_RATING.
                        addColumnKey = GetAdditionalColumnKey(columnView)
                        ' On first use of a key, a new identity is added to the cube and a simple
                        ' column is added to the material table. The dictionary makes later rows
                        ' reuse that column, and its display name comes from the first source
                        ' column that produced the key.
                        If Not _additionalColumns.TryGetValue(addColumnKey, additionalColumn) Then
                            newIdentity = _modelView.Cube.Identities.Add(addColumnKey, columnView.Name)
                            additionalColumn = _matTable.Columns.Add(newIdentity, ColumnType.Simple)

                            additionalColumn.Classifications.Add(_addedFromTemplateClassification)
                            additionalColumn.Classifications.Add(_additionalClassification)
                            'REGISTER ADDITIONAL COLUMN ADDITION
                            _additionalColumns.Add(addColumnKey, additionalColumn)

                        End If

                        ' The cell value is copied as it is, with no conversion, even when
                        ' different source tables feed the same ADD column.
                        newRow.Cells.Add(additionalColumn.Key, cell.Value)
                    End If
                End If
            Next
        End If

        ' The thickness message is appended after any area or volume lookup errors, so it comes
        ' last in the stored text.
        If thicknessIssue Then
            calculationErrorMessage = String.Empty
            If differentThicknessAsPercentageOfGeometricThickness = 100 Then
                calculationErrorMessage = "Object modeled with zero thickness"
            Else
                calculationErrorMessage = $"Total material layer thicknesses {differentThicknessAsPercentageOfGeometricThickness.ToString} % of geometric thickness"
            End If
            AddToCalculationErrorMessage(calculationErrorMessage, errorMessage)
        End If

        If Not String.IsNullOrEmpty(errorMessage) Then
            ' Each entry is added with a leading comma, so the first comma is trimmed. For
            ' example, ',Volume calculation error,Object modeled with zero thickness' is stored
            ' without its first comma.
            errorMessage = errorMessage.TrimStart(",".ToCharArray)
            newRow.Cells.Add(_matColBrokenGeometry.Key, errorMessage)
        End If
    End Sub

    ''' <summary>
    ''' Only an exact zero counts. It sets both ByRef outputs and returns True, so callers skip
    ''' writing that thickness; a nonzero value leaves the outputs untouched.
    ''' </summary>
    Private Function IsZeroThickness(value As Double, ByRef thicknessIssue As Boolean, ByRef thicknessIssuePercent As Integer) As Boolean
        If value = 0 Then
            thicknessIssue = True
            thicknessIssuePercent = 100
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Prefixes a comma to each non-empty entry; empty entries leave the message unchanged. Any
    ''' leading comma is removed later in AddMaterial.
    ''' </summary>
    Private Sub AddToCalculationErrorMessage(newError As String, ByRef message As String)
        If Not String.IsNullOrEmpty(newError) Then
            message = message & "," & newError
        End If
    End Sub

    ''' <summary>
    ''' Compares the element's volume in m3 with the volume of each reference-geometry actor's
    ''' axis-aligned box. Example: 2 m3 in an 8 m3 box gives floor(100 * 0.25) = 25, and 8 / 2 = 4
    ''' is below the default threshold of 25, so 25 is written to matRow's solidity column. 0.1 m3
    ''' in the same box gives a ratio of 80, so nothing is written.
    ''' </summary>
    Private Sub CheckVolume(volume As Double, instanceRow As Row, matRow As Row)
        Dim solidity As Double = 0
        Dim actors As List(Of Actor3D)
        Dim refActor As Actor3D = Nothing
        Dim referenceBox As ReferenceGeometry.AxisAlignedBoundingBox
        Dim emptyBox As ReferenceGeometry.AxisAlignedBoundingBox
        Dim referenceBoxVolume As Double

        If instanceRow.HasReferenceGeometry Then
            actors = New List(Of Actor3D)

            If ActorHelper.TryGetActors(instanceRow, instanceRow.Model, actors) Then
                For Each refActor In actors
                    referenceBox = New Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry.AxisAlignedBoundingBox()
                    referenceBox = refActor.AABB
                    ' Boxes equal to an uninitialised AxisAlignedBoundingBox are skipped. Each
                    ' remaining box volume is converted from the geometry unit to cubic metres
                    ' before the division.
                    If referenceBox <> emptyBox Then
                        referenceBoxVolume = AABBVolume(referenceBox)
                        referenceBoxVolume = Datacubist.simplebim.Developer.Core.Application.UnitUtility.ConvertMeasureValue(referenceBoxVolume, _refGeometryVolumeUnit, New Datacubist.simplebim.Developer.Core.Units.VolumeUnit(DimensionalUnitName.Meter))

                        If volume <> 0 AndAlso referenceBoxVolume <> 0 Then
                            ' A zero volume on either side skips the division entirely.
                            solidity = volume / referenceBoxVolume

                            'Pick single digit
                            solidity = Math.Floor(100 * solidity)
                            ' Capped at 100 for elements whose volume exceeds their box.
                            If solidity > 100 Then
                                solidity = 100
                            End If

                            If referenceBoxVolume / volume < _solitidyThreshold Then
                                '-> only non-solid assemblies have result row fields filled in
                                matRow.Cells.Add(_matSolidity.Key, solidity)
                            End If
                        End If
                    End If
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Multiplies the three extents, so the result is in the reference geometry's own volume unit.
    ''' A flat box with one zero extent gives 0.
    ''' </summary>
    Private Function AABBVolume(AABB As AxisAlignedBoundingBox) As Double
        Dim lenght As Double = 0
        Dim width As Double = 0
        Dim height As Double = 0
        height = AABB.ZMax - AABB.ZMin

        lenght = AABB.XMax - AABB.XMin

        width = AABB.YMax - AABB.YMin

        Return height * lenght * width
    End Function

    ''' <summary>
    ''' Joins the list's material names with '|' in list order, for example Concrete|Steel. The
    ''' separator is added only after a non-empty accumulated name, so an unnamed first entry
    ''' followed by Steel yields just Steel. Composite depends on the reference count, not on how
    ''' many rows resolved.
    ''' </summary>
    Private Sub AddMaterialList(ifcMaterialListRow As Row, parentRow As Row, originalRow As Row)
        Dim isComposite As Boolean
        Dim materialName As String = String.Empty
        isComposite = False

        'QUERY ALL MATERIAL LISTS
        Dim materialList As ReferenceValueList
        Dim cell As Cell
        Dim materialListColumn As ColumnBase = ifcMaterialListRow.Table.Columns("IFC4:IfcMaterialList.Materials")
        cell = ifcMaterialListRow.Cells(materialListColumn.Key)

        ' An empty Materials cell still writes one row with an empty name, which appears as '[NO
        ' MATERIAL]'.
        If Not cell.HasNonEmptyValue Then
            'RELATION TO NON EXISTING ROW, RELATION SHOULD BE DELETED BY DATACUBISTSYSTEM
            materialName = String.Empty
        Else
            materialList = CType(cell.Value, ReferenceValueList)
            'TYPICALLY BEINGS FROM THE FIRST ROW IN THE LIST
            For Each materialRow As Row In materialList.Rows(_modelView.Model)
                If Not String.IsNullOrEmpty(materialName) Then
                    materialName += "|"
                End If
                materialName += GetMaterialName(materialRow)
            Next

            If materialList.Count > 1 Then
                'ONLY IF THERE EXIST MORE THAN ONE THE ELEMENT IS COMPOSITE
                isComposite = True
            End If
        End If

        AddMaterial(materialName, Nothing, -1, isComposite, parentRow, originalRow)
    End Sub

    ''' <summary>
    ''' Resolves the layer's material name; an empty name is kept if the reference is missing or
    ''' does not resolve. It then forwards the layer's own thickness together with the set total it
    ''' was given. totalThickness is -1 when called directly from HandleAssociations.
    ''' </summary>
    Private Sub AddMaterialLayer(ifcMaterialLayerRow As Row, parentRow As Row, originalRow As Row, totalThickness As Double)
        Dim materialLayerThicknessInMM As Double
        Dim cell As Cell
        Dim materialColumn As ColumnBase

        Dim materialRow As Row = Nothing
        Dim materialName As String = String.Empty
        Dim reference As ReferenceValue

        'QUERY REFERENCED MATERIAL
        materialName = String.Empty
        materialColumn = ifcMaterialLayerRow.Table.Columns("IFC4:IfcMaterialLayer.Material")
        cell = ifcMaterialLayerRow.Cells(materialColumn.Key)
        If cell.HasNonEmptyValue Then
            reference = CType(cell.Value, ReferenceValue)
            If reference.TryGetRow(_modelView.Model, materialRow) Then
                materialName = GetMaterialName(materialRow)
            End If
        End If

        'NOT A LIST
        'PROVIDE ADDLAYERTHICKNESS FOR CORRECT LAYER IN THE VIEW FILLING IN THICKNESS BASED OF RELATION VALUE FROM THE ADDLAYER STRUCTURE PATH
        'MODEL THICKNESS ALWAYS POSITIVE
        If TryGetMaterialLayerThicknessInMM(ifcMaterialLayerRow, materialLayerThicknessInMM) Then
            ' A layer without a positive thickness gets Nothing, so AddMaterial uses the element's
            ' own quantities instead of a layer share.
            AddMaterial(materialName, New MeasureValue(materialLayerThicknessInMM), totalThickness, False, parentRow, originalRow)
        Else
            AddMaterial(materialName, Nothing, totalThickness, False, parentRow, originalRow)
        End If

    End Sub

    ''' <summary>
    ''' Accepts only positive values and converts them to millimetres. A measure column is converted
    ''' from its own unit; a double column is converted from the model's length unit, so 0.2 in a
    ''' metre model gives 200. Any other column type returns False.
    ''' </summary>
    Private Function TryGetMaterialLayerThicknessInMM(ifcMaterialLayerRow As Row, ByRef thicknessInMM As Double) As Boolean
        Dim thickness As MeasureValue = Nothing
        Dim thicknessValue As DoubleValue = Nothing
        Dim ifcLayerThicknessColumn As ColumnBase = ifcMaterialLayerRow.Table.Columns("IFC4:IfcMaterialLayer.LayerThickness")

        Select Case ifcLayerThicknessColumn.ColumnType
            Case ColumnType.MeasureValue
                ifcMaterialLayerRow.Helper.TryGetMeasureValue(ifcLayerThicknessColumn, thickness)
                If thickness IsNot Nothing AndAlso thickness.Value > 0 Then
                    thicknessInMM = Datacubist.simplebim.Developer.Core.Application.UnitUtility.ConvertMeasureValue(thickness.Value, CType(ifcLayerThicknessColumn, MeasureValueColumnBase).Unit, New LengthUnit(DimensionalUnitName.Millimeter))
                    Return True
                End If
            Case ColumnType.DoubleValue
                ifcMaterialLayerRow.Helper.TryGetDoubleValue(ifcLayerThicknessColumn, thicknessValue)
                If thicknessValue IsNot Nothing AndAlso thicknessValue.Value > 0 Then
                    thicknessInMM = Datacubist.simplebim.Developer.Core.Application.UnitUtility.ConvertMeasureValue(thicknessValue.Value, ifcLayerThicknessColumn.Model.Units.LengthUnit, New LengthUnit(DimensionalUnitName.Millimeter))
                    Return True
                End If
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Two passes over the layers: the first sums every positive thickness, for example 100 + 200 =
    ''' 300, and the second writes one row per layer with that sum. A layer with no thickness adds
    ''' nothing to the sum but still gets a row. An empty layers cell writes one '[NO MATERIAL]'
    ''' row.
    ''' </summary>
    Private Sub AddMaterialLayerSet(ifcMaterialLayerSetRow As Row, parentRow As Row, originalRow As Row)
        'QUERY ALL LAYERS
        Dim layers As ReferenceValueList
        Dim cell As Cell
        Dim layersColumn As ColumnBase = ifcMaterialLayerSetRow.Table.Columns("IFC4:IfcMaterialLayerSet.MaterialLayers")
        cell = ifcMaterialLayerSetRow.Cells(layersColumn.Key)

        Dim layerThicknessInMM As Double
        If cell.HasNonEmptyValue Then
            layers = CType(cell.Value, ReferenceValueList)
            Dim totalThickness As Double = 0
            For Each layerRow In layers.Rows(_modelView.Model)
                If TryGetMaterialLayerThicknessInMM(layerRow, layerThicknessInMM) Then
                    totalThickness += layerThicknessInMM
                End If
            Next

            For Each layerRow In layers.Rows(_modelView.Model)
                AddMaterialLayer(layerRow, parentRow, originalRow, totalThickness)
            Next
        Else
            'NULL ROW RELATION TO NON EXISTING ROW
            '-> RELATION WILL BE DELETED
            AddMaterial(String.Empty, Nothing, -1, False, parentRow, originalRow)
        End If
    End Sub

    ''' <summary>
    ''' Follows ForLayerSet to the layer set and handles it like a direct set. An empty cell writes
    ''' one '[NO MATERIAL]' row. When the reference does not resolve, no row is written, yet
    ''' HandleAssociations still returns True for the element.
    ''' </summary>
    Private Sub AddMaterialLayerSetUsage(ifcMaterialLayerSetUsageRow As Row, parentRow As Row, originalRow As Row)

        Dim cell As Cell
        Dim materialLayerSetColumn As ColumnBase
        materialLayerSetColumn = ifcMaterialLayerSetUsageRow.Table.Columns("IFC4:IfcMaterialLayerSetUsage.ForLayerSet")
        cell = ifcMaterialLayerSetUsageRow.Cells(materialLayerSetColumn.Key)

        Dim layerSetRow As Row = Nothing
        Dim reference As ReferenceValue
        If cell.HasNonEmptyValue Then
            reference = CType(cell.Value, ReferenceValue)
            If reference.TryGetRow(_modelView.Model, layerSetRow) Then
                AddMaterialLayerSet(layerSetRow, parentRow, originalRow)
            End If
        Else
            AddMaterial(String.Empty, Nothing, -1, False, parentRow, originalRow)
        End If
    End Sub

    ''' <summary>
    ''' Returns the first filtered-in column with a Datacubist identity on the row's filtered-in
    ''' view, of any type. It gives False when the row is filtered out.
    ''' </summary>
    Private Function TryGetDatacubistThicknessColumn(row As Row, ByRef column As ColumnBase) As Boolean
        Dim rowView As RowView = Nothing

        If Not _modelView.TryGetFilteredInRow(row.Reference, rowView) Then Return False
        For Each columnView As ColumnView In rowView.Table.FilteredInColumns
            If Datacubist.simplebim.Developer.Core.Libraries.DC.Identities.HasDatacubistIdentity(columnView.ModelColumn) Then
                column = columnView.ModelColumn
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Looks the table up among the filtered-in tables rather than the row among the filtered-in
    ''' rows. It picks the first measure column of unit type Area that has no Datacubist identity.
    ''' </summary>
    Private Function TryGetIfcAreaColumn(row As Row, ByRef column As MeasureValueColumn) As Boolean
        Dim tableView As TableView = Nothing
        If Not _modelView.FilteredInTables.TryGetTable(row.Table, tableView) Then Return False
        For Each columnView As ColumnView In tableView.FilteredInColumns
            If columnView.ColumnType = ColumnType.MeasureValue Then
                If CType(columnView.ModelColumn, MeasureValueColumn).UnitType = UnitType.Area AndAlso Not Datacubist.simplebim.Developer.Core.Libraries.DC.Identities.HasDatacubistIdentity(columnView.ModelColumn) Then
                    column = CType(columnView.ModelColumn, MeasureValueColumn)
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' The cell is read from the model row, and the value is converted from the column's unit to
    ''' square metres before being returned as a new MeasureValue.
    ''' </summary>
    Private Function TryGetIfcAreaInM2(row As Row, ByRef value As MeasureValue) As Boolean
        Dim areaM2 As Double
        Dim cell As Cell
        Dim column As MeasureValueColumn = Nothing
        If Not TryGetIfcAreaColumn(row, column) Then Return False

        cell = row.Cells(column.Key)
        If Not cell.HasNonEmptyValue Then Return False

        value = CType(cell.Value, MeasureValue)
        areaM2 = Datacubist.simplebim.Developer.Core.Application.UnitUtility.ConvertMeasureValue(value.Value, column.Unit, New AreaUnit(DimensionalUnitName.Meter))
        value = New MeasureValue(areaM2)

        Return True
    End Function

    ''' <summary>
    ''' Uses the first filtered-in volume column without a Datacubist identity. If that column is
    ''' empty, the function returns False at once instead of trying later volume columns.
    ''' </summary>
    Private Function TryGetIfcVolumeInM3(row As Row, ByRef value As MeasureValue) As Boolean
        Dim volumeInM3 As Double
        Dim rowView As RowView = Nothing
        Dim cell As Cell

        If Not _modelView.TryGetFilteredInRow(row.Reference, rowView) Then Return False

        For Each columnView As ColumnView In rowView.Table.FilteredInColumns
            If columnView.ColumnType = ColumnType.MeasureValue Then
                If CType(columnView.ModelColumn, MeasureValueColumn).UnitType = UnitType.Volume AndAlso Not Datacubist.simplebim.Developer.Core.Libraries.DC.Identities.HasDatacubistIdentity(columnView.ModelColumn) Then

                    cell = row.Cells(columnView.Key)
                    If Not cell.HasNonEmptyValue Then Exit Function

                    value = CType(cell.Value, MeasureValue)

                    volumeInM3 = Datacubist.simplebim.Developer.Core.Application.UnitUtility.ConvertMeasureValue(value.Value, CType(columnView.ModelColumn, MeasureValueColumn).Unit, New VolumeUnit(DimensionalUnitName.Meter))

                    value = New MeasureValue(volumeInM3)
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Same column search as the volume lookup but for length columns, converting the value to
    ''' millimetres. It feeds the plain thickness column.
    ''' </summary>
    Private Function TryGetIfcLengthInMM(row As Row, ByRef value As MeasureValue) As Boolean
        Dim rowView As RowView = Nothing
        Dim cell As Cell
        Dim length As Double

        If Not _modelView.TryGetFilteredInRow(row.Reference, rowView) Then Return False

        For Each columnView As ColumnView In rowView.Table.FilteredInColumns
            If columnView.ColumnType = ColumnType.MeasureValue Then
                If CType(columnView.ModelColumn, MeasureValueColumn).UnitType = UnitType.Length AndAlso Not Datacubist.simplebim.Developer.Core.Libraries.DC.Identities.HasDatacubistIdentity(columnView.ModelColumn) Then

                    cell = row.Cells(columnView.Key)
                    If Not cell.HasNonEmptyValue Then Exit Function

                    value = CType(cell.Value, MeasureValue)

                    length = Datacubist.simplebim.Developer.Core.Application.UnitUtility.ConvertMeasureValue(value.Value, CType(columnView.ModelColumn, MeasureValueColumn).Unit, New LengthUnit(DimensionalUnitName.Millimeter))

                    value = New MeasureValue(length)
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Finds the first filtered-in length column with a Datacubist identity and converts its value
    ''' to millimetres. An empty cell there returns False without an error message.
    ''' </summary>
    Private Function TryGetDatacubistLengthMM(instanceRow As Row, materialRow As Row, ByRef value As MeasureValue) As Boolean
        Dim rowView As RowView = Nothing
        Dim cell As Cell
        Dim length As Double

        If Not _modelView.TryGetFilteredInRow(instanceRow.Reference, rowView) Then Return False

        For Each columnView As ColumnView In rowView.Table.FilteredInColumns
            If columnView.ColumnType = ColumnType.MeasureValue Then
                If CType(columnView.ModelColumn, MeasureValueColumn).UnitType = UnitType.Length AndAlso Datacubist.simplebim.Developer.Core.Libraries.DC.Identities.HasDatacubistIdentity(columnView.ModelColumn) Then

                    cell = instanceRow.Cells(columnView.Key)
                    If Not cell.HasNonEmptyValue Then Exit Function

                    value = CType(cell.Value, MeasureValue)

                    length = Datacubist.simplebim.Developer.Core.Application.UnitUtility.ConvertMeasureValue(value.Value, CType(columnView.ModelColumn, MeasureValueColumn).Unit, New LengthUnit(DimensionalUnitName.Millimeter))

                    value = New MeasureValue(length)
                    Return True
                End If
            End If

        Next

        Return False
    End Function

    ''' <summary>
    ''' Finds the first filtered-in area column with a Datacubist identity. An empty cell appends
    ''' 'Area calculation error' and returns False, so the error is recorded even though no area is
    ''' written.
    ''' </summary>
    Private Function TryGetDatacubistAreaInM2(instanceRow As Row, materialRow As Row, ByRef errorMessage As String, ByRef value As MeasureValue) As Boolean
        Dim rowView As RowView = Nothing
        Dim area As Double
        Dim cell As Cell


        If Not _modelView.TryGetFilteredInRow(instanceRow.Reference, rowView) Then Return False

        For Each columnView As ColumnView In rowView.Table.FilteredInColumns
            If columnView.ColumnType = ColumnType.MeasureValue Then
                If CType(columnView.ModelColumn, MeasureValueColumn).UnitType = UnitType.Area AndAlso Datacubist.simplebim.Developer.Core.Libraries.DC.Identities.HasDatacubistIdentity(columnView.ModelColumn) Then
                    cell = instanceRow.Cells(columnView.Key)

                    If Not cell.HasNonEmptyValue Then
                        AddToCalculationErrorMessage("Area calculation error", errorMessage)
                        Exit Function
                    End If

                    value = CType(cell.Value, MeasureValue)
                    area = Datacubist.simplebim.Developer.Core.Application.UnitUtility.ConvertMeasureValue(value.Value, CType(columnView.ModelColumn, MeasureValueColumn).Unit, New AreaUnit(DimensionalUnitName.Meter))
                    value = New MeasureValue(area)

                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Finds the first filtered-in volume column with a Datacubist identity and converts it to
    ''' cubic metres. An empty cell appends 'Volume calculation error'.
    ''' </summary>
    Private Function TryGetDatacubistVolumeInM3(instanceRow As Row, materialRow As Row, ByRef errorMessage As String, ByRef value As MeasureValue) As Boolean
        Dim rowView As RowView = Nothing
        Dim cell As Cell


        If Not _modelView.TryGetFilteredInRow(instanceRow.Reference, rowView) Then Return False
        For Each columnView As ColumnView In rowView.Table.FilteredInColumns
            If columnView.ColumnType = ColumnType.MeasureValue Then
                If CType(columnView.ModelColumn, MeasureValueColumn).UnitType = UnitType.Volume AndAlso Datacubist.simplebim.Developer.Core.Libraries.DC.Identities.HasDatacubistIdentity(columnView.ModelColumn) Then

                    cell = instanceRow.Cells(columnView.Key)

                    If Not cell.HasNonEmptyValue Then
                        AddToCalculationErrorMessage("Volume calculation error", errorMessage)
                        Exit Function
                    End If

                    value = CType(cell.Value, MeasureValue)
                    Dim volume = Datacubist.simplebim.Developer.Core.Application.UnitUtility.ConvertMeasureValue(value.Value, CType(columnView.ModelColumn, MeasureValueColumn).Unit, New VolumeUnit(DimensionalUnitName.Meter))
                    value = New MeasureValue(volume)

                    ' materialRow here is the new material-table row, so CheckVolume writes
                    ' solidity into the row being built. This runs on each successful lookup,
                    ' including the layer-share path.
                    CheckVolume(value.Value, instanceRow, materialRow)
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Only spaces are replaced and letters upper-cased; other characters such as dots or slashes
    ''' stay in the key.
    ''' </summary>
    Private Function GetAdditionalColumnKey(originalColView As ColumnView) As String
        Return String.Format("SELTATOR:MAT:ADD:{0}", originalColView.Name.ToUpper.Replace(" ", "_"))
    End Function

    ''' <summary>
    ''' Maps the element to a class label. Walls are split by the ISEXTERNAL flag, and coverings by
    ''' role or else by horizontal geometry. Slab and beam roles from a fixed list are kept as they
    ''' are. Everything else uses the in-scope table's display name.
    ''' </summary>
    Private Function GetResolvedClassName(row As Row, role As String) As String

        Dim resolvedName As String = String.Empty

        If row.Table.Identities.Contains("IFC4:IfcWall") Then
            Dim isExternal As BooleanValue = row.Helper.GetBooleanValue("DC:COL:ISEXTERNAL")

            ' A missing ISEXTERNAL value gives plain WALL.
            If isExternal Is Nothing Then Return "WALL"

            If isExternal.Value = False Then
                Return "INTERNAL WALL"
            Else
                Return "EXTERNAL WALL"
            End If
        ElseIf row.Table.Identities.Contains("IFC4:IfcCovering") Then
            'UPDATE 12.6.2018
            'USED BY TYPE FOR IFCCOVERING IS EMPTY IN SOME DELIVERED MODELS

            If Not String.IsNullOrEmpty(role) Then
                ' Only ROOFING, FLOORING and CEILING map to a label. Any other role, or none,
                ' falls through to the geometry test below.
                Select Case role
                    Case "ROOFING"
                        resolvedName = "ROOF COVERING"
                    Case "FLOORING"
                        resolvedName = "FLOOR COVERING"
                    Case "CEILING"
                        resolvedName = "CEILING COVERING"
                End Select
            End If

            ' Without a mapped role, a covering whose largest surface is flat is HORIZONTAL
            ' COVERING. Anything else, including a covering without geometry, is WALL COVERING.
            If String.IsNullOrEmpty(resolvedName) Then
                If IsCoveringHorizontal(row) Then
                    resolvedName = "HORIZONTAL COVERING"
                Else
                    resolvedName = "WALL COVERING"
                End If
            End If

            Return resolvedName

        ElseIf row.Table.Identities.Contains("IFC4:IfcSlab") Then
            If Not String.IsNullOrEmpty(role) Then
                Select Case role
                    Case "ROOF"
                        resolvedName = "ROOF"
                    Case "FLOOR"
                        resolvedName = "FLOOR"
                    Case "BASESLAB"
                        resolvedName = "BASESLAB"
                    Case "LANDING"
                        resolvedName = "LANDING"
                End Select
            End If
            If String.IsNullOrEmpty(resolvedName) Then
                ' Roles outside the fixed list fall back to the slab table's display name in the
                ' in-scope view.
                resolvedName = (_modelView.InScopeTables(row.Table)).Name
            End If

            Return resolvedName
            'UPDATE 30102019 -> Slab assembly division to types that can add extra layers (foundation, base, roof) and those that cannot (floor)
        ElseIf row.Table.Identities.Contains("IFC4:IfcBeam") Then
            If Not String.IsNullOrEmpty(role) Then
                Select Case role
                    Case "SPANDREL"
                        resolvedName = "SPANDREL"
                    Case "T_BEAM"
                        resolvedName = "T_BEAM"
                    Case "BEAM"
                        resolvedName = "BEAM"
                    Case "LINTEL"
                        resolvedName = "LINTEL"
                    Case "JOIST"
                        resolvedName = "JOIST"
                    Case "HOLLOWCORE"
                        resolvedName = "HOLLOWCORE"
                End Select
            End If
            If String.IsNullOrEmpty(resolvedName) Then
                resolvedName = (_modelView.InScopeTables(row.Table)).Name
            End If

            Return resolvedName
        End If

        ' Tables other than walls, coverings, slabs and beams always use the in-scope table's
        ' display name.
        Return (_modelView.InScopeTables(row.Table)).Name
    End Function

    ''' <summary>
    ''' Tests only the first actor's largest surface. Every vertex must have exactly the same Z as
    ''' the first triangle's first vertex; any difference returns False at once. With at least one
    ''' actor and no mismatch, it returns True.
    ''' </summary>
    Private Function IsCoveringHorizontal(row As Row) As Boolean

        Dim actors As Datacubist.simplebim.Developer.Core.DataCube.Collections.ChainedList(Of Actor3D) = Nothing

        If TryGetActors(row, actors) Then
            For Each actor In actors
                Dim surface = actor.Helper.GetLargestSurface(String.Empty)

                Dim firstTri = True
                Dim Height As Double = 0.0
                ' Each triangle's three vertices are compared with the reference height, so a
                ' single tilted triangle is enough to make the surface non-horizontal.
                For Each tri As Triangle3DWithNormals In surface.Triangles
                    If firstTri Then
                        firstTri = False
                        Height = tri.Vertex1.Z
                        If Not CompareZ(Height, tri.Vertex2) Then Return False
                        If Not CompareZ(Height, tri.Vertex3) Then Return False
                    Else
                        If Not CompareZ(Height, tri.Vertex1) Then Return False
                        If Not CompareZ(Height, tri.Vertex2) Then Return False
                        If Not CompareZ(Height, tri.Vertex3) Then Return False
                    End If
                Next

                ' Only the first actor is inspected.
                Exit For
            Next
        End If
        If actors IsNot Nothing AndAlso actors.Count > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Uses exact floating-point equality with no tolerance.
    ''' </summary>
    Private Function CompareZ(Z As Double, vertex As DataCube.ReferenceGeometry.Vertex3DWithNormal) As Boolean
        If Z = vertex.Z Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Resolves each actor key of the row's reference geometry and keeps the keys that resolve.
    ''' actors is assigned only when at least one actor is found.
    ''' </summary>
    Private Function TryGetActors(row As Row, ByRef actors As Datacubist.simplebim.Developer.Core.DataCube.Collections.ChainedList(Of ReferenceGeometry.Actor3D)) As Boolean

        Dim newActors As New Datacubist.simplebim.Developer.Core.DataCube.Collections.ChainedList(Of ReferenceGeometry.Actor3D)
        Dim actorKeys As IEnumerable(Of ActorKey) = Nothing
        Dim actor As Actor3D

        If row.HasReferenceGeometry Then
            actorKeys = row.ReferenceGeometry.ActorKeys

            For Each key In actorKeys
                actor = Nothing
                If _modelView.Model.ReferenceGeometry.Actors.TryGetActor(key, actor) Then
                    newActors.Add(actor)
                End If
            Next
        End If

        If newActors.Count > 0 Then
            actors = newActors
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Tables with any of these four identities are skipped whole by Apply.
    ''' </summary>
    Private Function IsSpatialHierarchyTable(item As Table) As Boolean
        If item.Identities.Contains("IFC4:IfcProject") Then Return True
        If item.Identities.Contains("IFC4:IfcSite") Then Return True
        If item.Identities.Contains("IFC4:IfcBuilding") Then Return True
        If item.Identities.Contains("IFC4:IfcBuildingStorey") Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Windows, doors and coverings are measured by area; all other elements by volume.
    ''' </summary>
    Private Function IsAreaRow(item As Row) As Boolean
        If item.Table.Identities.Contains("IFC4:IfcWindow") Then Return True
        If item.Table.Identities.Contains("IFC4:IfcDoor") Then Return True
        If item.Table.Identities.Contains("IFC4:IfcCovering") Then Return True
        Return False
    End Function

    ''' <summary>
    ''' A row counts as a container when its contains reference list is present and non-empty. A row
    ''' without that value is not a container.
    ''' </summary>
    Private Function IsContainerRow(item As RowView) As Boolean
        Dim containsReference As ReferenceValueList = Nothing

        If Not item.ModelRow.Helper.TryGetReferenceValueList(_containsIdentity, containsReference) Then Return False
        Return containsReference.Count > 0
    End Function

    ''' <summary>
    ''' Returns the first contained-by row, or Nothing when the relation cannot be read. The caller
    ''' then uses the component itself.
    ''' </summary>
    Private Function GetContainerRow(item As Row) As Row
        Dim containerRows As RowCollection = Nothing
        If Not item.Helper.TryGetReferencedRows(_containedByIdentity, containerRows) Then Return Nothing
        Return containerRows.First
    End Function

    ''' <summary>
    ''' Returns the DC construction type string, or an empty string when the row has none.
    ''' </summary>
    Private Function GetObjectType(item As Row) As String
        Dim typeValue As String = String.Empty
        If Not item.Helper.TryGetString("DC:COL:BUILDINGELEMENTCONSTRUCTIONTYPE", typeValue) Then Return String.Empty
        Return typeValue
    End Function

    ''' <summary>
    ''' The instance or container row wins over the type row. An empty result means neither had a
    ''' usable role.
    ''' </summary>
    Private Function GetObjectRole(typeRow As Row, instanceRow As Row) As String
        Dim role As String = String.Empty
        If TryGetRole(instanceRow, role) Then Return role
        If TryGetRole(typeRow, role) Then Return role
        Return String.Empty
    End Function

    ''' <summary>
    ''' Scans simple columns for one whose identity name is PredefinedType and returns the first
    ''' usable value. A Nothing row returns False, which lets GetObjectRole pass a missing type row
    ''' safely.
    ''' </summary>
    Private Function TryGetRole(item As Row, ByRef role As String) As Boolean
        Dim roleValue As String = String.Empty
        If item Is Nothing Then Return False

        For Each column In item.Table.Columns
            If column.ColumnType = DataModel.Columns.ColumnType.Simple Then
                For Each identity In column.Identities
                    ' Matching is on the identity name alone, so any table's PredefinedType column
                    ' qualifies regardless of its prefix.
                    If identity.Name = "PredefinedType" Then
                        If item.Helper.TryGetString(column, roleValue) Then
                            If Not String.IsNullOrEmpty(roleValue) Then
                                ' USERDEFINED, in any letter case, defers to ObjectType. If
                                ' ObjectType is empty, the scan continues with later columns.
                                If roleValue.ToLower <> "userdefined" Then
                                    role = roleValue
                                    Return True

                                ElseIf item.Helper.TryGetString("IFC4:IfcObject.ObjectType", roleValue) Then
                                    If Not String.IsNullOrEmpty(roleValue) Then
                                        role = roleValue
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

            End If
        Next

        Return False
    End Function
End Class
