Imports System.Windows.Forms
Imports BribeVo
Imports Xunit

Public Class DialogTests
    ''' <summary>
    ''' Depth-first search: each child is tested before its own children, and the first match wins;
    ''' Nothing when none exists.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(ByVal parent As Control) As T
        For Each control As Control In parent.Controls
            If TypeOf control Is T Then Return CType(control, T)
            Dim inner As T = Find(Of T)(control)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub TheSizesPickedAreUsedAndOfferedAgain()
        Dim tiles As List(Of FlagStone) = Nothing
        Dim columns As String() = Nothing, preselected As Integer() = Nothing
        ' The second delegate runs once the selection dialog shows: it selects rows 1 and 5 and
        ' confirms.
        Run("", Sub() tiles = CType(CallPrivate("SelectAvailableTiles"), List(Of FlagStone)),
            Sub(dialog)
                Dim list As ListView = Find(Of ListView)(dialog)
                columns = list.Columns.Cast(Of ColumnHeader).Select(Function(c) c.Text).ToArray()
                list.Items(1).Selected = True
                list.Items(5).Selected = True
                Click(dialog, "OK")
            End Sub)
        ' Rows map to StandardTiles by index, so rows 1 and 5 return those two entries in that
        ' order.
        Assert.Equal({AngleGeometry.TileLayout.StandardTiles(1), AngleGeometry.TileLayout.StandardTiles(5)}, tiles)
        Assert.Subset(New HashSet(Of String)(columns), New HashSet(Of String) From {"Size", "Width", "Height"})

        ' Reopening the dialog shows the last pick preselected, and OK alone returns both tiles
        ' again.
        Run("", Sub() tiles = CType(CallPrivate("SelectAvailableTiles"), List(Of FlagStone)),
            Sub(dialog)
                preselected = Find(Of ListView)(dialog).SelectedIndices.Cast(Of Integer).ToArray()
                Click(dialog, "OK")
            End Sub)
        Assert.Equal({1, 5}, preselected)
        Assert.Equal(2, tiles.Count)

        ' Cancel makes the method return Nothing, not an empty list.
        Run("", Sub() tiles = CType(CallPrivate("SelectAvailableTiles"), List(Of FlagStone)), Sub(dialog) Click(dialog, "Cancel"))
        Assert.Null(tiles)
    End Sub

    <Fact>
    Public Sub CancelInTheProgressWindowEndsTheFill()
        Dim layout As New AngleGeometry.TileLayout(240, 48, AngleGeometry.TileLayout.StandardTiles.ToList(), False)
        Dim cancelled As Boolean
        ' The progress window's Cancel is clicked as soon as it appears.
        Dim session As Session = Run("", Sub() layout.Generate(cancelled), Sub(progress) Click(progress, "Cancel"))
        Assert.Equal({"Progress"}, session.Captions)
        ' The click is not reported through this argument.
        Assert.False(cancelled)
        ' Stopping early leaves every placed tile's right edge short of MaxWidth.
        Assert.True(layout.PlacedTiles.Max(Function(t) t.BotX) < layout.MaxWidth)
    End Sub
End Class
