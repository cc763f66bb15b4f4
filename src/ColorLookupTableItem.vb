''' <summary>
''' Maps a number between min and max onto one of a fixed count of colors stepped evenly from a
''' start color toward an end color. The constructor stores the per-channel differences and a band
''' width; TryGetColorForValue scales the value to 0..1 and TryGetColorLookUpTable finds its band,
''' blending the start color by the band's lower edge, with GetValidColor clamping each channel.
''' </summary>
Public Class ColorLookUpTableItem

    Private _min As Double
    Private _max As Double
    Private _factor As Double
    Private _numberOfItems As Int32
    Private _startColor As Color
    Private _endColor As Color
    Private _RRange As Int32
    Private _GRange As Int32
    Private _BRange As Int32

    Public Sub New(min As Double, max As Double, numberOfItems As Int32, startColor As Color, endColor As Color)
        _min = min
        _max = max
        _numberOfItems = numberOfItems
        _startColor = startColor
        _endColor = endColor

        ' CInt widens before subtracting, so a channel that falls from start to end gives a
        ' negative range instead of Byte arithmetic.
        _RRange = CInt(endColor.R) - startColor.R
        _GRange = CInt(endColor.G) - startColor.G
        _BRange = CInt(endColor.B) - startColor.B

        ' _factor is one band's width on the 0..1 scale: 5 items give 1/4 = 0.25, so bands start
        ' at 0, 0.25, 0.5, 0.75 and 1.0; one item uses 1.0 to avoid dividing by zero.
        If _numberOfItems = 1 Then
            _factor = 1.0
        Else
            _factor = 1.0 / (_numberOfItems - 1)
        End If
    End Sub

    Friend Function TryGetColorForValue(value As Double, checkMin As Boolean, checkMax As Boolean, ByRef color As Color) As Boolean
        ' Equal min and max give every value, even one outside the range, the start color, and
        ' also avoid dividing by zero below.
        If _min = _max Then
            color = _startColor
            Return True
        ElseIf value < _min OrElse value > _max Then
            Return False
        Else
            Dim number As Double
            If value = _min Then
                number = 0
            Else
                number = (Math.Abs(value - _min)) / (_max - _min)
            End If

            Return TryGetColorLookUpTable(number, checkMin, checkMax, color)
        End If
    End Function

    Private Function GetColorForValue(value As Double) As Color
        If _min = _max Then
            Return _startColor
        Else
            Dim number = (Math.Abs(value - _min)) / (_max - _min)

            Return ColorLookUpTable(number)
        End If
    End Function

    Private Function TryGetColorLookUpTable(number As Double, checkMin As Boolean, checkMax As Boolean, ByRef color As Color) As Boolean
        Dim newColor As New Color()
        ' Example: 5 items, start R 0, end R 200, number 0.6 falls in band 2 (0.5 to 0.75), so red
        ' is 0 + 2*0.25*200 = 100.
        For iItem As Integer = 0 To _numberOfItems Step 1 'find in which range it is for color evaluation
            If checkMin AndAlso number <= 0.0 Then
                newColor = _startColor
                Exit For
            ElseIf checkMax AndAlso number >= _numberOfItems * _factor Then
                newColor = _endColor
                Exit For
            ElseIf iItem * _factor <= number And (iItem + 1) * _factor > number Then
                Dim red As Int32 = GetValidColor(_startColor.R + (iItem * _factor * _RRange))
                Dim green As Int32 = GetValidColor(_startColor.G + (iItem * _factor * _GRange))
                Dim blue As Int32 = GetValidColor(_startColor.B + (iItem * _factor * _BRange))
                newColor = Color.FromArgb(red, green, blue)
                Exit For
            End If
        Next iItem

        If newColor = Nothing Then
            Return False
        Else
            color = newColor
            Return True
        End If

    End Function


    Private Function ColorLookUpTable(number As Double) As Color
        Dim newColor As New Color()
        For iItem As Integer = 0 To _numberOfItems Step 1 'find in which range it is for color evaluation
            If number <= 0.0 Then
                newColor = _startColor
                Exit For
            ElseIf number >= _numberOfItems * _factor Then
                newColor = _endColor
                Exit For
            ElseIf iItem * _factor <= number And (iItem + 1) * _factor > number Then
                Dim red As Int32 = GetValidColor(_startColor.R + (iItem * _factor * _RRange))
                Dim green As Int32 = GetValidColor(_startColor.G + (iItem * _factor * _GRange))
                Dim blue As Int32 = GetValidColor(_startColor.B + (iItem * _factor * _BRange))
                newColor = Color.FromArgb(red, green, blue)
                Exit For
            End If
        Next iItem
        If newColor = Nothing Then
            newColor = _startColor
        Else
            Return newColor
        End If
    End Function

    ''' <summary>
    ''' CInt rounds to the nearest integer, then the result is clamped to 0..255, the range
    ''' Color.FromArgb accepts.
    ''' </summary>
    Private Function GetValidColor(value As Double) As Int32
        Dim result As Integer = CInt(value)
        If result < 0 Then
            Return 0
        ElseIf result > 255 Then
            Return 255
        Else
            Return result
        End If
    End Function

End Class
