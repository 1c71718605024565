Imports Autodesk.AutoCAD.Geometry
Imports BribeVo
Imports Xunit
Imports Position = BribeVo.FlagStone.TileRelativePosition

Public Class RuleTests
    Private Shared Function Tile(ByVal width As Double, ByVal height As Double, ByVal x As Double, ByVal y As Double, Optional ByVal typeSet As Integer = 0) As FlagStone
        Return New FlagStone(width, height, typeSet, Nothing) With {.TopX = x, .TopY = y}
    End Function

    <Fact>
    Public Sub TilesTouchOnlyAlongAnEdge()
        Dim a As FlagStone = Tile(12, 12, 0, 0)
        ' Below a: the same, wider, and offset.
        Assert.Equal(Position.Ver_TopFit, a.GetRelativePositionTo(Tile(12, 12, 0, -12)))
        Assert.Equal(Position.Ver_BotFit, Tile(12, 12, 0, -12).GetRelativePositionTo(a))
        Assert.Equal(Position.Ver_TopLeft, a.GetRelativePositionTo(Tile(24, 12, 0, -12)))
        Assert.Equal(Position.Ver_TopRight, a.GetRelativePositionTo(Tile(18, 12, -6, -12)))
        Assert.Equal(Position.VerTop, a.GetRelativePositionTo(Tile(12, 12, 6, -12)))
        ' Right of a: the same, and taller.
        Assert.Equal(Position.Horz_LeftFit, a.GetRelativePositionTo(Tile(12, 12, 12, 0)))
        Assert.Equal(Position.Horz_RightFit, Tile(12, 12, 12, 0).GetRelativePositionTo(a))
        Assert.Equal(Position.Horz_TopLeft, a.GetRelativePositionTo(Tile(12, 24, 12, 0)))
        ' Edges meet once rounded to three places, and a wet-set tile is 1/2 in smaller.
        Assert.Equal(Position.Horz_LeftFit, a.GetRelativePositionTo(Tile(12, 12, 12.0004, 0)))
        Assert.Equal(Position.Horz_LeftFit, Tile(12, 12, 0, 0, 1).GetRelativePositionTo(Tile(12, 12, 11.5, 0, 1)))
        ' Apart, overlapping, and meeting at a corner only.
        Assert.Equal(Position.None, a.GetRelativePositionTo(Tile(12, 12, 30, 0)))
        Assert.Equal(Position.None, a.GetRelativePositionTo(Tile(12, 12, 6, -6)))
        Assert.Equal(Position.VerTop, a.GetRelativePositionTo(Tile(12, 12, 12, -12)))
    End Sub

    <Fact>
    Public Sub AnEdgeFillLaysNoStoneUnderOneOfItsSize()
        ' A row 12 high to close from x = 0 to the edge at 30, under two stones that meet it at its
        ' corners, the right one 18 x 12: of 12 + 18 and 18 + 12, only 18 + 12 keeps the sizes apart.
        Dim layout As New AngleGeometry.TileLayout(72, 72, New List(Of FlagStone) From {New FlagStone(12, 12, 0, Nothing), New FlagStone(18, 12, 0, Nothing)}, False)
        Dim row As FlagStone = Tile(12, 12, 0, -12), above As FlagStone = Tile(18, 12, 12, 0)
        For Each stone As FlagStone In {Tile(12, 12, -12, 0), above, row}
            layout.TryPlace(stone, Nothing, True)
        Next
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        GetType(AngleGeometry.TileLayout).GetField("PlacedStonesInField", flags).SetValue(layout, New List(Of FlagStone) From {row})
        Assert.True(CBool(GetType(AngleGeometry.TileLayout).GetMethod("FillToEdge", flags).Invoke(layout, {row, False})))
        Assert.Equal(30, layout.PlacedTiles.Last.BotX)
        Assert.NotEqual(above.Size, layout.PlacedTiles.Last.Size)
    End Sub

    <Fact>
    Public Sub AnglesAroundAnOutlineSumToAFullTurnOnlyInside()
        ' An L: 6 x 6 with the 3 x 3 corner at the top right cut out, and its first vertex repeated.
        Dim outline As New List(Of Point3d) From {New Point3d(0, 0, 0), New Point3d(6, 0, 0), New Point3d(6, 3, 0), New Point3d(3, 3, 0),
                                                 New Point3d(3, 6, 0), New Point3d(0, 6, 0), New Point3d(0, 0, 0)}
        For Each inside As Point3d In {New Point3d(1, 1, 0), New Point3d(2.9, 5.9, 0), New Point3d(5.9, 2.9, 0)}
            Assert.Equal(2 * Math.PI, Math.Abs(AngleGeometry.AngleMath.SumSignedAngles(inside, outline)), 6)
        Next
        For Each outside As Point3d In {New Point3d(4.5, 4.5, 0), New Point3d(3.1, 3.1, 0), New Point3d(-1, 3, 0)}
            Assert.Equal(0, AngleGeometry.AngleMath.SumSignedAngles(outside, outline), 6)
        Next
    End Sub
End Class
