' Stand-in for the CAD host's Teigha.Colors: a colour by layer, by block, by index (ACI) or as RGB.
' Not the host's code; only what the library calls.
Namespace Global.Teigha.Colors

    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByColor = 194
        ByAci = 195
    End Enum

    Public NotInheritable Class Color
        Public ReadOnly Property ColorMethod As ColorMethod
        Public ReadOnly Property ColorIndex As Short
        ''' <summary>The RGB value of a true colour; an index colour carries none here.</summary>
        Public ReadOnly Property ColorValue As System.Drawing.Color

        Private Sub New(method As ColorMethod, index As Short, value As System.Drawing.Color)
            ColorMethod = method
            ColorIndex = index
            ColorValue = value
        End Sub

        Public Shared Function FromColorIndex(colorMethod As ColorMethod, colorIndex As Short) As Color
            Return New Color(colorMethod, colorIndex, System.Drawing.Color.Empty)
        End Function

        Public Shared Function FromRgb(red As Byte, green As Byte, blue As Byte) As Color
            Return New Color(ColorMethod.ByColor, 0, System.Drawing.Color.FromArgb(red, green, blue))
        End Function

        Public ReadOnly Property IsByLayer As Boolean
            Get
                Return ColorMethod = ColorMethod.ByLayer
            End Get
        End Property

        Public ReadOnly Property IsByBlock As Boolean
            Get
                Return ColorMethod = ColorMethod.ByBlock
            End Get
        End Property

        Public ReadOnly Property IsByAci As Boolean
            Get
                Return ColorMethod = ColorMethod.ByAci
            End Get
        End Property
    End Class

End Namespace
