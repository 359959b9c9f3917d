Imports System.Text.RegularExpressions
Imports ClassLibraryThings

Partial Public Class LineWork
    ''' <summary>
    ''' Traces closed room outlines from the wall lines in stWall, using CrdrDist as the first
    ''' offset distance for the walking paths. It names each room from the text inside it, pairs
    ''' door openings between rooms, and fills the room, opening and walking-route tables. The
    ''' method ends early with a message when there is no room text, or no ordinary room,
    ''' corridor or stair.
    ''' </summary>
    Public Sub RoomMake(ByVal CrdrDist As Single)
        ' The scalar coordinates x1 to y11 are shared by every phase of this method and reassigned
        ' at each use. The same name is a seed line end in the trace, a door end in the pairing
        ' step and a path corner in the walk search, so read each block's own assignments before
        ' relying on a value.
        Dim i, j, k, n, p, q, r As Integer
        ' cnt is reset and reused as the fill counter of whichever table is being built: the
        ' traced chain, the packed stRoomAll2 rows, EnterMoji, stRoomAll3, one stair's entrance
        ' and one room's doors. roomCnt and ub are likewise reused once their first job is done.
        Dim ub, cnt, roomCnt, hokouCnt, kaikoCnt, startIdx, nearIdx1, nearIdx2 As Integer
        Dim moji As String
        Dim firstX, firstY, x1, y1, x2, y2, x3, y3, x4, y4, x5, y5, x6, y6, x7, y7 As Double
        Dim x8, y8, x9, y9, x10, y10, x11, y11, viaX, viaY As Double
        ' found, nearIdx and the cross flags are integer flags. found is 0 or 1 in most phases but
        ' 0, 1 or 2 in the door pairing, where 2 marks corridor 1. cross2 is 0, 1 or 2 to tell
        ' which leg of a one-via walk is blocked.
        Dim found, nearIdx, cross1, cross2, cross3 As Integer
        Dim minDist, maxDist As Double
        Dim hasEnt, stepCnt, linked As Integer
        ' dists holds the four end-to-end distances of one bridge candidate: open end to candidate
        ' start, open end to candidate end, current start to candidate start, and current start to
        ' candidate end.
        Dim dists() As Double
        Dim lastLine, nearLine As Line
        Dim chain() As Line
        Dim openings() As Line
        Dim lines1() As Line
        Dim lines2() As Line
        Dim len1, len2, dist1, dist3, offsetDist, midX, midY, footX, footY As Double
        Dim foot2X, foot2Y As Double
        Dim overlap As Integer
        ' usedIdx1 and usedIdx2 hold indices into lines1 and lines2 during the trace. After
        ' tracing, usedIdx1 is reused to hold the stRoomAll rows found as neighbours of a kept
        ' room, which are then not copied.
        Dim usedIdx1 As New List(Of Integer)
        Dim usedIdx2 As New List(Of Integer)
        Dim closed As Integer
        ' startPts gets the first vertex of each traced room, one entry per roomCnt row.
        Dim startPts() As POINT
        Dim lastRoom, last1, last2, last3, lastOfst, lastHokou, pathType As Integer
        ' neighbors(i, c) holds k + 1 for each room k found sharing a vertex with room i, so a
        ' zero entry means no neighbour. It is sized like stRoomAll, so every room row and column
        ' count fits.
        Dim neighbors(,) As Integer
        Dim inside, roukaIdx As Integer
        Dim kaidanIdx, eachIdx As Integer
        Dim ratio As Double
        Dim entPt, pt1, pt2, pt3, via1, via2 As POINT
        Dim pathKind, hit As Integer
        ' ofstResult is passed to OffsetMake and read back after each call. It is set to 0 before
        ' every retry, so a value left from a previous try cannot count as success.
        Dim ofstResult As Double = 0
        ' entLines(corridor, stair) holds the link from a stair door midpoint to the foot on that
        ' corridor's walking path. entLines2 holds the crossing from that foot to the foot on the
        ' opposite path segment. Both are passed to RoukaOfstMake.
        Dim entLines(,), entLines2(,) As Line
        Dim entLine As Line
        ' ofstWork has two rows, one per corridor. It is refilled from stRoomRoukaOfst for each
        ' door, so per-door splits stay out of the stored corridor path.
        Dim ofstWork(,) As Line
        Dim bestLen As Double
        ' route is filled by RoukaOfstMake with the segments of one corridor walk, and bestRoute
        ' keeps the shorter of the two directions tried.
        Dim route(), bestRoute() As Line
        Dim startPt As POINT
        Dim direction As Integer
        Dim routeLen As Double

        ' ub is the last wall index; lines1 and lines2 get one slot per wall before filtering.
        ub = UBound(stWall)
        ' Unfilled slots at the end of lines1 and lines2 stay all zero, which later code treats as
        ' an end marker.
        ReDim lines1(ub)
        ReDim lines2(ub)
        ' ReDim dists(3) gives the four slots 0 to 3 used by each bridge candidate.
        ReDim dists(3)

        'X1,X2Y1,Y2が重なっている場合を削除
        cnt = 0
        ' Lines no longer than a wall thickness plus 0.01 are checked for a parallel partner
        ' of nearly equal length, within 0.1, whose start lies more than a wall thickness
        ' away. Such lines are not kept, and all other lines go to lines1 in order. Example
        ' with MaxWallWdth 150: a 150 line with a parallel 150.05 partner 2000 away is
        ' dropped, while a 300 line is never tested.
        For i = 0 To ub
            x1 = stWall(i).Line1.StPoint.ptX
            y1 = stWall(i).Line1.StPoint.ptY
            x2 = stWall(i).Line1.EnPoint.ptX
            y2 = stWall(i).Line1.EnPoint.ptY
            With stWall(i)
                ' len1 is the straight length of this Line1. For example, (0,0)-(150,0) gives 150,
                ' which with MaxWallWdth 150 passes the 150.01 limit below.
                len1 = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
                overlap = 0
                ' Only lines no longer than MaxWallWdth + 0.01 are tested, so a long wall face is
                ' kept without any comparison. The 0.01 lets a line whose length equals the wall
                ' thickness up to rounding, such as 150.005, still be tested.
                If len1 <= MaxWallWdth + 0.01 Then
                    For j = 0 To ub
                        If i <> j Then
                            x3 = stWall(j).Line1.StPoint.ptX
                            y3 = stWall(j).Line1.StPoint.ptY
                            x4 = stWall(j).Line1.EnPoint.ptX
                            y4 = stWall(j).Line1.EnPoint.ptY
                            len2 = Math.Sqrt((x4 - x3) ^ 2 + (y4 - y3) ^ 2)
                            ' dist1 measures start point to start point, not the gap between the
                            ' lines. The two lines may therefore overlap along their length, as
                            ' long as their starts are more than MaxWallWdth apart.
                            dist1 = Math.Sqrt((x1 - x3) ^ 2 + (y1 - y3) ^ 2)
                            ' AndAlso and And share one precedence level and run left to right.
                            ' JdgParallelL is therefore called only once the start points are
                            ' farther than MaxWallWdth apart, while the length test is always
                            ' evaluated.
                            If dist1 > MaxWallWdth AndAlso MyCal.JdgParallelL(x1, y1, x2, y2, x3, y3, x4, y4) And Math.Abs(len2 - len1) < 0.1 Then
                                ' The loop does not stop at the first partner. Later matches set
                                ' the same value, so overlap is 1 whenever at least one Line1
                                ' partner exists.
                                overlap = 1
                            End If
                        End If
                    Next
                    ' Line2 of every wall, including this wall's own Line2, is compared as
                    ' well. The same length and distance rule applies.
                    For j = 0 To ub
                        x3 = stWall(j).Line2.StPoint.ptX
                        y3 = stWall(j).Line2.StPoint.ptY
                        x4 = stWall(j).Line2.EnPoint.ptX
                        y4 = stWall(j).Line2.EnPoint.ptY
                        len2 = Math.Sqrt((x4 - x3) ^ 2 + (y4 - y3) ^ 2)
                        dist1 = Math.Sqrt((x1 - x3) ^ 2 + (y1 - y3) ^ 2)
                        If dist1 > MaxWallWdth AndAlso MyCal.JdgParallelL(x1, y1, x2, y2, x3, y3, x4, y4) And Math.Abs(len2 - len1) < 0.1 Then
                            ' A Line2 partner sets overlap to 2 even when a Line1 partner already
                            ' set 1. Only whether overlap is 0 matters below.
                            overlap = 2
                        End If
                    Next
                End If
                ' overlap 1 and 2 only tell which list held the partner; either value drops
                ' the line.
                If overlap = 0 Then
                    ' Kept lines are packed from index 0 in wall order, and cnt is the count of
                    ' kept lines, so the dropped ones leave no gaps.
                    lines1(cnt).StPoint.ptX = x1
                    lines1(cnt).StPoint.ptY = y1
                    lines1(cnt).EnPoint.ptX = x2
                    lines1(cnt).EnPoint.ptY = y2
                    cnt = cnt + 1
                End If
            End With
        Next
        ' Same filter for the Line2 side, filling lines2. Here i = j is excluded in the Line2
        ' loop instead of the Line1 loop.
        cnt = 0
        ' Each wall contributes its Line2 here, so lines2 holds the other face of every wall that
        ' survives the short-line filter.
        For i = 0 To ub
            x1 = stWall(i).Line2.StPoint.ptX
            y1 = stWall(i).Line2.StPoint.ptY
            x2 = stWall(i).Line2.EnPoint.ptX
            y2 = stWall(i).Line2.EnPoint.ptY
            With stWall(i)
                len1 = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
                overlap = 0
                ' The same length limit applies as for Line1: a Line2 longer than MaxWallWdth +
                ' 0.01 is kept untested.
                If len1 <= MaxWallWdth + 0.01 Then
                    For j = 0 To ub
                        ' Line1 of every wall, including this wall's own Line1, is compared here.
                        ' In this pass the i = j exclusion is only on the Line2 side.
                        x3 = stWall(j).Line1.StPoint.ptX
                        y3 = stWall(j).Line1.StPoint.ptY
                        x4 = stWall(j).Line1.EnPoint.ptX
                        y4 = stWall(j).Line1.EnPoint.ptY
                        len2 = Math.Sqrt((x4 - x3) ^ 2 + (y4 - y3) ^ 2)
                        dist1 = Math.Sqrt((x1 - x3) ^ 2 + (y1 - y3) ^ 2)
                        If dist1 > MaxWallWdth AndAlso MyCal.JdgParallelL(x1, y1, x2, y2, x3, y3, x4, y4) And Math.Abs(len2 - len1) < 0.1 Then
                            overlap = 1
                        End If
                    Next
                    For j = 0 To ub
                        If i <> j Then
                            x3 = stWall(j).Line2.StPoint.ptX
                            y3 = stWall(j).Line2.StPoint.ptY
                            x4 = stWall(j).Line2.EnPoint.ptX
                            y4 = stWall(j).Line2.EnPoint.ptY
                            len2 = Math.Sqrt((x4 - x3) ^ 2 + (y4 - y3) ^ 2)
                            dist1 = Math.Sqrt((x1 - x3) ^ 2 + (y1 - y3) ^ 2)
                            If dist1 > MaxWallWdth AndAlso MyCal.JdgParallelL(x1, y1, x2, y2, x3, y3, x4, y4) And Math.Abs(len2 - len1) < 0.1 Then
                                overlap = 2
                            End If
                        End If
                    Next
                End If
                ' A Line2 is kept only when no partner in either list matched.
                If overlap = 0 Then
                    lines2(cnt).StPoint.ptX = x1
                    lines2(cnt).StPoint.ptY = y1
                    lines2(cnt).EnPoint.ptX = x2
                    lines2(cnt).EnPoint.ptY = y2
                    cnt = cnt + 1
                End If
            End With
        Next
        'その他の処理のため最後にcnt-1の配列として後続処理に移行する
        ReDim Preserve lines2(cnt - 1)
        ' Both line lists together hold at most 2 * (ub + 1) lines. The trace below yields at
        ' most one room per seed line, which sets the ub * 2 + 2 row count.
        ReDim stRoomAll(ub * 2 + 2, ub * 2 + 2)
        ' stRoomKaiko has the same shape as stRoomAll, so the bridge openings of room r sit in row
        ' r beside its lines.
        ReDim stRoomKaiko(ub * 2 + 2, ub * 2 + 2)
        ReDim startPts(ub * 2 + 2)
        ' neighbors is square over the same row count, since a room can list at most every other
        ' stored room as a neighbour.
        ReDim neighbors(ub * 2 + 2, ub * 2 + 2)
        ' roomCnt is the next free row of stRoomAll and is shared by both seed loops, so rooms
        ' found from lines2 seeds follow those found from lines1 seeds.
        roomCnt = 0
        usedIdx1.Clear()
        usedIdx2.Clear()
        ' Every index of lines1 is a seed, including the zero-filled tail beyond the kept count,
        ' which the (0, 0) start test below skips.
        For i = 0 To UBound(lines1)
            ' closed is reset per seed. Only a trace that comes back to the seed sets it to 1 and
            ' is stored.
            closed = 0
            usedIdx1.Clear()
            If usedIdx1.Contains(i) = False Then
                ' chain and openings get ub * 10 + 1 slots, which leaves room above the ub * 2
                ' line limit for the seed and the bridge lines added at the last step.
                ReDim chain(ub * 10)
                ' openings collects the bridge lines of this seed's trace, and kaikoCnt counts
                ' them.
                ReDim openings(ub * 10)
                x1 = lines1(i).StPoint.ptX
                y1 = lines1(i).StPoint.ptY
                x2 = lines1(i).EnPoint.ptX
                y2 = lines1(i).EnPoint.ptY
                ' x5, y5, x6 and y6 keep the seed's two ends, because x1 to y2 are overwritten
                ' with the last chain line on every later step.
                x5 = x1
                y5 = y1
                x6 = x2
                y6 = y2
                ' stepCnt 0 tells the join code that the seed has not been written yet, so the
                ' first successful join writes the seed to the chain before the joined line.
                stepCnt = 0
                ' linked starts at 1 so the While body runs at least once. Each step sets it to 0,
                ' and only a join or a bridge sets it back.
                linked = 1
                cnt = 0
                kaikoCnt = 0
                ' nearIdx1 and nearIdx2 are reset once per seed, before the first step.
                nearIdx1 = -1
                nearIdx2 = -1

                ' A seed starting at exactly (0, 0) is skipped. This also skips the all-zero
                ' tail left in lines1, because only lines2 is trimmed.
                If x1 <> 0 Or y1 <> 0 Then
                    ' Each step appends at most a bridge and one line. The loop stops when
                    ' nothing can be joined, when cnt passes ub * 2, or after ub * 2 + 1
                    ' steps, so an outline that never closes still ends.
                    While linked = 1 And cnt <= ub * 2 And stepCnt <= ub * 2
                        ' When a step finds no join and no bridge, linked stays 0 and the loop
                        ' ends with closed still 0, so the open chain is discarded.
                        linked = 0
                        usedIdx1.Clear()
                        usedIdx2.Clear()
                        ' The trace is closed once the end of the last chain line comes back
                        ' within 0.01 of either end of the seed line. The check runs before
                        ' the next extension, so the loop ends on the step after the outline
                        ' closes.
                        If stepCnt <> 0 And Math.Abs(lastLine.EnPoint.ptX - x5) < 0.01 And Math.Abs(lastLine.EnPoint.ptY - y5) < 0.01 Then
                            closed = 1
                            Exit While
                        ElseIf stepCnt <> 0 And Math.Abs(lastLine.EnPoint.ptX - x6) < 0.01 And Math.Abs(lastLine.EnPoint.ptY - y6) < 0.01 Then
                            closed = 1
                            Exit While
                        Else
                            ' On the first step the seed itself is the current line. After
                            ' that it is the last line appended, held in lastLine.
                            If stepCnt <> 0 Then
                                ' From here on, (x2, y2) is the open end that the next line must
                                ' touch, and (x1, y1) is the start of the line just added.
                                x1 = lastLine.StPoint.ptX
                                y1 = lastLine.StPoint.ptY
                                x2 = lastLine.EnPoint.ptX
                                y2 = lastLine.EnPoint.ptY
                            End If
                            ' The lines1 scan takes the first line in index order that touches the
                            ' open end, not the nearest one, and stops there with Exit For.
                            For j = 0 To UBound(lines1)
                                x3 = lines1(j).StPoint.ptX
                                y3 = lines1(j).StPoint.ptY
                                x4 = lines1(j).EnPoint.ptX
                                y4 = lines1(j).EnPoint.ptY
                                ' The current line itself is excluded, whichever way round it
                                ' is drawn, so the trace never joins a line to itself. The
                                ' test uses 0.01 on all four coordinates.
                                If ((Math.Abs(x3 - x1) < 0.01 And Math.Abs(y3 - y1) < 0.01 And Math.Abs(x4 - x2) < 0.01 And Math.Abs(y4 - y2) < 0.01) Or (Math.Abs(x4 - x1) < 0.01 And Math.Abs(y4 - y1) < 0.01 And Math.Abs(x3 - x2) < 0.01 And Math.Abs(y3 - y2) < 0.01)) = False AndAlso usedIdx1.Contains(j) = False Then
                                    ' Ends join within 0.1, which is looser than the 0.01 used
                                    ' to tell whether two lines are the same. Small drawing
                                    ' gaps under 0.1 are therefore closed without being
                                    ' recorded as openings.
                                    If Math.Abs(x2 - x3) < 0.1 And Math.Abs(y2 - y3) < 0.1 Then
                                        ' On the first step the seed itself goes into chain(0)
                                        ' ahead of the joined line, so a room row always begins
                                        ' with its seed line.
                                        If stepCnt = 0 Then
                                            chain(cnt).StPoint.ptX = x1
                                            chain(cnt).StPoint.ptY = y1
                                            chain(cnt).EnPoint.ptX = x2
                                            chain(cnt).EnPoint.ptY = y2
                                            cnt = cnt + 1
                                        End If
                                        ' A line whose start touches the open end is copied as
                                        ' drawn, so its end becomes the new open end.
                                        chain(cnt).StPoint.ptX = x3
                                        chain(cnt).StPoint.ptY = y3
                                        chain(cnt).EnPoint.ptX = x4
                                        chain(cnt).EnPoint.ptY = y4
                                        linked = 1
                                        cnt = cnt + 1
                                        usedIdx1.Add(j)
                                        Exit For
                                    ElseIf Math.Abs(x2 - x4) < 0.1 And Math.Abs(y2 - y4) < 0.1 Then
                                        If stepCnt = 0 Then
                                            chain(cnt).StPoint.ptX = x1
                                            chain(cnt).StPoint.ptY = y1
                                            chain(cnt).EnPoint.ptX = x2
                                            chain(cnt).EnPoint.ptY = y2
                                            cnt = cnt + 1
                                        End If
                                        chain(cnt).StPoint.ptX = x4
                                        chain(cnt).StPoint.ptY = y4
                                        chain(cnt).EnPoint.ptX = x3
                                        chain(cnt).EnPoint.ptY = y3
                                        linked = 1
                                        cnt = cnt + 1
                                        usedIdx1.Add(j)
                                        Exit For
                                    End If
                                End If
                            Next
                            ' lines2 is searched only when nothing in lines1 touches the open
                            ' end, so a lines1 line wins when both touch.
                            If linked = 0 Then
                                ' The same join rules run over lines2, again taking the first
                                ' touching line in index order.
                                For j = 0 To UBound(lines2)
                                    x3 = lines2(j).StPoint.ptX
                                    y3 = lines2(j).StPoint.ptY
                                    x4 = lines2(j).EnPoint.ptX
                                    y4 = lines2(j).EnPoint.ptY
                                    If ((Math.Abs(x3 - x1) < 0.01 And Math.Abs(y3 - y1) < 0.01 And Math.Abs(x4 - x2) < 0.01 And Math.Abs(y4 - y2) < 0.01) Or (Math.Abs(x4 - x1) < 0.01 And Math.Abs(y4 - y1) < 0.01 And Math.Abs(x3 - x2) < 0.01 And Math.Abs(y3 - y2) < 0.01)) = False AndAlso usedIdx2.Contains(j) = False Then
                                        If Math.Abs(x2 - x3) < 0.1 And Math.Abs(y2 - y3) < 0.1 Then
                                            If stepCnt = 0 Then
                                                chain(cnt).StPoint.ptX = x1
                                                chain(cnt).StPoint.ptY = y1
                                                chain(cnt).EnPoint.ptX = x2
                                                chain(cnt).EnPoint.ptY = y2
                                                cnt = cnt + 1
                                            End If
                                            chain(cnt).StPoint.ptX = x3
                                            chain(cnt).StPoint.ptY = y3
                                            chain(cnt).EnPoint.ptX = x4
                                            chain(cnt).EnPoint.ptY = y4
                                            linked = 1
                                            cnt = cnt + 1
                                            usedIdx2.Add(j)
                                            Exit For
                                        ElseIf Math.Abs(x2 - x4) < 0.1 And Math.Abs(y2 - y4) < 0.1 Then
                                            If stepCnt = 0 Then
                                                chain(cnt).StPoint.ptX = x1
                                                chain(cnt).StPoint.ptY = y1
                                                chain(cnt).EnPoint.ptX = x2
                                                chain(cnt).EnPoint.ptY = y2
                                                cnt = cnt + 1
                                            End If
                                            chain(cnt).StPoint.ptX = x4
                                            chain(cnt).StPoint.ptY = y4
                                            chain(cnt).EnPoint.ptX = x3
                                            chain(cnt).EnPoint.ptY = y3
                                            linked = 1
                                            cnt = cnt + 1
                                            usedIdx2.Add(j)
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                            ' No line touches the open end, so the gap is bridged to the
                            ' nearest line that JdgLineHolizonL accepts against the current
                            ' line. Both lists are searched, and the candidate is flipped if
                            ' needed so that its near end comes first. Example: the current
                            ' line runs (0,0)-(1000,0) and a candidate runs (1900,0)-(3000,0).
                            ' Its start is 900 from the open end and 1900 from the other end,
                            ' so it is taken, and the bridge (1000,0)-(1900,0) becomes a 900
                            ' wide opening.
                            If linked = 0 Then
                                ' minDist starts at 1000000, so any candidate nearer than that can
                                ' win, and a gap of 1000000 or more is never bridged.
                                found = 0
                                minDist = 1000000
                                For j = 0 To UBound(lines1)
                                    x3 = lines1(j).StPoint.ptX
                                    y3 = lines1(j).StPoint.ptY
                                    x4 = lines1(j).EnPoint.ptX
                                    y4 = lines1(j).EnPoint.ptY
                                    ' A candidate must not be the current line, must not be in the
                                    ' used list, and must pass JdgLineHolizonL against the current
                                    ' line before its distances are measured.
                                    If ((Math.Abs(x3 - x1) < 0.01 And Math.Abs(y3 - y1) < 0.01 And Math.Abs(x4 - x2) < 0.01 And Math.Abs(y4 - y2) < 0.01) Or (Math.Abs(x4 - x1) < 0.01 And Math.Abs(y4 - y1) < 0.01 And Math.Abs(x3 - x2) < 0.01 And Math.Abs(y3 - y2) < 0.01)) = False AndAlso (usedIdx1.Contains(j) = False And JdgLineHolizonL(x1, y1, x2, y2, x3, y3, x4, y4)) Then
                                        dists(0) = Math.Sqrt((x2 - x3) ^ 2 + (y2 - y3) ^ 2)
                                        dists(1) = Math.Sqrt((x2 - x4) ^ 2 + (y2 - y4) ^ 2)
                                        dists(2) = Math.Sqrt((x1 - x3) ^ 2 + (y1 - y3) ^ 2)
                                        dists(3) = Math.Sqrt((x1 - x4) ^ 2 + (y1 - y4) ^ 2)
                                        ' The candidate's near end must be closer to the open
                                        ' end than to the start of the current line. This
                                        ' keeps the walk going forward instead of jumping back
                                        ' behind the line just left.
                                        If dists(0) < minDist And dists(0) < dists(2) Then
                                            minDist = dists(0)
                                            nearLine.StPoint.ptX = x3
                                            nearLine.StPoint.ptY = y3
                                            nearLine.EnPoint.ptX = x4
                                            nearLine.EnPoint.ptY = y4
                                            nearIdx1 = j
                                            found = 1
                                        End If
                                        ' The end-first orientation is tested after the
                                        ' start-first one and needs a strictly smaller distance.
                                        ' When both ends are equally near, the candidate keeps its
                                        ' drawn direction.
                                        If dists(1) < minDist And dists(1) < dists(3) Then
                                            minDist = dists(1)
                                            nearLine.StPoint.ptX = x4
                                            nearLine.StPoint.ptY = y4
                                            nearLine.EnPoint.ptX = x3
                                            nearLine.EnPoint.ptY = y3
                                            nearIdx1 = j
                                            found = 1
                                        End If
                                    End If
                                Next
                                ' The lines2 scan shares minDist with the lines1 scan, so a lines2
                                ' candidate replaces a lines1 one only when it is strictly nearer.
                                For j = 0 To UBound(lines2)
                                    x3 = lines2(j).StPoint.ptX
                                    y3 = lines2(j).StPoint.ptY
                                    x4 = lines2(j).EnPoint.ptX
                                    y4 = lines2(j).EnPoint.ptY
                                    If ((Math.Abs(x3 - x1) < 0.01 And Math.Abs(y3 - y1) < 0.01 And Math.Abs(x4 - x2) < 0.01 And Math.Abs(y4 - y2) < 0.01) Or (Math.Abs(x4 - x1) < 0.01 And Math.Abs(y4 - y1) < 0.01 And Math.Abs(x3 - x2) < 0.01 And Math.Abs(y3 - y2) < 0.01)) = False AndAlso (usedIdx2.Contains(j) = False And JdgLineHolizonL(x1, y1, x2, y2, x3, y3, x4, y4)) Then
                                        dists(0) = Math.Sqrt((x2 - x3) ^ 2 + (y2 - y3) ^ 2)
                                        dists(1) = Math.Sqrt((x2 - x4) ^ 2 + (y2 - y4) ^ 2)
                                        dists(2) = Math.Sqrt((x1 - x3) ^ 2 + (y1 - y3) ^ 2)
                                        dists(3) = Math.Sqrt((x1 - x4) ^ 2 + (y1 - y4) ^ 2)
                                        If dists(0) < minDist And dists(0) < dists(2) Then
                                            minDist = dists(0)
                                            nearLine.StPoint.ptX = x3
                                            nearLine.StPoint.ptY = y3
                                            nearLine.EnPoint.ptX = x4
                                            nearLine.EnPoint.ptY = y4
                                            nearIdx2 = j
                                            found = 1
                                        End If
                                        If dists(1) < minDist And dists(1) < dists(3) Then
                                            minDist = dists(1)
                                            nearLine.StPoint.ptX = x4
                                            nearLine.StPoint.ptY = y4
                                            nearLine.EnPoint.ptX = x3
                                            nearLine.EnPoint.ptY = y3
                                            nearIdx2 = j
                                            found = 1
                                        End If
                                    End If
                                Next
                                ' The bridge across the gap and the joined line are both
                                ' appended, so the outline stays closed around the gap. The
                                ' bridge is also kept in openings as a doorway of this room.
                                ' On the first step the seed is written to chain(0) first.
                                If found = 1 Then
                                    ' Here chain(0) is written directly instead of chain(cnt). On
                                    ' the first step cnt is still 0, so both name the same slot.
                                    If stepCnt = 0 Then
                                        chain(0).StPoint.ptX = x1
                                        chain(0).StPoint.ptY = y1
                                        chain(0).EnPoint.ptX = x2
                                        chain(0).EnPoint.ptY = y2
                                        cnt = cnt + 1
                                    End If
                                    ' The bridge runs from the open end to the chosen near end of
                                    ' nearLine. The flipped nearLine follows it, so its far end
                                    ' becomes the new open end.
                                    chain(cnt).StPoint.ptX = x2
                                    chain(cnt).StPoint.ptY = y2
                                    chain(cnt).EnPoint.ptX = nearLine.StPoint.ptX
                                    chain(cnt).EnPoint.ptY = nearLine.StPoint.ptY
                                    chain(cnt + 1).StPoint.ptX = nearLine.StPoint.ptX
                                    chain(cnt + 1).StPoint.ptY = nearLine.StPoint.ptY
                                    chain(cnt + 1).EnPoint.ptX = nearLine.EnPoint.ptX
                                    chain(cnt + 1).EnPoint.ptY = nearLine.EnPoint.ptY
                                    ' The opening holds exactly the bridge segment, so its length
                                    ' is the gap width, 900 in the example above.
                                    openings(kaikoCnt).StPoint.ptX = x2
                                    openings(kaikoCnt).StPoint.ptY = y2
                                    openings(kaikoCnt).EnPoint.ptX = nearLine.StPoint.ptX
                                    openings(kaikoCnt).EnPoint.ptY = nearLine.StPoint.ptY
                                    ' cnt rises by 2 for the bridge and the joined line, and
                                    ' kaikoCnt rises by 1 for the new opening.
                                    cnt = cnt + 2
                                    kaikoCnt = kaikoCnt + 1
                                    linked = 1
                                    ' Only one index is marked used: the lines1 index when
                                    ' nearIdx1 is set, otherwise the lines2 index.
                                    If nearIdx1 <> -1 Then
                                        usedIdx1.Add(nearIdx1)
                                    ElseIf nearIdx2 <> -1 Then
                                        usedIdx2.Add(nearIdx2)
                                    End If
                                End If
                            End If
                            ' lastLine carries the open end into the next step and into the
                            ' closed test at its start.
                            If cnt > 0 Then
                                ' After a bridge step, lastLine is copied from the last chain
                                ' entry, which is the joined line, not the bridge.
                                lastLine.StPoint.ptX = chain(cnt - 1).StPoint.ptX
                                lastLine.StPoint.ptY = chain(cnt - 1).StPoint.ptY
                                lastLine.EnPoint.ptX = chain(cnt - 1).EnPoint.ptX
                                lastLine.EnPoint.ptY = chain(cnt - 1).EnPoint.ptY
                            End If
                            ' stepCnt counts steps whether or not they joined anything, and it
                            ' caps the trace at ub * 2 + 1 steps.
                            stepCnt = stepCnt + 1
                        End If
                    End While
                End If

                ' chain is cut to the cnt lines traced; cnt 0 leaves an empty array.
                ReDim Preserve chain(cnt - 1) '領域を一度開放する

                ' Only closed traces become rooms. An open chain is dropped together with the
                ' openings found along it.
                If cnt > 0 And closed = 1 Then
                    ' The row widths fit. A step is entered only while cnt is at most ub * 2, the
                    ' first step adds at most three lines and later steps at most two, so cnt
                    ' stays within the ub * 2 + 3 columns of stRoomAll.
                    For j = 0 To cnt - 1
                        stRoomAll(roomCnt, j).StPoint.ptX = chain(j).StPoint.ptX
                        stRoomAll(roomCnt, j).StPoint.ptY = chain(j).StPoint.ptY
                        stRoomAll(roomCnt, j).EnPoint.ptX = chain(j).EnPoint.ptX
                        stRoomAll(roomCnt, j).EnPoint.ptY = chain(j).EnPoint.ptY
                        ' startPts keeps the first vertex of every stored room.
                        If j = 0 Then
                            startPts(roomCnt).ptX = chain(j).StPoint.ptX
                            startPts(roomCnt).ptY = chain(j).StPoint.ptY
                        End If
                    Next
                    ' The kaikoCnt openings go to the same row of stRoomKaiko. A room with no
                    ' bridges leaves that row all zero.
                    If kaikoCnt > 0 Then
                        For j = 0 To kaikoCnt - 1
                            stRoomKaiko(roomCnt, j).StPoint.ptX = openings(j).StPoint.ptX
                            stRoomKaiko(roomCnt, j).StPoint.ptY = openings(j).StPoint.ptY
                            stRoomKaiko(roomCnt, j).EnPoint.ptX = openings(j).EnPoint.ptX
                            stRoomKaiko(roomCnt, j).EnPoint.ptY = openings(j).EnPoint.ptY
                        Next
                    End If
                    ' roomCnt advances only for closed traces, so the rows of stRoomAll are packed
                    ' without gaps.
                    roomCnt = roomCnt + 1
                End If
            End If
        Next
        ' The same trace is seeded from every line of lines2. A room can be found from many
        ' seeds in either list, and the copies are removed below through the shared-vertex
        ' check.
        usedIdx1.Clear()
        usedIdx2.Clear()
        For i = 0 To UBound(lines2)
            ' Here chain and openings are allocated before the closed flag is reset, unlike in the
            ' lines1 loop. Both happen for every seed, so the result is the same.
            ReDim chain(ub * 10) : ReDim openings(ub * 10)
            closed = 0
            usedIdx2.Clear()
            If usedIdx2.Contains(i) = False Then
                ' A lines2 seed uses exactly the step logic of the lines1 loop, still searching
                ' lines1 first and lines2 second at every join.
                x1 = lines2(i).StPoint.ptX
                y1 = lines2(i).StPoint.ptY
                x2 = lines2(i).EnPoint.ptX
                y2 = lines2(i).EnPoint.ptY
                x5 = x1
                y5 = y1
                x6 = x2
                y6 = y2
                stepCnt = 0
                linked = 1
                cnt = 0
                kaikoCnt = 0
                nearIdx1 = -1
                nearIdx2 = -1
                If x1 <> 0 Or y1 <> 0 Then
                    ' The same limits apply as above: at most ub * 2 + 1 steps, and no step is
                    ' entered once cnt passes ub * 2.
                    While linked = 1 And cnt <= ub * 2 And stepCnt <= ub * 2
                        usedIdx1.Clear()
                        usedIdx2.Clear()
                        linked = 0
                        If stepCnt <> 0 And Math.Abs(lastLine.EnPoint.ptX - x5) < 0.01 And Math.Abs(lastLine.EnPoint.ptY - y5) < 0.01 Then
                            closed = 1
                            Exit While
                        ElseIf stepCnt <> 0 And Math.Abs(lastLine.EnPoint.ptX - x6) < 0.01 And Math.Abs(lastLine.EnPoint.ptY - y6) < 0.01 Then
                            closed = 1
                            Exit While
                        Else
                            If stepCnt <> 0 Then
                                x1 = lastLine.StPoint.ptX
                                y1 = lastLine.StPoint.ptY
                                x2 = lastLine.EnPoint.ptX
                                y2 = lastLine.EnPoint.ptY
                            End If
                            ' lines1 is searched first even for a lines2 seed, so the join order
                            ' between the two lists does not depend on which list the seed came
                            ' from.
                            For j = 0 To UBound(lines1)
                                x3 = lines1(j).StPoint.ptX
                                y3 = lines1(j).StPoint.ptY
                                x4 = lines1(j).EnPoint.ptX
                                y4 = lines1(j).EnPoint.ptY
                                If ((Math.Abs(x3 - x1) < 0.01 And Math.Abs(y3 - y1) < 0.01 And Math.Abs(x4 - x2) < 0.01 And Math.Abs(y4 - y2) < 0.01) Or (Math.Abs(x4 - x1) < 0.01 And Math.Abs(y4 - y1) < 0.01 And Math.Abs(x3 - x2) < 0.01 And Math.Abs(y3 - y2) < 0.01)) = False AndAlso usedIdx1.Contains(j) = False Then
                                    If Math.Abs(x2 - x3) < 0.1 And Math.Abs(y2 - y3) < 0.1 Then
                                        If stepCnt = 0 Then
                                            chain(cnt).StPoint.ptX = x1
                                            chain(cnt).StPoint.ptY = y1
                                            chain(cnt).EnPoint.ptX = x2
                                            chain(cnt).EnPoint.ptY = y2
                                            cnt = cnt + 1
                                        End If
                                        chain(cnt).StPoint.ptX = x3
                                        chain(cnt).StPoint.ptY = y3
                                        chain(cnt).EnPoint.ptX = x4
                                        chain(cnt).EnPoint.ptY = y4
                                        linked = 1
                                        cnt = cnt + 1
                                        usedIdx1.Add(j)
                                        Exit For
                                    ElseIf Math.Abs(x2 - x4) < 0.1 And Math.Abs(y2 - y4) < 0.1 Then
                                        If stepCnt = 0 Then
                                            chain(cnt).StPoint.ptX = x1
                                            chain(cnt).StPoint.ptY = y1
                                            chain(cnt).EnPoint.ptX = x2
                                            chain(cnt).EnPoint.ptY = y2
                                            cnt = cnt + 1
                                        End If
                                        chain(cnt).StPoint.ptX = x4
                                        chain(cnt).StPoint.ptY = y4
                                        chain(cnt).EnPoint.ptX = x3
                                        chain(cnt).EnPoint.ptY = y3
                                        linked = 1
                                        cnt = cnt + 1
                                        usedIdx1.Add(j)
                                        Exit For
                                    End If
                                End If
                            Next
                            If linked = 0 Then
                                For j = 0 To UBound(lines2)
                                    x3 = lines2(j).StPoint.ptX
                                    y3 = lines2(j).StPoint.ptY
                                    x4 = lines2(j).EnPoint.ptX
                                    y4 = lines2(j).EnPoint.ptY
                                    If ((Math.Abs(x3 - x1) < 0.01 And Math.Abs(y3 - y1) < 0.01 And Math.Abs(x4 - x2) < 0.01 And Math.Abs(y4 - y2) < 0.01) Or (Math.Abs(x4 - x1) < 0.01 And Math.Abs(y4 - y1) < 0.01 And Math.Abs(x3 - x2) < 0.01 And Math.Abs(y3 - y2) < 0.01)) = False AndAlso usedIdx2.Contains(j) = False Then
                                        If Math.Abs(x2 - x3) < 0.1 And Math.Abs(y2 - y3) < 0.1 Then
                                            If stepCnt = 0 Then
                                                chain(cnt).StPoint.ptX = x1
                                                chain(cnt).StPoint.ptY = y1
                                                chain(cnt).EnPoint.ptX = x2
                                                chain(cnt).EnPoint.ptY = y2
                                                cnt = cnt + 1
                                            End If
                                            chain(cnt).StPoint.ptX = x3
                                            chain(cnt).StPoint.ptY = y3
                                            chain(cnt).EnPoint.ptX = x4
                                            chain(cnt).EnPoint.ptY = y4
                                            linked = 1
                                            cnt = cnt + 1
                                            usedIdx2.Add(j)
                                            Exit For
                                        ElseIf Math.Abs(x2 - x4) < 0.1 And Math.Abs(y2 - y4) < 0.1 Then
                                            If stepCnt = 0 Then
                                                chain(cnt).StPoint.ptX = x1
                                                chain(cnt).StPoint.ptY = y1
                                                chain(cnt).EnPoint.ptX = x2
                                                chain(cnt).EnPoint.ptY = y2
                                                cnt = cnt + 1
                                            End If
                                            chain(cnt).StPoint.ptX = x4
                                            chain(cnt).StPoint.ptY = y4
                                            chain(cnt).EnPoint.ptX = x3
                                            chain(cnt).EnPoint.ptY = y3
                                            linked = 1
                                            cnt = cnt + 1
                                            usedIdx2.Add(j)
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                            ' Bridging from a lines2 seed also searches both lists with one shared
                            ' minDist.
                            If linked = 0 Then
                                found = 0
                                minDist = 1000000
                                For j = 0 To UBound(lines1)
                                    x3 = lines1(j).StPoint.ptX
                                    y3 = lines1(j).StPoint.ptY
                                    x4 = lines1(j).EnPoint.ptX
                                    y4 = lines1(j).EnPoint.ptY
                                    If ((Math.Abs(x3 - x1) < 0.01 And Math.Abs(y3 - y1) < 0.01 And Math.Abs(x4 - x2) < 0.01 And Math.Abs(y4 - y2) < 0.01) Or (Math.Abs(x4 - x1) < 0.01 And Math.Abs(y4 - y1) < 0.01 And Math.Abs(x3 - x2) < 0.01 And Math.Abs(y3 - y2) < 0.01)) = False AndAlso (usedIdx1.Contains(j) = False And JdgLineHolizonL(x1, y1, x2, y2, x3, y3, x4, y4)) Then
                                        dists(0) = Math.Sqrt((x2 - x3) ^ 2 + (y2 - y3) ^ 2)
                                        dists(1) = Math.Sqrt((x2 - x4) ^ 2 + (y2 - y4) ^ 2)
                                        dists(2) = Math.Sqrt((x1 - x3) ^ 2 + (y1 - y3) ^ 2)
                                        dists(3) = Math.Sqrt((x1 - x4) ^ 2 + (y1 - y4) ^ 2)
                                        If dists(0) < minDist And dists(0) < dists(2) Then
                                            minDist = dists(0)
                                            nearLine.StPoint.ptX = x3
                                            nearLine.StPoint.ptY = y3
                                            nearLine.EnPoint.ptX = x4
                                            nearLine.EnPoint.ptY = y4
                                            nearIdx1 = j
                                            found = 1
                                        End If
                                        If dists(1) < minDist And dists(1) < dists(3) Then
                                            minDist = dists(1)
                                            nearLine.StPoint.ptX = x4
                                            nearLine.StPoint.ptY = y4
                                            nearLine.EnPoint.ptX = x3
                                            nearLine.EnPoint.ptY = y3
                                            nearIdx1 = j
                                            found = 1
                                        End If
                                    End If
                                Next
                                For j = 0 To UBound(lines2)
                                    x3 = lines2(j).StPoint.ptX
                                    y3 = lines2(j).StPoint.ptY
                                    x4 = lines2(j).EnPoint.ptX
                                    y4 = lines2(j).EnPoint.ptY
                                    If ((Math.Abs(x3 - x1) < 0.01 And Math.Abs(y3 - y1) < 0.01 And Math.Abs(x4 - x2) < 0.01 And Math.Abs(y4 - y2) < 0.01) Or (Math.Abs(x4 - x1) < 0.01 And Math.Abs(y4 - y1) < 0.01 And Math.Abs(x3 - x2) < 0.01 And Math.Abs(y3 - y2) < 0.01)) = False AndAlso (usedIdx2.Contains(j) = False And JdgLineHolizonL(x1, y1, x2, y2, x3, y3, x4, y4)) Then
                                        dists(0) = Math.Sqrt((x2 - x3) ^ 2 + (y2 - y3) ^ 2)
                                        dists(1) = Math.Sqrt((x2 - x4) ^ 2 + (y2 - y4) ^ 2)
                                        dists(2) = Math.Sqrt((x1 - x3) ^ 2 + (y1 - y3) ^ 2)
                                        dists(3) = Math.Sqrt((x1 - x4) ^ 2 + (y1 - y4) ^ 2)
                                        If dists(0) < minDist And dists(0) < dists(2) Then
                                            minDist = dists(0)
                                            nearLine.StPoint.ptX = x3
                                            nearLine.StPoint.ptY = y3
                                            nearLine.EnPoint.ptX = x4
                                            nearLine.EnPoint.ptY = y4
                                            nearIdx2 = j
                                            found = 1
                                        End If
                                        If dists(1) < minDist And dists(1) < dists(3) Then
                                            minDist = dists(1)
                                            nearLine.StPoint.ptX = x4
                                            nearLine.StPoint.ptY = y4
                                            nearLine.EnPoint.ptX = x3
                                            nearLine.EnPoint.ptY = y3
                                            nearIdx2 = j
                                            found = 1
                                        End If
                                    End If
                                Next
                                ' As in the first loop, the bridge and the joined line are
                                ' appended together, and the bridge is recorded as an opening.
                                If found = 1 Then
                                    If stepCnt = 0 Then
                                        chain(0).StPoint.ptX = x1
                                        chain(0).StPoint.ptY = y1
                                        chain(0).EnPoint.ptX = x2
                                        chain(0).EnPoint.ptY = y2
                                        cnt = cnt + 1
                                    End If
                                    chain(cnt).StPoint.ptX = x2
                                    chain(cnt).StPoint.ptY = y2
                                    chain(cnt).EnPoint.ptX = nearLine.StPoint.ptX
                                    chain(cnt).EnPoint.ptY = nearLine.StPoint.ptY
                                    chain(cnt + 1).StPoint.ptX = nearLine.StPoint.ptX
                                    chain(cnt + 1).StPoint.ptY = nearLine.StPoint.ptY
                                    chain(cnt + 1).EnPoint.ptX = nearLine.EnPoint.ptX
                                    chain(cnt + 1).EnPoint.ptY = nearLine.EnPoint.ptY
                                    openings(kaikoCnt).StPoint.ptX = x2
                                    openings(kaikoCnt).StPoint.ptY = y2
                                    openings(kaikoCnt).EnPoint.ptX = nearLine.StPoint.ptX
                                    openings(kaikoCnt).EnPoint.ptY = nearLine.StPoint.ptY
                                    cnt = cnt + 2
                                    kaikoCnt = kaikoCnt + 1
                                    linked = 1
                                    If nearIdx1 <> -1 Then
                                        usedIdx1.Add(nearIdx1)
                                    ElseIf nearIdx2 <> -1 Then
                                        usedIdx2.Add(nearIdx2)
                                    End If
                                End If
                            End If
                            If cnt > 0 Then
                                lastLine.StPoint.ptX = chain(cnt - 1).StPoint.ptX
                                lastLine.StPoint.ptY = chain(cnt - 1).StPoint.ptY
                                lastLine.EnPoint.ptX = chain(cnt - 1).EnPoint.ptX
                                lastLine.EnPoint.ptY = chain(cnt - 1).EnPoint.ptY
                            End If
                            stepCnt = stepCnt + 1
                        End If
                    End While
                End If

                ReDim Preserve chain(cnt - 1)

                ' Rooms from lines2 seeds go to the rows after those from lines1 seeds.
                If cnt > 0 And closed = 1 Then
                    For j = 0 To cnt - 1
                        stRoomAll(roomCnt, j).StPoint.ptX = chain(j).StPoint.ptX
                        stRoomAll(roomCnt, j).StPoint.ptY = chain(j).StPoint.ptY
                        stRoomAll(roomCnt, j).EnPoint.ptX = chain(j).EnPoint.ptX
                        stRoomAll(roomCnt, j).EnPoint.ptY = chain(j).EnPoint.ptY
                        If j = 0 Then
                            startPts(roomCnt).ptX = chain(j).StPoint.ptX
                            startPts(roomCnt).ptY = chain(j).StPoint.ptY
                        End If
                    Next
                    If kaikoCnt > 0 Then
                        For j = 0 To kaikoCnt - 1
                            stRoomKaiko(roomCnt, j).StPoint.ptX = openings(j).StPoint.ptX
                            stRoomKaiko(roomCnt, j).StPoint.ptY = openings(j).StPoint.ptY
                            stRoomKaiko(roomCnt, j).EnPoint.ptX = openings(j).EnPoint.ptX
                            stRoomKaiko(roomCnt, j).EnPoint.ptY = openings(j).EnPoint.ptY
                        Next
                    End If
                    roomCnt = roomCnt + 1
                End If
            End If
        Next

        ' stRoomAll2 has as many rows as traced rooms, so rows left free by dropped copies
        ' stay all zero.
        ReDim stRoomAll2(roomCnt - 1, stRoomAll.GetLength(1) - 1)
        ' stRoomKaiko2 takes its width from stRoomAll, matching stRoomAll2, so the packed opening
        ' rows line up with the packed line rows.
        ReDim stRoomKaiko2(roomCnt - 1, stRoomAll.GetLength(1) - 1)
        ' stRoomAll was sized above, so this check holds here. The block marks vertex-sharing
        ' rooms in neighbors.
        If Not stRoomAll Is Nothing Then
            ' lastRoom spans every row of stRoomAll, not only the roomCnt traced ones. Unfilled
            ' rows get last1 -1 and do no work.
            lastRoom = stRoomAll.GetLength(0) - 1
            For i = 0 To lastRoom
                last1 = -1
                For j = 0 To stRoomAll.GetLength(1) - 1
                    ' A first point at exactly (0, 0) marks the end of a room's lines. Rows
                    ' never filled read as empty at column 0, so last1 stays -1.
                    If stRoomAll(i, j).StPoint.ptX = 0 And stRoomAll(i, j).StPoint.ptY = 0 Then
                        Exit For
                    Else
                        last1 = last1 + 1
                    End If
                Next
                ' Each start point of room i is tried in turn as a shared vertex.
                For j = 0 To last1
                    x1 = stRoomAll(i, j).StPoint.ptX
                    y1 = stRoomAll(i, j).StPoint.ptY
                    If Not (x1 = 0 And y1 = 0) Then
                        last2 = stRoomAll.GetLength(0) - 1
                        ' roomCnt is reused here as the column counter into neighbors. The
                        ' traced room count was already used for sizing stRoomAll2.
                        roomCnt = 0
                        ' Every other row k of stRoomAll is scanned, including empty rows, which
                        ' get last3 -1 and cannot match.
                        For k = 0 To last2
                            found = 0
                            If k <> i Then
                                last3 = -1
                                For n = 0 To stRoomAll.GetLength(1) - 1
                                    If stRoomAll(k, n).StPoint.ptX = 0 And stRoomAll(k, n).StPoint.ptY = 0 Then
                                        Exit For
                                    Else
                                        last3 = last3 + 1
                                    End If
                                Next
                                For n = 0 To last3
                                    x3 = stRoomAll(k, n).StPoint.ptX
                                    y3 = stRoomAll(k, n).StPoint.ptY
                                    x4 = stRoomAll(k, n).EnPoint.ptX
                                    y4 = stRoomAll(k, n).EnPoint.ptY
                                    ' A vertex of room i matches room k when it lies within 0.01
                                    ' of either end of any line of room k.
                                    If Math.Abs(x1 - x3) < 0.01 And Math.Abs(y1 - y3) < 0.01 Then
                                        found = 1
                                        Exit For
                                    ElseIf Math.Abs(x1 - x4) < 0.01 And Math.Abs(y1 - y4) < 0.01 Then
                                        found = 1
                                        Exit For
                                    End If
                                Next
                                If found = 1 Then
                                    ' A neighbour is stored as k + 1, so 0 in neighbors means
                                    ' an empty slot.
                                    neighbors(i, roomCnt) = k + 1
                                    roomCnt = roomCnt + 1
                                End If
                            End If
                        Next
                        ' found is the value left by the last room k scanned. The vertex loop
                        ' stops early only when that last room shared the vertex.
                        If found = 1 Then
                            Exit For
                        End If
                    End If
                Next
            Next
        End If

        '同じ部屋を２重に構成している部屋を確認し重複を解除する
        usedIdx1.Clear()
        ' In this second pass, rooms are copied to stRoomAll2 in index order, skipping any row
        ' listed as a neighbour of a row already copied.
        If Not stRoomAll Is Nothing Then
            lastRoom = stRoomAll.GetLength(0) - 1
            cnt = 0
            For i = 0 To lastRoom
                ' A room listed as a neighbour of a room already kept is not copied. Of a
                ' group of rooms that share vertices, the one with the lowest index is kept.
                ' Kept rooms are packed into stRoomAll2 in their original order.
                If usedIdx1.Contains(i) = False Then
                    ' All neighbours of the kept room are marked before its lines are copied, so
                    ' any later row sharing one of its vertices is not copied.
                    For j = 0 To neighbors.GetLength(1) - 1
                        If neighbors(i, j) > 0 Then
                            ' neighbors stores k + 1, so 1 is subtracted to get the row index
                            ' back.
                            usedIdx1.Add(neighbors(i, j) - 1)
                        End If
                    Next
                    last1 = -1
                    For j = 0 To stRoomAll.GetLength(1) - 1
                        If stRoomAll(i, j).StPoint.ptX = 0 And stRoomAll(i, j).StPoint.ptY = 0 Then
                            Exit For
                        Else
                            last1 = last1 + 1
                        End If
                    Next
                    ' Lines are copied column for column, so the copied room keeps its seed line
                    ' in column 0.
                    For j = 0 To last1
                        x1 = stRoomAll(i, j).StPoint.ptX
                        y1 = stRoomAll(i, j).StPoint.ptY
                        x2 = stRoomAll(i, j).EnPoint.ptX
                        y2 = stRoomAll(i, j).EnPoint.ptY
                        stRoomAll2(cnt, j).StPoint.ptX = x1
                        stRoomAll2(cnt, j).StPoint.ptY = y1
                        stRoomAll2(cnt, j).EnPoint.ptX = x2
                        stRoomAll2(cnt, j).EnPoint.ptY = y2
                    Next
                    ' Openings are copied over the same column range as the lines. A room
                    ' never has more bridges than lines, so this covers all of them.
                    For j = 0 To last1
                        ' The opening row is copied over the line range 0 to last1, so trailing
                        ' zero openings come across as zeros.
                        x1 = stRoomKaiko(i, j).StPoint.ptX
                        y1 = stRoomKaiko(i, j).StPoint.ptY
                        x2 = stRoomKaiko(i, j).EnPoint.ptX
                        y2 = stRoomKaiko(i, j).EnPoint.ptY
                        stRoomKaiko2(cnt, j).StPoint.ptX = x1
                        stRoomKaiko2(cnt, j).StPoint.ptY = y1
                        stRoomKaiko2(cnt, j).EnPoint.ptX = x2
                        stRoomKaiko2(cnt, j).EnPoint.ptY = y2
                    Next
                    ' cnt is the next free row of stRoomAll2. Rows beyond the last kept room stay
                    ' all zero.
                    cnt = cnt + 1
                End If
            Next
        End If

        ' UBound is -1 for an empty list, so ub is -1 only when both lists are empty. Example:
        ' three horizontal texts and no vertical ones give 2 + (-1) + 1 = 2, so there are
        ' three slots.
        ub = UBound(stEnterMojiH) + UBound(stEnterMojiV) + 1
        If ub < 0 Then
            ' When there is no horizontal or vertical text, an error message is shown and the
            ' method returns before any room is named.
            MessageBox.Show("室名が入力されていません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' EnterMoji gets one slot per text of both kinds. It is trimmed to the non-numeric count
        ' after both loops.
        ReDim EnterMoji(ub)
        cnt = 0
        ' Horizontal texts are copied first, so in a room with several texts the horizontal ones
        ' are matched before the vertical ones.
        For i = 0 To UBound(stEnterMojiH)
            moji = stEnterMojiH(i).Moji.EchMoji
            ' Purely numeric strings are left out, so they can never name a room.
            If Not IsNumeric(moji) Then
                ' Each text keeps its own Scale, which is used below to bring its position to
                ' MainScale before the inside test.
                EnterMoji(cnt).Scale = stEnterMojiH(i).Scale
                EnterMoji(cnt).Moji.EchMoji = moji
                EnterMoji(cnt).Moji.ptX = stEnterMojiH(i).Moji.ptX
                EnterMoji(cnt).Moji.ptY = stEnterMojiH(i).Moji.ptY
                cnt = cnt + 1
            End If
        Next
        For i = 0 To UBound(stEnterMojiV)
            moji = stEnterMojiV(i).Moji.EchMoji
            If Not IsNumeric(moji) Then
                EnterMoji(cnt).Scale = stEnterMojiV(i).Scale
                EnterMoji(cnt).Moji.EchMoji = stEnterMojiV(i).Moji.EchMoji
                EnterMoji(cnt).Moji.ptX = stEnterMojiV(i).Moji.ptX
                EnterMoji(cnt).Moji.ptY = stEnterMojiV(i).Moji.ptY
                cnt = cnt + 1
            End If
        Next
        ' If every text was numeric, EnterMoji becomes empty. No room is then classified, and
        ' the check after the loop reports that there are no rooms.
        ReDim Preserve EnterMoji(cnt - 1)
        ' The three indices start at -1, meaning none found. Each rises as a matching room is
        ' filed, and the checks after the loop test for -1.
        roukaIdx = -1
        kaidanIdx = -1
        eachIdx = -1
        ' The row counts fix the limits checked below: two corridors, three stairs, one chosen
        ' room, and one row per traced room for ordinary rooms.
        ReDim stRoomRouka(1, stRoomAll2.GetLength(1) - 1)
        ' stRoomRoukaOfst has two rows, one per stored corridor, and receives row 0 of lnLstSum
        ' after each corridor offset.
        ReDim stRoomRoukaOfst(1, stRoomAll2.GetLength(1) - 1)
        ReDim stRoomKaidan(2, stRoomAll2.GetLength(1) - 1)
        ' stRoomEach has one row per packed room, so even if every room is ordinary, each gets its
        ' own row.
        ReDim stRoomEach(stRoomAll2.GetLength(0) - 1, stRoomAll2.GetLength(1) - 1)
        ' stRoomChoice is a single row. When several rooms match ChoiceRoom, the last one met is
        ' what remains, over the columns it wrote.
        ReDim stRoomChoice(stRoomAll2.GetLength(1) - 1)
        ReDim stKaikoRouka(1, stRoomAll2.GetLength(1) - 1)
        ReDim stKaikoKaidan(2, stRoomAll2.GetLength(1) - 1)
        ReDim stKaikoEach(stRoomAll2.GetLength(0) - 1, stRoomAll2.GetLength(1) - 1)
        ReDim stKaikoChoice(stRoomAll2.GetLength(1) - 1)
        ' Ordinary rooms keep up to three door openings each; each stair keeps one.
        ReDim stKaikoENTEach(stRoomAll2.GetLength(0) - 1, 2)
        ' stKaikoENTKaidan has one column per stair, column 0, which holds that stair's entrance.
        ReDim stKaikoENTKaidan(2, 0)
        ' ofstWork has the same width as the corridor path rows it copies.
        ReDim ofstWork(1, stRoomAll2.GetLength(1) - 1)
        ' stRoomAll3 receives the rooms that contain no vertex of another room, packed from row 0.
        ReDim stRoomAll3(stRoomAll2.GetLength(0) - 1, stRoomAll2.GetLength(1) - 1)
        ' cnt counts the rows written to stRoomAll3.
        cnt = 0
        lastRoom = stRoomAll2.GetLength(0) - 1
        For i = 0 To lastRoom
            last1 = -1
            For j = 0 To stRoomAll2.GetLength(1) - 1
                If stRoomAll2(i, j).StPoint.ptX = 0 And stRoomAll2(i, j).StPoint.ptY = 0 Then
                    Exit For
                Else
                    last1 = last1 + 1
                End If
            Next
            ' At least two lines are needed. Empty rows and one-line rows are skipped.
            If last1 > 0 Then
                ' LineBoundary(last1) comes first and the Bound arrays are filled after it.
                ' JdgPntInPoly3 below takes only a point, so it tests against the outline
                ' loaded here.
                Call Calculation2D.LineBoundary(last1)
                ' The Bound arrays are filled in line order for indices 0 to last1, matching the
                ' count passed to LineBoundary.
                For j = 0 To last1
                    x1 = stRoomAll2(i, j).StPoint.ptX
                    y1 = stRoomAll2(i, j).StPoint.ptY
                    x2 = stRoomAll2(i, j).EnPoint.ptX
                    y2 = stRoomAll2(i, j).EnPoint.ptY
                    MyCal.BoundX1(j) = x1
                    MyCal.BoundY1(j) = y1
                    MyCal.BoundX2(j) = x2
                    MyCal.BoundY2(j) = y2
                Next

                ' A room that has any vertex of another room inside it is left out of
                ' stRoomAll3 and gets no name.
                inside = 0
                ' Every other packed row is tested. Empty rows get last3 -1 and add nothing.
                For k = 0 To lastRoom
                    If k <> i Then
                        last3 = -1
                        For n = 0 To stRoomAll2.GetLength(1) - 1
                            If stRoomAll2(k, n).StPoint.ptX = 0 And stRoomAll2(k, n).StPoint.ptY = 0 Then
                                Exit For
                            Else
                                last3 = last3 + 1
                            End If
                        Next
                        For n = 0 To last3
                            x1 = stRoomAll2(k, n).StPoint.ptX
                            y1 = stRoomAll2(k, n).StPoint.ptY
                            ' inside is not reset inside the loop and the loop does not stop, so a
                            ' single vertex found inside is enough.
                            If MyCal.JdgPntInPoly3(x1, y1) = True Then
                                inside = 1
                            End If
                        Next
                    End If
                Next
                ' A skipped room still keeps its row in stRoomAll2, but no stRoomAll3 row is
                ' written and no text is matched to it.
                If inside = 0 Then
                    For j = 0 To last1
                        stRoomAll3(cnt, j).StPoint.ptX = stRoomAll2(i, j).StPoint.ptX
                        stRoomAll3(cnt, j).StPoint.ptY = stRoomAll2(i, j).StPoint.ptY
                        stRoomAll3(cnt, j).EnPoint.ptX = stRoomAll2(i, j).EnPoint.ptX
                        stRoomAll3(cnt, j).EnPoint.ptY = stRoomAll2(i, j).EnPoint.ptY
                    Next
                    ' cnt counts the rows of stRoomAll3 as they are written.
                    cnt = cnt + 1
                    inside = 0
                    ' The corridor branch below reloads the Bound arrays from a copy of room i's
                    ' own outline before ChckLine, so later texts in this loop are again tested
                    ' against room i.
                    For k = 0 To UBound(EnterMoji)
                        ' Text positions are rescaled to the main drawing scale before the
                        ' inside test. Example: text at scale 50 with MainScale 100 gives
                        ' ratio 0.5, so (4000, 2000) is tested as (2000, 1000).
                        ratio = EnterMoji(k).Scale / MainScale
                        ' The rescaled point is used only for the inside test. The stored text
                        ' keeps its original position.
                        x1 = EnterMoji(k).Moji.ptX * ratio
                        y1 = EnterMoji(k).Moji.ptY * ratio
                        If MyCal.JdgPntInPoly3(x1, y1) = True Then
                            moji = EnterMoji(k).Moji.EchMoji
                            ' The tests run in this order. Text naming a corridor is never
                            ' tested for stairs or for the chosen room. A room with several
                            ' texts inside it is filed once per matching text.
                            If Regex.IsMatch(moji, "廊下|通路") Then
                                ' roukaIdx is raised before the limit test, so it counts every
                                ' corridor text met, and values of 2 or more skip storage.
                                roukaIdx = roukaIdx + 1
                                ' Only two corridors are stored. Further corridor names raise
                                ' a notice, but roukaIdx still rises.
                                If roukaIdx < 2 Then
                                    ' lines1 is reused as a scratch copy of the corridor
                                    ' outline, because the traced wall lines are no longer
                                    ' needed.
                                    ReDim lines1(last1)
                                    ' The corridor outline goes to both stRoomRouka and lines1 in
                                    ' one pass, column for column.
                                    For j = 0 To last1
                                        stRoomRouka(roukaIdx, j).StPoint.ptX = stRoomAll2(i, j).StPoint.ptX
                                        stRoomRouka(roukaIdx, j).StPoint.ptY = stRoomAll2(i, j).StPoint.ptY
                                        stRoomRouka(roukaIdx, j).EnPoint.ptX = stRoomAll2(i, j).EnPoint.ptX
                                        stRoomRouka(roukaIdx, j).EnPoint.ptY = stRoomAll2(i, j).EnPoint.ptY
                                        lines1(j).StPoint.ptX = stRoomRouka(roukaIdx, j).StPoint.ptX
                                        lines1(j).StPoint.ptY = stRoomRouka(roukaIdx, j).StPoint.ptY
                                        lines1(j).EnPoint.ptX = stRoomRouka(roukaIdx, j).EnPoint.ptX
                                        lines1(j).EnPoint.ptY = stRoomRouka(roukaIdx, j).EnPoint.ptY
                                    Next
                                    ' ub is reused as the last index of the corridor outline,
                                    ' since the wall count is no longer needed.
                                    ub = UBound(lines1)
                                    Call Calculation2D.LineBoundary(ub)
                                    MyCal.LengthDft = 100
                                    For j = 0 To ub
                                        MyCal.BoundX1(j) = lines1(j).StPoint.ptX
                                        MyCal.BoundY1(j) = lines1(j).StPoint.ptY
                                        MyCal.BoundX2(j) = lines1(j).EnPoint.ptX
                                        MyCal.BoundY2(j) = lines1(j).EnPoint.ptY
                                    Next
                                    ' If ChckLine returns False, the list is reversed both in
                                    ' order and in each line, so OffsetMake always gets the
                                    ' orientation ChckLine accepts. Example: A→B, B→C, C→A
                                    ' becomes A→C, C→B, B→A.
                                    If MyCal.ChckLine() = True Then
                                        ' Array assignment makes lines2 refer to the same array as
                                        ' lines1. lines1 is next given a new array by ReDim before
                                        ' it is written, so the shared array is not changed
                                        ' through it.
                                        lines2 = lines1
                                    Else
                                        ub = UBound(lines1)
                                        ReDim lines2(ub)
                                        For j = 0 To ub
                                            x1 = lines1(j).StPoint.ptX
                                            y1 = lines1(j).StPoint.ptY
                                            x2 = lines1(j).EnPoint.ptX
                                            y2 = lines1(j).EnPoint.ptY
                                            ' Writing to ub - j reverses the order while swapping
                                            ' the ends within each line, as in the example above.
                                            lines2(ub - j).StPoint.ptX = x2
                                            lines2(ub - j).StPoint.ptY = y2
                                            lines2(ub - j).EnPoint.ptX = x1
                                            lines2(ub - j).EnPoint.ptY = y1
                                        Next
                                    End If
                                    ' offsetDist is a single variable, so the stair step below
                                    ' uses, for both corridors, the value left by the last
                                    ' corridor processed.
                                    ofstResult = 0
                                    offsetDist = 0
                                    ' The offset is tried with CrdrDist, then half, then a
                                    ' quarter, then a fixed 100. A try fails when ofstResult
                                    ' comes back 0 or SqareSum holds more than one entry.
                                    ' Example with CrdrDist 600: 600, 300, 150, 100.
                                    ' offsetDist keeps the distance that worked and stays 0 if
                                    ' all four fail.
                                    Call ModelWork.OffsetMake(lines2, CrdrDist, ofstResult)
                                    ' The result counts as usable only when ofstResult is non-zero
                                    ' and SqareSum has at most one entry, that is, a UBound of 0
                                    ' or less.
                                    If ofstResult = 0 Or UBound(SqareSum) > 0 Then
                                        ' A notice is shown and the half distance is tried on the
                                        ' same oriented outline.
                                        MessageBox.Show("廊下通行位置を壁から1/2に調整しました。")
                                        ofstResult = 0
                                        Call ModelWork.OffsetMake(lines2, CrdrDist / 2, ofstResult)
                                        If ofstResult = 0 Or UBound(SqareSum) > 0 Then
                                            MessageBox.Show("１／４をトライ")
                                            ofstResult = 0
                                            Call ModelWork.OffsetMake(lines2, CrdrDist / 4, ofstResult)
                                            If ofstResult = 0 Or UBound(SqareSum) > 0 Then
                                                MessageBox.Show("１００をトライ")
                                                ofstResult = 0
                                                Call ModelWork.OffsetMake(lines2, 100, ofstResult)
                                                If ofstResult = 0 Or UBound(SqareSum) > 0 Then
                                                    ' After the fourth failure, an error with the room
                                                    ' index is shown and offsetDist stays 0.
                                                    MessageBox.Show("No." & i & "　有効な領域を算出できません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                                Else
                                                    offsetDist = 100
                                                End If
                                            Else
                                                offsetDist = CrdrDist / 4
                                            End If
                                        Else
                                            offsetDist = CrdrDist / 2
                                        End If
                                    Else
                                        offsetDist = CrdrDist
                                    End If

                                    ' Row 0 of lnLstSum is read as the result of the
                                    ' OffsetMake call just made. It is copied out here, before
                                    ' the next OffsetMake call.
                                    last3 = -1
                                    ' last3 counts the leading entries of row 0 up to the first
                                    ' all-zero start point.
                                    For n = 0 To lnLstSum.GetLength(1) - 1
                                        If lnLstSum(0, n).StPoint.ptX = 0 And lnLstSum(0, n).StPoint.ptY = 0 Then
                                            Exit For
                                        Else
                                            last3 = last3 + 1
                                        End If
                                    Next
                                    ' The corridor path segments are copied into this corridor's
                                    ' row of stRoomRoukaOfst, in the order OffsetMake left them.
                                    For n = 0 To last3
                                        stRoomRoukaOfst(roukaIdx, n).StPoint.ptX = lnLstSum(0, n).StPoint.ptX
                                        stRoomRoukaOfst(roukaIdx, n).StPoint.ptY = lnLstSum(0, n).StPoint.ptY
                                        stRoomRoukaOfst(roukaIdx, n).EnPoint.ptX = lnLstSum(0, n).EnPoint.ptX
                                        stRoomRoukaOfst(roukaIdx, n).EnPoint.ptY = lnLstSum(0, n).EnPoint.ptY
                                    Next

                                    ' The corridor's openings are copied from stRoomKaiko2 over
                                    ' the line range 0 to last1, so row roukaIdx of stKaikoRouka
                                    ' holds its bridge openings followed by zeros.
                                    For j = 0 To last1
                                        stKaikoRouka(roukaIdx, j).StPoint.ptX = stRoomKaiko2(i, j).StPoint.ptX
                                        stKaikoRouka(roukaIdx, j).StPoint.ptY = stRoomKaiko2(i, j).StPoint.ptY
                                        stKaikoRouka(roukaIdx, j).EnPoint.ptX = stRoomKaiko2(i, j).EnPoint.ptX
                                        stKaikoRouka(roukaIdx, j).EnPoint.ptY = stRoomKaiko2(i, j).EnPoint.ptY
                                    Next
                                Else
                                    ' A third or later corridor shows a notice and is not stored.
                                    MessageBox.Show("廊下（通路）は２カ所まで登録できます。", "注意")
                                End If

                            ElseIf Regex.IsMatch(moji, "階段") Then
                                ' kaidanIdx is raised before the limit test, and the Else branch
                                ' sets it back to 2. It therefore never passes 2, so the entrance
                                ' tables sized from it below stay in range.
                                kaidanIdx = kaidanIdx + 1
                                ' Only three stairs are stored. Further stair names raise a
                                ' notice and are not counted.
                                If kaidanIdx < 3 Then
                                    ' The stair outline is copied to its row of stRoomKaidan, and
                                    ' its openings to the same row of stKaikoKaidan.
                                    For j = 0 To last1
                                        stRoomKaidan(kaidanIdx, j).StPoint.ptX = stRoomAll2(i, j).StPoint.ptX
                                        stRoomKaidan(kaidanIdx, j).StPoint.ptY = stRoomAll2(i, j).StPoint.ptY
                                        stRoomKaidan(kaidanIdx, j).EnPoint.ptX = stRoomAll2(i, j).EnPoint.ptX
                                        stRoomKaidan(kaidanIdx, j).EnPoint.ptY = stRoomAll2(i, j).EnPoint.ptY
                                    Next
                                    For j = 0 To last1
                                        stKaikoKaidan(kaidanIdx, j).StPoint.ptX = stRoomKaiko2(i, j).StPoint.ptX
                                        stKaikoKaidan(kaidanIdx, j).StPoint.ptY = stRoomKaiko2(i, j).StPoint.ptY
                                        stKaikoKaidan(kaidanIdx, j).EnPoint.ptX = stRoomKaiko2(i, j).EnPoint.ptX
                                        stKaikoKaidan(kaidanIdx, j).EnPoint.ptY = stRoomKaiko2(i, j).EnPoint.ptY
                                    Next
                                Else
                                    MessageBox.Show("階段は３カ所まで登録できます。", "注意")
                                    kaidanIdx = 2
                                End If

                            ElseIf ChoiceRoom <> "" AndAlso Regex.IsMatch(moji, ChoiceRoom) Then
                                ' ChoiceRoom is used as a regular expression pattern, so
                                ' characters such as . or | in it act as regex syntax, not as
                                ' literal text.
                                For j = 0 To last1
                                    stRoomChoice(j).StPoint.ptX = stRoomAll2(i, j).StPoint.ptX
                                    stRoomChoice(j).StPoint.ptY = stRoomAll2(i, j).StPoint.ptY
                                    stRoomChoice(j).EnPoint.ptX = stRoomAll2(i, j).EnPoint.ptX
                                    stRoomChoice(j).EnPoint.ptY = stRoomAll2(i, j).EnPoint.ptY
                                Next
                                For j = 0 To last1
                                    stKaikoChoice(j).StPoint.ptX = stRoomKaiko2(i, j).StPoint.ptX
                                    stKaikoChoice(j).StPoint.ptY = stRoomKaiko2(i, j).StPoint.ptY
                                    stKaikoChoice(j).EnPoint.ptX = stRoomKaiko2(i, j).EnPoint.ptX
                                    stKaikoChoice(j).EnPoint.ptY = stRoomKaiko2(i, j).EnPoint.ptY
                                Next
                            Else

                                ' Every other named room becomes an ordinary room with its own
                                ' row, in the order the rooms are met.
                                eachIdx = eachIdx + 1
                                ' The room outline and its openings are copied to row eachIdx of
                                ' stRoomEach and stKaikoEach.
                                For j = 0 To last1
                                    stRoomEach(eachIdx, j).StPoint.ptX = stRoomAll2(i, j).StPoint.ptX
                                    stRoomEach(eachIdx, j).StPoint.ptY = stRoomAll2(i, j).StPoint.ptY
                                    stRoomEach(eachIdx, j).EnPoint.ptX = stRoomAll2(i, j).EnPoint.ptX
                                    stRoomEach(eachIdx, j).EnPoint.ptY = stRoomAll2(i, j).EnPoint.ptY
                                Next
                                For j = 0 To last1
                                    stKaikoEach(eachIdx, j).StPoint.ptX = stRoomKaiko2(i, j).StPoint.ptX
                                    stKaikoEach(eachIdx, j).StPoint.ptY = stRoomKaiko2(i, j).StPoint.ptY
                                    stKaikoEach(eachIdx, j).EnPoint.ptX = stRoomKaiko2(i, j).EnPoint.ptX
                                    stKaikoEach(eachIdx, j).EnPoint.ptY = stRoomKaiko2(i, j).EnPoint.ptY
                                Next
                            End If
                        End If
                    Next
                End If
            End If
        Next

        ' Ordinary rooms, corridors and stairs are all required; the first one missing ends
        ' the method with a message.
        If eachIdx < 0 Then
            ' The checks run in this order, so a drawing with neither ordinary rooms nor corridors
            ' reports only the first.
            MessageBox.Show("部屋がありません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        ElseIf roukaIdx < 0 Then
            MessageBox.Show("廊下がありません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        ElseIf kaidanIdx < 0 Then
            MessageBox.Show("階段がありません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        '   廊下の出入口抽出
        ReDim entLines(roukaIdx, kaidanIdx)
        ' entLines2 has the same shape as entLines. Cells for a stair or corridor with no crossing
        ' stay all zero.
        ReDim entLines2(roukaIdx, kaidanIdx)

        ' Each stair in turn: its openings that pair with a corridor opening become its
        ' entrance, and the corridor walking path is split where that entrance meets it.
        lastRoom = kaidanIdx
        ' kaidanIdx is at least 0 after the checks above, so this always holds here.
        If lastRoom > -1 Then
            For i = 0 To lastRoom
                ' cnt counts the entrances stored for this stair, and hasEnt notes whether any
                ' opening paired with a corridor.
                cnt = 0
                hasEnt = 0
                last1 = -1
                ' The width of stKaikoEach is used as the bound. It equals the width of
                ' stKaikoKaidan, since both were sized from stRoomAll2.GetLength(1).
                For n = 0 To stKaikoEach.GetLength(1) - 1
                    If stKaikoKaidan(i, n).StPoint.ptX = 0 And stKaikoKaidan(i, n).StPoint.ptY = 0 Then
                        Exit For
                    Else
                        last1 = last1 + 1
                    End If
                Next
                ' Each opening of the stair is tried against corridor 0 first, and against
                ' corridor 1 only if corridor 0 gave no match.
                For j = 0 To last1
                    x1 = stKaikoKaidan(i, j).StPoint.ptX
                    y1 = stKaikoKaidan(i, j).StPoint.ptY
                    x2 = stKaikoKaidan(i, j).EnPoint.ptX
                    y2 = stKaikoKaidan(i, j).EnPoint.ptY
                    len1 = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
                    ' The opening's midpoint is what gets projected onto each corridor opening, so
                    ' its distance measures how far apart the two openings lie across the wall.
                    midX = (x1 + x2) / 2
                    midY = (y1 + y2) / 2
                    found = 0

                    ' last2 counts corridor 0's openings up to the first all-zero entry.
                    last2 = -1
                    For n = 0 To stKaikoRouka.GetLength(1) - 1
                        If stKaikoRouka(0, n).StPoint.ptX = 0 And stKaikoRouka(0, n).StPoint.ptY = 0 Then
                            Exit For
                        Else
                            last2 = last2 + 1
                        End If
                    Next
                    For k = 0 To last2
                        x3 = stKaikoRouka(0, k).StPoint.ptX
                        y3 = stKaikoRouka(0, k).StPoint.ptY
                        x4 = stKaikoRouka(0, k).EnPoint.ptX
                        y4 = stKaikoRouka(0, k).EnPoint.ptY
                        len2 = Math.Sqrt((x4 - x3) ^ 2 + (y4 - y3) ^ 2)
                        ' NormalPntToSegLineC is called twice with the same arguments, once for
                        ' each coordinate of the foot.
                        footX = MyCal.NormalPntToSegLineC(midX, midY, x3, y3, x4, y4).ptX
                        footY = MyCal.NormalPntToSegLineC(midX, midY, x3, y3, x4, y4).ptY
                        dist1 = Math.Sqrt((footX - midX) ^ 2 + (footY - midY) ^ 2)
                        ' A stair opening pairs with a corridor opening when the two are
                        ' parallel, lie within a wall thickness plus 1 of each other, and
                        ' differ in width by less than 200. Both rooms bridged the same gap in
                        ' the wall from their own side. Example with MaxWallWdth 150: a 900
                        ' wide stair opening and an 850 wide corridor opening 120 apart match.
                        If MyCal.JdgParallelL(x1, y1, x2, y2, x3, y3, x4, y4) Then
                            If dist1 < MaxWallWdth + 1 Then
                                If Math.Abs(len2 - len1) < 200 Then
                                    found = 1
                                    hasEnt = 1
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                    ' Corridor 1 is consulted only for an opening that found no partner in
                    ' corridor 0. An empty corridor 1 row gives last2 -1 and no match.
                    If found = 0 Then
                        last2 = -1
                        For n = 0 To stKaikoRouka.GetLength(1) - 1
                            If stKaikoRouka(1, n).StPoint.ptX = 0 And stKaikoRouka(1, n).StPoint.ptY = 0 Then
                                Exit For
                            Else
                                last2 = last2 + 1
                            End If
                        Next
                        For k = 0 To last2
                            x3 = stKaikoRouka(1, k).StPoint.ptX
                            y3 = stKaikoRouka(1, k).StPoint.ptY
                            x4 = stKaikoRouka(1, k).EnPoint.ptX
                            y4 = stKaikoRouka(1, k).EnPoint.ptY
                            len2 = Math.Sqrt((x4 - x3) ^ 2 + (y4 - y3) ^ 2)
                            footX = MyCal.NormalPntToSegLineC(midX, midY, x3, y3, x4, y4).ptX
                            footY = MyCal.NormalPntToSegLineC(midX, midY, x3, y3, x4, y4).ptY
                            dist1 = Math.Sqrt((footX - midX) ^ 2 + (footY - midY) ^ 2)
                            If MyCal.JdgParallelL(x1, y1, x2, y2, x3, y3, x4, y4) Then
                                If dist1 < MaxWallWdth + 1 Then
                                    If Math.Abs(len2 - len1) < 200 Then
                                        found = 1
                                        hasEnt = 1
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' The first paired opening becomes the stair entrance, and cnt stops later
                    ' ones from overwriting it.
                    If found = 1 Then
                        ' A stair keeps one entrance, the single column of stKaikoENTKaidan.
                        ' Later matches for the same stair only raise a notice.
                        If cnt < 1 Then

                            ' The entrance is the stair's own opening, not the corridor opening it
                            ' paired with.
                            stKaikoENTKaidan(i, 0).StPoint.ptX = x1
                            stKaikoENTKaidan(i, 0).StPoint.ptY = y1
                            stKaikoENTKaidan(i, 0).EnPoint.ptX = x2
                            stKaikoENTKaidan(i, 0).EnPoint.ptY = y2
                            cnt = cnt + 1
                        Else
                            MessageBox.Show("階段の出入口は１カ所まで登録できます。", "通知")
                        End If
                    End If
                Next
                ' The split below works from the stair's entrance, not from its last opening.
                x1 = stKaikoENTKaidan(i, 0).StPoint.ptX : y1 = stKaikoENTKaidan(i, 0).StPoint.ptY
                ' When the stair has no paired opening, the entrance cell is all zero and hasEnt
                ' is 0, so the split below is skipped.
                x2 = stKaikoENTKaidan(i, 0).EnPoint.ptX : y2 = stKaikoENTKaidan(i, 0).EnPoint.ptY
                midX = (x1 + x2) / 2 : midY = (y1 + y2) / 2
                ' Corridor 0 is searched first. Corridor 1 is tried only when no segment of
                ' corridor 0 was within reach, and its splits go to row 1.
                If hasEnt <> 0 Then
                    ' found records whether corridor 0 was split for this stair, and it decides
                    ' whether corridor 1 is tried.
                    found = 0
                    lastOfst = -1
                    ' lastOfst is the index of the last corridor 0 path segment, found by scanning
                    ' to the first all-zero start.
                    For n = 0 To stRoomRoukaOfst.GetLength(1) - 1
                        If stRoomRoukaOfst(0, n).StPoint.ptX = 0 And stRoomRoukaOfst(0, n).StPoint.ptY = 0 Then
                            Exit For
                        Else
                            lastOfst = lastOfst + 1
                        End If
                    Next
                    If lastOfst > -1 Then
                        ' A VB For loop reads its upper bound once, so the segments appended at
                        ' lastOfst + 1 during this loop are not visited by it.
                        For n = 0 To lastOfst
                            x5 = stRoomRoukaOfst(0, n).StPoint.ptX
                            y5 = stRoomRoukaOfst(0, n).StPoint.ptY
                            x6 = stRoomRoukaOfst(0, n).EnPoint.ptX
                            y6 = stRoomRoukaOfst(0, n).EnPoint.ptY
                            footX = MyCal.NormalPntToSegLineC(midX, midY, x5, y5, x6, y6).ptX
                            footY = MyCal.NormalPntToSegLineC(midX, midY, x5, y5, x6, y6).ptY
                            ' len1 is the perpendicular reach from the entrance midpoint to the
                            ' foot on this path segment.
                            len1 = Math.Sqrt((footX - midX) ^ 2 + (footY - midY) ^ 2)
                            ' A path segment is a split candidate only if it passes JdgParallelL
                            ' with the entrance line and JdgLineSegPoint accepts the foot on it.
                            If MyCal.JdgParallelL(x1, y1, x2, y2, x5, y5, x6, y6) Then
                                If MyCal.JdgLineSegPoint(footX, footY, x5, y5, x6, y6) Then
                                    ' The reach allowed is the offset distance plus a wall
                                    ' thickness plus 1. Example: offsetDist 300 and
                                    ' MaxWallWdth 150 give 451, so a path segment 460 from the
                                    ' door midpoint is not used.
                                    If len1 < offsetDist + MaxWallWdth + 1 Then
                                        ' entLines(corridor, stair) keeps the short link from
                                        ' the stair door midpoint to the foot on the corridor
                                        ' path.
                                        entLines(0, i).StPoint.ptX = midX
                                        ' entLines for this corridor and stair is overwritten by
                                        ' each segment that passes, so the last such segment in
                                        ' scan order is what remains.
                                        entLines(0, i).StPoint.ptY = midY
                                        entLines(0, i).EnPoint.ptX = footX
                                        entLines(0, i).EnPoint.ptY = footY

                                        ' Segment n is split at the foot. It now ends at the
                                        ' foot, and a new segment from the foot to its old end
                                        ' is added after the last used slot. This turns the
                                        ' foot into a corner of the path that other code can
                                        ' use as an end point.
                                        stRoomRoukaOfst(0, n).EnPoint.ptX = footX
                                        ' The split keeps the segment's start and moves its end to
                                        ' the foot. x6 and y6 still hold the old end for the new
                                        ' tail.
                                        stRoomRoukaOfst(0, n).EnPoint.ptY = footY

                                        ' The tail goes into the slot right after the last used
                                        ' one. The loop bound above is unchanged by this.
                                        lastOfst = lastOfst + 1
                                        stRoomRoukaOfst(0, lastOfst).StPoint.ptX = footX
                                        stRoomRoukaOfst(0, lastOfst).StPoint.ptY = footY
                                        stRoomRoukaOfst(0, lastOfst).EnPoint.ptX = x6
                                        stRoomRoukaOfst(0, lastOfst).EnPoint.ptY = y6
                                        ' found stays 1 even if later segments also pass, and the
                                        ' loop goes on to test them.
                                        found = 1

                                        ' minDist and nearIdx are reset for each split, so the
                                        ' opposite-segment search starts fresh.
                                        minDist = 1000000
                                        nearIdx = -1
                                        ' Among the other segments parallel to the split one,
                                        ' the nearest is searched whose own foot from this
                                        ' point lies on it. That segment is split the same
                                        ' way, and the crossing from one foot to the other is
                                        ' kept in entLines2. The range stops at lastOfst - 1,
                                        ' so the tail just added is not a candidate.
                                        For p = 0 To lastOfst - 1
                                            ' The candidates run to lastOfst - 1, read after the
                                            ' tail was appended, so they include every segment
                                            ' except the tail itself.
                                            x7 = stRoomRoukaOfst(0, p).StPoint.ptX
                                            y7 = stRoomRoukaOfst(0, p).StPoint.ptY
                                            x8 = stRoomRoukaOfst(0, p).EnPoint.ptX
                                            y8 = stRoomRoukaOfst(0, p).EnPoint.ptY
                                            ' n is the segment just shortened and is skipped.
                                            ' Its foot from the split point would be the split
                                            ' point itself, at distance 0.
                                            If n <> p Then
                                                ' foot2 is the foot from the split point on segment
                                                ' p, and its distance picks the nearest opposite
                                                ' segment.
                                                foot2X = MyCal.NormalPntToSegLineC(footX, footY, x7, y7, x8, y8).ptX
                                                foot2Y = MyCal.NormalPntToSegLineC(footX, footY, x7, y7, x8, y8).ptY
                                                ' The candidate must pass JdgParallelL with the
                                                ' original segment end points x5 to y6, not with the
                                                ' shortened segment.
                                                If MyCal.JdgParallelL(x7, y7, x8, y8, x5, y5, x6, y6) Then
                                                    If MyCal.JdgLineSegPoint(foot2X, foot2Y, x7, y7, x8, y8) Then
                                                        ' len2 is the distance from the split point to its
                                                        ' foot on p. Example: a split point on a path
                                                        ' segment along y = 0 gives 1200 for a segment along
                                                        ' y = 1200.
                                                        len2 = Math.Sqrt((footX - foot2X) ^ 2 + (footY - foot2Y) ^ 2)
                                                        If minDist > len2 Then
                                                            minDist = len2
                                                            nearIdx = p
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                        ' minDist still at 1000000 means no parallel segment
                                        ' had a foot on it. In that case only the single split
                                        ' and entLines are recorded for this stair.
                                        If minDist < 1000000 Then
                                            ' The nearest segment is read back, and its foot is
                                            ' recomputed from its stored ends.
                                            x9 = stRoomRoukaOfst(0, nearIdx).StPoint.ptX
                                            y9 = stRoomRoukaOfst(0, nearIdx).StPoint.ptY
                                            x10 = stRoomRoukaOfst(0, nearIdx).EnPoint.ptX
                                            y10 = stRoomRoukaOfst(0, nearIdx).EnPoint.ptY
                                            foot2X = MyCal.NormalPntToSegLineC(footX, footY, x9, y9, x10, y10).ptX
                                            foot2Y = MyCal.NormalPntToSegLineC(footX, footY, x9, y9, x10, y10).ptY

                                            ' entLines2 for this corridor and stair runs from the
                                            ' first foot to the opposite foot, the crossing of the
                                            ' corridor path.
                                            entLines2(0, i).StPoint.ptX = footX
                                            entLines2(0, i).StPoint.ptY = footY
                                            entLines2(0, i).EnPoint.ptX = foot2X
                                            entLines2(0, i).EnPoint.ptY = foot2Y
                                            ' The opposite segment keeps its start and now ends at
                                            ' foot2, and its old end goes to a new tail.
                                            stRoomRoukaOfst(0, nearIdx).StPoint.ptX = x9
                                            stRoomRoukaOfst(0, nearIdx).StPoint.ptY = y9
                                            stRoomRoukaOfst(0, nearIdx).EnPoint.ptX = foot2X
                                            stRoomRoukaOfst(0, nearIdx).EnPoint.ptY = foot2Y

                                            ' The second tail also goes after the last used slot,
                                            ' so each split adds one segment.
                                            lastOfst = lastOfst + 1
                                            stRoomRoukaOfst(0, lastOfst).StPoint.ptX = foot2X
                                            stRoomRoukaOfst(0, lastOfst).StPoint.ptY = foot2Y
                                            stRoomRoukaOfst(0, lastOfst).EnPoint.ptX = x10
                                            stRoomRoukaOfst(0, lastOfst).EnPoint.ptY = y10

                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' Corridor 1 gets the same split steps, with its results in row 1 of entLines,
                    ' entLines2 and stRoomRoukaOfst.
                    If found = 0 Then
                        lastOfst = -1
                        For n = 0 To stRoomRoukaOfst.GetLength(1) - 1
                            If stRoomRoukaOfst(1, n).StPoint.ptX = 0 And stRoomRoukaOfst(1, n).StPoint.ptY = 0 Then
                                Exit For
                            Else
                                lastOfst = lastOfst + 1
                            End If
                        Next
                        If lastOfst > -1 Then
                            ' As above, the loop bound is read once, so tails appended here are
                            ' not scanned in this loop.
                            For n = 0 To lastOfst
                                x5 = stRoomRoukaOfst(1, n).StPoint.ptX
                                y5 = stRoomRoukaOfst(1, n).StPoint.ptY
                                x6 = stRoomRoukaOfst(1, n).EnPoint.ptX
                                y6 = stRoomRoukaOfst(1, n).EnPoint.ptY
                                footX = MyCal.NormalPntToSegLineC(midX, midY, x5, y5, x6, y6).ptX
                                footY = MyCal.NormalPntToSegLineC(midX, midY, x5, y5, x6, y6).ptY
                                len1 = Math.Sqrt((footX - midX) ^ 2 + (footY - midY) ^ 2)
                                If MyCal.JdgParallelL(x1, y1, x2, y2, x5, y5, x6, y6) Then
                                    If MyCal.JdgLineSegPoint(footX, footY, x5, y5, x6, y6) Then
                                        If len1 < offsetDist + MaxWallWdth + 1 Then
                                            ' Row 1 of entLines holds the link from the stair
                                            ' midpoint to the foot on corridor 1's path.
                                            entLines(1, i).StPoint.ptX = midX
                                            entLines(1, i).StPoint.ptY = midY
                                            entLines(1, i).EnPoint.ptX = footX
                                            entLines(1, i).EnPoint.ptY = footY

                                            ' The corridor 1 segment is shortened to end at the
                                            ' foot, and its old end moves to a new tail.
                                            stRoomRoukaOfst(1, n).EnPoint.ptX = footX
                                            stRoomRoukaOfst(1, n).EnPoint.ptY = footY

                                            lastOfst = lastOfst + 1
                                            stRoomRoukaOfst(1, lastOfst).StPoint.ptX = footX
                                            stRoomRoukaOfst(1, lastOfst).StPoint.ptY = footY
                                            stRoomRoukaOfst(1, lastOfst).EnPoint.ptX = x6
                                            stRoomRoukaOfst(1, lastOfst).EnPoint.ptY = y6

                                            ' The opposite-segment search repeats on corridor 1's
                                            ' path, skipping the segment just shortened.
                                            minDist = 1000000
                                            nearIdx = -1
                                            For p = 0 To lastOfst - 1
                                                x7 = stRoomRoukaOfst(1, p).StPoint.ptX
                                                y7 = stRoomRoukaOfst(1, p).StPoint.ptY
                                                x8 = stRoomRoukaOfst(1, p).EnPoint.ptX
                                                y8 = stRoomRoukaOfst(1, p).EnPoint.ptY
                                                If n <> p Then
                                                    foot2X = MyCal.NormalPntToSegLineC(footX, footY, x7, y7, x8, y8).ptX
                                                    foot2Y = MyCal.NormalPntToSegLineC(footX, footY, x7, y7, x8, y8).ptY
                                                    If MyCal.JdgParallelL(x7, y7, x8, y8, x5, y5, x6, y6) Then
                                                        If MyCal.JdgLineSegPoint(foot2X, foot2Y, x7, y7, x8, y8) Then
                                                            len2 = Math.Sqrt((footX - foot2X) ^ 2 + (footY - foot2Y) ^ 2)
                                                            If minDist > len2 Then
                                                                minDist = len2
                                                                nearIdx = p
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                            ' If no segment passes both tests, only the first
                                            ' split and entLines are kept for this stair on
                                            ' corridor 1.
                                            If minDist < 1000000 Then
                                                x9 = stRoomRoukaOfst(1, nearIdx).StPoint.ptX
                                                y9 = stRoomRoukaOfst(1, nearIdx).StPoint.ptY
                                                x10 = stRoomRoukaOfst(1, nearIdx).EnPoint.ptX
                                                y10 = stRoomRoukaOfst(1, nearIdx).EnPoint.ptY

                                                foot2X = MyCal.NormalPntToSegLineC(footX, footY, x9, y9, x10, y10).ptX
                                                foot2Y = MyCal.NormalPntToSegLineC(footX, footY, x9, y9, x10, y10).ptY

                                                ' Row 1 of entLines2 holds the crossing between the
                                                ' two feet on corridor 1's path.
                                                entLines2(1, i).StPoint.ptX = footX
                                                entLines2(1, i).StPoint.ptY = footY
                                                entLines2(1, i).EnPoint.ptX = foot2X
                                                entLines2(1, i).EnPoint.ptY = foot2Y
                                                stRoomRoukaOfst(1, nearIdx).StPoint.ptX = x9
                                                stRoomRoukaOfst(1, nearIdx).StPoint.ptY = y9
                                                stRoomRoukaOfst(1, nearIdx).EnPoint.ptX = foot2X
                                                stRoomRoukaOfst(1, nearIdx).EnPoint.ptY = foot2Y

                                                lastOfst = lastOfst + 1
                                                stRoomRoukaOfst(1, lastOfst).StPoint.ptX = foot2X
                                                stRoomRoukaOfst(1, lastOfst).StPoint.ptY = foot2Y
                                                stRoomRoukaOfst(1, lastOfst).EnPoint.ptX = x10
                                                stRoomRoukaOfst(1, lastOfst).EnPoint.ptY = y10

                                            End If

                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If

                End If
            Next
        End If

        ' Each ordinary room in turn: its doors that pair with a corridor opening get a walk
        ' from the farthest reachable point of the room to the door, then to the corridor
        ' path, then along the corridor.
        lastRoom = eachIdx
        ' eachIdx is at least 0 after the checks above, so this always holds here.
        If lastRoom > -1 Then
            ' stHokouEach rows have 11 points, and a room leg uses at most 5: far point, two
            ' via points, door point and foot. stHokou rows have 31 points to hold the
            ' corridor route after the leg.
            ' Each room has up to three doors and each door gets its own row.
            ReDim stHokouEach((lastRoom + 1) * 3 - 1, 10)
            ' stHokou has the same row count as stHokouEach, so each door's leg and its corridor
            ' route share a row index.
            ReDim stHokou((lastRoom + 1) * 3 - 1, 30)
            ' hokouCnt is the next free row of both walk tables and is shared across all rooms and
            ' doors.
            hokouCnt = 0
            For i = 0 To lastRoom
                ' hasEnt, cnt and pathType are reset for each room, and cnt counts the doors
                ' stored for it.
                hasEnt = 0
                cnt = 0
                pathType = 0
                ' The points are reset per room so that a room without a usable door leaves no
                ' points from the previous room.
                pt1.ptX = 0 : pt1.ptY = 0
                ' pt1 to pt3 are cleared together, so a shorter walk kind does not inherit via
                ' points from the previous room.
                pt2.ptX = 0 : pt2.ptY = 0
                pt3.ptX = 0 : pt3.ptY = 0
                ' last1 counts this room's openings up to the first all-zero entry.
                last1 = -1
                For n = 0 To stKaikoEach.GetLength(1) - 1
                    If stKaikoEach(i, n).StPoint.ptX = 0 And stKaikoEach(i, n).StPoint.ptY = 0 Then
                        Exit For
                    Else
                        last1 = last1 + 1
                    End If
                Next
                ' Each opening is paired with the corridor openings through its midpoint, as for
                ' the stairs.
                For j = 0 To last1
                    x1 = stKaikoEach(i, j).StPoint.ptX
                    y1 = stKaikoEach(i, j).StPoint.ptY
                    x2 = stKaikoEach(i, j).EnPoint.ptX
                    y2 = stKaikoEach(i, j).EnPoint.ptY
                    len1 = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
                    midX = (x1 + x2) / 2
                    midY = (y1 + y2) / 2
                    ' found is 0 when no corridor opening paired, 1 for corridor 0, and 2 for
                    ' corridor 1.
                    found = 0
                    last2 = -1
                    For n = 0 To stKaikoRouka.GetLength(1) - 1
                        If stKaikoRouka(0, n).StPoint.ptX = 0 And stKaikoRouka(0, n).StPoint.ptY = 0 Then
                            Exit For
                        Else
                            last2 = last2 + 1
                        End If
                    Next
                    ' An empty corridor 0 opening row gives last2 -1, and the pairing moves
                    ' straight to corridor 1.
                    If last2 > -1 Then
                        For k = 0 To last2
                            x3 = stKaikoRouka(0, k).StPoint.ptX
                            y3 = stKaikoRouka(0, k).StPoint.ptY
                            x4 = stKaikoRouka(0, k).EnPoint.ptX
                            y4 = stKaikoRouka(0, k).EnPoint.ptY
                            len2 = Math.Sqrt((x4 - x3) ^ 2 + (y4 - y3) ^ 2)
                            footX = MyCal.NormalPntToSegLineC(midX, midY, x3, y3, x4, y4).ptX
                            footY = MyCal.NormalPntToSegLineC(midX, midY, x3, y3, x4, y4).ptY
                            dist1 = Math.Sqrt((footX - midX) ^ 2 + (footY - midY) ^ 2)
                            ' Same pairing rule as for the stairs: parallel, within a wall
                            ' thickness plus 1, and widths differing by less than 200. found =
                            ' 1 means corridor 0 and found = 2 means corridor 1.
                            If MyCal.JdgParallelL(x1, y1, x2, y2, x3, y3, x4, y4) Then
                                If dist1 < MaxWallWdth + 1 Then
                                    If Math.Abs(len2 - len1) < 200 Then
                                        found = 1
                                        hasEnt = 1
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' Corridor 1 is tried only for an opening that did not pair with corridor 0.
                    If found = 0 Then
                        last2 = -1
                        For n = 0 To stKaikoRouka.GetLength(1) - 1
                            If stKaikoRouka(1, n).StPoint.ptX = 0 And stKaikoRouka(1, n).StPoint.ptY = 0 Then
                                Exit For
                            Else
                                last2 = last2 + 1
                            End If
                        Next
                        If last2 > -1 Then
                            For k = 0 To last2
                                x3 = stKaikoRouka(1, k).StPoint.ptX
                                y3 = stKaikoRouka(1, k).StPoint.ptY
                                x4 = stKaikoRouka(1, k).EnPoint.ptX
                                y4 = stKaikoRouka(1, k).EnPoint.ptY
                                len2 = Math.Sqrt((x4 - x3) ^ 2 + (y4 - y3) ^ 2)
                                footX = MyCal.NormalPntToSegLineC(midX, midY, x3, y3, x4, y4).ptX
                                footY = MyCal.NormalPntToSegLineC(midX, midY, x3, y3, x4, y4).ptY
                                dist1 = Math.Sqrt((footX - midX) ^ 2 + (footY - midY) ^ 2)
                                If MyCal.JdgParallelL(x1, y1, x2, y2, x3, y3, x4, y4) Then
                                    If dist1 < MaxWallWdth + 1 Then
                                        If Math.Abs(len2 - len1) < 200 Then
                                            found = 2
                                            hasEnt = 1
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                    If found = 1 Then
                        ' A room keeps up to three doors, the width of stKaikoENTEach. Only
                        ' doors paired with corridor 0 (found = 1) are stored.
                        If cnt < 3 Then
                            ' Doors fill columns 0, 1 and 2 of the room's row in the order they
                            ' are met.
                            stKaikoENTEach(i, cnt).StPoint.ptX = x1
                            stKaikoENTEach(i, cnt).StPoint.ptY = y1
                            stKaikoENTEach(i, cnt).EnPoint.ptX = x2
                            stKaikoENTEach(i, cnt).EnPoint.ptY = y2
                            cnt = cnt + 1
                        Else
                            ' A fourth door paired with corridor 0 shows a notice and is not
                            ' stored.
                            MessageBox.Show("居室の出入口は３カ所まで登録できます。", "通知")
                        End If

                    End If
                Next

                ' The walk is built only for a room in which at least one opening paired with
                ' either corridor.
                If hasEnt <> 0 Then

                    ' last3 becomes the index of the last outline line used for the offset and for
                    ' the wall crossing tests below.
                    last3 = -1
                    ' The first vertex is read before the scan, so the scan can stop where a
                    ' later line starts again at that vertex.
                    firstX = stRoomEach(i, 0).StPoint.ptX
                    firstY = stRoomEach(i, 0).StPoint.ptY
                    ' The outline is cut at the first line that starts again at the first
                    ' vertex. A trace that ran past its start therefore does not give
                    ' OffsetMake the same lines twice.
                    For n = 0 To stRoomEach.GetLength(1) - 1
                        If stRoomEach(i, n).StPoint.ptX = 0 And stRoomEach(i, n).StPoint.ptY = 0 Then
                            Exit For
                        ElseIf n > 0 Then
                            If (Math.Abs(stRoomEach(i, n).StPoint.ptX - firstX) < 0.01) And (Math.Abs(stRoomEach(i, n).StPoint.ptY - firstY) < 0.01) Then
                                Exit For
                            End If
                        End If
                        ' last3 rises only for lines that pass both end tests.
                        last3 = last3 + 1
                    Next

                    ReDim lines1(last3)
                    For j = 0 To last3
                        lines1(j).StPoint.ptX = stRoomEach(i, j).StPoint.ptX
                        lines1(j).StPoint.ptY = stRoomEach(i, j).StPoint.ptY
                        lines1(j).EnPoint.ptX = stRoomEach(i, j).EnPoint.ptX
                        lines1(j).EnPoint.ptY = stRoomEach(i, j).EnPoint.ptY
                    Next
                    ub = UBound(lines1)
                    ' The room outline is loaded into the Bound arrays before ChckLine, as for the
                    ' corridor above.
                    Call Calculation2D.LineBoundary(ub)
                    MyCal.LengthDft = 100
                    For j = 0 To ub
                        MyCal.BoundX1(j) = lines1(j).StPoint.ptX
                        MyCal.BoundY1(j) = lines1(j).StPoint.ptY
                        MyCal.BoundX2(j) = lines1(j).EnPoint.ptX
                        MyCal.BoundY2(j) = lines1(j).EnPoint.ptY
                    Next
                    ' The orientation is handled as for the corridor: lines2 is lines1 itself when
                    ' ChckLine accepts it, and otherwise a reversed copy.
                    If MyCal.ChckLine() = True Then
                        lines2 = lines1
                    Else
                        ub = UBound(lines1)
                        ReDim lines2(ub)
                        For j = 0 To ub
                            x1 = lines1(j).StPoint.ptX
                            y1 = lines1(j).StPoint.ptY
                            x2 = lines1(j).EnPoint.ptX
                            y2 = lines1(j).EnPoint.ptY
                            lines2(ub - j).StPoint.ptX = x2
                            lines2(ub - j).StPoint.ptY = y2
                            lines2(ub - j).EnPoint.ptX = x1
                            lines2(ub - j).EnPoint.ptY = y1
                        Next
                    End If
                    ' ofstResult and offsetDist start at 0 for each room, so a room whose tries
                    ' fail cannot inherit an earlier room's distance.
                    ofstResult = 0
                    offsetDist = 0
                    ' Same offset retries as for the corridor: CrdrDist, half, a quarter, then
                    ' 100. Here the result is the walking path inside the room.
                    Call ModelWork.OffsetMake(lines2, CrdrDist, ofstResult)
                    ' The same usable test applies: a non-zero ofstResult and at most one SqareSum
                    ' entry.
                    If ofstResult = 0 Or UBound(SqareSum) > 0 Then
                        MessageBox.Show("１／２をトライ")
                        ofstResult = 0
                        Call ModelWork.OffsetMake(lines2, CrdrDist / 2, ofstResult)
                        If ofstResult = 0 Or UBound(SqareSum) > 0 Then
                            MessageBox.Show("１／４をトライ")
                            ofstResult = 0
                            Call ModelWork.OffsetMake(lines2, CrdrDist / 4, ofstResult)
                            If ofstResult = 0 Or UBound(SqareSum) > 0 Then
                                MessageBox.Show("１００をトライ")
                                ofstResult = 0
                                Call ModelWork.OffsetMake(lines2, 100, ofstResult)
                                If ofstResult = 0 Or UBound(SqareSum) > 0 Then
                                    ' After the fourth failure, an error with the room index is
                                    ' shown and offsetDist stays 0.
                                    MessageBox.Show("No." & i & "　有効な領域を算出できません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Else
                                    offsetDist = 100
                                End If
                            Else
                                offsetDist = CrdrDist / 4
                            End If
                        Else
                            offsetDist = CrdrDist / 2
                        End If
                    Else
                        offsetDist = CrdrDist
                    End If

                    ' offsetDist is 0 only when all four tries failed, and then the room gets
                    ' no walk.
                    If offsetDist > 0 Then

                        ' last2 is the index of the last segment of the room's walking path in row
                        ' 0 of lnLstSum.
                        last2 = -1
                        For k = 0 To lnLstSum.GetLength(1) - 1
                            If lnLstSum(0, k).StPoint.ptX = 0 And lnLstSum(0, k).StPoint.ptY = 0 Then
                                Exit For
                            Else
                                last2 = last2 + 1
                            End If
                        Next
                        ' pathKind is reset once per room, before the doors are walked.
                        pathKind = 0
                        ' last1 is reused to count this room's stored doors, at most three.
                        last1 = -1
                        ' The door scan stops at the first empty slot, so at most three doors
                        ' are used.
                        For j = 0 To stKaikoENTEach.GetLength(1) - 1
                            If stKaikoENTEach(i, j).StPoint.ptX = 0 And stKaikoENTEach(i, j).StPoint.ptY = 0 Then
                                Exit For
                            Else
                                last1 = last1 + 1
                            End If
                        Next
                        ' Both a stored door and a non-empty room path are needed to build a
                        ' walk.
                        If last1 > -1 And last2 > -1 Then
                            ' Each stored door gets its own leg and its own walk row.
                            For j = 0 To last1
                                x1 = stKaikoENTEach(i, j).StPoint.ptX
                                y1 = stKaikoENTEach(i, j).StPoint.ptY
                                x2 = stKaikoENTEach(i, j).EnPoint.ptX
                                y2 = stKaikoENTEach(i, j).EnPoint.ptY
                                ' The door midpoint is the point projected onto the room path and,
                                ' later, onto the corridor path.
                                midX = (x1 + x2) / 2
                                midY = (y1 + y2) / 2

                                ' hit is reset per door, so an earlier door's projection cannot
                                ' stand in for this one.
                                hit = 0
                                ' entPt ends as the foot on the last path segment scanned that
                                ' lies within offsetDist + 1 of the door midpoint, because the
                                ' loop does not stop at the first hit. hit stays 0 when the
                                ' door is farther than that from every segment, and then this
                                ' door gets no leg.
                                For k = 0 To last2
                                    ' Every room path segment is tested, and a later one within
                                    ' reach overwrites entPt.
                                    x3 = lnLstSum(0, k).StPoint.ptX
                                    y3 = lnLstSum(0, k).StPoint.ptY
                                    x4 = lnLstSum(0, k).EnPoint.ptX
                                    y4 = lnLstSum(0, k).EnPoint.ptY
                                    footX = MyCal.NormalPntToSegLineC(midX, midY, x3, y3, x4, y4).ptX
                                    footY = MyCal.NormalPntToSegLineC(midX, midY, x3, y3, x4, y4).ptY
                                    len1 = Math.Sqrt((footX - midX) ^ 2 + (footY - midY) ^ 2)
                                    ' The reach into the room is offsetDist + 1. Example:
                                    ' offsetDist 600 accepts a foot less than 601 from the door
                                    ' midpoint.
                                    If len1 < (offsetDist + 1) Then
                                        entPt.ptX = footX : entPt.ptY = footY
                                        hit = 1
                                    End If
                                Next
                                ' Once the door has a point on the room path, every path corner is
                                ' tried as the far end of the leg.
                                If hit = 1 Then
                                    ' maxDist is reset per door, so each door chooses its own far
                                    ' corner.
                                    maxDist = 0
                                    len2 = 0
                                    dist1 = 0
                                    pathType = 0
                                    ' The targets are the start points of the path segments, that
                                    ' is, the corners of the room's walking path.
                                    For k = 0 To last2
                                        ' x3, y3 is the door point entPt, and x4, y4 is the target
                                        ' corner for the tests below.
                                        x3 = entPt.ptX : y3 = entPt.ptY
                                        x4 = lnLstSum(0, k).StPoint.ptX : y4 = lnLstSum(0, k).StPoint.ptY
                                        ' A straight leg from the door point to this corner
                                        ' counts only if it crosses no segment of the room's
                                        ' walking path (JdgLineIntSec) and no wall line of the
                                        ' room itself (JdgLineIntSec2).
                                        cross1 = 0
                                        ' cross1 is set by any crossing and never cleared for this
                                        ' target, so a single blocking segment or wall is enough.
                                        For n = 0 To last2
                                            x5 = lnLstSum(0, n).StPoint.ptX : y5 = lnLstSum(0, n).StPoint.ptY
                                            x6 = lnLstSum(0, n).EnPoint.ptX : y6 = lnLstSum(0, n).EnPoint.ptY
                                            If MyCal.JdgLineIntSec(x3, y3, x4, y4, x5, y5, x6, y6) Then cross1 = 1
                                        Next
                                        For n = 0 To last3
                                            x5 = stRoomEach(i, n).StPoint.ptX : y5 = stRoomEach(i, n).StPoint.ptY
                                            x6 = stRoomEach(i, n).EnPoint.ptX : y6 = stRoomEach(i, n).EnPoint.ptY
                                            If MyCal.JdgLineIntSec2(x3, y3, x4, y4, x5, y5, x6, y6) Then cross1 = 1
                                        Next

                                        ' minDist is reset for each target corner, before the via
                                        ' searches.
                                        minDist = 1000000
                                        If cross1 = 0 Then
                                            ' A clear straight leg takes its length directly, and
                                            ' pathType 1 marks it.
                                            len2 = Math.Sqrt((x3 - x4) ^ 2 + (y3 - y4) ^ 2)
                                            pathType = 1
                                        Else
                                            ' When the straight leg is blocked, each other
                                            ' corner p of the walking path is tried as a single
                                            ' via point. minDist is reset for every target
                                            ' corner, so the shortest clear walk to that corner
                                            ' wins, and only then is it compared against
                                            ' maxDist.
                                            For p = 0 To last2
                                                ' The via point must differ from the target corner,
                                                ' but it may be any other path corner.
                                                If k <> p Then
                                                    x7 = lnLstSum(0, p).StPoint.ptX : y7 = lnLstSum(0, p).StPoint.ptY
                                                    cross2 = 0
                                                    For n = 0 To last2
                                                        x8 = lnLstSum(0, n).StPoint.ptX : y8 = lnLstSum(0, n).StPoint.ptY
                                                        x9 = lnLstSum(0, n).EnPoint.ptX : y9 = lnLstSum(0, n).EnPoint.ptY
                                                        If MyCal.JdgLineIntSec(x3, y3, x7, y7, x8, y8, x9, y9) Then cross2 = 1
                                                        ' cross2 ends as the value set by the last segment
                                                        ' in scan order that blocks either leg. 1 means the
                                                        ' leg from the door to p is blocked, and 2 means the
                                                        ' leg from p to the target corner is blocked. If one
                                                        ' segment blocks both legs, the 2 is what remains.
                                                        If MyCal.JdgLineIntSec(x7, y7, x4, y4, x8, y8, x9, y9) Then cross2 = 2
                                                    Next
                                                    For n = 0 To last3
                                                        x8 = stRoomEach(i, n).StPoint.ptX : y8 = stRoomEach(i, n).StPoint.ptY
                                                        x9 = stRoomEach(i, n).EnPoint.ptX : y9 = stRoomEach(i, n).EnPoint.ptY
                                                        If MyCal.JdgLineIntSec2(x3, y3, x7, y7, x8, y8, x9, y9) Then cross2 = 1
                                                        If MyCal.JdgLineIntSec2(x7, y7, x4, y4, x8, y8, x9, y9) Then cross2 = 2
                                                    Next
                                                    If cross2 = 0 Then
                                                        ' The one-via length is the sum of the two legs.
                                                        ' Example: door (0,0), via (0,3000) and target
                                                        ' (2000,3000) give 3000 + 2000 = 5000.
                                                        dist1 = Math.Sqrt((x3 - x7) ^ 2 + (y3 - y7) ^ 2) + Math.Sqrt((x7 - x4) ^ 2 + (y7 - y4) ^ 2)
                                                        If minDist > dist1 Then
                                                            minDist = dist1
                                                            len2 = dist1
                                                            via1.ptX = x7 : via1.ptY = y7
                                                            pathType = 2
                                                        End If
                                                    ElseIf cross2 = 1 Then
                                                        ' With the first leg blocked, a second via point is
                                                        ' put between the door point and p, giving door,
                                                        ' viaX, p, corner. q skips p and the target corner,
                                                        ' and a three-leg walk is kept only if no leg
                                                        ' crosses the path or a wall.
                                                        For q = 0 To last2
                                                            ' The second via point must differ from both the
                                                            ' first via point and the target corner.
                                                            If q <> p And q <> k Then
                                                                viaX = lnLstSum(0, q).StPoint.ptX : viaY = lnLstSum(0, q).StPoint.ptY
                                                                cross3 = 0
                                                                For r = 0 To last2
                                                                    x10 = lnLstSum(0, r).StPoint.ptX : y10 = lnLstSum(0, r).StPoint.ptY
                                                                    x11 = lnLstSum(0, r).EnPoint.ptX : y11 = lnLstSum(0, r).EnPoint.ptY
                                                                    If MyCal.JdgLineIntSec(x3, y3, viaX, viaY, x10, y10, x11, y11) Then cross3 = 1
                                                                    If MyCal.JdgLineIntSec(viaX, viaY, x7, y7, x10, y10, x11, y11) Then cross3 = 1
                                                                    If MyCal.JdgLineIntSec(x7, y7, x4, y4, x10, y10, x11, y11) Then cross3 = 1
                                                                Next
                                                                For r = 0 To last3
                                                                    x10 = stRoomEach(i, r).StPoint.ptX : y10 = stRoomEach(i, r).StPoint.ptY
                                                                    x11 = stRoomEach(i, r).EnPoint.ptX : y11 = stRoomEach(i, r).EnPoint.ptY
                                                                    If MyCal.JdgLineIntSec2(x3, y3, viaX, viaY, x10, y10, x11, y11) Then cross3 = 1
                                                                    If MyCal.JdgLineIntSec2(viaX, viaY, x7, y7, x10, y10, x11, y11) Then cross3 = 1
                                                                    If MyCal.JdgLineIntSec2(x7, y7, x4, y4, x10, y10, x11, y11) Then cross3 = 1
                                                                Next
                                                                If cross3 = 0 Then

                                                                    ' The length sums the three legs: door to viaX, viaX
                                                                    ' to p, and p to the target.
                                                                    dist3 = Math.Sqrt((x3 - viaX) ^ 2 + (y3 - viaY) ^ 2) + Math.Sqrt((viaX - x7) ^ 2 + (viaY - y7) ^ 2) + Math.Sqrt((x7 - x4) ^ 2 + (y7 - y4) ^ 2)
                                                                    If minDist > dist3 Then
                                                                        minDist = dist3
                                                                        len2 = dist3
                                                                        via1.ptX = x7 : via1.ptY = y7
                                                                        via2.ptX = viaX : via2.ptY = viaY
                                                                        pathType = 3
                                                                    End If

                                                                End If
                                                            End If
                                                        Next

                                                    ElseIf cross2 = 2 Then
                                                        ' With the second leg blocked, the extra point goes
                                                        ' between p and the target corner, giving door, p,
                                                        ' viaX, corner. via1 and via2 are swapped relative
                                                        ' to the branch above, so the stored order still
                                                        ' runs from corner to door.
                                                        For q = 0 To last2
                                                            ' The same exclusions apply as above: the extra
                                                            ' point is neither p nor the target.
                                                            If q <> p And q <> k Then
                                                                viaX = lnLstSum(0, q).StPoint.ptX : viaY = lnLstSum(0, q).StPoint.ptY
                                                                cross3 = 0
                                                                For r = 0 To last2
                                                                    x10 = lnLstSum(0, r).StPoint.ptX : y10 = lnLstSum(0, r).StPoint.ptY
                                                                    x11 = lnLstSum(0, r).EnPoint.ptX : y11 = lnLstSum(0, r).EnPoint.ptY
                                                                    If MyCal.JdgLineIntSec(x3, y3, x7, y7, x10, y10, x11, y11) Then cross3 = 1
                                                                    If MyCal.JdgLineIntSec(x7, y7, viaX, viaY, x10, y10, x11, y11) Then cross3 = 1
                                                                    If MyCal.JdgLineIntSec(viaX, viaY, x4, y4, x10, y10, x11, y11) Then cross3 = 1
                                                                Next
                                                                For r = 0 To last3
                                                                    x10 = stRoomEach(i, r).StPoint.ptX : y10 = stRoomEach(i, r).StPoint.ptY
                                                                    x11 = stRoomEach(i, r).EnPoint.ptX : y11 = stRoomEach(i, r).EnPoint.ptY
                                                                    If MyCal.JdgLineIntSec2(x3, y3, x7, y7, x10, y10, x11, y11) Then cross3 = 1
                                                                    If MyCal.JdgLineIntSec2(x7, y7, viaX, viaY, x10, y10, x11, y11) Then cross3 = 1
                                                                    If MyCal.JdgLineIntSec2(viaX, viaY, x4, y4, x10, y10, x11, y11) Then cross3 = 1
                                                                Next
                                                                If cross3 = 0 Then

                                                                    ' Here the legs run door to p, p to viaX, and viaX
                                                                    ' to the target.
                                                                    dist3 = Math.Sqrt((x3 - x7) ^ 2 + (y3 - y7) ^ 2) + Math.Sqrt((x7 - viaX) ^ 2 + (y7 - viaY) ^ 2) + Math.Sqrt((viaX - x4) ^ 2 + (viaY - y4) ^ 2)
                                                                    If minDist > dist3 Then
                                                                        minDist = dist3
                                                                        len2 = dist3
                                                                        via1.ptX = viaX : via1.ptY = viaY
                                                                        via2.ptX = x7 : via2.ptY = y7
                                                                        pathType = 3
                                                                    End If

                                                                End If
                                                            End If
                                                        Next
                                                    End If

                                                End If
                                            Next
                                        End If

                                        ' Only the target corner with the longest clear walk
                                        ' from the door is kept, and it becomes pt1, the first
                                        ' point of the room leg. Example: one corner is 2000
                                        ' away in a straight line and another is 3500 away
                                        ' around one corner. The second is kept, together with
                                        ' its via point.
                                        If maxDist < len2 Then
                                            ' len2 and pathType are not reset per target, so a
                                            ' target with no clear walk leaves them at the
                                            ' previous target's values. maxDist already equals or
                                            ' exceeds that len2, so the strict test keeps the
                                            ' earlier choice.
                                            maxDist = len2
                                            ' pt1 is always the target corner, and pt2 and pt3
                                            ' carry the via points in the order the stored row
                                            ' needs.
                                            If pathType = 1 Then
                                                pt1.ptX = x4 : pt1.ptY = y4
                                                pt2.ptX = x4 : pt2.ptY = y4
                                                pathKind = 1
                                            ElseIf pathType = 2 Then
                                                pt1.ptX = x4 : pt1.ptY = y4
                                                pt2.ptX = via1.ptX : pt2.ptY = via1.ptY
                                                pathKind = 2
                                            ElseIf pathType = 3 Then
                                                pt1.ptX = x4 : pt1.ptY = y4
                                                pt2.ptX = via1.ptX : pt2.ptY = via1.ptY
                                                pt3.ptX = via2.ptX : pt3.ptY = via2.ptY
                                                pathKind = 3
                                            End If
                                        End If
                                    Next
                                    ' Route points are stored from the far point toward the
                                    ' door, which is the reverse of the walk tested above.
                                    ' Example: a walk of door, viaX, x7, far corner is stored
                                    ' as far corner, x7, viaX, door point. The via points
                                    ' therefore keep their order only when read backwards.
                                    stHokouEach(hokouCnt, 0).ptX = pt1.ptX
                                    ' Column 0 gets the far corner, and the columns after it
                                    ' depend on pathKind.
                                    stHokouEach(hokouCnt, 0).ptY = pt1.ptY
                                    ' pathKind 1 stores the far corner, then the door point.
                                    ' pathKind 2 adds one via point and pathKind 3 adds two, so
                                    ' the door point lands at column 1, 2 or 3.
                                    If pathKind = 1 Then
                                        stHokouEach(hokouCnt, 1).ptX = entPt.ptX
                                        stHokouEach(hokouCnt, 1).ptY = entPt.ptY
                                        ' hokouCnt advances as soon as the leg is stored, and the
                                        ' corridor step below steps it back to add the foot.
                                        hokouCnt = hokouCnt + 1
                                    ElseIf pathKind = 2 Then
                                        stHokouEach(hokouCnt, 1).ptX = pt2.ptX
                                        stHokouEach(hokouCnt, 1).ptY = pt2.ptY
                                        stHokouEach(hokouCnt, 2).ptX = entPt.ptX
                                        stHokouEach(hokouCnt, 2).ptY = entPt.ptY
                                        hokouCnt = hokouCnt + 1
                                    ElseIf pathKind = 3 Then
                                        stHokouEach(hokouCnt, 1).ptX = pt2.ptX
                                        stHokouEach(hokouCnt, 1).ptY = pt2.ptY
                                        stHokouEach(hokouCnt, 2).ptX = pt3.ptX
                                        stHokouEach(hokouCnt, 2).ptY = pt3.ptY
                                        stHokouEach(hokouCnt, 3).ptX = entPt.ptX
                                        stHokouEach(hokouCnt, 3).ptY = entPt.ptY
                                        hokouCnt = hokouCnt + 1
                                    End If

                                    ' found here records whether corridor 0's path was reached
                                    ' from this door, and it decides whether corridor 1 is tried.
                                    found = 0
                                    lastOfst = -1
                                    ' lastOfst is the last index of corridor 0's path, including
                                    ' the tails added at the stair entrances.
                                    For n = 0 To stRoomRoukaOfst.GetLength(1) - 1
                                        If stRoomRoukaOfst(0, n).StPoint.ptX = 0 And stRoomRoukaOfst(0, n).StPoint.ptY = 0 Then
                                            Exit For
                                        Else
                                            lastOfst = lastOfst + 1
                                        End If
                                    Next
                                    If lastOfst > -1 Then
                                        For n = 0 To lastOfst
                                            ' ofstWork is a fresh copy of the corridor path for
                                            ' each door, so the splits made for this room do not
                                            ' carry into the next room. The splits made earlier
                                            ' at the stair entrances do carry, because those
                                            ' were written into stRoomRoukaOfst itself.
                                            ofstWork(0, n).StPoint.ptX = stRoomRoukaOfst(0, n).StPoint.ptX
                                            ' Segments 0 to lastOfst are copied into row 0 of
                                            ' ofstWork for this door.
                                            ofstWork(0, n).StPoint.ptY = stRoomRoukaOfst(0, n).StPoint.ptY
                                            ofstWork(0, n).EnPoint.ptX = stRoomRoukaOfst(0, n).EnPoint.ptX
                                            ofstWork(0, n).EnPoint.ptY = stRoomRoukaOfst(0, n).EnPoint.ptY
                                        Next
                                        ' The split is the same as at the stair entrances, now
                                        ' made on the working copy from the door midpoint. The
                                        ' loop bound is read once, so appended tails are not
                                        ' scanned.
                                        For n = 0 To lastOfst
                                            x5 = ofstWork(0, n).StPoint.ptX
                                            y5 = ofstWork(0, n).StPoint.ptY
                                            x6 = ofstWork(0, n).EnPoint.ptX
                                            y6 = ofstWork(0, n).EnPoint.ptY
                                            footX = MyCal.NormalPntToSegLineC(midX, midY, x5, y5, x6, y6).ptX
                                            footY = MyCal.NormalPntToSegLineC(midX, midY, x5, y5, x6, y6).ptY
                                            len1 = Math.Sqrt((footX - midX) ^ 2 + (footY - midY) ^ 2)
                                            If MyCal.JdgParallelL(x1, y1, x2, y2, x5, y5, x6, y6) Then
                                                If MyCal.JdgLineSegPoint(footX, footY, x5, y5, x6, y6) Then
                                                    ' The reach into the corridor is offsetDist +
                                                    ' MaxWallWdth + 1, where offsetDist now holds the
                                                    ' room's offset distance, not the corridor's.
                                                    If len1 < offsetDist + MaxWallWdth + 1 Then
                                                        ' The foot goes into the slot right after the door
                                                        ' point: index 2 for a direct leg, 3 with one via
                                                        ' point, and 4 with two. hokouCnt was already
                                                        ' advanced when the leg was stored, so it is stepped
                                                        ' back to rewrite that row and then restored.
                                                        If pathKind = 1 Then
                                                            ' Example with pathKind 1: the row holds the far
                                                            ' corner and the door point in columns 0 and 1, so
                                                            ' the foot goes to column 2.
                                                            hokouCnt = hokouCnt - 1
                                                            stHokouEach(hokouCnt, 2).ptX = footX
                                                            stHokouEach(hokouCnt, 2).ptY = footY
                                                            hokouCnt = hokouCnt + 1
                                                        ElseIf pathKind = 2 Then
                                                            hokouCnt = hokouCnt - 1
                                                            stHokouEach(hokouCnt, 3).ptX = footX
                                                            stHokouEach(hokouCnt, 3).ptY = footY
                                                            hokouCnt = hokouCnt + 1
                                                        ElseIf pathKind = 3 Then
                                                            hokouCnt = hokouCnt - 1
                                                            stHokouEach(hokouCnt, 4).ptX = footX
                                                            stHokouEach(hokouCnt, 4).ptY = footY
                                                            hokouCnt = hokouCnt + 1
                                                        End If

                                                        ' found is set, so corridor 1 is skipped for this
                                                        ' door.
                                                        found = 1
                                                        ' The segment in the working copy now ends at the
                                                        ' foot, and its old end moves to a new tail at
                                                        ' lastOfst + 1.
                                                        ofstWork(0, n).EnPoint.ptX = footX
                                                        ofstWork(0, n).EnPoint.ptY = footY
                                                        lastOfst = lastOfst + 1
                                                        ofstWork(0, lastOfst).StPoint.ptX = footX
                                                        ofstWork(0, lastOfst).StPoint.ptY = footY
                                                        ofstWork(0, lastOfst).EnPoint.ptX = x6
                                                        ofstWork(0, lastOfst).EnPoint.ptY = y6

                                                        ' The opposite-segment search is the same as at the
                                                        ' stair entrances, run on ofstWork.
                                                        minDist = 1000000
                                                        nearIdx = -1
                                                        For p = 0 To lastOfst - 1
                                                            x7 = ofstWork(0, p).StPoint.ptX
                                                            y7 = ofstWork(0, p).StPoint.ptY
                                                            x8 = ofstWork(0, p).EnPoint.ptX
                                                            y8 = ofstWork(0, p).EnPoint.ptY
                                                            If n <> p Then
                                                                foot2X = MyCal.NormalPntToSegLineC(footX, footY, x7, y7, x8, y8).ptX
                                                                foot2Y = MyCal.NormalPntToSegLineC(footX, footY, x7, y7, x8, y8).ptY
                                                                If MyCal.JdgParallelL(x7, y7, x8, y8, x5, y5, x6, y6) Then
                                                                    If MyCal.JdgLineSegPoint(foot2X, foot2Y, x7, y7, x8, y8) Then
                                                                        len2 = Math.Sqrt((footX - foot2X) ^ 2 + (footY - foot2Y) ^ 2)
                                                                        If minDist > len2 Then
                                                                            minDist = len2
                                                                            nearIdx = p
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                        ' When an opposite segment exists, the crossing
                                                        ' between the two feet is kept in entLine, and the
                                                        ' opposite segment is split at foot2.
                                                        If minDist < 1000000 Then
                                                            x9 = ofstWork(0, nearIdx).StPoint.ptX
                                                            y9 = ofstWork(0, nearIdx).StPoint.ptY
                                                            x10 = ofstWork(0, nearIdx).EnPoint.ptX
                                                            y10 = ofstWork(0, nearIdx).EnPoint.ptY

                                                            foot2X = MyCal.NormalPntToSegLineC(footX, footY, x9, y9, x10, y10).ptX
                                                            foot2Y = MyCal.NormalPntToSegLineC(footX, footY, x9, y9, x10, y10).ptY
                                                            entLine.StPoint.ptX = footX
                                                            entLine.StPoint.ptY = footY
                                                            entLine.EnPoint.ptX = foot2X
                                                            entLine.EnPoint.ptY = foot2Y

                                                            ' The opposite segment keeps its start and ends at
                                                            ' foot2, and its old end moves to a new tail.
                                                            ofstWork(0, nearIdx).StPoint.ptX = x9
                                                            ofstWork(0, nearIdx).StPoint.ptY = y9
                                                            ofstWork(0, nearIdx).EnPoint.ptX = foot2X
                                                            ofstWork(0, nearIdx).EnPoint.ptY = foot2Y
                                                            lastOfst = lastOfst + 1
                                                            ofstWork(0, lastOfst).StPoint.ptX = foot2X
                                                            ofstWork(0, lastOfst).StPoint.ptY = foot2Y
                                                            ofstWork(0, lastOfst).EnPoint.ptX = x10
                                                            ofstWork(0, lastOfst).EnPoint.ptY = y10
                                                        End If
                                                        bestLen = 10000000
                                                        ' The walk along the corridor path starts at the
                                                        ' foot on the room side of the corridor,
                                                        ' entLine.StPoint. entLine.EnPoint is the foot on
                                                        ' the opposite path segment.
                                                        startPt.ptX = entLine.StPoint.ptX : startPt.ptY = entLine.StPoint.ptY
                                                        ' startIdx 0 and direction 1 set up the first of the
                                                        ' two walks. lastOfst, which now counts the added
                                                        ' tails, tells RoukaOfstMake how many working
                                                        ' segments there are.
                                                        startIdx = 0
                                                        direction = 1
                                                        ' route is given one slot before the call, and
                                                        ' RoukaOfstMake fills it and routeLen.
                                                        ReDim route(0)
                                                        ' RoukaOfstMake gets the split corridor copy, the
                                                        ' start point, the direction and both stair entrance
                                                        ' tables, and fills route and routeLen. bestLen is
                                                        ' set to 10000000 just above, so any routeLen below
                                                        ' that is taken as the best route.
                                                        Call RoukaOfstMake(startIdx, lastOfst, direction, startPt, ofstWork, entLines2, entLines, kaidanIdx, route, routeLen)
                                                        ' A first route shorter than bestLen is copied
                                                        ' element by element into a new bestRoute array.
                                                        If routeLen < bestLen Then
                                                            bestLen = routeLen
                                                            ReDim bestRoute(UBound(route))
                                                            For p = 0 To UBound(route)
                                                                bestRoute(p).StPoint.ptX = route(p).StPoint.ptX
                                                                bestRoute(p).StPoint.ptY = route(p).StPoint.ptY
                                                                bestRoute(p).EnPoint.ptX = route(p).EnPoint.ptX
                                                                bestRoute(p).EnPoint.ptY = route(p).EnPoint.ptY
                                                            Next
                                                        Else
                                                            ' If the first route is not shorter, bestRoute
                                                            ' becomes a single all-zero segment.
                                                            ReDim bestRoute(0)
                                                        End If
                                                        ' The same walk the other way round the corridor path; the shorter route is kept.
                                                        direction = 2 : startPt.ptX = entLine.StPoint.ptX : startPt.ptY = entLine.StPoint.ptY
                                                        ' The second call reuses route and routeLen for
                                                        ' direction 2.
                                                        Call RoukaOfstMake(startIdx, lastOfst, direction, startPt, ofstWork, entLines2, entLines, kaidanIdx, route, routeLen)
                                                        ' In a single-line If, every statement after Then is
                                                        ' conditional, so bestRoute is replaced only when
                                                        ' direction 2 is shorter. This assignment shares
                                                        ' route's array instead of copying it.
                                                        If routeLen < bestLen Then bestLen = routeLen : bestRoute = route
                                                        ' hokouCnt is stepped back again so that stHokou row
                                                        ' hokouCnt matches the stHokouEach row just
                                                        ' finished. It is advanced once more after the copy,
                                                        ' keeping both tables on the same row index.
                                                        lastHokou = -1
                                                        ' This step back undoes the advance made when the
                                                        ' leg was stored, so hokouCnt points at the row just
                                                        ' finished.
                                                        hokouCnt = hokouCnt - 1
                                                        ' stHokouEach was sized above, so the scan always
                                                        ' runs.
                                                        If Not stHokouEach Is Nothing Then
                                                            For p = 0 To stHokouEach.GetLength(1) - 1
                                                                ' A point at exactly (0, 0) ends the list, and ReDim
                                                                ' left all unused columns at zero, so lastHokou is
                                                                ' the index of the last stored point of this leg.
                                                                If stHokouEach(hokouCnt, p).ptX = 0 And stHokouEach(hokouCnt, p).ptY = 0 Then
                                                                    ' Example: pathKind 2 with its foot fills columns 0
                                                                    ' to 3, so lastHokou is 3.
                                                                    Exit For
                                                                Else
                                                                    lastHokou = lastHokou + 1
                                                                End If
                                                            Next
                                                            ' The foot at lastHokou is not copied. The route's
                                                            ' first start point is written at column lastHokou
                                                            ' instead.
                                                            If lastHokou > -1 Then
                                                                ' Every point of the room leg is copied except the
                                                                ' last one. That last point is the foot on the
                                                                ' corridor path, and the same point was passed to
                                                                ' RoukaOfstMake as startPt. The route points then
                                                                ' follow from index lastHokou on. Example with
                                                                ' pathKind 1: stHokouEach holds far point, door
                                                                ' point and foot, so lastHokou is 2. The far point
                                                                ' and the door point go to 0 and 1, and a route of
                                                                ' three segments then fills 2 to 5, with its last
                                                                ' end point at 5.
                                                                For p = 0 To lastHokou - 1
                                                                    ' Leg points 0 to lastHokou - 1 go to the same
                                                                    ' columns of stHokou.
                                                                    stHokou(hokouCnt, p).ptX = stHokouEach(hokouCnt, p).ptX
                                                                    stHokou(hokouCnt, p).ptY = stHokouEach(hokouCnt, p).ptY
                                                                Next
                                                                ' stHokou rows have columns 0 to 30, and the last
                                                                ' route end goes to column lastHokou +
                                                                ' UBound(bestRoute) + 1. With lastHokou 4, a route
                                                                ' of up to 26 segments fits.
                                                                For p = 0 To UBound(bestRoute)
                                                                    ' Each segment except the last contributes only its
                                                                    ' start, and the last contributes both its start and
                                                                    ' its end, so a route of n segments gives n + 1
                                                                    ' points.
                                                                    If p <> UBound(bestRoute) Then
                                                                        stHokou(hokouCnt, lastHokou + p).ptX = bestRoute(p).StPoint.ptX
                                                                        stHokou(hokouCnt, lastHokou + p).ptY = bestRoute(p).StPoint.ptY
                                                                    Else
                                                                        stHokou(hokouCnt, lastHokou + p).ptX = bestRoute(p).StPoint.ptX
                                                                        stHokou(hokouCnt, lastHokou + p).ptY = bestRoute(p).StPoint.ptY
                                                                        stHokou(hokouCnt, lastHokou + p + 1).ptX = bestRoute(p).EnPoint.ptX
                                                                        stHokou(hokouCnt, lastHokou + p + 1).ptY = bestRoute(p).EnPoint.ptY
                                                                    End If
                                                                Next
                                                            End If
                                                            ' hokouCnt moves on to the next free row of both
                                                            ' tables.
                                                            hokouCnt = hokouCnt + 1
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                    ' When no segment of corridor 0 was within reach of the
                                    ' door, corridor 1 is split the same way and the foot is
                                    ' written into the room leg.
                                    If found = 0 Then
                                        ' lastOfst is recounted for corridor 1's stored path.
                                        lastOfst = -1
                                        For n = 0 To stRoomRoukaOfst.GetLength(1) - 1
                                            If stRoomRoukaOfst(1, n).StPoint.ptX = 0 And stRoomRoukaOfst(1, n).StPoint.ptY = 0 Then
                                                Exit For
                                            Else
                                                lastOfst = lastOfst + 1
                                            End If
                                        Next
                                        If lastOfst > -1 Then
                                            ' Corridor 1's path is copied into row 1 of ofstWork
                                            ' for this door.
                                            For n = 0 To lastOfst
                                                ofstWork(1, n).StPoint.ptX = stRoomRoukaOfst(1, n).StPoint.ptX
                                                ofstWork(1, n).StPoint.ptY = stRoomRoukaOfst(1, n).StPoint.ptY
                                                ofstWork(1, n).EnPoint.ptX = stRoomRoukaOfst(1, n).EnPoint.ptX
                                                ofstWork(1, n).EnPoint.ptY = stRoomRoukaOfst(1, n).EnPoint.ptY
                                            Next
                                            For n = 0 To lastOfst
                                                x5 = ofstWork(1, n).StPoint.ptX
                                                y5 = ofstWork(1, n).StPoint.ptY
                                                x6 = ofstWork(1, n).EnPoint.ptX
                                                y6 = ofstWork(1, n).EnPoint.ptY
                                                footX = MyCal.NormalPntToSegLineC(midX, midY, x5, y5, x6, y6).ptX
                                                footY = MyCal.NormalPntToSegLineC(midX, midY, x5, y5, x6, y6).ptY
                                                len1 = Math.Sqrt((footX - midX) ^ 2 + (footY - midY) ^ 2)
                                                If MyCal.JdgParallelL(x1, y1, x2, y2, x5, y5, x6, y6) Then
                                                    If MyCal.JdgLineSegPoint(footX, footY, x5, y5, x6, y6) Then
                                                        If len1 < offsetDist + MaxWallWdth + 1 Then
                                                            ' The same column rule applies as for corridor 0:
                                                            ' the foot goes right after the door point.
                                                            If pathKind = 1 Then
                                                                hokouCnt = hokouCnt - 1
                                                                stHokouEach(hokouCnt, 2).ptX = footX
                                                                stHokouEach(hokouCnt, 2).ptY = footY
                                                                hokouCnt = hokouCnt + 1
                                                            ElseIf pathKind = 2 Then
                                                                hokouCnt = hokouCnt - 1
                                                                stHokouEach(hokouCnt, 3).ptX = footX
                                                                stHokouEach(hokouCnt, 3).ptY = footY
                                                                hokouCnt = hokouCnt + 1
                                                            ElseIf pathKind = 3 Then
                                                                hokouCnt = hokouCnt - 1
                                                                stHokouEach(hokouCnt, 4).ptX = footX
                                                                stHokouEach(hokouCnt, 4).ptY = footY
                                                                hokouCnt = hokouCnt + 1
                                                            End If

                                                            ' The working copy of corridor 1 is split at the
                                                            ' foot, and the old end moves to a new tail.
                                                            ofstWork(1, n).EnPoint.ptX = footX
                                                            ofstWork(1, n).EnPoint.ptY = footY
                                                            lastOfst = lastOfst + 1
                                                            ofstWork(1, lastOfst).StPoint.ptX = footX
                                                            ofstWork(1, lastOfst).StPoint.ptY = footY
                                                            ofstWork(1, lastOfst).EnPoint.ptX = x6
                                                            ofstWork(1, lastOfst).EnPoint.ptY = y6
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If

                                End If
                            Next
                        End If
                    End If

                End If
            Next
        End If

    End Sub

End Class
