' Wraps a single data-model cell and reads its content as a number or as text, treating a missing
' cell as having no value. The numeric and string accessors recognise measure, double and integer
' cell values and fall back to sentinel results for anything else. Equality delegates to the cell
' values, and hashing covers a wider set of value types, so instances can act as keys in sets or
' dictionaries. Ordering only compares cells in double columns.
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.Columns
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.Simplebim.Developer.Core.Application


Public Class Value
    Implements IComparable(Of Value)

    ''' <summary>
    ''' May be Nothing, so every member checks it before reading Value or Column.
    ''' </summary>
    Private _cell As Cell
    ''' <summary>
    ''' Placeholder text returned by the string accessors for a missing cell or for content that is
    ''' not numeric.
    ''' </summary>
    Friend Const STR_NoValue = "<No Value>"

    Public Sub New(cell As Cell)
        Me._cell = cell
    End Sub

    Public Function IsEmpty() As Boolean
        If Me._cell Is Nothing Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Integer and measure payloads widen to Double, so an integer 5 returns 5.0; a missing or
    ''' non-numeric cell returns Double.MinValue, which callers cannot tell apart from a real value
    ''' of that size.
    ''' </summary>
    Public Function GetDoubleValue() As Double
        If Me._cell Is Nothing Then
            Return Double.MinValue
        ElseIf TypeOf Me._cell.Value Is MeasureValue Then
            Return DirectCast(Me._cell.Value, MeasureValue).Value
        ElseIf TypeOf Me._cell.Value Is DoubleValue Then
            Return DirectCast(Me._cell.Value, DoubleValue).Value
        ElseIf TypeOf Me._cell.Value Is IntegerValue Then
            Return DirectCast(Me._cell.Value, IntegerValue).Value
        Else
            Return Double.MinValue
        End If
    End Function

    ''' <summary>
    ''' Uses the default ToString of the raw number, so the text follows the current culture and
    ''' never includes a unit.
    ''' </summary>
    Public Function GetValueAsString() As String
        If Me._cell Is Nothing Then
            Return STR_NoValue
        ElseIf TypeOf Me._cell.Value Is MeasureValue Then
            Return DirectCast(Me._cell.Value, MeasureValue).Value.ToString()
        ElseIf TypeOf Me._cell.Value Is DoubleValue Then
            Return DirectCast(Me._cell.Value, DoubleValue).Value.ToString()
        ElseIf TypeOf Me._cell.Value Is IntegerValue Then
            Return DirectCast(Me._cell.Value, IntegerValue).Value.ToString()
        Else
            Return STR_NoValue
        End If
    End Function

    ''' <summary>
    ''' Unlike GetValueAsString, this formats measure values with the unit of their column, so a
    ''' cell holding a MeasureValue must belong to a MeasureValueColumn or DirectCast throws.
    ''' </summary>
    Public Function GetValueAsUIString() As String
        If Me._cell Is Nothing Then
            Return STR_NoValue
        ElseIf TypeOf Me._cell.Value Is MeasureValue Then
            Dim theMeasureValue = DirectCast(Me._cell.Value, MeasureValue).Value
            Dim measureColumn = DirectCast(Me._cell.Column, MeasureValueColumn)
            Return UnitUtility.MeasureValueString(theMeasureValue, measureColumn.Unit)
        ElseIf TypeOf Me._cell.Value Is DoubleValue Then
            Return DirectCast(Me._cell.Value, DoubleValue).Value.ToString()
        ElseIf TypeOf Me._cell.Value Is IntegerValue Then
            Return DirectCast(Me._cell.Value, IntegerValue).Value.ToString()
        Else
            Return STR_NoValue
        End If
    End Function

    ''' <summary>
    ''' Hashes the raw payload of six value types and returns 0 for a missing cell or any other
    ''' type, which still agrees with Equals but makes those cases collide.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        If Me._cell Is Nothing Then
            Return 0
        ElseIf TypeOf Me._cell.Value Is StringValue Then
            Return DirectCast(Me._cell.Value, StringValue).Value.GetHashCode()
        ElseIf TypeOf Me._cell.Value Is DoubleValue Then
            Return DirectCast(Me._cell.Value, DoubleValue).Value.GetHashCode()
        ElseIf TypeOf Me._cell.Value Is MeasureValue Then
            Return DirectCast(Me._cell.Value, MeasureValue).Value.GetHashCode()
        ElseIf TypeOf Me._cell.Value Is IntegerValue Then
            Return DirectCast(Me._cell.Value, IntegerValue).Value.GetHashCode()
        ElseIf TypeOf Me._cell.Value Is BooleanValue Then
            Return DirectCast(Me._cell.Value, BooleanValue).Value.GetHashCode()
        ElseIf TypeOf Me._cell.Value Is LogicalValue Then
            Return DirectCast(Me._cell.Value, LogicalValue).Value.GetHashCode()
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Two wrappers around missing cells count as equal, while a missing cell never equals a
    ''' present one.
    ''' </summary>
    Public Overrides Function [Equals](obj As Object) As Boolean
        If obj Is Nothing OrElse Not TypeOf (obj) Is Value Then Return False
        Dim b = DirectCast(obj, Value)

        If Me._cell Is Nothing AndAlso b._cell Is Nothing Then Return True
        If Me._cell Is Nothing Then Return False
        If b._cell Is Nothing Then Return False

        ' The comparison depends entirely on the Equals implementation of the cell value type.
        If Not Me._cell.Value.Equals(b._cell.Value) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' A missing cell sorts before a present one, and a Nothing argument ranks below this instance.
    ''' Only cells in a double column are compared numerically, and both cells are expected to hold
    ''' DoubleValue. Every other column reports 0, so in a sort those values are treated as ties.
    ''' </summary>
    Public Function CompareTo(other As Value) As Integer Implements IComparable(Of Value).CompareTo
        If other Is Nothing Then Return 1
        If Me._cell Is Nothing AndAlso other._cell Is Nothing Then Return 0
        If Me._cell Is Nothing Then Return -1
        If other._cell Is Nothing Then Return 1

        If Me._cell.Column.ColumnType = ColumnType.DoubleValueColumn Then
            Return DirectCast(Me._cell.Value, DoubleValue).Value.CompareTo(DirectCast(other._cell.Value, DoubleValue).Value)
        Else
            Return 0
        End If
    End Function

End Class
