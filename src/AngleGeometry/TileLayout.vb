' Generates a tiling of a rectangular field with flag stones by growing a front of rightmost
' stones from an initial column until the front's X position passes the field width plus a margin.
' RandomAssignment lays that first column, then FillField repeatedly calls Border, which finds
' pockets in the front and hands them to FillPocket; FillPocket tries stacks from CollectStacks
' and admits each new stone through TryPlace and its neighbour checks. Every placed stone is
' appended to the library FieldStones_Lib, while PlacedStonesInField holds the current front;
' AddResetPoint and RestoreSnapshot record and roll back both, and OptimizeLayout uses them to
' backtrack after a failed pass. In vertical mode, a front that passes MaxWidth is squared off at
' RightEdge by CloseRightEdge and FillToEdge. Generate runs the whole sequence and registers the
' finished layout in a shared table keyed by its tile types.
Imports System.Collections.ObjectModel
Imports JTBW_AutoCAD
Imports StringData

Namespace AngleGeometry
Friend Class TileLayout

    ''' <summary>
    ''' FillField appends messages here when it gives up. Nothing in this class clears it, so it
    ''' accumulates across calls.
    ''' </summary>
    Public Report As String
    Private SnapshotCounts As List(Of Integer)
    Private SnapshotFronts As List(Of List(Of BribeVo.FlagStone))
    Private InsertCounter As Integer = 1
    ''' <summary>
    ''' CollectStacks fills this with stack options per pocket height. A later request for the same
    ''' height gets the cached list object itself.
    ''' </summary>
    Private ComboCache As New Dictionary(Of Double, List(Of Object))
    ''' <summary>
    ''' This is the same cache for the variant in which a stack may exceed the pocket height.
    ''' </summary>
    Private ComboCacheOver As New Dictionary(Of Double, List(Of Object))
    ''' <summary>
    ''' BorderCalc sets this once a vertical layout's RightEdge passes MaxWidth. Only
    ''' RestoreSnapshot clears it, and while it is set TryPlace refuses stones beyond RightEdge.
    ''' </summary>
    Friend IsOverflow As Boolean
    ''' <summary>
    ''' This is the largest BotX among placed stones. TryPlace and RecalcRightEdge only ever raise
    ''' it; RestoreSnapshot zeroes it first and rebuilds it from the restored front.
    ''' </summary>
    Private RightEdge As Double
    ''' <summary>
    ''' This is the BotY of the last stone of the first column, set at the end of RandomAssignment.
    ''' TryPlace applies a size rule to vertical stones that end on this line.
    ''' </summary>
    Private ColumnBottom As Double
    ''' <summary>
    ''' DefineBasicPieces builds this once on first use, and all layouts share it.
    ''' </summary>
    Private Shared _standardTiles As List(Of BribeVo.FlagStone)
    ''' <summary>
    ''' These are the tile types the layout draws from. After the constructor runs, the list holds
    ''' the given types plus a turned copy of each non-square one.
    ''' </summary>
    Private StoneTypes As New List(Of BribeVo.FlagStone)
    Private FieldHeight As Double
    Private FieldWidth As Double
    ''' <summary>
    ''' This library holds every placed stone in placement order, and a stone's Ordinal is its index
    ''' here. Snapshots restore it by trimming its tail, so stones are only ever added at the end.
    ''' </summary>
    Private FieldStones_Lib As New List(Of BribeVo.FlagStone)
    Private ReservedIndexes As New List(Of Integer)
    ''' <summary>
    ''' This is the current front: stones with nothing to their right, kept top-down by SortByTop
    ''' for the index-based scans in Border, FillEnds and CheckVerticalNeighbors. Several methods
    ''' replace this list rather than editing it.
    ''' </summary>
    Private PlacedStonesInField As List(Of BribeVo.FlagStone)
    ''' <summary>
    ''' ComputeKey builds the key only while this field still equals its starting value; after that
    ''' it keeps returning the built string.
    ''' </summary>
    Private CachedKey As String = StringTable.GetString30()
    ''' <summary>
    ''' FillField, OptimizeLayout and RandomAssignment recreate this at their start. ShuffleList and
    ''' CollectStacks draw from it, so it must be set before they run.
    ''' </summary>
    Private Rnd1 As Random
    Friend Shared SharedTiles As List(Of BribeVo.FlagStone)
    Friend IsVertical As Boolean
    ''' <summary>
    ''' This table holds generated layouts keyed by ComputeKey. Generate replaces any entry with the
    ''' same key, and FindMatch searches it.
    ''' </summary>
    Private Shared Fields As New Dictionary(Of String, TileLayout)

    ''' <summary>
    ''' Drives the layout until the front's X position exceeds MaxWidth by 60, the user cancels, or
    ''' a vertical overflow is squared off. A pass that fills any pocket is snapshotted, and a
    ''' failed pass backtracks through OptimizeLayout. After three failures in total, the best
    ''' vertical attempt is restored and forced closed before the method returns False. For example,
    ''' with MaxWidth 480 the loop keeps running while LastX is below 540.
    ''' </summary>
    Private Function FillField() As Boolean

        Dim PBValue As Double
        Rnd1 = New Random

        ' A front with fewer than two stones can hold no pocket, so the field is not filled.
        If PlacedStonesInField.Count <= 1 Then Report &= StringTable.GetString12() : Return False

        ' The progress dialog is shown modeless through AutoCAD and closed after the loop. The
        ' Using block disposes it on every exit, including the early Return False.
        Using PbX As New Toolbox.ProgressionBarX(Nothing)
            With PbX
                Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessDialog(.DisplayForm)

                ' A successful pass never resets TryCounter, so the three attempts are shared
                ' across the whole run.
                Dim TryCounter As Integer = 0
                Dim BestLibrary As List(Of BribeVo.FlagStone) = Nothing
                Dim LeastMissing As Integer = -1
                Dim ReturnCode As Integer

                ' Mode stays Default, so Border reports whether anything was placed rather than
                ' whether anything failed.
                Dim Mode As SearchMode = SearchMode.Default

                Do While PBValue < MaxWidth + 60

                    If Not Border(Mode) Then

                        If IsVertical And IsOverflow AndAlso TryCounter < 3 Then

                            Commons1.ThisEditor().WriteMessage(StringTable.GetString13())

                            ' The returned value is the summed gap between front stones and
                            ' RightEdge. A value of 0 means every front stone now reaches the
                            ' edge, which ends the layout.
                            ReturnCode = CloseRightEdge(False)

                            If ReturnCode = 0 Then
                                Commons1.ThisEditor().WriteMessage(StringTable.GetString14())
                                Exit Do
                            End If

                            Commons1.ThisEditor().WriteMessage(StringTable.GetString15())
                            ' BestLibrary keeps the library of the attempt with the least
                            ' missing width so far.
                            If LeastMissing = -1 Or LeastMissing > ReturnCode Then
                                BestLibrary = LastState()
                                LeastMissing = ReturnCode
                            End If
                            ' OptimizeLayout removes a random amount of recent work before the
                            ' next pass retries.
                            OptimizeLayout()
                            TryCounter += 1

                        ElseIf TryCounter < 3 Then

                            Commons1.ThisEditor().WriteMessage(StringTable.GetString16())
                            OptimizeLayout()
                            TryCounter += 1

                        Else

                            ' The saved library is put back only when its last stone is not the
                            ' same object as the current last stone, which is taken as a sign that
                            ' the library has changed since it was saved.
                            If BestLibrary IsNot Nothing AndAlso
                                    BestLibrary.Last() IsNot FieldStones_Lib.Last Then
                                RestoreLibrary(BestLibrary)
                            End If

                            If IsVertical And IsOverflow Then

                                ' RestoreLibrary empties the front, so it is rebuilt from stones with
                                ' nothing to their right.
                                If PlacedStonesInField.Count = 0 Then
                                    Call RemoveCoveredTiles()
                                End If

                                Commons1.ThisEditor().WriteMessage(StringTable.GetString17())

                                ' Passing True lets FillToEdge use equal pairs and keep neighbour
                                ' conflicts, marking them instead of refusing them.
                                If CloseRightEdge(True) > 0 Then Report &= StringTable.GetString18()

                            Else

                                Report &= StringTable.GetString19()

                            End If

                            ' The field is reported as unfinished even when the forced close
                            ' leaves no gap.
                            Return False

                        End If

                    Else

                        ' Each productive pass becomes a reset point, so OptimizeLayout can back
                        ' off pass by pass.
                        AddResetPoint(False)

                    End If

                    ' The progress percentage is LastX over MaxWidth; for example, LastX 240 in a
                    ' field 480 wide shows 50.
                    PBValue = LastX()
                    .Running(StringTable.GetString20() & PlacedTiles.Count.ToString & StringTable.GetString21(), CInt(PBValue / MaxWidth * 100))

                    If .CancelClicked Then Exit Do

                Loop

                .Close()

            End With
        End Using

        Return True

    End Function

    ''' <summary>
    ''' Makes a shallow copy of the library list. The stone objects are the ones still in use, so
    ''' later changes to their fields show in the copy as well.
    ''' </summary>
    Private Function LastState() As List(Of BribeVo.FlagStone)

        Dim Copy As New List(Of BribeVo.FlagStone)

        For Each Stone In FieldStones_Lib
            Copy.Add(Stone)
        Next

        Return Copy

    End Function

    ''' <summary>
    ''' Clears the front and every snapshot. AddResetPoint must run before RestoreSnapshot is used
    ''' again, because it reads SnapshotCounts.Last.
    ''' </summary>
    Private Sub RestoreLibrary(Saved As List(Of BribeVo.FlagStone))

        FieldStones_Lib.Clear()
        PlacedStonesInField.Clear()
        SnapshotFronts.Clear()
        SnapshotCounts.Clear()

        For Each Stone In Saved
            FieldStones_Lib.Add(Stone)
        Next

    End Sub

    ''' <summary>
    ''' Squares off the right side of a vertical layout by having FillToEdge replace each front
    ''' stone that falls short of RightEdge with one or two stones that end on the edge. Stones that
    ''' cannot be filled get ColorCode 3, and their gap is added to the result, rounded by CInt at
    ''' each step. For example, with RightEdge 480, a front stone ending at 450 that cannot be
    ''' filled adds 30.
    ''' </summary>
    Private Function CloseRightEdge(Optional Last As Boolean = False) As Integer

        Dim Missing As Integer = 0

        ' ColorCode 3 marks stones that failed in an earlier call; clearing it lets them be tried
        ' again.
        For Each Stone In PlacedStonesInField
            If Stone.ColorCode = 3 Then Stone.ColorCode = 0
        Next

        ' Each round takes the first front stone that is short of the edge and not marked 3. A
        ' stone FillToEdge cannot fill gets marked, so it is not taken again.
        Do
            Dim Candidate As BribeVo.FlagStone = Nothing

            For Each Stone In PlacedStonesInField
                If Stone.BotX <> RightEdge AndAlso Stone.ColorCode <> 3 Then
                    Candidate = Stone
                    Exit For
                End If
            Next

            If Candidate Is Nothing Then Exit Do

            If Not FillToEdge(Candidate, Last) Then
                Candidate.ColorCode = 3
                Missing = CInt(Missing + Math.Abs(RightEdge - Candidate.BotX))
            End If
        Loop

        Return Missing

    End Function

    ''' <summary>
    ''' Replaces Stone with one or two stones of its height that span exactly from its left edge to
    ''' RightEdge. A pair must differ in size unless AllowSame is set. With AllowSame, each
    ''' neighbour conflict is kept and only marked ColorCode 1.
    ''' </summary>
    Private Function FillToEdge(Stone As BribeVo.FlagStone, Optional AllowSame As Boolean = False) As Boolean

        ' Gap runs from the stone's left edge, so the stone is replaced whole rather than
        ' extended. With TopX 420 and RightEdge 480 the gap is 60, met by one type 60 wide or by
        ' two types of the same height whose widths add to 60, such as 24 and 36, tried in either
        ' order.
        Dim Gap As Double = RightEdge - Stone.TopX
        Dim Options As New List(Of Object)
        Dim LeftList, AboveList, BelowList, Neighbours As List(Of BribeVo.FlagStone)

        For Each W In StoneTypes
            If W.Height = Stone.Height Then
                If W.Width = Gap Then
                    Options.Add(New BribeVo.FlagStone() {W.Clone(Me)})
                ElseIf W.Width < Gap Then
                    For Each Y In StoneTypes
                        If Y.Height = Stone.Height Then
                            ' Without AllowSame, the two pieces of a pair must differ in Size.
                            If AllowSame OrElse Y.Size <> W.Size Then
                                If Y.Width < Gap AndAlso W.Width + Y.Width = Gap Then
                                    Options.Add(New BribeVo.FlagStone() {W.Clone(Me), Y.Clone(Me)})
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Next

        ' ShuffleList reorders only lists longer than three, so up to three options are tried in
        ' StoneTypes order.
        ShuffleList(Options)

        LeftList = Nothing
        AboveList = Nothing
        BelowList = Nothing
        CollectNeighbors(Stone, LeftList, AboveList, BelowList)

        ' Only stones above and below take part in the seam test. A pair whose joint lines up with
        ' the right edge of any such stone is refused, even with AllowSame.
        Neighbours = New List(Of BribeVo.FlagStone)
        Neighbours.AddRange(AboveList.ToArray)
        Neighbours.AddRange(BelowList.ToArray)

        For Each Combo As Object In Options

            Dim FirstStone As BribeVo.FlagStone = CType(Combo(0), BribeVo.FlagStone)
            FirstStone.TopX = Stone.TopX
            FirstStone.TopY = Stone.TopY

            Dim SecondStone As BribeVo.FlagStone
            ' Combo is an array of one or two stones. Indexing a one-stone array at 1 throws,
            ' which is read as a single-stone option.
            Try
                SecondStone = CType(Combo(1), BribeVo.FlagStone)
                SecondStone.TopX = FirstStone.BotX
                SecondStone.TopY = Stone.TopY
            Catch ex As Exception
                SecondStone = Nothing
            End Try

            FirstStone.Priority = Stone.Priority
            FirstStone.Group = Stone.Group

            If SecondStone IsNot Nothing Then
                ' The second piece continues the run of the stone it replaces. Reaching 4 earns
                ' the conflict mark, matching the limit of 3 that CheckLeftNeighbors enforces.
                SecondStone.Priority = Stone.Priority + 1
                SecondStone.Group = Stone.Group + 1
                If SecondStone.Priority >= 4 Or SecondStone.Group >= 4 Then
                    SecondStone.ColorCode = 1
                End If
            End If

            Dim Fits As Boolean = True

            If SecondStone IsNot Nothing Then
                For Each Neighbour In Neighbours
                    If Neighbour.BotX = FirstStone.BotX Then Fits = False
                Next
            End If

            If Fits Then

                Dim FirstNeighbour As BribeVo.FlagStone, LastNeighbour As BribeVo.FlagStone
                Dim RightStone As BribeVo.FlagStone = SecondStone
                If SecondStone Is Nothing Then RightStone = FirstStone

                If SecondStone IsNot Nothing Then
                    If AllowSame AndAlso SecondStone.Size = FirstStone.Size Then
                        SecondStone.ColorCode = 1
                    End If
                End If

                ' AboveList and BelowList are sorted by TopX, so First is checked against the new
                ' left edge and Last against the new right edge. A same-size stone sharing either
                ' edge is a conflict.
                If AboveList.Count > 0 Then
                    If Fits Then
                        FirstNeighbour = AboveList.First
                        If FirstNeighbour.TopX = FirstStone.TopX AndAlso FirstNeighbour.Size = FirstStone.Size Then
                            FirstStone.ColorCode = 1
                            Fits = False
                        End If
                        LastNeighbour = AboveList.Last
                        If LastNeighbour.BotX = RightStone.BotX AndAlso LastNeighbour.Size = RightStone.Size Then
                            RightStone.ColorCode = 1
                            Fits = False
                        End If
                    End If
                End If

                ' With AllowSame, a conflict only leaves the ColorCode 1 mark and the option stays
                ' usable; without it, the option is refused.
                If Not Fits Then
                    If AllowSame Then Fits = True
                End If

                If BelowList.Count > 0 Then
                    If Fits Then
                        FirstNeighbour = BelowList.First
                        If FirstNeighbour.TopX = FirstStone.TopX AndAlso FirstNeighbour.Size = FirstStone.Size Then
                            FirstStone.ColorCode = 1
                            Fits = False
                        End If
                        LastNeighbour = BelowList.Last
                        If LastNeighbour.BotX = RightStone.BotX AndAlso LastNeighbour.Size = RightStone.Size Then
                            Fits = False
                            RightStone.ColorCode = 1
                        End If
                    End If
                End If

                If Not Fits Then
                    If AllowSame Then Fits = True
                End If

                ' The left neighbour is compared only when exactly one stone lies to the left.
                If LeftList.Count = 1 Then
                    If Fits Then
                        FirstNeighbour = LeftList.First
                        If FirstNeighbour.Size = FirstStone.Size Then
                            Fits = False
                            FirstStone.ColorCode = 1
                        End If
                    End If
                End If

                If Not Fits Then
                    If AllowSame Then Fits = True
                End If

            End If

            If Fits Then

                ' The original stone object keeps its place in the library and the front and takes
                ' over FirstStone's data, so nothing else needs updating for a single piece.
                ' ColorCode 4 marks a filled stone unless it already carries the conflict mark 1.
                Stone.CopyFrom(FirstStone)
                Stone.ColorCode = FirstStone.ColorCode
                If Stone.ColorCode <> 1 Then Stone.ColorCode = 4

                If SecondStone IsNot Nothing Then
                    ' Unless marked, the second piece gets ColorCode 6. It is appended to the
                    ' library and takes the first piece's slot in the front, because it is now the
                    ' piece with nothing to its right.
                    If SecondStone.ColorCode <> 1 Then SecondStone.ColorCode = 6
                    SecondStone.TopX = Stone.BotX
                    SecondStone.TopY = Stone.TopY
                    FieldStones_Lib.Add(SecondStone)
                    ' Taking the index before removing the stone keeps the second piece at the
                    ' same position in the top-down front.
                    Dim Index As Integer = PlacedStonesInField.IndexOf(Stone)
                    PlacedStonesInField.Remove(Stone)
                    PlacedStonesInField.Insert(Index, SecondStone)
                End If

                Return True

            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Sorts every library stone except Stone into the above, below and left lists by its position
    ''' relative to Stone, ignoring stones in any other position. The whole library is scanned, not
    ''' only the front, so covered stones count as neighbours too.
    ''' </summary>
    Private Sub CollectNeighbors(Stone As BribeVo.FlagStone,
                                 ByRef LeftList As List(Of BribeVo.FlagStone),
                                 ByRef AboveList As List(Of BribeVo.FlagStone),
                                 ByRef BelowList As List(Of BribeVo.FlagStone))

        LeftList = New List(Of BribeVo.FlagStone)
        AboveList = New List(Of BribeVo.FlagStone)
        BelowList = New List(Of BribeVo.FlagStone)

        For Each Other In FieldStones_Lib

            If Other IsNot Stone Then

                Select Case Other.GetRelativePositionTo(Stone)

                    Case BribeVo.FlagStone.TileRelativePosition.Ver_TopLeft, BribeVo.FlagStone.TileRelativePosition.Ver_TopRight,
                        BribeVo.FlagStone.TileRelativePosition.VerTop, BribeVo.FlagStone.TileRelativePosition.Ver_TopFit

                        AboveList.Add(Other)

                    Case BribeVo.FlagStone.TileRelativePosition.Ver_BotLeft, BribeVo.FlagStone.TileRelativePosition.Ver_BotRight,
                        BribeVo.FlagStone.TileRelativePosition.VerBot, BribeVo.FlagStone.TileRelativePosition.Ver_BotFit

                        BelowList.Add(Other)

                    Case BribeVo.FlagStone.TileRelativePosition.HorzLeft, BribeVo.FlagStone.TileRelativePosition.Horz_BotLeft,
                        BribeVo.FlagStone.TileRelativePosition.Horz_TopLeft, BribeVo.FlagStone.TileRelativePosition.Horz_LeftFit

                        LeftList.Add(Other)

                End Select

            End If

        Next

        LeftList.Sort(New TopYComparer)
        ' Both lists are sorted by TopX ascending, so First is the leftmost stone. The left list
        ' is sorted by TopY descending.
        AboveList.Sort(New TopXComparer)
        BelowList.Sort(New TopXComparer)

    End Sub

    ''' <summary>
    ''' A snapshot is the library count plus a copy of the front. SnapshotCounts and SnapshotFronts are
    ''' parallel and must change together. The library is not copied, so restoring relies on stones
    ''' only ever being appended.
    ''' </summary>
    Private Sub AddResetPoint(Optional Initial As Boolean = False)

        ' The snapshot lists are created on first use, so the first call, from RandomAssignment,
        ' also sets them up.
        If SnapshotCounts Is Nothing Then
            SnapshotCounts = New List(Of Integer)
        End If

        If SnapshotFronts Is Nothing Then
            SnapshotFronts = New List(Of List(Of BribeVo.FlagStone))
        End If

        SnapshotCounts.Add(FieldStones_Lib.Count)

        ' The front is copied into a new list because later methods edit or replace
        ' PlacedStonesInField; the stones themselves are shared.
        Dim Restore As New List(Of BribeVo.FlagStone)
        For Each B As BribeVo.FlagStone In PlacedStonesInField
            Restore.Add(B)
        Next

        SnapshotFronts.Add(Restore)

        InsertCounter += 1

    End Sub

    ''' <summary>
    ''' Backtracks one snapshot at a time until about as many stones as the front holds, or at
    ''' random twice as many, are gone, the library is empty, or only the first snapshot remains.
    ''' </summary>
    Friend Sub OptimizeLayout()

        If PlacedStonesInField Is Nothing Then Exit Sub

        ' The target is the front's stone count times RndMul, and Next(1, 3) gives 1 or 2. With 8
        ' front stones and a library of 120, backtracking continues until at least 8 or 16 stones
        ' are gone.
        Dim CounterS As Integer = PlacedStonesInField.Count
        Dim CounterL As Integer = FieldStones_Lib.Count
        Dim CounterJ As Integer = 0
        Rnd1 = New Random
        Dim RndMul As Integer = Rnd1.Next(1, 3)

        CounterS = CounterS * RndMul

        Do
            ' Passing False makes each call drop the newest snapshot once the library already
            ' matches it, so every round steps back one snapshot.
            Call RestoreSnapshot(False)
            ' The loop stops with one snapshot left, which is the base laid down by
            ' RandomAssignment.
            If SnapshotFronts.Count <= 1 Then Exit Do

            CounterJ += 1

        Loop While FieldStones_Lib.Count <> 0 AndAlso CounterL - FieldStones_Lib.Count < CounterS

        Commons1.ThisEditor().WriteMessage(StringTable.GetString22() & CounterJ.ToString & StringTable.GetString23())

    End Sub

    ''' <summary>
    ''' Rolls the library and the front back to a snapshot. With First True, it only discards stones
    ''' added since the newest snapshot. With First False, when nothing was added since that
    ''' snapshot, it drops the snapshot and goes back to the one before; the last remaining snapshot
    ''' is never dropped. For example, with counts 10, 18 and 25, a library of 25 and First False,
    ''' the 25 is dropped, the library is cut to 18 stones, and the front comes from the second
    ''' snapshot.
    ''' </summary>
    Friend Sub RestoreSnapshot(Optional First As Boolean = True)

        ' An empty SnapshotCounts makes Last throw, so a snapshot must exist before this method is
        ' called.
        Dim LastSt As Integer = SnapshotCounts.Last

        If LastSt = FieldStones_Lib.Count Then
            If First OrElse SnapshotFronts.Count = 1 Then Exit Sub

            SnapshotCounts.RemoveAt(SnapshotCounts.Count - 1)
            SnapshotFronts.Remove(SnapshotFronts.Last)

            LastSt = SnapshotCounts.Last
        End If

        ' Removing at LastSt repeatedly trims the tail until the count equals the snapshot's.
        Do While FieldStones_Lib.Count > LastSt
            FieldStones_Lib.RemoveAt(LastSt)
        Loop

        ' A new list is built so that later edits to the front do not change the stored snapshot.
        PlacedStonesInField = New List(Of BribeVo.FlagStone)

        For Each StoneI In SnapshotFronts.Last
            PlacedStonesInField.Add(StoneI)
            ' A front stone missing from the library means the two lists got out of step; only a
            ' message is written.
            If Not FieldStones_Lib.Contains(StoneI) Then
                Commons1.ThisEditor().WriteMessage(StringTable.GetString24())
            End If
        Next

        ' RightEdge and IsOverflow are rebuilt from the restored front alone, because
        ' RecalcRightEdge only raises RightEdge.
        RightEdge = 0
        IsOverflow = False
        RecalcRightEdge()

    End Sub

    ''' <summary>
    ''' Raises RightEdge to the largest BotX in the front and refreshes the overflow flag. It never
    ''' lowers RightEdge, so callers that need a fresh value zero it first.
    ''' </summary>
    Private Sub RecalcRightEdge()

        For Each Stone In PlacedStonesInField
            If Stone.BotX > RightEdge Then RightEdge = Stone.BotX
        Next

        BorderCalc()

    End Sub

    ''' <summary>
    ''' Finds pockets: a stone whose right edge falls short of the one before it, then stones
    ''' sharing that edge, then a stone reaching further. Each pocket is filled with a stack by
    ''' FillPocket.
    ''' </summary>
    Private Function Border(Optional Mode As SearchMode = SearchMode.Default) As Boolean

        ' XI1 is the index of the stone just before a possible pocket. It starts at -1 because the
        ' loop increments it first.
        Dim XI1 As Integer = -1
        Dim FlagStone1 As BribeVo.FlagStone, FlagStone2a As BribeVo.FlagStone
        Dim FlagStone2 As BribeVo.FlagStone, NextStone As BribeVo.FlagStone
        Dim FoundStep As Boolean = False
        Dim AnyFailed As Boolean = False
        Dim AnyPlaced As Boolean = False

        Do
            XI1 = XI1 + 1

            ' A pocket needs the stone before it, at least one pocket stone and a later stone, so
            ' the scan stops when fewer than three stones remain from XI1 onward.
            If XI1 + 2 >= PlacedStonesInField.Count Then Exit Do

            FlagStone1 = PlacedStonesInField(XI1)
            FlagStone2 = PlacedStonesInField(XI1 + 1)

            If FlagStone2.BotX < FlagStone1.BotX Then

                Dim Local1 As New List(Of BribeVo.FlagStone)
                FlagStone2a = Nothing

                Local1.Add(FlagStone2)

                Dim i1 As Integer = XI1 + 1
                ' The run grows while stones share FlagStone2's BotX. A stone reaching further
                ' closes the pocket and becomes its right neighbour, while a shorter stone or the
                ' end of the front discards the run. For example, with BotX values 60, 36, 36 and
                ' 48, the two 36 stones form a pocket between neighbours 60 and 48.
                Do
                    i1 += 1
                    If i1 >= PlacedStonesInField.Count Then
                        Local1.Clear()
                        Exit Do
                    End If

                    NextStone = PlacedStonesInField(i1)

                    If NextStone.BotX <> FlagStone2.BotX Then
                        If NextStone.BotX < FlagStone2.BotX Then
                            Local1.Clear()
                        Else
                            FlagStone2a = NextStone
                        End If
                        Exit Do
                    End If

                    Local1.Add(NextStone)
                Loop

                If Local1.Count > 0 Then

                    FoundStep = True

                    ' Strict mode stops at the first pocket that cannot be filled. The other modes
                    ' keep scanning the front, which FillPocket may have changed.
                    If Not FillPocket(FlagStone1, Local1, FlagStone2a) Then
                        AnyFailed = True
                        If Mode = SearchMode.Strict Then Return False
                    Else
                        AnyPlaced = True
                    End If

                End If

            End If

        Loop

        ' In Default mode, pockets that were all refused count as none found, so the ends are
        ' tried instead.
        If FoundStep AndAlso Not AnyPlaced AndAlso Mode = SearchMode.Default Then
            FoundStep = False
        End If

        If Not FoundStep Then
            If Not FillEnds(False) Then
                AnyFailed = True
            Else
                AnyPlaced = True
            End If
        End If

        ' In Default mode, the result says whether anything was placed; in the other modes, it
        ' says whether anything failed.
        If Mode = SearchMode.Default Then
            Return AnyPlaced
        Else
            Return AnyFailed
        End If

    End Function

    ''' <summary>
    ''' Lists every ordered stack of one to four tile types whose RealHeight total equals Height,
    ''' or, with AllowOver, also exceeds it. Pairs, triples and quadruples are built from all
    ''' fitting types, so 12 over 18 and 18 over 12 are separate options for a height of 30. Results
    ''' are cached per height and mode, and a cached list is returned as the same object.
    ''' </summary>
    Private Sub CollectStacks(ByRef Options As List(Of Object), ByVal Height As Double, ByVal AllowOver As Boolean)

        If AllowOver Then
            If ComboCacheOver.ContainsKey(Height) Then
                Options = ComboCacheOver(Height)
                Exit Sub
            End If
        ElseIf ComboCache.ContainsKey(Height) Then
            Options = ComboCache(Height)
            Exit Sub
        End If

        Dim Fitting As New List(Of BribeVo.FlagStone)
        Dim Sum As Double
        Dim Index As Integer
        Dim Shuffled As List(Of Object)

        ' Only types whose RealHeight is within the pocket height take part.
        For Each Stone In StoneTypes
            If Stone.RealHeight <= Height Then Fitting.Add(Stone)
        Next

        ' When no type fits, Options is left as passed and nothing is cached, so the same height
        ' is searched again next time.
        If Fitting.Count <> 0 Then

            For Each S1 In Fitting
                If S1.RealHeight = Height Or (S1.Height > Height AndAlso AllowOver) Then
                    Options.Add(New BribeVo.FlagStone() {S1})
                ElseIf S1.RealHeight < Height Then
                    For Each S2 In Fitting
                        Sum = S1.RealHeight + S2.RealHeight
                        If Sum = Height Or (Sum > Height AndAlso AllowOver) Then
                            Options.Add(New BribeVo.FlagStone() {S1, S2})
                        ElseIf Sum < Height Then
                            For Each S3 In Fitting
                                Sum = S1.RealHeight + S2.RealHeight + S3.RealHeight
                                If Sum = Height Or (Sum > Height AndAlso AllowOver) Then
                                    Options.Add(New BribeVo.FlagStone() {S1, S2, S3})
                                ElseIf Sum < Height Then
                                    For Each S4 In Fitting
                                        Sum = S1.RealHeight + S2.RealHeight + S3.RealHeight + S4.RealHeight
                                        If Sum = Height Or (Sum > Height AndAlso AllowOver) Then
                                            Options.Add(New BribeVo.FlagStone() {S1, S2, S3, S4})
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            Shuffled = New List(Of Object)

            ' This uses the same random draw as ShuffleList, so lists of three or fewer keep their
            ' build order.
            If Options.Count > 3 Then
                Do
                    Index = Rnd1.Next(0, Options.Count)
                    Shuffled.Add(Options(Index))
                    Options.RemoveAt(Index)
                Loop While Options.Count <> 0
                Options = Shuffled
            End If

            If AllowOver Then
                ComboCacheOver.Add(Height, Options)
                Exit Sub
            End If

            ComboCache.Add(Height, Options)

        End If

    End Sub

    ''' <summary>
    ''' Randomly permutes the options by drawing a random remaining element each time, and Rnd1 must
    ''' already be set. Lists of three or fewer are left as they are.
    ''' </summary>
    Private Sub ShuffleList(ByRef NewOptions As List(Of Object))

        Dim Index As Integer
        Dim Shuffled As New List(Of Object)

        If NewOptions.Count > 3 Then
            Do
                Index = Rnd1.Next(0, NewOptions.Count)
                Shuffled.Add(NewOptions(Index))
                NewOptions.RemoveAt(Index)
            Loop While NewOptions.Count <> 0
            NewOptions = Shuffled
        End If

    End Sub

    ''' <summary>
    ''' Counts library stones carrying ColorCode 1, the mark that FillToEdge and FillPocket put on
    ''' stones placed despite a neighbour conflict.
    ''' </summary>
    Public Function CountMarked() As Integer

        Dim FlStones As Integer = 0

        For Each I In FieldStones_Lib

            If I.ColorCode = 1 Then

                FlStones += 1

            End If

        Next

        Return FlStones

    End Function

    ''' <summary>
    ''' Fills the space to the right of a pocket, which is a top-down run of front stones with equal
    ''' BotX, with one stack of new stones matching the run's height. A Nothing left neighbour means
    ''' the pocket is at the top end, and a Nothing right neighbour means the bottom end. On success
    ''' the pocket stones leave the front, which is re-sorted and snapshotted; a failed option is
    ''' rolled back to the last snapshot.
    ''' </summary>
    Private Function FillPocket(LeftNeighbor As BribeVo.FlagStone,
                                 CandidateOptionsX As List(Of BribeVo.FlagStone),
                                 RightNeighbor As BribeVo.FlagStone) As Boolean

        Dim AllowOver As Boolean
        ' The height runs from the first stone's top to the last stone's bottom. With TopY 100 and
        ' BotY 64, the stack must cover 36.
        Dim StackHeight As Double = Math.Abs(-CandidateOptionsX.Last.BotY + CandidateOptionsX.First.TopY)

        ' Stacks taller than the pocket are allowed only in horizontal mode at an open end.
        If Not IsVertical AndAlso (LeftNeighbor Is Nothing Or RightNeighbor Is Nothing) Then AllowOver = True

        Dim ListW As New List(Of Object)
        CollectStacks(ListW, StackHeight, AllowOver)

        If ListW.Count = 0 Then Return False

        Dim I9 As Integer
        Dim StoneX1 As Double = CandidateOptionsX.First.BotX

        ' The comparer's widths are shared statics, set here for this call to how far each
        ' neighbour reaches beyond the pocket. With pocket BotX 36 and left neighbour BotX 60,
        ' PrimaryWidth is 24, so stacks whose top stone is 24 wide sort first.
        WidthRankComparer.PrimaryWidth = 0
        WidthRankComparer.SecondaryWidth = 0

        If LeftNeighbor IsNot Nothing OrElse RightNeighbor IsNot Nothing Then

            If LeftNeighbor IsNot Nothing Then WidthRankComparer.PrimaryWidth = LeftNeighbor.BotX - StoneX1
            If RightNeighbor IsNot Nothing Then WidthRankComparer.SecondaryWidth = RightNeighbor.BotX - StoneX1

            ListW.Sort(New WidthRankComparer)

        End If

        Dim TypeX As Double

        ' StoneComps keeps the option order for the second series.
        Dim StoneComps As New List(Of Object)
        Dim LayerSolution As List(Of Integer)
        Dim MatchingStones As Boolean
        Dim ListSolution As Boolean

        For Each StuffX In ListW
            StoneComps.Add(StuffX)
        Next

        LayerSolution = New List(Of Integer)
        MatchingStones = False

        ' The first series places stones under every neighbour rule. The second series goes over
        ' the same options again, letting a stone that fails those rules in through TryPlace with
        ' the checks skipped and giving it the conflict mark 1.
        For SeriesN = 1 To 2

            If SeriesN = 2 Then
                MatchingStones = True
                ListW = StoneComps
                Commons1.ThisEditor().WriteMessage(StringTable.GetString25() & ListW.Count.ToString & StringTable.GetString26())
                Commons1.ThisEditor().WriteMessage(StringTable.GetString27())
            End If

            ListSolution = False

            For I9 = 0 To ListW.Count - 1

                ' Reaching an option that the first series dropped for lining up with a pocket
                ' edge ends the second series, which then fails.
                If SeriesN = 2 AndAlso LayerSolution.Contains(I9) Then LayerSolution.Remove(I9) : Exit For

                Dim StoneZ As BribeVo.FlagStone() = CType(ListW(I9), BribeVo.FlagStone())

                ' A top-end stack is built upward from the right neighbour's top, with each
                ' stone's TopY set to the previous top plus its RealHeight. Any other stack is
                ' built downward from the pocket's top, with each stone starting at the previous
                ' BotY. Built downward from 100 with heights 12 and 24, the tops are 100 and 88.
                If LeftNeighbor Is Nothing AndAlso RightNeighbor IsNot Nothing Then
                    TypeX = RightNeighbor.TopY
                Else
                    TypeX = CandidateOptionsX.First.TopY
                End If

                ListSolution = True

                Dim fnStone As BribeVo.FlagStone = Nothing

                For Each Stone In StoneZ

                    fnStone = Stone.Clone(Me)
                    fnStone.TopX = StoneX1

                    If LeftNeighbor Is Nothing AndAlso RightNeighbor IsNot Nothing Then
                        fnStone.TopY = TypeX + fnStone.RealHeight
                        TypeX = fnStone.TopY
                    Else
                        fnStone.TopY = TypeX
                        TypeX = fnStone.BotY
                    End If

                    Try

                        Dim RecheckTrigger As Boolean = False

                        If Not TryPlace(fnStone, CandidateOptionsX, False, RecheckTrigger) Then

                            ' A refusal from the pocket-edge check records this option for the
                            ' second series and abandons it.
                            If RecheckTrigger Then
                                LayerSolution.Add(I9)
                                ListSolution = False
                                Exit For
                            End If

                            Dim Retry As Boolean = False

                            If MatchingStones And TryPlace(fnStone, CandidateOptionsX, MatchingStones, Retry) Then
                                fnStone.ColorCode = 1
                            Else
                                ListSolution = False
                                Exit For
                            End If

                        End If

                    Catch ex As Exception

                    End Try

                    ' Top-end stones go to the start of the front and the rest to its end;
                    ' SortByTop restores the order afterwards.
                    If LeftNeighbor Is Nothing Then
                        PlacedStonesInField.Insert(0, fnStone)
                    Else
                        PlacedStonesInField.Add(fnStone)
                    End If

                Next

                If ListSolution Then Exit For

                ' The partial stack is undone before the next option is tried.
                Call RestoreSnapshot(True)

                ' When the first series runs out, the second begins; when the second runs out, the
                ' pocket fails.
                If I9 = ListW.Count - 1 Then

                    If SeriesN = 1 Then

                        Exit For

                    End If

                    Commons1.ThisEditor().WriteMessage(StringTable.GetString28())
                    Return False

                End If

            Next

            If ListSolution Then Exit For

        Next

        If Not ListSolution Then
            Commons1.ThisEditor().WriteMessage(StringTable.GetString28())
            Return False
        End If

        ' The new stack now lies to the right of the pocket stones, so they leave the front.
        For Each B In CandidateOptionsX
            PlacedStonesInField.Remove(B)
        Next

        SortByTop()
        AddResetPoint(False)

        Return True

    End Function

    ''' <summary>
    ''' Overflow applies only to vertical layouts, and once set it stays set until RestoreSnapshot
    ''' clears it.
    ''' </summary>
    Private Sub BorderCalc()

        If IsVertical And Not IsOverflow AndAlso RightEdge > MaxWidth Then IsOverflow = True

    End Sub

    ''' <summary>
    ''' Fills the two open ends of the front, which Border's pocket search cannot reach because they
    ''' lack a neighbour on one side. The first scan walks down from the top while right edges do
    ''' not shrink, and the second walks up from the bottom. Each scan passes its run to FillPocket
    ''' with the one neighbour it has. Runs lying wholly above the top line or, in horizontal mode,
    ''' below the bottom line are set aside and removed from the front at the end.
    ''' </summary>
    Private Function FillEnds(Optional ByVal Direction As Boolean = False) As Boolean

        Dim Result As Boolean
        Dim FlagStone1 As BribeVo.FlagStone, FlagStone2 As BribeVo.FlagStone
        Dim ListW As New List(Of BribeVo.FlagStone)
        Dim FirstResult As Boolean
        Dim Skipped As New List(Of BribeVo.FlagStone)

        ' With fewer than two stones in the front, the upper bound is below 0 and the first scan
        ' does nothing.
        Dim COver As Integer = PlacedStonesInField.Count - 2

        For iP = 0 To COver

            FlagStone1 = PlacedStonesInField(iP)
            FlagStone2 = PlacedStonesInField(iP + 1)

            If FlagStone2.BotX < FlagStone1.BotX Then Exit For

            ListW.Add(FlagStone1)

            ' If the run reaches the last stone with one shared right edge, it is filled as a
            ' single pocket with no neighbours and the method returns at once.
            If FlagStone2.BotX = FlagStone1.BotX Then

                If FlagStone2 IsNot PlacedStonesInField.Last Then Continue For

                Commons1.ThisEditor().WriteMessage(StringTable.GetString29())
                ListW.Add(FlagStone2)
                Result = FillPocket(Nothing, ListW, Nothing)
                Return Result

            End If

            ' A run reaching below the field's top line, taken as the top of the first placed
            ' stone, is filled with the stone that reaches further as its right neighbour.
            If FlagStone1.BotY < PlacedTiles.First.TopY Then
                Result = FillPocket(Nothing, ListW, FlagStone2)
                Exit For
            End If

            For Each B In ListW
                Skipped.Add(B)
            Next

            ListW.Clear()

        Next

        If Result Then SortByTop()

        ListW.Clear()

        FirstResult = Result
        Result = False

        For iP = PlacedStonesInField.Count - 1 To 1 Step -1

            FlagStone1 = PlacedStonesInField(iP)
            FlagStone2 = PlacedStonesInField(iP - 1)

            If FlagStone2.BotX < FlagStone1.BotX Then Exit For

            ListW.Add(FlagStone1)

            If FlagStone2.BotX <> FlagStone1.BotX Then

                ' A bottom run is filled when its top lies above the field's bottom line, which is
                ' MaxHeight under the top line; vertical layouts fill it regardless.
                If IsVertical OrElse FlagStone1.TopY > PlacedTiles.First.TopY - MaxHeight Then
                    ' Reversed to top-down order, which FillPocket expects.
                    ListW.Reverse()
                    Result = FillPocket(FlagStone2, ListW, Nothing)
                    Exit For
                End If

                For Each B In ListW
                    Skipped.Add(B)
                Next

                ListW.Clear()

            End If

        Next

        If Result Then SortByTop()

        ' Runs set aside as lying outside the field leave the front.
        For Each B In Skipped
            PlacedStonesInField.Remove(B)
        Next

        ' Success at either end counts as success.
        Return Result Or FirstResult

    End Function

    ''' <summary>
    ''' Admits a new stone to the library once it passes the placement rules. RecheckTrigger comes
    ''' back True only when the pocket-edge check refused the stone. Callers add accepted stones to
    ''' the front themselves.
    ''' </summary>
    Friend Function TryPlace(FlagStone1 As BribeVo.FlagStone,
                             Optional ByVal Local1 As List(Of BribeVo.FlagStone) = Nothing,
                             Optional OverFlowCB As Boolean = False,
                             Optional ByRef RecheckTrigger As Boolean = False) As Boolean

        Dim TopStone As BribeVo.FlagStone = Nothing
        Dim BotStone As BribeVo.FlagStone = Nothing
        ' Local1 is the pocket beside the stone. A stone is refused when its bottom meets the
        ' bottom of a pocket stone other than the last, or its top meets the top of one other than
        ' the first. For pocket tops 100 and 88 with bottoms 88 and 64, a stone from 100 to 76
        ' passes and a stone from 100 to 88 is refused.
        RecheckTrigger = True

        If Local1 IsNot Nothing Then
            For Each CS In Local1
                If FlagStone1.BotY = CS.BotY Then
                    If CS Is Local1.Last Then
                        Continue For
                    Else
                        Return False
                    End If
                ElseIf FlagStone1.TopY = CS.TopY Then
                    If CS IsNot Local1.First Then Return False
                End If
            Next
        End If

        RecheckTrigger = False

        If IsOverflow AndAlso FlagStone1.BotX > RightEdge Then
            Return False
        End If

        ' OverFlowCB True skips all neighbour rules; FillPocket's second series and
        ' AdjustLastStone's fallback rely on this.
        If OverFlowCB = False Then

            If CheckVerticalNeighbors(FlagStone1, TopStone, BotStone) = False Then Return False

            ' In vertical mode, the column's top stone must differ in size from the first pocket
            ' stone, and a stone ending on ColumnBottom must differ from the last one. Any other
            ' stone goes through CheckLeftNeighbors.
            If IsVertical AndAlso TopStone Is Nothing Then
                If Local1 IsNot Nothing AndAlso Local1(0).Size = FlagStone1.Size Then Return False
            ElseIf IsVertical AndAlso FlagStone1.BotY = ColumnBottom Then
                If Local1 IsNot Nothing AndAlso Local1.Last.Size = FlagStone1.Size Then Return False
            ElseIf CheckLeftNeighbors(FlagStone1, Local1, TopStone, BotStone) = False Then
                Return False
            End If

        End If

        ' Ordinal records the stone's index in the library.
        FlagStone1.Ordinal = FieldStones_Lib.Count

        FieldStones_Lib.Add(FlagStone1)

        ' Every accepted stone may raise RightEdge and so switch on overflow.
        If FlagStone1.BotX > RightEdge Then RightEdge = FlagStone1.BotX

        Call BorderCalc()

        Return True

    End Function

    ''' <summary>
    ''' Checks the stones above and below in the front. Top and Bot return any stone above or below,
    ''' including a direct stack, while the offset ones are kept separately for the staircase tests.
    ''' When several stones match, the one latest in the front wins, and with no offset neighbour
    ''' the stone passes.
    ''' </summary>
    Private Function CheckVerticalNeighbors(FlagStone1 As BribeVo.FlagStone,
                                  Optional ByRef Top As BribeVo.FlagStone = Nothing,
                                  Optional ByRef Bot As BribeVo.FlagStone = Nothing) As Boolean

        Dim Action1 As BribeVo.FlagStone.TileRelativePosition
        Dim Action2 As BribeVo.FlagStone.TileRelativePosition

        Dim Top1 As BribeVo.FlagStone
        Dim Bot1 As BribeVo.FlagStone
        Dim N1 As Integer = -1
        Dim N2 As Integer = -1
        Dim Index As Integer = 0

        Top1 = Nothing
        Bot1 = Nothing
        Top = Nothing
        Bot = Nothing

        For Each I_FieldStone In PlacedStonesInField

            Dim Position As BribeVo.FlagStone.TileRelativePosition = I_FieldStone.GetRelativePositionTo(FlagStone1)

            Select Case Position

                Case BribeVo.FlagStone.TileRelativePosition.Ver_TopLeft, BribeVo.FlagStone.TileRelativePosition.Ver_TopRight, BribeVo.FlagStone.TileRelativePosition.Ver_TopFit

                    Top1 = I_FieldStone
                    Top = I_FieldStone
                    N1 = Index
                    Action1 = Position

                Case BribeVo.FlagStone.TileRelativePosition.Ver_BotLeft, BribeVo.FlagStone.TileRelativePosition.Ver_BotRight, BribeVo.FlagStone.TileRelativePosition.Ver_BotFit

                    Bot1 = I_FieldStone
                    Bot = I_FieldStone
                    N2 = Index
                    Action2 = Position

                Case BribeVo.FlagStone.TileRelativePosition.VerTop

                    Top = I_FieldStone

                Case BribeVo.FlagStone.TileRelativePosition.VerBot

                    Bot = I_FieldStone

            End Select

            Index += 1
        Next

        If N1 = -1 And N2 = -1 Then Return True

        If Top1 IsNot Nothing Then
            ' A staircase of five is refused, whether found by searching up the front from the
            ' stone above (step -1) or down from the stone below (step +1). A same-size neighbour
            ' sharing an edge is refused too.
            If Not NoStaircaseAlong(FlagStone1, N1, -1) Then Return False
            If SameSizeAligned(FlagStone1, Top1) Then Return False
        End If

        If Bot1 IsNot Nothing Then
            If Not NoStaircaseAlong(FlagStone1, N2, 1) Then Return False
            If SameSizeAligned(FlagStone1, Bot1) Then Return False
        End If

        ' When offset neighbours lie on both sides in opposite directions, or either one fits, the
        ' stone sits mid-chain. Windows of five are then tested with the stone in the second,
        ' third and fourth place.
        If Top1 IsNot Nothing AndAlso Bot1 IsNot Nothing AndAlso
            (CInt(Action2) = -CInt(Action1) Or Action1 = BribeVo.FlagStone.TileRelativePosition.Ver_TopFit Or Action2 = BribeVo.FlagStone.TileRelativePosition.Ver_BotFit) Then

            Dim I6 As BribeVo.FlagStone = Nothing
            Dim I7 As BribeVo.FlagStone = Nothing
            Dim I8 As BribeVo.FlagStone = Nothing
            Dim I9 As BribeVo.FlagStone = Nothing

            ' An index before the start or past the end throws, which leaves that stone Nothing
            ' and skips the windows that need it.
            Try

                I6 = PlacedStonesInField.Item(N1 - 1)

                Try

                    I7 = PlacedStonesInField.Item(N1 - 2)

                Catch

                End Try

            Catch

            End Try

            Try

                I8 = PlacedStonesInField.Item(N2 + 1)

                Try

                    I9 = PlacedStonesInField.Item(N2 + 2)

                Catch

                End Try

            Catch

            End Try

            If I9 IsNot Nothing AndAlso IsStaircase(Top1, FlagStone1, Bot1, I8, I9) Then
                Return False
            End If

            If I8 IsNot Nothing AndAlso I6 IsNot Nothing AndAlso IsStaircase(I6, Top1, FlagStone1, Bot1, I8) Then
                Return False
            End If

            If I7 IsNot Nothing AndAlso IsStaircase(I7, I6, Top1, FlagStone1, Bot1) Then
                Return False
            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns True when both stones have the same Size and share their left edge or their right
    ''' edge.
    ''' </summary>
    Private Function SameSizeAligned(ByVal R1 As BribeVo.FlagStone, ByVal R2 As BribeVo.FlagStone) As Boolean

        If (R1.TopX = R2.TopX OrElse R1.BotX = R2.BotX) AndAlso
          R2.Size = R1.Size Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Tests R1 with four front stones taken from index iM, stepping by Multi. With iM 5 and Multi
    ''' -1 these are indices 5, 4, 3 and 2. If the front lacks them, the lookup throws and the
    ''' answer is True, meaning no staircase.
    ''' </summary>
    Private Function NoStaircaseAlong(ByVal R1 As BribeVo.FlagStone, ByVal iM As Integer, ByVal Multi As Integer) As Boolean

        Try

            Dim R0 As BribeVo.FlagStone = PlacedStonesInField.Item(iM)
            Dim R3_ As BribeVo.FlagStone = PlacedStonesInField.Item(iM + Multi)
            Dim R4_ As BribeVo.FlagStone = PlacedStonesInField.Item(iM + Multi * 2)
            Dim R5_ As BribeVo.FlagStone = PlacedStonesInField.Item(iM + Multi * 3)
            Return Not IsStaircase(R1, R0, R3_, R4_, R5_)

        Catch

        End Try

        Return True

    End Function

    ''' <summary>
    ''' True when the stones form a staircase, meaning every step between neighbours is the same
    ''' diagonal position. A direct stack (VerTop or VerBot) breaks the chain, and steps whose value
    ''' is Ver_TopFit or Ver_BotFit match any direction.
    ''' </summary>
    Private Function IsStaircase(ParamArray Stones() As BribeVo.FlagStone) As Boolean

        Dim ListW As New List(Of BribeVo.FlagStone.TileRelativePosition)

        Dim LastStone As BribeVo.FlagStone = Nothing

        For Each B As BribeVo.FlagStone In Stones

            If LastStone IsNot Nothing Then
                Dim BB As BribeVo.FlagStone.TileRelativePosition = LastStone.GetRelativePositionTo(B)
                If BB = BribeVo.FlagStone.TileRelativePosition.VerBot Or
                    BB = BribeVo.FlagStone.TileRelativePosition.VerTop Then Return False

                ListW.Add(BB)
            End If

            LastStone = B

        Next

        ' A vertical chain starting at x 0 is judged only against rightward steps, and an
        ' overflowing chain starting on RightEdge only against leftward ones. All other chains are
        ' judged against all four diagonals.
        Dim Test As BribeVo.FlagStone.TileRelativePosition()

        If Stones(0).TopX = 0 AndAlso IsVertical Then
            Test = {BribeVo.FlagStone.TileRelativePosition.Ver_TopRight, BribeVo.FlagStone.TileRelativePosition.Ver_BotRight}
        ElseIf IsOverflow And Stones(0).BotX = RightEdge Then
            Test = {BribeVo.FlagStone.TileRelativePosition.Ver_TopLeft, BribeVo.FlagStone.TileRelativePosition.Ver_BotLeft}
        Else
            Test = {BribeVo.FlagStone.TileRelativePosition.Ver_TopLeft, BribeVo.FlagStone.TileRelativePosition.Ver_TopRight,
                    BribeVo.FlagStone.TileRelativePosition.Ver_BotLeft, BribeVo.FlagStone.TileRelativePosition.Ver_BotRight}
        End If

        For Each B As BribeVo.FlagStone.TileRelativePosition In Test
            Dim OK As Boolean = True

            For Each V As BribeVo.FlagStone.TileRelativePosition In ListW
                ' Every non-fit step must equal the same direction B, so a chain made only of fit
                ' steps counts as a staircase.
                If Math.Abs(CInt(V)) <> BribeVo.FlagStone.TileRelativePosition.Ver_TopFit And V <> B Then OK = False : Exit For
            Next
            If OK Then Return True
        Next

        Return False

    End Function

    ''' <summary>
    ''' Counts how long a run the stone extends from the pocket on its left. Group follows stones in
    ''' Horz_TopLeft position and Priority follows those in Horz_BotLeft. Horz_LeftFit sets both
    ''' counts from that stone and ends the scan, refusing a same-size match. A count above 3
    ''' refuses the stone, so a left-fit neighbour with Priority 3 gives 4 and blocks it.
    ''' </summary>
    Private Function CheckLeftNeighbors(ByVal FlagStone1 As BribeVo.FlagStone,
                                  ByVal Local1 As List(Of BribeVo.FlagStone),
                                  ByVal FlagStone2 As BribeVo.FlagStone,
                                  ByVal FlagStone2a As BribeVo.FlagStone) As Boolean

        ' Both counts restart at 0 on each call, so a stone's earlier values do not carry over.
        FlagStone1.Priority = 0
        FlagStone1.Group = 0

        If Local1 IsNot Nothing Then

            For Each C In Local1
                Dim AC1 As BribeVo.FlagStone.TileRelativePosition = C.GetRelativePositionTo(FlagStone1)
                If AC1 = BribeVo.FlagStone.TileRelativePosition.Horz_LeftFit Then
                    FlagStone1.Priority = C.Priority + 1
                    FlagStone1.Group = C.Group + 1

                    If C.Size = FlagStone1.Size Then
                        Return False
                    Else
                        Exit For
                    End If

                ElseIf AC1 = BribeVo.FlagStone.TileRelativePosition.Horz_TopLeft Then
                    FlagStone1.Group = C.Group + 1
                ElseIf AC1 = BribeVo.FlagStone.TileRelativePosition.Horz_BotLeft Then
                    FlagStone1.Priority = C.Priority + 1
                End If
            Next

        End If

        If FlagStone1.Group > 3 Then
            Return False
        ElseIf FlagStone1.Priority > 3 Then
            Return False
        End If

        Return True

    End Function

    Private Function CollectLeftNeighbors(ByVal Stone As BribeVo.FlagStone) As List(Of BribeVo.FlagStone)

        Dim ListW As New List(Of BribeVo.FlagStone)

        Dim IndexPlaced As Integer = FieldStones_Lib.Count

        Do
            IndexPlaced = IndexPlaced - 1

            If IndexPlaced < 0 Then Exit Do

            Dim CurrentStone As BribeVo.FlagStone = FieldStones_Lib(IndexPlaced)

            Select Case CurrentStone.GetRelativePositionTo(Stone)

                Case BribeVo.FlagStone.TileRelativePosition.HorzLeft, BribeVo.FlagStone.TileRelativePosition.Horz_TopLeft, BribeVo.FlagStone.TileRelativePosition.Horz_BotLeft

                    ListW.Add(CurrentStone)

            End Select

        Loop

        Return Nothing

    End Function

    ''' <summary>
    ''' Builds the default tile set once. Each pair is read as height then width and becomes a stone
    ''' of type set 0.
    ''' </summary>
    Private Shared Sub DefineBasicPieces()

        _standardTiles = New List(Of BribeVo.FlagStone)

        Dim Sizes As Integer(,) =
            {{12, 12}, {12, 18}, {12, 24}, {12, 30}, {12, 36}, {18, 18}, {18, 24}, {18, 30}, {18, 36}, {24, 24}, {24, 30}, {24, 36}}

        Dim H1 As Integer
        Dim W1 As Integer

        For Row = 0 To Sizes.GetLength(0) - 1

            H1 = Sizes(Row, 0)

            W1 = Sizes(Row, 1)

            Dim Tile As New BribeVo.FlagStone(W1, H1, 0, Nothing)
            _standardTiles.Add(Tile)

        Next

    End Sub

    ''' <summary>
    ''' Returns a read-only wrapper over the shared list, building the list on first access.
    ''' </summary>
    Public Shared ReadOnly Property StandardTiles As ReadOnlyCollection(Of BribeVo.FlagStone)
        Get
            If _standardTiles Is Nothing Then DefineBasicPieces()
            Return _standardTiles.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Sorts the caller's list in place by width, then by height, both ascending.
    ''' </summary>
    Public Shared Sub SortByDimensions(ByVal listA As List(Of BribeVo.FlagStone))

        listA.Sort(New DimensionComparer)

    End Sub

    ''' <summary>
    ''' Returns a live read-only view of the library. FillEnds and RandomAssignment use its first
    ''' stone as the field's top reference.
    ''' </summary>
    Public ReadOnly Property PlacedTiles As ReadOnlyCollection(Of BribeVo.FlagStone)
        Get
            Return FieldStones_Lib.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Wraps whichever front list is current at the time of the call; methods that replace the list
    ''' leave an older view on the old list.
    ''' </summary>
    Public ReadOnly Property WorkingTiles As ReadOnlyCollection(Of BribeVo.FlagStone)
        Get
            Return PlacedStonesInField.AsReadOnly
        End Get
    End Property

    Public ReadOnly Property TypeSetId As Integer
        Get
            Return StoneTypes(0).TypeSet
        End Get
    End Property

    ''' <summary>
    ''' Sets up a layout for the given field size. The type list passed in is used itself rather
    ''' than copied, so it gets sorted and receives the turned copies.
    ''' </summary>
    Public Sub New(ByVal Width As Double, ByVal Height As Double, Optional ByVal FlagStoneList As List(Of BribeVo.FlagStone) = Nothing, Optional ByVal Vertical As Boolean = False)

        If _standardTiles Is Nothing Then DefineBasicPieces()

        FieldWidth = Width
        FieldHeight = Height
        StoneTypes = FlagStoneList
        IsVertical = Vertical

        If StoneTypes Is Nothing Then
            StoneTypes = New List(Of BribeVo.FlagStone)
            For Each B As BribeVo.FlagStone In StandardTiles
                StoneTypes.Add(B)
            Next
        End If

        SortByDimensions(StoneTypes)

        ' These widths are shared by every layout. Constructing another layout replaces the widths
        ' this one ranks against in FillPocket.
        WidthRankComparer.CommonWidths.Clear()

        For Each B As BribeVo.FlagStone In StoneTypes

            If Not WidthRankComparer.CommonWidths.Contains(B.Width) Then
                WidthRankComparer.CommonWidths.Add(B.Width)
            End If

        Next

        ' The key is computed and cached now, before the turned copies are added, so it covers
        ' only the types as given.
        Call ComputeKey()

        Dim Rotated As New List(Of BribeVo.FlagStone)

        ' Each non-square type gains a turned copy with width and height swapped, keeping the same
        ' type set and origin.
        For Each FS As BribeVo.FlagStone In StoneTypes

            If FS.Width <> FS.Height Then

                Dim Turned As New BribeVo.FlagStone(FS.Height, FS.Width, FS.TypeSet, Nothing)
                Turned._origin = FS._origin
                Rotated.Add(Turned)

            End If

        Next

        For Each FS As BribeVo.FlagStone In Rotated

            StoneTypes.Add(FS)

        Next

    End Sub

    Public Sub ScaleAll()

        For Each B As BribeVo.FlagStone In FieldStones_Lib

            B.Scale12()

        Next

    End Sub

    ''' <summary>
    ''' Runs the full generation: a size check, the first column and the fill, then registration in
    ''' Fields. SizeClass scales the field area, so a 480 by 1200 field gives 576000 / 576 / 1000 *
    ''' 6 = 6, which asks for confirmation. Above 30 the run is refused outright.
    ''' </summary>
    Public Sub Generate(ByRef Cancelled As Boolean)

        Dim SizeClass As Integer = CInt(FieldHeight * FieldWidth / 24 / 24 / 1000 * 6)

        If SizeClass > 30 Then

            System.Windows.Forms.MessageBox.Show(StringTable.GetString31(), My.Application.Info.ProductName, System.Windows.Forms.MessageBoxButtons.OK)
            Cancelled = True
            Return

        End If

        If SizeClass > 3 AndAlso
            System.Windows.Forms.MessageBox.Show(StringTable.GetString32() & SizeClass.ToString & StringTable.GetString33(), My.Application.Info.ProductName, System.Windows.Forms.MessageBoxButtons.OKCancel) = System.Windows.Forms.DialogResult.Cancel Then

            Cancelled = True
            Return

        End If

        FindMatch()

        ' Exceptions from the column or the fill, including the one RandomAssignment throws after
        ' 100 failed placements, are shown to the user, and the layout is still registered.
        Try
            Call RandomAssignment()
            FillField()

        Catch ex As Exception
            BribeVo.md_Commands.MessageBoxShow(StringTable.GetString34() & ex.Message)
        End Try

        ' Any earlier layout under the same key is replaced by this one.
        If Fields.ContainsKey(ComputeKey()) Then Fields.Remove(ComputeKey())
        Fields.Add(ComputeKey(), Me)

    End Sub

    Public Sub Reset()

    End Sub

    ''' <summary>
    ''' Builds the key from the type set id and each type's height and width, joined with fixed
    ''' separators; once built, it is returned unchanged.
    ''' </summary>
    Public Function ComputeKey() As String

        If CachedKey <> StringTable.GetString30() Then Return CachedKey
        CachedKey = TypeSetId.ToString

        For Each B As BribeVo.FlagStone In StoneTypes
            CachedKey &= StringTable.GetString35() & B.Height.ToString & StringTable.GetString36() & B.Width.ToString
        Next

        Return CachedKey

    End Function

    Public ReadOnly Property AvailableTiles() As ReadOnlyCollection(Of BribeVo.FlagStone)
        Get
            Return StoneTypes.AsReadOnly
        End Get
    End Property

    Public ReadOnly Property MaxHeight() As Double
        Get
            Return FieldHeight
        End Get
    End Property

    Public ReadOnly Property MaxWidth() As Double
        Get
            Return FieldWidth
        End Get
    End Property

    ''' <summary>
    ''' Picks a type uniformly at random and returns a clone owned by this layout.
    ''' </summary>
    Private Function randomFlagStone() As BribeVo.FlagStone

        If Rnd1 Is Nothing Then Rnd1 = New Random

        Dim counter1 As Integer = Rnd1.Next(0, StoneTypes.Count)

        Return StoneTypes(counter1).Clone(Me)

    End Function

    ''' <summary>
    ''' Lays the first column top-down with random types, starting both lists afresh. Each stone
    ''' starts at the previous stone's BotY, and in horizontal mode it is also shifted left by one
    ''' of two staggered offsets. The column ends once the covered height passes MaxHeight, measured
    ''' to the stone's bottom in vertical mode and to its top otherwise, so a horizontal column ends
    ''' with a stone reaching past the field.
    ''' </summary>
    Private Sub RandomAssignment()

        PlacedStonesInField = New List(Of BribeVo.FlagStone)
        FieldStones_Lib = New List(Of BribeVo.FlagStone)

        Dim FlagStone1 As BribeVo.FlagStone
        Dim lastpoint As BribeVo.FlagStone = Nothing
        Dim Attempts As Integer = 0
        Rnd1 = New Random

        Do
            FlagStone1 = randomFlagStone()

            Dim Ok As Boolean = False
            Dim Trigger As Boolean

            ' The first stone keeps the position its clone starts with.
            If lastpoint Is Nothing Then

                Trigger = False
                Ok = TryPlace(FlagStone1, Nothing, False, Trigger)

            ElseIf IsVertical Then

                FlagStone1.TopY = lastpoint.BotY
                Trigger = False
                Ok = TryPlace(FlagStone1, Nothing, False, Trigger)

            Else

                FlagStone1.TopY = lastpoint.BotY

                ' Offsets step by 6 from -12. OffsetCount = 12 \ 6 = 2 and Next(0, 2) yields 0 or 1, so
                ' TopX is -12 or -6. Each offset is tried once; when both fail, the column ends
                ' with a message.
                Dim FirstOffset As Double = -12
                Dim OffsetCount As Integer = CInt(-FirstOffset \ BribeVo.FlagStone.minStaggerDist)
                Dim OffsetIndex As Integer
                Dim TriedOffsets As New List(Of Integer)
                Dim rndA As New Random

                Do
                    OffsetIndex = rndA.Next(0, OffsetCount)
                    If Not TriedOffsets.Contains(OffsetIndex) Then

                        FlagStone1.TopX = FirstOffset + OffsetIndex * BribeVo.FlagStone.minStaggerDist

                        Trigger = False
                        Ok = TryPlace(FlagStone1, Nothing, False, Trigger)

                        If Ok Then Exit Do

                        TriedOffsets.Add(OffsetIndex)
                        If TriedOffsets.Count = OffsetCount Then
                            BribeVo.md_Commands.MessageBoxShow(StringTable.GetString37())
                            Exit Do
                        End If

                    End If
                Loop

                ' If both offsets fail, the column ends early.
                If Not Ok Then Exit Do

            End If

            If Ok Then

                PlacedStonesInField.Add(FlagStone1)
                lastpoint = FlagStone1

                If IsVertical Then
                    If Math.Abs(PlacedTiles(0).TopY - FlagStone1.BotY) > MaxHeight Then Exit Do
                ElseIf Math.Abs(PlacedTiles(0).TopY - FlagStone1.TopY) > MaxHeight Then
                    Exit Do
                End If

            Else

                ' Only failures of the first stone or of vertical stones are counted here; more
                ' than 100 throws, which Generate catches.
                Attempts += 1
                If Attempts > 100 Then Throw New Exception(StringTable.GetString37())

            End If

        Loop

        If IsVertical Then AdjustLastStone()

        ' ColumnBottom is the column's bottom line, used by TryPlace. This first snapshot is the base
        ' that OptimizeLayout never drops.
        ColumnBottom = PlacedStonesInField.Last.BotY
        AddResetPoint(True)

    End Sub

    ''' <summary>
    ''' Trims a vertical column by removing the last stone and replacing it with the first shorter
    ''' type that still carries the covered height past MaxHeight. With 500 covered, MaxHeight 480
    ''' and a last stone 36 high, types higher than 16 and lower than 36 qualify. If none is
    ''' accepted, the original stone is put back with the neighbour rules skipped.
    ''' </summary>
    Private Sub AdjustLastStone()

        Dim LastStone As BribeVo.FlagStone = PlacedStonesInField.Last
        Dim Covered As Double = Math.Abs(PlacedTiles(0).TopY - LastStone.BotY)
        FieldStones_Lib.Remove(LastStone)
        PlacedStonesInField.Remove(LastStone)

        Dim Trigger As Boolean

        For Each Stone In StoneTypes
            If Stone.Height < LastStone.Height AndAlso Covered - LastStone.Height + Stone.Height > MaxHeight Then
                Dim Smaller As BribeVo.FlagStone = Stone.Clone(Me)
                Smaller.TopY = LastStone.TopY
                Trigger = False
                If TryPlace(Smaller, Nothing, False, Trigger) Then
                    PlacedStonesInField.Add(Smaller)
                    RecalcRightEdge()
                    Return
                End If
            End If
        Next

        Trigger = False
        TryPlace(LastStone, Nothing, True, Trigger)
        PlacedStonesInField.Add(LastStone)

    End Sub

    ''' <summary>
    ''' Orders the front top-down, greatest TopY first, as the index-based scans expect.
    ''' </summary>
    Private Sub SortByTop()

        If PlacedStonesInField IsNot Nothing Then
            PlacedStonesInField.Sort(New TopYComparer)
        End If

    End Sub

    ''' <summary>
    ''' Measures the front's X position from its stones' left edges: the midpoint of the extremes in
    ''' vertical mode, the leftmost edge otherwise. At least one front stone is needed, because an
    ''' empty front leaves MinX without a value.
    ''' </summary>
    Private Function LastX() As Double

        Dim MinX As Double? = Nothing
        Dim MaxX As Double? = Nothing

        For Each Stone In PlacedStonesInField
            If Not MinX.HasValue Then
                MinX = Stone.TopX
                MaxX = MinX
            Else
                If MinX > Stone.TopX Then MinX = Stone.TopX
                If MaxX < Stone.TopX Then MaxX = Stone.TopX
            End If
        Next

        If IsVertical Then
            Return (MaxX.Value + MinX.Value) / 2
        Else
            Return MinX.Value
        End If

    End Function

    Public ReadOnly Property PlacedCount As Long
        Get
            Return FieldStones_Lib.Count
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the front from the library, keeping a stone when no other stone overlapping its
    ''' height range reaches past its left edge. Overlap means the other stone's top or bottom lies
    ''' inside the range, or the other stone spans all of it. Every pair is compared, so the cost
    ''' grows with the square of the library size.
    ''' </summary>
    Public Sub RemoveCoveredTiles()

        Dim Uncovered As New List(Of BribeVo.FlagStone)

        For Each Stone In FieldStones_Lib

            Dim Free As Boolean = True

            For Each Other In FieldStones_Lib
                If Other IsNot Stone Then
                    If (Other.TopY <= Stone.TopY And Other.TopY > Stone.BotY) OrElse
                        (Other.BotY < Stone.TopY And Other.BotY >= Stone.BotY) OrElse
                        (Other.TopY >= Stone.TopY AndAlso Other.BotY <= Stone.BotY) Then
                        If Other.BotX > Stone.TopX Then
                            Free = False
                            Exit For
                        End If
                    End If
                End If
            Next

            If Free Then Uncovered.Add(Stone)

        Next

        PlacedStonesInField = Uncovered
        SortByTop()

    End Sub

    Private Sub LogMessage(ByVal Message As String)

    End Sub

    Private Sub New(ByVal Key As String)

        Fields.Add(Key, Me)

    End Sub

    Private Function FindMatch() As TileLayout

        Dim Keys As String() = {}

        ' Only the first registered layout with the same key is considered. It is returned when
        ' its field is larger in both directions; otherwise the search ends with Nothing.
        For Each Layout In Fields.Values
            If SameLayout(Me, Layout) Then
                If Layout.MaxHeight > MaxHeight AndAlso Layout.MaxWidth > MaxWidth Then Return Layout
                Return Nothing
            End If
        Next

        For Each Key In Keys
            If Not Fields.ContainsKey(Key) Then
                Dim Layout As New TileLayout(Key)
                If SameLayout(Me, Layout) Then Return Layout
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Layouts match when their keys match, meaning the same type set and tile dimensions; field
    ''' size plays no part.
    ''' </summary>
    Public Shared Function SameLayout(ByVal Layout1 As TileLayout, ByVal Layout2 As TileLayout) As Boolean

        Return Layout1.ComputeKey() = Layout2.ComputeKey()

    End Function

    ''' <summary>
    ''' Takes Source's tile types and replays its library in placement order through TryPlace under
    ''' the normal rules; stones that are also in Source's front enter this front.
    ''' </summary>
    Public Sub CopyFrom(ByVal Source As TileLayout)

        StoneTypes.Clear()
        FieldStones_Lib.Clear()
        PlacedStonesInField = New List(Of BribeVo.FlagStone)

        For Each Stone In Source.AvailableTiles
            StoneTypes.Add(Stone)
        Next

        For Each Stone In Source.PlacedTiles
            Stone.Clone(Me)
            Dim Trigger As Boolean = False
            TryPlace(Stone, Nothing, False, Trigger)
            If Source.WorkingTiles.Contains(Stone) Then
                PlacedStonesInField.Add(Stone)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Ranks stack options so that those lining up with the pocket's neighbours come first. Compare
    ''' gives a stack one point when its top stone's RealWidth equals PrimaryWidth and one when its
    ''' bottom stone's equals SecondaryWidth, and the higher score sorts first. On a tie, it adds a
    ''' point for each leftover width, the distance to the target, that is found in CommonWidths.
    ''' </summary>
    Private Class WidthRankComparer
        Inherits Comparer(Of Object)
        Public Shared PrimaryWidth As Double
        Public Shared SecondaryWidth As Double

        ''' <summary>
        ''' Holds the distinct Width values of the newest layout's types; each constructor rebuilds
        ''' it.
        ''' </summary>
        Public Shared CommonWidths As New List(Of Double)

        Public Overrides Function Compare(ByVal x As Object, ByVal y As Object) As Integer

            Dim B = CType(x(0), BribeVo.FlagStone)
            Dim B1 = CType(x(0), BribeVo.FlagStone)

            ' The empty loops leave B1 and C1 on each stack's last stone.
            For Each B1 In x
            Next

            Dim c = CType(y(0), BribeVo.FlagStone)
            Dim C1 = CType(y(0), BribeVo.FlagStone)

            For Each C1 In y
            Next

            Dim BW = 0
            Dim CW = 0

            If B.RealWidth = PrimaryWidth Then BW += 1
            If B1.RealWidth = SecondaryWidth Then BW += 1

            If c.RealWidth = PrimaryWidth Then CW += 1
            If C1.RealWidth = SecondaryWidth Then CW += 1

            If BW > CW Then
                Return -1
            ElseIf BW < CW Then
                Return 1
            Else

                If CommonWidths.Contains(Math.Abs(B.RealWidth - PrimaryWidth)) Then BW += 1
                If CommonWidths.Contains(Math.Abs(B1.RealWidth - SecondaryWidth)) Then BW += 1

                If CommonWidths.Contains(Math.Abs(c.RealWidth - PrimaryWidth)) Then CW += 1
                If CommonWidths.Contains(Math.Abs(C1.RealWidth - SecondaryWidth)) Then CW += 1

                If BW > CW Then
                    Return -1
                ElseIf BW < CW Then
                    Return 1
                Else
                    Return 0
                End If

            End If

        End Function

    End Class

    ''' <summary>
    ''' Orders ascending by width, then by height; stones equal in both compare as 0.
    ''' </summary>
    Private Class DimensionComparer
        Inherits Comparer(Of BribeVo.FlagStone)

        Public Overrides Function Compare(ByVal x As BribeVo.FlagStone, ByVal y As BribeVo.FlagStone) As Integer

            If x.Width = y.Width Then
                If x.Height = y.Height Then Return 0
                If x.Height > y.Height Then Return 1 Else Return -1
            Else
                If x.Width > y.Width Then Return 1 Else Return -1
            End If

        End Function

    End Class

    ''' <summary>
    ''' Orders by descending TopY, so with Y growing upward the topmost stone comes first.
    ''' </summary>
    Private Class TopYComparer
        Inherits Comparer(Of BribeVo.FlagStone)

        Public Overrides Function Compare(ByVal x As BribeVo.FlagStone, ByVal y As BribeVo.FlagStone) As Integer

            If x.TopY < y.TopY Then
                Return 1
            ElseIf x.TopY > y.TopY Then
                Return -1
            Else
                Return 0
            End If

        End Function

    End Class

    ''' <summary>
    ''' Ascending TopX, so the leftmost stone comes first.
    ''' </summary>
    Private Class TopXComparer
        Inherits Comparer(Of BribeVo.FlagStone)

        Public Overrides Function Compare(ByVal x As BribeVo.FlagStone, ByVal y As BribeVo.FlagStone) As Integer

            If x.TopX < y.TopX Then

                Return -1

            ElseIf x.TopX > y.TopX Then

                Return 1

            Else

                Return 0

            End If

        End Function

    End Class

    ''' <summary>
    ''' Border returns whether anything was placed in Default mode and whether anything failed in
    ''' the other modes; Strict also stops at the first failed pocket.
    ''' </summary>
    Private Enum SearchMode As Integer
        Fallback = 0
        Strict = 1
        [Default] = 2
    End Enum

End Class

End Namespace
