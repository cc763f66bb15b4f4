' Reads rows of the SELTATOR:MAT material table into typed records and tells the picking UI which
' material rows an element stands for. MaterialSeltaDex copies one row's cells in its constructor,
' falling back to empty text, False, 0 or -1 when a cell is absent. It picks net area or net
' volume as the quantity, and falls back to a count of 1. Equals and GetHashCode decide which
' records describe the same material, and Add folds such a record into another by summing amounts
' and collecting distinct type, role and extra-column values. MaterialPickSolver maps picked
' element rows to the material rows that reference them and builds the pick display. Its
' GetPickedRow, GetPickedRows and GetReferencedByMaterialRows methods set the _singleObject flag,
' which IsSingleObject reports afterwards.
Imports Datacubist.simplebim
Imports Simplebim.Desktop.Common
Imports Datacubist.simplebim.Developer.Core.Application
Imports Datacubist.simplebim.Developer.Core.DataCube
Imports Datacubist.simplebim.Developer.Core.DataCube.Query
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView

''' <summary>
''' Values are fixed by the constructor; afterwards only Add changes Quantity and Area and fills the
''' resolved collections.
''' </summary>
Class MaterialSeltaDex
    Private _class As String
    Private _structural As Boolean
    Private _ifcMaterial As String
    Private _quantity As Double
    Private _area As Double
    ''' <summary>
    ''' Besides M2 and M3, the constructor can store "???" for an unrecognised quantity type and
    ''' "COUNT" once the quantity has fallen back to a count.
    ''' </summary>
    Private _qtyType As String 'M2 or M3
    Private _composite As Boolean
    Private _thickness As Double
    Private _type As String

    ''' <summary>
    ''' _quantitySuccess keeps the raw BROKEN_GEOMETRY text for Equals, and _hasBrokenGeometry is
    ''' True whenever that text is non-empty.
    ''' </summary>
    Private _hasBrokenGeometry As Boolean
    Private _quantitySuccess As String

    ''' <summary>
    ''' The three resolved collections stay Nothing until the first Add call, so their properties
    ''' return Nothing on an instance that was never merged.
    ''' </summary>
    Private _typeResolved As List(Of String)
    Private _role As String
    Private _roleResolved As List(Of String)
    Private _fullName As String
    Private _additionalData As Dictionary(Of String, String)
    Private _additionalDataResolved As Dictionary(Of String, List(Of String))

    Private _EPDNumber As String

    ''' <summary>
    ''' Holds -1 when the SOLIDITYUSER cell has no double value, which keeps "no value" apart from a
    ''' real 0.
    ''' </summary>
    Private _solidity As Double

    ''' <summary>
    ''' Every column name looked up through InScopeColumns must be in scope on the row's table. The
    ''' ifcQuantity flag chooses between the IFC-supplied measure columns and their (CALC)
    ''' counterparts, and each additional column must have a distinct Name because it becomes a
    ''' dictionary key.
    ''' </summary>
    Friend Sub New(matRowView As RowView, additionalColumns As List(Of ColumnView), ifcQuantity As Boolean)

        Dim netArea As String
        Dim netVolume As String
        Dim thicknessColumn As String

        Dim helper As String = String.Empty
        _additionalData = New Dictionary(Of String, String)
        Dim tv As TableView = matRowView.Table
        Dim column As ColumnView
        column = tv.InScopeColumns("SELTATOR:MAT:BELONGS_TO_CLASS")
        ' The same helper variable is reused for every text cell, so each branch assigns the field
        ' explicitly rather than relying on helper's previous content.
        If (matRowView.ModelRow.Helper.TryGetString(column.ModelColumn, helper)) Then
            _class = helper
        Else
            _class = String.Empty
        End If


        column = tv.InScopeColumns("SELTATOR:MAT:STRUCTURAL")
        Dim bv As DataModel.CellValues.BooleanValue = Nothing
        If (matRowView.ModelRow.Helper.TryGetBooleanValue(column.ModelColumn, bv)) Then
            _structural = bv.Value
        Else
            _structural = False
        End If

        column = tv.InScopeColumns("SELTATOR:MAT:MATERIAL_NAME")
        If (matRowView.ModelRow.Helper.TryGetString(column.ModelColumn, helper)) Then
            _ifcMaterial = helper
        Else
            _ifcMaterial = String.Empty
        End If

        column = tv.InScopeColumns("SELTATOR:MAT:FULL_NAME_SELTADEX")
        If (matRowView.ModelRow.Helper.TryGetString(column.ModelColumn, helper)) Then
            _fullName = helper
        Else
            _fullName = String.Empty
        End If

        ' Any non-empty text in this column counts as broken geometry; the text itself is kept
        ' because Equals compares it.
        column = tv.InScopeColumns("SELTATOR:MAT:BROKEN_GEOMETRY")
        If (matRowView.ModelRow.Helper.TryGetString(column.ModelColumn, helper)) Then
            _quantitySuccess = helper
            If String.IsNullOrEmpty(helper) Then
                _hasBrokenGeometry = False
            Else
                _hasBrokenGeometry = True
            End If
        Else
            _quantitySuccess = String.Empty
            _hasBrokenGeometry = False
        End If

        column = tv.InScopeColumns("SELTATOR:MAT:USED_BY_TYPE")
        If (matRowView.ModelRow.Helper.TryGetString(column.ModelColumn, helper)) Then
            _type = helper
        Else
            _type = String.Empty
        End If


        column = tv.InScopeColumns("SELTATOR:MAT:USED_BY_ROLE")
        If (matRowView.ModelRow.Helper.TryGetString(column.ModelColumn, helper)) Then
            _role = helper
        Else
            _role = String.Empty
        End If


        column = tv.InScopeColumns("SELTATOR:MAT:EPDNUMBER")
        If (matRowView.ModelRow.Helper.TryGetString(column.ModelColumn, helper)) Then
            _EPDNumber = helper
        Else
            _EPDNumber = String.Empty
        End If

        column = tv.InScopeColumns("SELTATOR:MAT:SOLIDITYUSER")
        Dim sv As DataModel.CellValues.DoubleValue = Nothing
        ' The Else branch stores -1, so a missing solidity compares unequal to a stored 0 in
        ' Equals.
        If (matRowView.ModelRow.Helper.TryGetDoubleValue(column.ModelColumn, sv)) Then
            _solidity = sv.Value
        Else
            _solidity = -1
        End If


        column = tv.InScopeColumns("SELTATOR:MAT:QUANTITY_TYPE")
        ' "Area" maps to M2 and "Volume" to M3; any other text gives "???", whose quantity is set
        ' to 0 below and therefore ends up as COUNT.
        helper = matRowView.ModelRow.Helper.GetStringValue(column.ModelColumn).Value
        Select Case helper
            Case "Area"
                _qtyType = "M2"
            Case "Volume"
                _qtyType = "M3"
            Case Else
                _qtyType = "???"
        End Select


        ' The three names only select columns; the quantity logic below is the same for both
        ' sources.
        If ifcQuantity Then
            netVolume = "SELTATOR:MAT:NET_VOLUME"
            netArea = "SELTATOR:MAT:NET_AREA"
            thicknessColumn = "SELTATOR:MAT:THICKNESS"
        Else
            netVolume = "SELTATOR:MAT:NET_VOLUME_(CALC)"
            netArea = "SELTATOR:MAT:NET_AREA_(CALC)"
            thicknessColumn = "SELTATOR:MAT:THICKNESS_(CALC)"
        End If

        Dim mv As DataModel.CellValues.MeasureValue
        ' A missing measure and a stored 0.0 are handled the same way in each case, and both leave
        ' _quantity at 0 for the count fallback.
        Select Case _qtyType
            Case "M2"
                mv = matRowView.ModelRow.Helper.GetMeasureValue(netArea)
                If mv Is Nothing Then
                    _quantity = 0
                Else
                    _quantity = mv.Value
                End If

            Case "M3"
                mv = matRowView.ModelRow.Helper.GetMeasureValue(netVolume)
                If mv Is Nothing Then
                    _quantity = 0
                Else
                    If mv.Value = 0.0 Then
                        _quantity = 0

                    Else
                        _quantity = mv.Value
                    End If

                End If

            Case Else
                _quantity = 0
        End Select


        ' Area is always read from the net-area column, whatever the quantity type, so a
        ' volume-counted material still carries an area that Add sums.
        mv = matRowView.ModelRow.Helper.GetMeasureValue(netArea)
        If mv Is Nothing Then
            _area = 0
        Else
            _area = mv.Value
        End If

        'same as count, so count each material separately 
        If _quantity = 0 Then
            ' Example: QUANTITY_TYPE "Volume" with an empty net volume gives QtyType COUNT and
            ' Quantity 1. Merging three such equal records with Add then yields Quantity 3, one
            ' per row.
            _qtyType = "COUNT"
            _quantity = 1
        End If


        mv = matRowView.ModelRow.Helper.GetMeasureValue(thicknessColumn)
        If mv Is Nothing Then
            _thickness = 0
        Else
            _thickness = mv.Value
        End If

        ' Only Nothing or the exact text "No" means non-composite; "no", an empty string or any
        ' other text sets Composite to True.
        helper = matRowView.ModelRow.Helper.GetString("SELTATOR:MAT:COMPOSITE")
        If helper Is Nothing OrElse helper = "No" Then
            _composite = False
        Else
            _composite = True
        End If

        ' Cells without text are stored as empty strings, so AdditionalData always holds one entry
        ' per additional column.
        For Each column In additionalColumns
            If (matRowView.ModelRow.Helper.TryGetString(column.ModelColumn, helper)) Then
                _additionalData.Add(column.Name, helper)
            Else
                _additionalData.Add(column.Name, String.Empty)
            End If
        Next

    End Sub

    Friend ReadOnly Property [Class] As String
        Get
            Return _class
        End Get
    End Property
    Friend ReadOnly Property Structural As Boolean
        Get
            Return _structural
        End Get
    End Property

    Friend ReadOnly Property QuantitySuccess As String
        Get
            Return _quantitySuccess
        End Get
    End Property
    Friend ReadOnly Property IfcMaterial As String
        Get
            Return _ifcMaterial
        End Get
    End Property
    Friend ReadOnly Property FullName As String
        Get
            Return _fullName
        End Get
    End Property

    Friend ReadOnly Property Quantity As Double
        Get
            Return _quantity
        End Get
    End Property

    Friend ReadOnly Property Area As Double
        Get
            Return _area
        End Get
    End Property

    Friend ReadOnly Property QtyType As String
        Get
            Return _qtyType
        End Get
    End Property
    Friend ReadOnly Property AdditionalDataResolved As Dictionary(Of String, List(Of String))
        Get
            Return _additionalDataResolved
        End Get
    End Property

    Friend ReadOnly Property Composite As Boolean
        Get
            Return _composite
        End Get
    End Property

    Friend ReadOnly Property Thickness As Double
        Get
            Return _thickness
        End Get
    End Property

    Friend ReadOnly Property Type As String
        Get
            Return _type
        End Get
    End Property
    Friend ReadOnly Property RoleResolved As List(Of String)
        Get
            Return _roleResolved
        End Get
    End Property
    Friend ReadOnly Property Role As String
        Get
            ' The mapped value is what Equals compares and Add collects, so "NOTDEFINED" and an
            ' empty role are treated as the same role.
            If _role = "NOTDEFINED" Then
                Return String.Empty
            Else
                Return _role
            End If
        End Get
    End Property
    Friend ReadOnly Property AdditionalData As Dictionary(Of String, String)
        Get
            Return _additionalData
        End Get
    End Property

    Friend ReadOnly Property TypeResolved As List(Of String)
        Get
            Return _typeResolved
        End Get
    End Property

    Friend ReadOnly Property EPDNumber As String
        Get
            Return _EPDNumber
        End Get
    End Property


    Friend ReadOnly Property Solidity As Double
        Get
            Return _solidity
        End Get

    End Property

    ''' <summary>
    ''' Sums other's Quantity and Area into this record. The first call seeds the resolved lists
    ''' with this record's own Type, Role and extra values before adding other's distinct values.
    ''' Example: merging W2 and then W1 into a W1 record gives TypeResolved [W1, W2]. Only other's
    ''' plain Type, Role and AdditionalData are read, not its resolved lists. Every key in other's
    ''' AdditionalData must exist here, or the dictionary lookup throws.
    ''' </summary>
    Friend Sub Add(other As MaterialSeltaDex)
        _quantity += other.Quantity
        _area += other.Area
        Dim temp As List(Of String)

        If _typeResolved Is Nothing Then
            _typeResolved = New List(Of String)
            _typeResolved.Add(Type)

            _roleResolved = New List(Of String)
            _roleResolved.Add(Role)

            _additionalDataResolved = New Dictionary(Of String, List(Of String))
            For Each pair As KeyValuePair(Of String, String) In _additionalData
                temp = New List(Of String)
                temp.Add(pair.Value)
                _additionalDataResolved.Add(pair.Key, temp)
            Next

        End If

        If _typeResolved.Contains(other.Type) = False Then
            _typeResolved.Add(other.Type)
        End If

        If _roleResolved.Contains(other.Role) = False Then
            _roleResolved.Add(other.Role)
        End If

        For Each pair As KeyValuePair(Of String, String) In other.AdditionalData
            If _additionalDataResolved(pair.Key).Contains(pair.Value) = False Then
                _additionalDataResolved(pair.Key).Add(pair.Value)
            End If
        Next
    End Sub

    Public Overrides Function GetHashCode() As Integer
        ' Class and IfcMaterial are both checked by Equals, so any two equal records produce the
        ' same hash.
        Return Me.Class.GetHashCode Xor Me.IfcMaterial.GetHashCode
    End Function

    ''' <summary>
    ''' Fields are compared in a fixed order and the first difference returns False. For windows and
    ''' doors the comparison stops before thickness, type, role and extra columns.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If Not (TypeOf obj Is MaterialSeltaDex) Then
            Return False
        End If

        Dim other As MaterialSeltaDex = CType(obj, MaterialSeltaDex)
        If Me.Class <> other.Class Then
            Return False
        End If

        If Me.Structural <> other.Structural Then
            Return False
        End If

        If Me.IfcMaterial <> other.IfcMaterial Then
            Return False
        End If

        If Me.FullName <> other.FullName Then
            Return False
        End If

        If Me.QtyType <> other.QtyType Then
            Return False
        End If

        If Me.Composite <> other.Composite Then
            Return False
        End If

        If Me.EPDNumber <> other.EPDNumber Then
            Return False
        End If

        If Me.Solidity <> other.Solidity Then
            Return False
        End If

        If Me._quantitySuccess <> other._quantitySuccess Then
            Return False
        End If

        ' Example: two Door records that match on every field above but differ in Thickness or
        ' Type are still equal, so Add would merge them.
        If Me.Class = "Window" OrElse Me.Class = "Door" Then
            Return True
        End If

        If Me.Thickness <> other.Thickness Then
            Return False
        End If

        If Me.Type <> other.Type Then
            Return False
        End If

        If Me.Role <> other.Role Then
            Return False
        End If

        ' Keys come from this record and are looked up in other's dictionary, so both must have
        ' been built with the same additional columns.
        For Each pair As KeyValuePair(Of String, String) In Me.AdditionalData
            If other.AdditionalData(pair.Key) <> pair.Value Then
                Return False
            End If
        Next

        Return True
    End Function
End Class

''' <summary>
''' Resolves picks on element rows to the material rows that reference them and describes the result
''' for display.
''' </summary>
Public Class MaterialPickSolver
    Inherits PickSolverBase
    ''' <summary>
    ''' False by default. GetPickedRow sets it to True and GetReferencedByMaterialRows clears it
    ''' whenever it finds a material row.
    ''' </summary>
    Private _singleObject As Boolean

    Public Sub New(name As String, description As String)
        MyBase.New(name, description)
    End Sub

    Public Overrides Function IsRelevant(modelView As Developer.Core.DataCube.DataModelView.ModelView) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property IsSingleObject As Boolean
        Get
            Return _singleObject
        End Get
    End Property

    Public Overrides Function GetPickedRow(candidates As Developer.Core.DataCube.DataModelView.RowViewCollection) As Developer.Core.DataCube.DataModelView.RowView


        ' The flag is set before returning, so IsSingleObject reflects this call when it is read
        ' next.
        _singleObject = True
        Return candidates.First
    End Function


    ''' <summary>
    ''' Returns the filtered-in rows of the SELTATOR:MAT table that reference the candidate.
    ''' When there are none it returns the candidate itself, so the result is never empty.
    ''' </summary>
    Private Function GetReferencedByMaterialRows(candidate As Developer.Core.DataCube.DataModelView.RowView) As Developer.Core.DataCube.DataModelView.RowViewCollection
        ' Receives each filtered-in row from TryGetFilteredInRow and is reused across iterations.
        Dim valueRow As Developer.Core.DataCube.DataModelView.RowView = Nothing

        Dim materialTable As Developer.Core.DataCube.DataModelView.TableView = candidate.Table.ModelView.InScopeTables("SELTATOR:MAT")
        Dim elementReferenceValueList As DataModel.CellValues.ReferenceValueList = candidate.ModelRow.ReferencedBy
        Dim elementModel As DataModel.Model = candidate.ModelRow.Model
        Dim valueRows As New Developer.Core.DataCube.DataModelView.RowViewCollection
        If elementReferenceValueList IsNot Nothing AndAlso elementReferenceValueList.Count > 0 Then
            For Each elementReference As DataModel.CellValues.ReferenceValue In elementReferenceValueList
                Dim valueModelRow As DataModel.Row = Nothing
                ' A reference counts only when it resolves in the candidate's model and its row
                ' belongs to the material table; references from other tables are skipped.
                If elementReference.TryGetRow(elementModel, valueModelRow) AndAlso valueModelRow.Table Is materialTable.ModelTable Then
                    ' Rows filtered out of the current view are left out, even though they
                    ' reference the candidate.
                    If candidate.Table.ModelView.TryGetFilteredInRow(valueModelRow.Reference, valueRow) Then
                        ' Clearing the shared flag here is how GetPickedRows and ExpandPickedRow
                        ' learn that materials were found.
                        _singleObject = False
                        valueRows.Add(valueRow)

                    End If
                End If
            Next

        End If


        If valueRows.Count > 0 Then
            Return valueRows
        End If

        ' When no material row qualifies, the flag keeps whatever value it had before this call.
        Return New DataModelView.RowViewCollection(candidate)
    End Function

    Public Overrides Function GetPickedRows(candidates As Developer.Core.DataCube.DataModelView.RowViewCollection) As Developer.Core.DataCube.DataModelView.RowViewCollection

        ' The first candidate seeds the result from IsSingleObject, and later candidates can only
        ' turn it to False.
        Dim seedSingleObject = True
        Dim singleObject = False

        Dim rows As New Developer.Core.DataCube.DataModelView.RowViewCollection
        For Each candidate As Developer.Core.DataCube.DataModelView.RowView In candidates

            ' Each call may clear _singleObject, and the flag is read straight after it. Example:
            ' with the flag True on entry and candidates A (no materials) and B (with materials),
            ' A leaves True and B gives False, so the method stores False.
            rows.Merge(GetReferencedByMaterialRows(candidate))

            If seedSingleObject Then
                seedSingleObject = False
                singleObject = Me.IsSingleObject
            ElseIf Not Me.IsSingleObject Then
                singleObject = False
            End If
        Next
        ' If no candidate had material rows, the flag ends with the value it held on entry.
        _singleObject = singleObject
        Return rows
    End Function

    Public Overrides Function ExpandPickedRow(sampleRow As Developer.Core.DataCube.DataModelView.RowView) As Developer.Core.DataCube.DataModelView.RowViewCollection
        ' Shares the lookup with GetPickedRows and therefore also clears _singleObject when
        ' material rows are found.
        Return GetReferencedByMaterialRows(sampleRow)
    End Function

    ''' <summary>
    ''' The title and sections depend on how many rows were picked and on the style. A style outside
    ''' the three cases handled returns Nothing.
    ''' </summary>
    Public Overrides Function GetPickData(sampleRow As Developer.Core.DataCube.DataModelView.RowView, pickedRows As Developer.Core.DataCube.DataModelView.RowViewCollection, style As Developer.Core.DataCube.Query.PickDataStyle) As Developer.Core.DataCube.Query.PickData
        Dim result As PickData = Nothing
        Dim tableName As String

        ' The table name comes from the first picked row when there is one, otherwise from the
        ' sample row.
        If pickedRows IsNot Nothing AndAlso pickedRows.Count > 0 Then
            tableName = pickedRows.First.Table.Name
        Else
            tableName = sampleRow.Table.Name
        End If

        If pickedRows Is Nothing OrElse pickedRows.Count = 0 Then

            result = New PickData(String.Format("{0}: {1}", tableName, sampleRow.Name))
        ElseIf pickedRows.Count > 1 Then

            Select Case style
                Case PickDataStyle.FromElementChild
                    result = New PickData(String.Format("{0} : {1}", tableName, pickedRows.Count.ToString))
                    Dim materialSection As New PickDataSectionSingle("MTS", "Materials", True)
                    ' Counts picked rows per name. Example: rows named Concrete, Concrete and
                    ' Steel give items Concrete "2" and Steel "1" under a title ending in " : 3".
                    Dim materialClass As New Dictionary(Of String, Integer)
                    For Each row As Developer.Core.DataCube.DataModelView.RowView In pickedRows
                        If Not materialClass.ContainsKey(row.Name) Then
                            materialClass.Add(row.Name, 1)
                        Else
                            materialClass(row.Name) += 1
                        End If
                    Next
                    For Each item As KeyValuePair(Of String, Integer) In materialClass
                        materialSection.Items.Add(item.Key, item.Value.ToString)
                    Next

                    result.Sections.Add(materialSection)
                Case PickDataStyle.Flat
                    result = New PickData(tableName)
                    ' The Boolean argument is False for Flat and True for ReversedPath; the
                    ' sections are otherwise built the same way.
                    result.Sections.Add(PickHelper.GetIdentificationSection(pickedRows, False))
                    result.Sections.Add(PickHelper.GetMeasureValuesSection(pickedRows, False))
                Case PickDataStyle.ReversedPath
                    result = New PickData(tableName)
                    result.Sections.Add(PickHelper.GetIdentificationSection(pickedRows, True))
                    result.Sections.Add(PickHelper.GetMeasureValuesSection(pickedRows, True))
            End Select

        Else
            Select Case style
                Case PickDataStyle.FromElementChild
                    ' With exactly one picked row, FromElementChild shows only that row's name in
                    ' the title and adds no sections.
                    result = New PickData(String.Format("{0} : {1}", tableName, pickedRows.First.Name))
                Case PickDataStyle.Flat
                    result = New PickData(tableName)
                    result.Sections.Add(PickHelper.GetIdentificationSection(pickedRows.First, False))
                    result.Sections.Add(PickHelper.GetMeasureValuesSection(pickedRows.First, False))
                Case PickDataStyle.ReversedPath
                    result = New PickData(tableName)
                    result.Sections.Add(PickHelper.GetIdentificationSection(pickedRows.First, True))
                    result.Sections.Add(PickHelper.GetMeasureValuesSection(pickedRows.First, True))
            End Select

        End If

        Return result
    End Function

End Class
