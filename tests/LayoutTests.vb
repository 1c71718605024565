Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Xunit

Public Class LayoutTests
    ' Picks the outlines on the command line, as FLAGSTONE does after the mode prompt.
    Private Shared Function Pick(ParamArray ids As ObjectId()) As PromptSelectionResult
        Dim result As PromptSelectionResult = Nothing
        Run(String.Join(" ", ids) & vbLf, Sub() result = CType(CallPrivate("SelectClosedPolylines", ""), PromptSelectionResult))
        Return result
    End Function

    ' The tile counts of the report: one line a size, "size : count".
    Private Shared Function ReportedCounts(ByVal output As String) As Dictionary(Of String, Integer)
        Dim report As String = output.Substring(output.IndexOf(My.Resources.str_CalcNeeded_Colon))
        Return report.Split(CChar(vbLf)).Where(Function(l) l.Contains(My.Resources.str_countKind)).
            ToDictionary(Function(l) l.Split({My.Resources.str_countKind}, StringSplitOptions.None)(0), Function(l) CInt(l.Split({My.Resources.str_countKind}, StringSplitOptions.None)(1)))
    End Function

    <Fact>
    Public Sub EachOutlineGetsALayoutSizedToItself()
        Dim big As ObjectId = AddOutline(0, 0, 8, 0, 8, 4, 0, 4)
        Dim small As ObjectId = AddOutline(20, 0, 22, 0, 22, 2, 20, 2)
        Dim picked As List(Of BribeVo.FlagStone) = AngleGeometry.TileLayout.StandardTiles.ToList()
        Dim session As Session = Run("", Sub() CallPrivate("LayoutEach", Pick(big, small), picked))
        ' Each outline's layout starts from the picked tiles, and the list handed in stays as it was.
        Assert.Equal(AngleGeometry.TileLayout.StandardTiles, picked)
        Dim tiles As List(Of Polyline) = EntitiesAfter(small.Handle).OfType(Of Polyline)().ToList()
        ' The largest tile is 3 ft a side.
        For Each tile As Polyline In tiles
            Dim e As Extents3d = tile.GeometricExtents
            Dim ownX As Double = If(e.MinPoint.X < 14, 0, 20), ownSize As Double = If(ownX = 0, 8, 2), ownHeight As Double = If(ownX = 0, 4, 2)
            Assert.InRange(e.MinPoint.X, ownX - 3, ownX + ownSize + 3)
            Assert.InRange(e.MaxPoint.X, ownX - 3, ownX + ownSize + 3)
            Assert.InRange(e.MinPoint.Y, -3, ownHeight + 3)
            Assert.InRange(e.MaxPoint.Y, -3, ownHeight + 3)
        Next
        Assert.Contains(tiles, Function(t) t.GeometricExtents.MinPoint.X > 14)
        Assert.Equal(tiles.Count, ReportedCounts(session.Output).Values.Sum())
    End Sub

    ' An old-style heavy 2D polyline, as DXF group 0 names it.
    Private Class HeavyPolyline
        Inherits Entity
        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "POLYLINE"
            End Get
        End Property
    End Class

    <Fact>
    Public Sub OneLayoutForAllLeavesTheNotchOfAnLEmpty()
        ' A heavy polyline picked with the outline is left out of the selection.
        Dim heavy As ObjectId = AddEntity(New HeavyPolyline())
        Dim notched As ObjectId = AddOutline(40, 0, 46, 0, 46, 3, 43, 3, 43, 6, 40, 6)
        Dim session As Session = Run("", Sub() CallPrivate("LayoutCombined", Pick(heavy, notched), AngleGeometry.TileLayout.StandardTiles.ToList()))
        Dim tiles As List(Of Polyline) = EntitiesAfter(notched.Handle).OfType(Of Polyline)().ToList()
        Assert.NotEmpty(tiles)
        Assert.DoesNotContain(tiles, Function(t) t.GeometricExtents.MinPoint.X > 43.001 AndAlso t.GeometricExtents.MinPoint.Y > 3.001)
        Assert.Equal(tiles.Count, ReportedCounts(session.Output).Values.Sum())
        ' Only progress windows: the fill ran to its end without an error message.
        Assert.All(session.Captions, Sub(caption) Assert.Equal("Progress", caption))
    End Sub

    <Fact>
    Public Sub AFieldPastTheSizeGuardDrawsNothing()
        ' 200 x 200 ft is refused outright; 100 x 100 ft asks, and Cancel is the answer.
        Dim huge As ObjectId = AddOutline(0, 100, 200, 100, 200, 300, 0, 300)
        Dim large As ObjectId = AddOutline(0, 400, 100, 400, 100, 500, 0, 500)
        Dim refused As Session = Run("", Sub() CallPrivate("LayoutEach", Pick(huge), AngleGeometry.TileLayout.StandardTiles.ToList()))
        Dim declined As Session = Run("", Sub() CallPrivate("LayoutCombined", Pick(large), AngleGeometry.TileLayout.StandardTiles.ToList()), Sub(box) Click(box, "Cancel"))
        Assert.Empty(EntitiesAfter(large.Handle))
        Assert.Equal(1, refused.Captions.Count)
        Assert.Equal(1, declined.Captions.Count)
        Assert.DoesNotContain(My.Resources.str_CalcNeeded_Colon, refused.Output & declined.Output)
    End Sub

    <Fact>
    Public Sub AColumnOfOneTileTallerThanTheFieldKeepsIt()
        Dim layout As New AngleGeometry.TileLayout(24, 24, New List(Of BribeVo.FlagStone) From {New BribeVo.FlagStone(36, 36, 0, Nothing)}, True)
        Dim session As Session = Run("", Sub() layout.Generate(False))
        Assert.Empty(session.Captions)
        Assert.Equal(1, layout.PlacedTiles.Count)
        ' A layout not yet generated takes over the generated one.
        Dim copy As New AngleGeometry.TileLayout(24, 24, New List(Of BribeVo.FlagStone) From {New BribeVo.FlagStone(36, 36, 0, Nothing)}, True)
        copy.CopyFrom(layout)
        Assert.Equal(layout.PlacedTiles, copy.PlacedTiles)
    End Sub

    <Fact>
    Public Sub AColumnWhoseOffsetsBothFailKeepsItsSnapshot()
        ' Four stones 24 wide laid at one offset under each other leave no offset for a stone 6 in
        ' narrower or wider: either one lines up a staircase. Picked are the sizes with a 24 in side,
        ' for a 6 x 20 ft field laid out for all outlines at once.
        Dim picked As List(Of BribeVo.FlagStone) = AngleGeometry.TileLayout.StandardTiles.Where(Function(t) t.Width = 24 OrElse t.Height = 24).ToList()
        Dim assign As Reflection.MethodInfo = GetType(AngleGeometry.TileLayout).GetMethod("RandomAssignment", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim layout As AngleGeometry.TileLayout = Nothing, failed As Boolean = False
        Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Run("", Sub()
                    Do
                        layout = New AngleGeometry.TileLayout(72, 240, New List(Of BribeVo.FlagStone)(picked), False)
                        assign.Invoke(layout, Nothing)
                    Loop Until failed OrElse watch.Elapsed.TotalSeconds > 60
                End Sub, Sub(box)
                             failed = True
                             Click(box, "OK")
                         End Sub)
        Assert.True(failed)
        ' The column ends there, with its last top still inside the field, and keeps its snapshot:
        ' going back to it leaves the column as it is.
        Dim column As List(Of BribeVo.FlagStone) = layout.PlacedTiles.ToList()
        Assert.InRange(column.First.TopY - column.Last.TopY, 0, 240)
        layout.RestoreSnapshot()
        Assert.Equal(column, layout.PlacedTiles)
    End Sub
End Class
