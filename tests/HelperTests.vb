Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.CBox.CBoxToolsCAD.CBoxTypeConverters
Imports TeighaColor = Teigha.Colors.Color

''' <summary>
''' Joins the shared "CBox" collection, so these tests never run alongside the others. The selection
''' set below is static state, and the converters read LOCALE, which LocaleFixture sets to DEU
''' before any test here runs.
''' </summary>
<Collection("CBox")>
Public Class HelperTests

    <Fact>
    Public Sub IsStringPartOfList_MatchesWildcardsExactEntriesAndCase()
        ' One entry is a wildcard pattern and the other is an exact name, so the lines below can
        ' check both kinds against the case flag.
        Dim list() As String = {"door*", "Wall"}
        ' With the third argument False, case is ignored and "DOOR_01" matches "door*". With True,
        ' the same call fails because "door" and "DOOR" differ.
        Assert.True(CBoxToolsCAD.isStringPartOfList("DOOR_01", list, False))
        Assert.False(CBoxToolsCAD.isStringPartOfList("DOOR_01", list, True))
        Assert.True(CBoxToolsCAD.isStringPartOfList("Wall", list, True))
        ' With the case flag True, an exact entry must match letter for letter, so "WALL" does not
        ' match "Wall".
        Assert.False(CBoxToolsCAD.isStringPartOfList("WALL", list, True))
        ' An entry without a wildcard must match the whole string, so a longer name like "Wall2"
        ' is not a match.
        Assert.False(CBoxToolsCAD.isStringPartOfList("Wall2", list, False))
        ' An empty list never matches, whatever the case flag is.
        Assert.False(CBoxToolsCAD.isStringPartOfList("Wall", New String() {}, False))
    End Sub

    <Fact>
    Public Sub PolarPoints_MoveByAngleAndDistance()
        ' From (0,0,5) at angle PI/2 and distance 10, the result is (0,10,5). X and Y are compared
        ' to 9 decimals because cos(PI/2) is not exactly zero in floating point. Z is carried over
        ' unchanged and compared exactly.
        Dim p3 As Point3d = CBoxToolsCAD.PolarPoint3D(New Point3d(0, 0, 5), Math.PI / 2, 10)
        Assert.Equal(0.0, p3.X, 9)
        Assert.Equal(10.0, p3.Y, 9)
        Assert.Equal(5.0, p3.Z)
        ' Angle 0 moves along +X only, so (1,1) moved by 3 gives (4,1).
        Dim p2 As Point2d = CBoxToolsCAD.PolarPoint2D(New Point2d(1, 1), 0, 3)
        Assert.Equal(4.0, p2.X)
        Assert.Equal(1.0, p2.Y)
    End Sub

    <Fact>
    Public Sub ColourText_ConvertsBothWays()
        ' The keywords are trimmed and matched in any case, so " bylayer " and "BYBLOCK" are both
        ' accepted.
        Assert.True(ColorStrToColor(" bylayer ").IsByLayer)
        Assert.True(ColorStrToColor("BYBLOCK").IsByBlock)
        ' "12x" still gives ACI index 12, so characters after the digits do not make the parse
        ' fail.
        Dim aci As TeighaColor = ColorStrToColor("12x")
        Assert.True(aci.IsByAci)
        Assert.Equal(12S, aci.ColorIndex)
        ' Three components give a true colour. Input may use ";" as the separator, while output
        ' always uses "," (see the round trip below).
        Dim rgb As TeighaColor = ColorStrToColor("255;128;0")
        Assert.Equal(Color.FromArgb(255, 128, 0).ToArgb, rgb.ColorValue.ToArgb)
        ' A component above 255 throws OverflowException rather than being clamped.
        Assert.Throws(Of OverflowException)(Function() ColorStrToColor("300,0,0"))
        ' Keywords come back as "byLayer" and "byBlock" in that casing, an ACI colour as a bare
        ' number, an RGB colour as comma-separated values, and Nothing as "byLayer".
        Assert.Equal("byLayer", ColorToColorStr(ColorStrToColor("BYLAYER")))
        Assert.Equal("byBlock", ColorToColorStr(ColorStrToColor("BYBLOCK")))
        Assert.Equal("7", ColorToColorStr(ColorStrToColor("7")))
        Assert.Equal("255,128,0", ColorToColorStr(rgb))
        Assert.Equal("byLayer", ColorToColorStr(Nothing))
    End Sub

    <Fact>
    Public Sub PickLists_ShowTheirTextsAndTakeUnknownTextAsTheDefault()
        Dim weights As New AcLineweightConverter
        ' Exclusive standard values mean a property grid offers only the 26 listed weights and no
        ' free text.
        Assert.True(weights.GetStandardValuesExclusive(Nothing))
        Assert.Equal(26, weights.GetStandardValues(Nothing).Count)
        Assert.Equal("0.25", weights.ConvertTo(Nothing, Nothing, LineWeight.LineWeight025, GetType(String)))
        Assert.Equal(LineWeight.LineWeight211, weights.ConvertFrom(Nothing, Nothing, "2.11"))
        ' "0.3" is not in the list, so it falls back to ByLayer instead of throwing.
        Assert.Equal(LineWeight.ByLayer, weights.ConvertFrom(Nothing, Nothing, "0.3"))
        Assert.Equal("ByBlock", weights.ConvertTo(Nothing, Nothing, LineWeight.ByBlock, GetType(String)))

        Dim versions As New AcFileVersionConverter
        ' The version pick list shows release-year text. Unknown text such as "1999" falls back to
        ' AC1032.
        Assert.Equal("2013-dwg", versions.ConvertTo(Nothing, Nothing, DwgVersion.AC1027, GetType(String)))
        Assert.Equal(DwgVersion.AC1015, versions.ConvertFrom(Nothing, Nothing, "2000-dwg"))
        Assert.Equal(DwgVersion.AC1032, versions.ConvertFrom(Nothing, Nothing, "1999"))

        Dim paths As New AcXrefPathtypeConverter
        ' The display text is German ("relativ"). The English "relative" is unknown and therefore
        ' gives AbsolutePath.
        Assert.Equal("relativ", paths.ConvertTo(Nothing, Nothing, PathOption.RelativePath, GetType(String)))
        Assert.Equal(PathOption.RelativePath, paths.ConvertFrom(Nothing, Nothing, "relativ"))
        Assert.Equal(PathOption.AbsolutePath, paths.ConvertFrom(Nothing, Nothing, "relative"))

        Dim alignments As New AcTextAlignmentConverter
        ' Two-letter alignment codes map to German display text and back. Unrecognised text gives
        ' an empty string rather than an exception.
        Assert.Equal("Mitte-Zentriert", alignments.ConvertTo(Nothing, Nothing, "MC", GetType(String)))
        Assert.Equal("UR", alignments.ConvertFrom(Nothing, Nothing, "Oben-Rechts"))
        Assert.Equal("", alignments.ConvertFrom(Nothing, Nothing, "Upper-Right"))

        Dim tables As New AcSymbolTableConverter
        ' ConvertFrom accepts only the German display names, so the internal name "Blocks" gives
        ' "". ConvertTo of an unknown internal name also gives "".
        Assert.Equal(13, tables.GetStandardValues(Nothing).Count)
        Assert.Equal("Blöcke", tables.ConvertTo(Nothing, Nothing, "Blocks", GetType(String)))
        Assert.Equal("MLStyles", tables.ConvertFrom(Nothing, Nothing, "Multilinienstile"))
        Assert.Equal("", tables.ConvertFrom(Nothing, Nothing, "Blocks"))
        Assert.Equal("", tables.ConvertTo(Nothing, Nothing, "Nope", GetType(String)))
    End Sub

    <Fact>
    Public Sub SelectionSet_IsSetAddedToAndCleared()
        ' A new database built with defaults already holds its symbol tables, so their ids serve
        ' as distinct ObjectIds without opening any drawing.
        Dim db As New Database(True, True)
        Dim first() As ObjectId = {db.LayerTableId, db.BlockTableId}
        Dim more() As ObjectId = {db.LinetypeTableId, db.LayerTableId}
        Assert.True(SelectionSetHelper.CBoxSelection_SET(first))
        ' Assert.Same shows SET keeps the very array it was given, not a copy.
        Assert.Same(first, SelectionSetHelper.CBoxSelection_GET())
        Assert.True(SelectionSetHelper.CBoxSelection_ADD(more))
        ' ADD appends in order and keeps duplicates, so LayerTableId appears twice in the result.
        Assert.Equal(first.Concat(more), SelectionSetHelper.CBoxSelection_GET())
        SelectionSetHelper.CBoxSelection_SET(New ObjectId() {})
        ' Setting an empty array leaves the selection as Nothing, not as an empty array.
        Assert.Null(SelectionSetHelper.CBoxSelection_GET())
        SelectionSetHelper.CBoxSelection_ADD(more)
        ' ADD on an empty selection stores the given array itself.
        Assert.Same(more, SelectionSetHelper.CBoxSelection_GET())
        ' Clearing at the end keeps the static selection from reaching later tests in the
        ' collection.
        SelectionSetHelper.CBoxSelection_CLEAR()
        Assert.Null(SelectionSetHelper.CBoxSelection_GET())
    End Sub

End Class
