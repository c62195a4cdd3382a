Imports System.Drawing
''' <summary>
''' Hands out colours from a palette in turn, wrapping at either end. GetColor, GetNextColor and
''' GetPreviousColor all move one shared cursor, _index, which ResetRotator puts back to zero.
''' SetColors replaces the palette; GetDefaultColors returns a fresh array of the built-in palette.
''' </summary>
Public Class ColorRotator

    Private _colors() As Color = {Color.Black, _
                                        Color.Red, Color.Blue, Color.Lime, Color.Gold, Color.Cyan, Color.Fuchsia, _
                                        Color.DarkOrange, Color.LightSeaGreen, Color.LimeGreen, Color.DarkGoldenrod, _
                                        Color.MediumVioletRed, Color.Teal, Color.MediumPurple, Color.GreenYellow, _
                                        Color.LightSteelBlue, Color.LightPink}
    Private _index As Integer = 0

    Public Sub SetColors(ByVal colors As Color())
        ' An empty array is rejected; otherwise the given array reference is kept.
        If colors.Length < 1 Then Throw New Exception("At least one color must be added.")

        _colors = colors
        If _index >= _colors.Length Then _index = 0
    End Sub

    Public Shared Function GetDefaultColors() As Color()
        Return New Color() {Color.Black, _
            Color.Red, Color.Blue, Color.Lime, Color.Gold, Color.Cyan, Color.Fuchsia, _
            Color.DarkOrange, Color.LightSeaGreen, Color.LimeGreen, Color.DarkGoldenrod, _
            Color.MediumVioletRed, Color.Teal, Color.MediumPurple, Color.GreenYellow, _
            Color.LightSteelBlue, Color.LightPink}
    End Function

    Public Sub ResetRotator()
        _index = 0
    End Sub

    Public Function GetColor(ByVal index As Integer) As Color
        ' Mod keeps the sign of index, so Abs folds negatives: with 17 colours, both -3 and 20
        ' give 3. The cursor moves there too, so a following GetNextColor returns the same colour.
        _index = Math.Abs(index Mod _colors.Length)
        Dim col As Color = _colors(_index)

        Return col
    End Function

    Public Function GetPreviousColor() As Color
        ' Steps back before reading, so right after GetNextColor returned a colour this returns
        ' that same colour.
        _index -= 1

        If _index < 0 Then _index = _colors.Length - 1

        Dim col As Color = _colors(_index)

        Return col
    End Function

    Public Function GetNextColor() As Color
        Dim col As Color = _colors(_index)
        _index += 1
        If _index >= _colors.Length Then _index = 0

        Return col
    End Function

    Public Function GetNextColor(ByVal baseColor As Color) As Color
        ' Scans for baseColor and returns the colour after it; both a match in the last slot and
        ' no match end with index equal to the length, which wraps to the first colour. The shared
        ' cursor is untouched.
        Dim index As Integer = 0

        Dim col As Color
        Do
            col = _colors(index)
            index += 1
        Loop While (Not col.Equals(baseColor)) AndAlso (index < _colors.Length)

        If index = _colors.Length Then index = 0

        Return _colors(index)
    End Function
End Class
