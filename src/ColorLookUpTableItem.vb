' Maps a number between a minimum and a maximum to a colour from a stepped gradient. The
' constructor fixes the band width and the per-channel distance between the end colours.
' TryGetColorForValue turns the value into a fraction of the range, and TryGetColorLookUpTable
' finds the band holding that fraction and returns the colour at the band's lower edge. False
' means the value is out of range or no band matched.
Imports System.Drawing
Imports System.Math


Public Class ColorLookUpTableItem
    Private _min As Double
    Private _max As Double
    Private _factor As Double
    Private _numberOfItems As Integer
    Private _startColor As Color
    Private _endColor As Color
    Private _RRange As Integer
    Private _GRange As Integer
    Private _BRange As Integer

    ''' <summary>
    ''' numberOfItems bands of width 1 / numberOfItems, one band when it is 0. The ranges are the
    ''' signed steps per channel from startColor to endColor.
    ''' </summary>
    Friend Sub New(min As Double, max As Double, numberOfItems As Integer, startColor As Color, endColor As Color)
        _min = min
        _max = max
        _numberOfItems = numberOfItems
        _factor = 1 / Math.Max(numberOfItems, 1)
        _startColor = startColor
        _endColor = endColor
        ' Widening to Integer before subtracting avoids a Byte overflow when the end channel is
        ' below the start channel.
        _RRange = CInt(endColor.R) - startColor.R
        _GRange = CInt(endColor.G) - startColor.G
        _BRange = CInt(endColor.B) - startColor.B
    End Sub

    Friend Function TryGetColorForValue(value As Double, checkMin As Boolean, checkMax As Boolean, ByRef color As Color) As Boolean
        ' Tested before the range check, so with equal bounds every value, even an outside one,
        ' gets the start colour, and the division below never sees zero.
        If _min = _max Then
            color = _startColor
            Return True
        End If

        If value < _min OrElse value > _max Then
            Return False
        End If

        Dim perc As Double = If(value = _min, 0, Abs(value - _min) / (_max - _min))
        Return TryGetColorLookUpTable(perc, checkMin, checkMax, color)
    End Function

    Private Function GetColorForValue(value As Double) As Color
        If _min = _max Then
            Return _startColor
        End If

        Dim perc As Double = Abs(value - _min) / (_max - _min)
        Return ColorLookUpTable(perc)
    End Function

    Private Function TryGetColorLookUpTable(number As Double, checkMin As Boolean, checkMax As Boolean, ByRef color As Color) As Boolean
        Dim red As Integer
        Dim green As Integer
        Dim i As Integer
        Dim c As Color
        Dim uncomputable As Color

        For i = 0 To _numberOfItems
            If checkMin AndAlso number <= 0 Then
                c = _startColor
                Exit For
            ElseIf checkMax AndAlso number >= (_numberOfItems * _factor) Then
                c = _endColor
                Exit For
            ElseIf (i * _factor) <= number And ((i + 1) * _factor) > number Then
                red = GetValidColor(_startColor.R + (i * _factor * _RRange))
                green = GetValidColor(_startColor.G + (i * _factor * _GRange))
                Dim blue = GetValidColor(_startColor.B + (i * _factor * _BRange))

                c = Color.FromArgb(red, green, blue)
                Exit For
            End If
        Next

        ' The default Color never equals an opaque FromArgb colour, so an unchanged c means no
        ' branch matched, e.g. a fraction of exactly 1 with 0 bands and checkMax off.
        If c = uncomputable Then
            Return False
        Else
            color = c
            Return True
        End If
    End Function

    Private Function ColorLookUpTable(number As Double) As Color
        Dim red As Integer
        Dim green As Integer
        Dim blue As Integer
        Dim c As Color
        Dim uncomputable As Color

        For i = 0 To _numberOfItems
            If number <= 0 Then
                c = _startColor
                Exit For
            ElseIf number >= (_numberOfItems * _factor) Then
                c = _endColor
                Exit For
            ElseIf (i * _factor) <= number And ((i + 1) * _factor) > number Then
                red = GetValidColor(_startColor.R - (i * _factor * _RRange))
                green = GetValidColor(_startColor.G - (i * _factor * _GRange))
                blue = GetValidColor(_startColor.B - (i * _factor * _BRange))

                c = Color.FromArgb(red, green, blue)
                Exit For
            End If
        Next

        If c = uncomputable Then
            c = _startColor
            Exit Function
        End If

        Return c
    End Function

    Private Function GetValidColor(value As Double) As Integer
        ' CInt rounds to nearest, half to even, before the result is clamped to the 0 to 255
        ' channel range.
        Dim c As Integer = CInt(value)
        If c < 0 Then Return 0
        If c > 255 Then Return 255
        Return c
    End Function
End Class
