' Stand-in for the CAD host's Teigha.Geometry: the points, scales and the block transform that the
' library places attributes with. Not the host's code; only what the library calls.
Namespace Global.Teigha.Geometry

    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Function TransformBy(leftSide As Matrix3d) As Point3d
            Return leftSide.Apply(Me)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z)
        End Function
    End Structure

    Public Structure Point2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Scale3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(factor As Double)
            Me.New(factor, factor, factor)
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure

    ''' <summary>
    ''' Scale, then rotation about Z, then displacement: the transform of a block reference.
    ''' The default value is the identity.
    ''' </summary>
    Public Structure Matrix3d
        Private ReadOnly pOrigin As Point3d
        Private ReadOnly pRotation As Double
        Private ReadOnly pScale As Scale3d
        Private ReadOnly pIsSet As Boolean

        Friend Sub New(origin As Point3d, rotation As Double, scale As Scale3d)
            pOrigin = origin
            pRotation = rotation
            pScale = scale
            pIsSet = True
        End Sub

        Friend Function Apply(p As Point3d) As Point3d
            If Not pIsSet Then Return p
            Dim x As Double = p.X * pScale.X, y As Double = p.Y * pScale.Y
            Return New Point3d(pOrigin.X + x * Math.Cos(pRotation) - y * Math.Sin(pRotation),
                               pOrigin.Y + x * Math.Sin(pRotation) + y * Math.Cos(pRotation),
                               pOrigin.Z + p.Z * pScale.Z)
        End Function
    End Structure

End Namespace
