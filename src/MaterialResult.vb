' Holds one material result (class, IFC material, optional thickness, parsed status, optional
' absolute and by-volume figures, details, full name and EPD number) and matches it against rows
' of the SELTATOR:MAT model table. The constructor turns the status text into a
' MaterialResultStatus once, so later reads never parse it again. Name builds a display label, and
' GetRows scans the table for rows that agree with this result. Each optional number comes as a
' Has… flag paired with a value getter, and the getter must only be read when its flag is True.
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.Application
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.simplebim.Developer.Core.DataCube.Query
Imports Datacubist.simplebim.Developer.Core.Units

Friend Class MaterialResult
    Private _class As String

    Private _ifcMaterial As String

    Private _fullName As String

    Private _EPDNumber As String

    Private _thickness As Double?

    Private _status As MaterialResultStatus

    Private _absolute As Double?

    Private _byVolume As Double?

    Private _details As String

    Friend Sub New([class] As String, ifcMaterial As String, thickness As Double?, status As String, absolute As Double?, byVolume As Double?, details As String, fullName As String, epdNumber As String)
        _class = [class]
        _ifcMaterial = ifcMaterial
        _thickness = thickness

        ' Upper-casing and trimming lets " success " map to Success. Any other text, including
        ' empty, becomes Unknown, and status must not be Nothing because ToUpper would throw.
        Dim trimmedStatus = status.ToUpper().Trim()
        If trimmedStatus = "SUCCESS" Then
            _status = MaterialResultStatus.Success
        ElseIf trimmedStatus = "UNIDENTIFIED" Then
            _status = MaterialResultStatus.Unidentified
        ElseIf trimmedStatus = "IGNORED" Then
            _status = MaterialResultStatus.Ignored
        Else
            _status = MaterialResultStatus.Unknown
        End If

        _absolute = absolute
        _byVolume = byVolume
        _details = details
        _fullName = fullName
        _EPDNumber = epdNumber

    End Sub

    Friend Function Name(lengthUnit As LengthUnit) As String
        ' For class "Wall" and material "Concrete" the label is "Wall / Concrete". A thickness
        ' appends " / " and then the rounded value immediately followed by the unit symbol.
        Dim displayName = String.Format("{0} / {1}", [Class], IfcMaterial)
        ' Thickness is read only behind HasThickness, because its getter throws when no thickness
        ' was given.
        If HasThickness Then displayName += String.Format(" / {0}{1}", UnitUtility.GetRoundedValue(Thickness, lengthUnit), lengthUnit.UnitSymbol)
        Return displayName
    End Function

    ''' <summary>
    ''' Returns matching rows of the SELTATOR:MAT table, or an empty collection when none match.
    ''' Class and material name must always match, ignoring case.
    ''' </summary>
    Friend Function GetRows(model As Model, publishIfcQuantities As Boolean, useEPDNumberAndFullNameTest As Boolean) As RowCollection
        ' These are declared once outside the loop and overwritten by TryGetString for each row.
        Dim modelClass As String = Nothing
        Dim modelMaterialName As String = Nothing
        Dim table = model.Tables("SELTATOR:MAT")
        Dim rowsMatched = New RowCollection()

        ' AndAlso makes the class test run first and the material name is read only when the class
        ' matches. A row missing either string is skipped.
        For Each row In table.Rows
            '** Get values from row
            'Class
            If row.Helper.TryGetString("SELTATOR:MAT:BELONGS_TO_CLASS", modelClass) AndAlso modelClass.Equals([Class], StringComparison.OrdinalIgnoreCase) Then
                'Material Name
                If row.Helper.TryGetString("SELTATOR:MAT:MATERIAL_NAME", modelMaterialName) AndAlso modelMaterialName.Equals(IfcMaterial, StringComparison.OrdinalIgnoreCase) Then


                    '** Match values
                    Dim fullNameMatch As Boolean = False
                    Dim EPDNumberMatch As Boolean = False
                    ' A Dim with an initializer inside the loop resets these to empty for each
                    ' row, so a value from an earlier row cannot leak into the empty-value checks
                    ' below.
                    Dim modelFullName As String = String.Empty
                    Dim modelEPDNumber As String = String.Empty

                    ' With the test on, both full name and EPD number must agree. Each agrees
                    ' either on case-insensitive equality or when both sides are empty or missing.
                    If useEPDNumberAndFullNameTest Then

                        '***Full Name***

                        If row.Helper.TryGetString("SELTATOR:MAT:FULL_NAME_SELTADEX", modelFullName) AndAlso modelFullName.Equals(_fullName, StringComparison.OrdinalIgnoreCase) Then
                            fullNameMatch = True
                        End If

                        ' if both material results and model materials have empty full name, then consider that as a match too
                        If String.IsNullOrEmpty(_fullName) AndAlso String.IsNullOrEmpty(modelFullName) Then
                            fullNameMatch = True
                        End If

                        '***EPD Number***

                        If row.Helper.TryGetString("SELTATOR:MAT:EPDNUMBER", modelEPDNumber) AndAlso modelEPDNumber.Equals(_EPDNumber, StringComparison.OrdinalIgnoreCase) Then
                            EPDNumberMatch = True
                        End If
                        ' if both material results and model materials have empty EPD number
                        If String.IsNullOrEmpty(_EPDNumber) AndAlso String.IsNullOrEmpty(modelEPDNumber) Then
                            EPDNumberMatch = True
                        End If
                    Else
                        ' With the test off, only class and material decide whether a row matches.
                        fullNameMatch = True
                        EPDNumberMatch = True
                    End If


                    If fullNameMatch AndAlso EPDNumberMatch Then
                        rowsMatched.Add(row)
                    End If
                End If
            End If
        Next
        ' A new collection is returned, which is empty when no row matched.
        Return rowsMatched
    End Function


    Friend ReadOnly Property [Class] As String
        Get
            Return _class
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

    Friend ReadOnly Property EPDNumber As String
        Get
            Return _EPDNumber
        End Get
    End Property

    Friend ReadOnly Property HasThickness As Boolean
        Get
            Return _thickness.HasValue
        End Get
    End Property

    Friend ReadOnly Property Thickness As Double
        Get
            ' Nullable.Value throws InvalidOperationException when no thickness was given, so
            ' check HasThickness first.
            Return _thickness.Value
        End Get
    End Property

    Friend ReadOnly Property Status As MaterialResultStatus
        Get
            Return _status
        End Get
    End Property

    Friend ReadOnly Property HasAbsolute As Boolean
        Get
            Return _absolute.HasValue
        End Get
    End Property

    Friend ReadOnly Property Absolute As Double
        Get
            ' Math.Round with zero digits rounds halves to even: 2.5 gives 2 and 3.5 gives 4. It
            ' throws when HasAbsolute is False.
            Return Math.Round(_absolute.Value, 0)
        End Get
    End Property

    Friend ReadOnly Property HasByVolume As Boolean
        Get
            Return _byVolume.HasValue
        End Get
    End Property

    Friend ReadOnly Property ByVolume As Double
        Get
            ' This rounds halves to even like Absolute and throws when HasByVolume is False.
            Return Math.Round(_byVolume.Value, 0)
        End Get
    End Property

    Friend ReadOnly Property Details As String
        Get
            Return _details
        End Get
    End Property
End Class
