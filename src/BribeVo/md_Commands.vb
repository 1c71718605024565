' Provides the FlagStone AutoCAD command. It checks the AutoCAD version and license, lets the user
' pick tile sizes in a dialog, asks whether each polyline gets its own layout, and then takes a
' selection of lightweight polylines. LayoutEach generates a TileLayout per polyline and commits
' each in its own transaction. LayoutCombined builds one layout sized to the largest extents and
' draws it into every polyline inside a single transaction. Drawing shifts each placed tile to the
' polyline's upper-left extents corner, counts the tiles it keeps by size label, and adds a closed
' rectangle plus a labelled leader. Two shared fields remember the tile choice and the
' per-polyline answer between runs.
Imports JTBW_AutoCAD
Imports JTBW_AutoCAD.Commons1
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Internal
Namespace BribeVo
Public Class md_Commands
    Public Const const_Licensed As String = "LICENSED_TOKEN_PLACEHOLDER"
    ''' <summary>
    ''' Holds the last dialog selection so the next run of the command preselects the same sizes.
    ''' </summary>
    Private Shared _selectedItems As Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' Compared with str_Yes to choose LayoutEach over LayoutCombined. Any text typed at the
    ''' keyword prompt replaces it.
    ''' </summary>
    Private Shared _perPolyline As String = My.Resources.str_Yes
    ''' <summary>
    ''' Returns Nothing when the dialog is cancelled. Items that are not FlagStone become Nothing
    ''' entries through TryCast.
    ''' </summary>
    Private Shared Function SelectAvailableTiles() As System.Collections.Generic.List(Of FlagStone)
        Dim dlgAvail As New Toolbox.SelectObjectsDialog
        dlgAvail.MultiSelect = True
        dlgAvail.PopulateItems(AngleGeometry.TileLayout.StandardTiles(), My.Resources.str_AvailFlagStoneSizes, My.Resources.str_SelectFlagStoneAvail, 0.8)
        If _selectedItems IsNot Nothing Then dlgAvail.SelectItems = _selectedItems
        If dlgAvail.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Dim ListAvail As New System.Collections.Generic.List(Of FlagStone)
            _selectedItems = dlgAvail.SelectItems
            For Each item As Object In _selectedItems
                ListAvail.Add(TryCast(item, FlagStone))
            Next
            SelectAvailableTiles = ListAvail
        Else
            SelectAvailableTiles = Nothing
        End If
    End Function
    ''' <summary>
    ''' Sizes a single layout from the greatest height and greatest width across all selected
    ''' polylines, even when they come from different outlines. It then draws that one layout into
    ''' each polyline.
    ''' </summary>
    Private Shared Sub LayoutCombined(ByVal Ss As PromptSelectionResult, ByVal ListAvail As System.Collections.Generic.List(Of FlagStone))
        Dim trans As Transaction = NewTrans(Nothing), Dwg As New AcadDrawing(ThisDatabase, trans)
        Dim maxHeight As Double, maxWidth As Double
        Dim polys As New System.Collections.Generic.List(Of Polyline)
        Dim extents As Extents3d, curlen As Double, curwid As Double
        Dim layout As AngleGeometry.TileLayout
        Dim AllOK As Boolean
        Dim id As ObjectId
        Using trans
            For Each id In Ss.Value.GetObjectIds
                Dim PolyClosed As Polyline = trans.GetObject(id, OpenMode.ForRead)
                polys.Add(PolyClosed)
                extents = PolyClosed.GeometricExtents
                curlen = extents.MaxPoint.Y - extents.MinPoint.Y   'Height
                curwid = extents.MaxPoint.X - extents.MinPoint.X   'Width
                If curlen > maxHeight Then maxHeight = curlen
                If curwid > maxWidth Then maxWidth = curwid
            Next
            ' Extents are multiplied by 12 before the layout is built, and ScaleAll runs after
            ' generation and before drawing.
            layout = New AngleGeometry.TileLayout(maxWidth * 12.0#, maxHeight * 12.0#, ListAvail, False)
            ' Resets the shared static state on TileLayout so that Generate starts without a
            ' previous run's tiles.
            AngleGeometry.TileLayout.SharedTiles = Nothing
            AllOK = False
            layout.Generate(AllOK)
            ' The flag is treated as a cancel signal, as in LayoutEach, so drawing happens only
            ' while it stays False. The commit below runs either way.
            If Not AllOK Then
                layout.ScaleAll()
                Dim counts As New Dictionary(Of String, Integer)
                For Each poly As Polyline In polys
                    DrawLayoutInPolyline(layout, poly, trans, counts)
                Next
                ReportTileCounts(counts)
                If layout.CountMarked() > 0 Then
                    ThisEditor.WriteMessage(My.Resources.str_AnyOutputX1 & layout.CountMarked().ToString & My.Resources.str_AnyOutputX2)
                End If
                ThisEditor.WriteMessage(My.Resources.str_Complete)
                Utils.ShowHideTextWindow(True)
            End If
            trans.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Writes one line per size label with the number of tiles drawn, or a nothing message when the
    ''' dictionary is empty or Nothing.
    ''' </summary>
    Private Shared Sub ReportTileCounts(ByVal counts As Dictionary(Of String, Integer))
        ThisEditor.WriteMessage(My.Resources.str_TileExec)
        ThisEditor.WriteMessage(My.Resources.str_CalcNeeded_Colon)
        If counts Is Nothing OrElse counts.Count = 0 Then
            ThisEditor.WriteMessage(My.Resources.str_nothing2)
        Else
            For Each key As String In counts.Keys
                ThisEditor.WriteMessage(My.Resources.str_Complete & key & My.Resources.str_countKind & counts(key).ToString)
            Next
        End If
        ThisEditor.WriteMessage(My.Resources.str_StandardTileContrac)
    End Sub
    ''' <summary>
    ''' The selection filter admits LWPOLYLINE entities only. The result is Nothing for any status
    ''' other than OK, and callers test for Nothing.
    ''' </summary>
    Private Shared Function SelectClosedPolylines(Optional ByVal Msg As String = "") As PromptSelectionResult
        Dim PsOptions As New PromptSelectionOptions
        ' DXF group 0 filters by entity type, accepting lightweight polylines only.
        Dim filterValue As New Autodesk.AutoCAD.DatabaseServices.TypedValue(0, "LWPOLYLINE")
        Dim SelFilter As New Autodesk.AutoCAD.EditorInput.SelectionFilter(New TypedValue() {filterValue})
        If Msg = Commons1.str_GetString_defaultFlag Then Msg = My.Resources.str_SelectClosedPoly
        PsOptions.MessageForAdding = Msg
        PsOptions.RejectObjectsOnLockedLayers = False
        SelectClosedPolylines = ThisEditor.GetSelection(PsOptions, SelFilter)
        If SelectClosedPolylines.Status <> PromptStatus.OK Then SelectClosedPolylines = Nothing
    End Function
    ''' <summary>
    ''' Parses the first four characters of ACADVER. For example, a value beginning 24.1 parses to
    ''' 24.1, which passes a maximum of 25.
    ''' </summary>
    Public Shared Function ValidCadVersion(ByVal maxversion As Double) As Boolean
        ValidCadVersion = False
        Dim version As Object, d As Double
        version = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("ACADVER")
        If version IsNot Nothing AndAlso Double.TryParse(version.ToString.Substring(0, 4), d) Then
            If d <= maxversion Then ValidCadVersion = True
        End If
    End Function
    ''' <summary>
    ''' Registers FlagStone in the JTBWPLUGINS group as a modal command.
    ''' </summary>
    <CommandMethod("JTBWPLUGINS", "FlagStone", CommandFlags.Modal)>
    Public Shared Sub command_FlagStone()
        If Not ValidCadVersion(25.0#) Then
            System.Windows.Forms.MessageBox.Show(My.Resources.msg_CadVersionNotSupported, My.Resources.const_Warning_s, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
            Exit Sub
        End If
        With AngleGeometry.LicenseManager.License
            Dim quiet As Boolean = False
            Dim licenseState As Integer = 0
            ' Only the exact str_OK result lets the command continue. Anything else shows the
            ' unlicensed message and stops.
            If .CheckLicenseOrTrial(quiet, licenseState, False) <> My.Resources.str_OK Then
                MessageBoxShow(My.Resources.str_UnlicensedMode)
                Exit Sub
            End If
        End With
        Dim availableTiles As System.Collections.Generic.List(Of FlagStone) = SelectAvailableTiles()
        If availableTiles IsNot Nothing Then
            ' AllowNone lets Enter keep the previous answer, since status None skips the update.
            ' AllowArbitraryInput stores any typed text, and only text equal to str_Yes selects
            ' per-polyline layout.
            Dim Pso As New PromptKeywordOptions(Commons1.str_GetString_defaultFlag)
            Pso.AppendKeywordsToMessage = True
            Pso.AllowNone = True
            Pso.AllowArbitraryInput = True
            If _perPolyline = My.Resources.str_Yes Then
                Pso.SetMessageAndKeywords(My.Resources.str_StandardTileContrac_NoWay, My.Resources.str_KeywordPromptMsg)
            Else
                Pso.SetMessageAndKeywords(My.Resources.str_PrintTileContrac, My.Resources.str_KeywordPromptMsg)
            End If
            Dim PsR As PromptResult = ThisEditor.GetKeywords(Pso)
            If PsR.Status <> PromptStatus.None Then
                If PsR.Status = PromptStatus.OK Then
                    _perPolyline = PsR.StringResult
                Else
                    ThisEditor.WriteMessage(My.Resources.str_Cancel)
                    Exit Sub
                End If
            End If
            Dim outlines As PromptSelectionResult = SelectClosedPolylines(Commons1.str_GetString_defaultFlag)
            If outlines IsNot Nothing Then
                ' Exit Sub keeps the combined layout from running as well.
                If _perPolyline = My.Resources.str_Yes Then
                    LayoutEach(outlines, availableTiles)
                    Exit Sub
                End If
                LayoutCombined(outlines, availableTiles)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Each polyline gets its own transaction, committed and flushed before the next one, so
    ''' results appear one by one. Report text from every layout is collected into a single message
    ''' box at the end.
    ''' </summary>
    Private Shared Sub LayoutEach(ByVal Ss As PromptSelectionResult, ByVal ListAvail As System.Collections.Generic.List(Of FlagStone))
        Dim report As String = Commons1.str_GetString_defaultFlag
        Dim counts As New Dictionary(Of String, Integer)
        Dim CancelFlag As Boolean = False
        For Each id As ObjectId In Ss.Value.GetObjectIds
            Dim trans As Transaction = NewTrans(Nothing)
            Using trans
                Dim Dwg As New AcadDrawing(ThisDatabase, trans)
                Dim poly As Polyline = trans.GetObject(id, OpenMode.ForRead)
                ThisEditor.WriteMessage(My.Resources.str_CheckPolyExtent)
                Dim extents As Extents3d = poly.GeometricExtents
                Dim curlen As Double = extents.MaxPoint.Y - extents.MinPoint.Y   'Height
                Dim curwid As Double = extents.MaxPoint.X - extents.MinPoint.X   'Width
                ' Reset per polyline, so each layout is sized from its own extents only.
                Dim maxHeight As Double = 0, maxWidth As Double = 0
                If curlen > maxHeight Then maxHeight = curlen
                If curwid > maxWidth Then maxWidth = curwid
                ' A fresh list holding the same tile objects is passed, so changes one layout
                ' makes to the list itself do not reach the next.
                Dim layout As New AngleGeometry.TileLayout(maxWidth * 12.0#, maxHeight * 12.0#, New System.Collections.Generic.List(Of FlagStone)(ListAvail), True)
                AngleGeometry.TileLayout.SharedTiles = Nothing
                layout.Generate(CancelFlag)
                ' Leaving the loop inside Using disposes this transaction uncommitted, which
                ' discards this polyline's work. Polylines already committed keep their tiles, and
                ' the final report is skipped.
                If CancelFlag Then Exit For
                report &= layout.Report
                layout.ScaleAll()
                DrawLayoutInPolyline(layout, poly, trans, counts)
                If layout.CountMarked() > 0 Then
                    ThisEditor.WriteMessage(My.Resources.str_AnyOutputX1 & layout.CountMarked().ToString & My.Resources.str_AnyOutputX2)
                End If
                ThisEditor.WriteMessage(My.Resources.str_Complete)
                trans.Commit()
                Utils.FlushGraphics()
                layout = Nothing
            End Using
        Next
        If Not CancelFlag Then
            ReportTileCounts(counts)
            If report <> Commons1.str_GetString_defaultFlag Then
                report = My.Resources.str_PleaseAlsoWriteBack & report
                MessageBoxShow(report)
            End If
            Utils.ShowHideTextWindow(True)
        End If
    End Sub
    ''' <summary>
    ''' Echoes the message to the command line as well as showing it in a dialog.
    ''' </summary>
    Public Shared Sub MessageBoxShow(ByVal Msg As String)
        ThisEditor.WriteMessage(My.Resources.str_Complete & Msg)
        System.Windows.Forms.MessageBox.Show(Msg, My.Application.Info.ProductName)
    End Sub
    ''' <summary>
    ''' Shifts every placed tile by dist and does not shift it back, so the tiles stay offset
    ''' afterwards. It commits in its own transaction.
    ''' </summary>
    Private Shared Sub DrawLayoutAt(ByVal Layout As AngleGeometry.TileLayout, ByVal dist As Point3d)
        Dim trans As Transaction = NewTrans(Nothing)
        Dim Counter As Integer
        Using trans
            Dim ms As BlockTableRecord = New AcadDrawing(ThisDatabase, trans).CurSpace(OpenMode.ForWrite)
            For Each aa As FlagStone In Layout.PlacedTiles()
                Counter += 1
                aa.TopX += dist.X
                aa.TopY += dist.Y
                DrawTile(aa, ms, trans, Counter)
            Next
            trans.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Layout coordinates run right and down from a 0,0 top-left origin. Adding MinPoint.X and
    ''' MaxPoint.Y places that origin at the outline's upper-left extents corner: a tile at 2,0 with
    ''' extents min X 100 and max Y 50 is drawn at 102,50. The shift is undone afterwards so the
    ''' same layout can be drawn into the next polyline.
    ''' </summary>
    Private Shared Sub DrawLayoutInPolyline(ByVal Layout As AngleGeometry.TileLayout, ByVal PolyEnt As Polyline, ByVal trans As Transaction, ByVal counts As Dictionary(Of String, Integer))
        Dim extents As Extents3d = PolyEnt.GeometricExtents
        Dim ms As BlockTableRecord = New AcadDrawing(ThisDatabase, trans).CurSpace(OpenMode.ForWrite)
        Dim Counter As Integer
        For Each aa As FlagStone In Layout.PlacedTiles()
            Counter += 1
            aa.TopX += extents.MinPoint.X
            aa.TopY += extents.MaxPoint.Y
            ' Vertical layouts skip the boundary test, so all of their tiles are drawn and
            ' counted.
            If Layout.IsVertical OrElse CheckInsideBoundary(aa, PolyEnt) Then
                Dim CountWithKey As Integer = 0
                ' Counts are keyed by the tile's size label. The entry is removed and re-added
                ' with the count increased by one.
                If counts.ContainsKey(aa.Size) Then
                    CountWithKey = counts(aa.Size)
                    counts.Remove(aa.Size)
                End If
                CountWithKey += 1
                counts.Add(aa.Size, CountWithKey)
                DrawTile(aa, ms, trans, Counter)
            End If
            aa.TopX -= extents.MinPoint.X
            aa.TopY -= extents.MaxPoint.Y
        Next
    End Sub

    ''' <summary>
    ''' Closes the vertex loop by appending the first vertex again and uses vertex positions only. A
    ''' tile counts as inside when any one corner gives an absolute angle sum above π, so tiles that
    ''' partly cross the outline are still drawn.
    ''' </summary>
    Private Shared Function CheckInsideBoundary(ByVal Tile As FlagStone, ByVal Poly As Polyline) As Boolean
        Dim Top1 As Point3d, Top2 As Point3d, Bot2 As Point3d, Bot1 As Point3d
        Dim list As New System.Collections.Generic.List(Of Point3d)
        Dim point1 As Point3d
        For i As Integer = 0 To Poly.NumberOfVertices - 1
            point1 = Poly.GetPoint3dAt(i)
            list.Add(point1)
        Next
        point1 = Poly.GetPoint3dAt(0)
        list.Add(point1)
        Tile.GetVertices(Top1, Top2, Bot2, Bot1)
        For Each pt As Point3d In {Top1, Top2, Bot2, Bot1}
            If Math.Abs(AngleGeometry.AngleMath.SumSignedAngles(pt, list)) > (Math.PI) Then
                Return True
            End If
        Next
        Return False
    End Function
    Private Shared Sub DrawTile(ByVal aa As FlagStone, ByVal ms As BlockTableRecord, ByVal trans As Transaction, ByVal Counter As Integer)
        Dim pt1 As Point2d, pt2 As Point2d, pt3 As Point2d, pt4 As Point2d
        Dim tempPoly As New Polyline
        aa.GetVertices(pt1, pt2, pt3, pt4)
        tempPoly.AddVertexAt(0, pt1, 0, 0, 0)
        tempPoly.AddVertexAt(1, pt2, 0, 0, 0)
        tempPoly.AddVertexAt(2, pt3, 0, 0, 0)
        tempPoly.AddVertexAt(3, pt4, 0, 0, 0)
        tempPoly.Closed = True
        ' The colour code wraps at 256. Results of 0, 1 and 255 are kept, and anything from 2 to
        ' 254 becomes 7, so ColorCode 257 gives 1 while 260 gives 4 and then 7.
        tempPoly.ColorIndex = (aa.ColorCode Mod 256)
        If tempPoly.ColorIndex > 1 AndAlso tempPoly.ColorIndex < 255 Then tempPoly.ColorIndex = 7
        ms.AppendEntity(tempPoly)
        trans.AddNewlyCreatedDBObject(tempPoly, True)
        Dim Tmp1 As Point3d, Tmp2 As Point3d, Tmp3 As Point3d, Tmp4 As Point3d
        aa.GetVertices(Tmp1, Tmp2, Tmp3, Tmp4)
        Dim PrimText As MText = New MText()

        PrimText.Contents = aa.Size
        PrimText.Attachment = AttachmentPoint.MiddleCenter
        PrimText.Height = 0.0#
        PrimText.Width = 0.0#
        ' Text height is a tenth of the smaller side, e.g. 0.2 for a 2x3 tile.
        PrimText.TextHeight = (System.Math.Min(aa.Height, aa.Width) / 10.0#)
        PrimText.ColorIndex = tempPoly.ColorIndex
        Dim multiLeaderPrim1 As MLeader = New MLeader()
        Dim lNum As Integer = multiLeaderPrim1.AddLeader()
        Dim lineNum As Integer = multiLeaderPrim1.AddLeaderLine(lNum)
        Dim landingPoint As Point3d = AngleGeometry.AngleMath.WeightedMidpoint(Tmp1, Tmp2, 1)
        ' PrimText.Height was set to 0 above, so this leaves the landing point's X unchanged.
        landingPoint = New Point3d(landingPoint.X + PrimText.Height, landingPoint.Y, 0)
        multiLeaderPrim1.SetDatabaseDefaults()
        multiLeaderPrim1.LeaderLineType = LeaderType.StraightLeader
        multiLeaderPrim1.DoglegLength = 0.0#
        multiLeaderPrim1.TextAttachmentType = TextAttachmentType.AttachmentMiddle
        multiLeaderPrim1.ArrowSize = 0.0#
        multiLeaderPrim1.ContentType = ContentType.MTextContent
        multiLeaderPrim1.AddFirstVertex(lineNum, Tmp1)
        multiLeaderPrim1.AddLastVertex(lineNum, landingPoint)
        ' The text style is read from the leader after SetDatabaseDefaults has filled it in, so
        ' the label uses the leader's default style.
        PrimText.TextStyleId = multiLeaderPrim1.TextStyleId
        multiLeaderPrim1.MText = PrimText
        multiLeaderPrim1.TextHeight = PrimText.TextHeight
        multiLeaderPrim1.LandingGap = PrimText.TextHeight
        ms.AppendEntity(multiLeaderPrim1)
        trans.AddNewlyCreatedDBObject(multiLeaderPrim1, True)
    End Sub
End Class
End Namespace
