Imports Teigha.Geometry

<Collection("CBox")>
Public Class HelperTests

    <Fact>
    Public Sub IsStringPartOfList_MatchesWildcardsExactEntriesAndCase()
        Dim list() As String = {"door*", "Wall"}
        Assert.True(CBoxToolsCAD.isStringPartOfList("DOOR_01", list, False))
        Assert.False(CBoxToolsCAD.isStringPartOfList("DOOR_01", list, True))
        Assert.True(CBoxToolsCAD.isStringPartOfList("Wall", list, True))
        Assert.False(CBoxToolsCAD.isStringPartOfList("WALL", list, True))
        Assert.False(CBoxToolsCAD.isStringPartOfList("Wall2", list, False))
        Assert.False(CBoxToolsCAD.isStringPartOfList("Wall", New String() {}, False))
    End Sub

End Class
