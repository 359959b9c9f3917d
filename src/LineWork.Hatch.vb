' Traces a closed chain of points from loose line segments, tests an outline's edges against wall
' and column widths, and sizes a hatch by growing a box until hatch totals settle, then orders
' where a line crosses the outlines. MakeRng works only on the segments passed to it. WlineCHK,
' HatchMake and HtchSepMake read stPolylineRng, a two-dimensional outline table scanned by row,
' where each row's vertex list ends at the first (0, 0) vertex. HatchMake writes BaseLine and
' pitch values for EachSepMake1 or EachSepMake2, then reads HtchLineSep1 to HtchLineSep3 back to
' decide whether a wider pass is needed. Of the width properties, WlineCHK reads MinWallWdth and
' MaxClmnWdth.
Partial Public Class LineWork

    ''' <summary>
    ''' Upper limit, widened by 0.0001, that WlineCHK accepts for the distance between two parallel
    ''' outline edges.
    ''' </summary>
    Public Property MaxClmnWdth As Single
    ''' <summary>
    ''' Lower limit, narrowed by 0.0001, for the same distance in WlineCHK.
    ''' </summary>
    Public Property MinWallWdth As Single
    Public Property MaxWallWdth As Single
    Public Property MainScale As Double
    Public Property KabeYuka As Boolean
    Public Property Ireko As Boolean
    Public Property ChoiceRoom As String = ""

    ''' <summary>
    ''' Walks from stPreLine through connected segments, following a segment either forwards or
    ''' backwards, and returns the visited points. The first point is stPreLine's start. FnshCnt
    ''' comes back as the index of the closing point when the chain returns to that start, and as -1
    ''' otherwise.
    ''' </summary>
    Public Function MakeRng(
                         ByVal stPreLine As Line,
                         ByVal stLine() As Line,
                         ByRef FnshCnt As Integer) _
                         As POINT()
        Dim stRngTmp() As POINT

        Dim stX As Double
        Dim stY As Double
        Dim enX As Double
        Dim enY As Double
        Dim nstX As Double
        Dim nstY As Double
        Dim nenX As Double
        Dim nenY As Double
        Dim k As Integer
        Dim nPtNum As Integer
        Dim RngCnt As Integer
        Dim CHKFlg As Integer
        Dim i As Integer
        Dim LoopCnt As Integer

        Dim CPoint As New List(Of Integer)
        ' FnshCnt stays -1 unless the closing test further down succeeds.
        FnshCnt = -1
        nPtNum = UBound(stLine)
        Dim stTmpLine(nPtNum) As Line
        CPoint.Clear()
        '重複している図形をまとめ、下記にてそこをのぞくようにする
        Dim RngCnt2 As Integer = 0
        ' First pass: copies each distinct, non-degenerate segment into stTmpLine, so the chain
        ' search never sees the same segment twice.
        For k = 0 To nPtNum
            If Not CPoint.Contains(k) Then
                stX = stLine(k).StPoint.ptX '一致判定用
                stY = stLine(k).StPoint.ptY
                enX = stLine(k).EnPoint.ptX
                enY = stLine(k).EnPoint.ptY
                Dim PFlg As Integer = 0
                ' A segment whose ends are within 0.01 of each other in both axes is a point. It
                ' is left out of stTmpLine, but its duplicates are still marked below.
                If (Math.Abs(enX - stX) < 0.01) And _
                    (Math.Abs(enY - stY) < 0.01) Then
                    '始点＝終点となっているものを地点として認識する
                    PFlg = 1
                End If
                ' Any other segment matching k within 0.01, in the same or the reversed direction,
                ' goes into CPoint, so the outer loop skips it and only the first copy is kept.
                For i = 0 To nPtNum
                    nstX = stLine(i).StPoint.ptX '一致判定用
                    nstY = stLine(i).StPoint.ptY
                    nenX = stLine(i).EnPoint.ptX
                    nenY = stLine(i).EnPoint.ptY
                    If k <> i Then
                        If (Math.Abs(stX - nstX) < 0.01) _
                            And (Math.Abs(stY - nstY) < 0.01) _
                            And (Math.Abs(enX - nenX) < 0.01) _
                            And (Math.Abs(enY - nenY) < 0.01) Then
                            '同じ座標上にあるもの
                            CPoint.Add(i)
                        ElseIf (Math.Abs(stX - nenX) < 0.01) _
                                And (Math.Abs(stY - nenY) < 0.01) _
                                And (Math.Abs(enX - nstX) < 0.01) _
                                And (Math.Abs(enY - nstY) < 0.01) Then
                            '逆方向に同じ座標になっているもの
                            CPoint.Add(i)
                        End If
                    End If
                Next
                If PFlg = 0 Then
                    stTmpLine(RngCnt2).StPoint.ptX = stX
                    stTmpLine(RngCnt2).StPoint.ptY = stY
                    stTmpLine(RngCnt2).EnPoint.ptX = enX
                    stTmpLine(RngCnt2).EnPoint.ptY = enY
                    RngCnt2 = RngCnt2 + 1
                End If

            End If
        Next
        ' Trims stTmpLine to the kept segments. When none are kept it becomes empty and UBound
        ' gives -1.
        ReDim Preserve stTmpLine(RngCnt2 - 1)

        '一応ラインを領域ベースにする
        nPtNum = UBound(stTmpLine)
        If nPtNum = -1 Then
            ReDim stRngTmp(-1)
        Else
            ' n+1 segments get 2n+1 slots. Each pass adds one point, and the first pass adds two.
            ReDim stRngTmp(nPtNum * 2)
        End If

        RngCnt2 = 0
        LoopCnt = 0
        CHKFlg = 0
        RngCnt = 0
        ' Repeats while the previous pass found a link or nothing has been stored yet. LoopCnt
        ' caps the walk at one pass per kept segment, and with no segments it exits at once.
        Do While (CHKFlg = 1 Or RngCnt = 0)
            If LoopCnt = (nPtNum + 1) Then
                Exit Do
            End If
            ' Seeds the walk: the chain start is stPreLine's start and the point to extend from is
            ' its end. The match against stTmpLine uses exact equality, and if nothing matches,
            ' RngCnt2 stays 0.
            If RngCnt = 0 Then
                stX = stPreLine.StPoint.ptX
                stY = stPreLine.StPoint.ptY
                nenX = stPreLine.EnPoint.ptX
                nenY = stPreLine.EnPoint.ptY
                For k = 0 To nPtNum
                    If (stX = stTmpLine(k).StPoint.ptX) _
                        And (stY = stTmpLine(k).StPoint.ptY) _
                        And (nenX = stTmpLine(k).EnPoint.ptX) _
                        And (nenY = stTmpLine(k).EnPoint.ptY) Then
                        RngCnt2 = k
                    End If
                Next
            ElseIf CHKFlg = 1 Then
                ' Closes the ring when the far end just reached is within 0.1 of the start.
                ' Example square with stPreLine (1,1)-(5,1) and other segments (5,4)-(5,1),
                ' (5,4)-(1,4) and (1,4)-(1,1): the walk stores (1,1), (5,1), (5,4) and (1,4), then
                ' meets (1,1) again, stores it at index 4 and sets FnshCnt to 4.
                If (RngCnt <> 0) And (Math.Abs(stX - nstX) < 0.1) _
                    And (Math.Abs(stY - nstY) < 0.1) Then
                    stRngTmp(RngCnt).ptX = nstX
                    stRngTmp(RngCnt).ptY = nstY
                    '循環するプレハブにて、それを指示できるように
                    FnshCnt = RngCnt
                    Exit Do
                Else
                    ' Not closed yet, so the far end of the last link becomes the point to extend
                    ' from.
                    nenX = nstX
                    nenY = nstY
                End If

            End If
            CHKFlg = 0
            ' Only the segment used last is skipped, so earlier links, stPreLine's own copy
            ' included, remain candidates.
            For i = 0 To nPtNum
                If i = RngCnt2 Then
                    Continue For
                End If
                ' First tries the candidate's start. A hit means the segment is walked forwards
                ' and its end becomes the next far end.
                enX = stTmpLine(i).StPoint.ptX
                enY = stTmpLine(i).StPoint.ptY
                'マイナスの数字がいれば端点を検索
                If (Math.Abs(nenX - enX) < 0.1) _
                    And (Math.Abs(nenY - enY) < 0.1) Then
                    If RngCnt = 0 Then
                        stRngTmp(0).ptX = stX
                        stRngTmp(0).ptY = stY
                        RngCnt = RngCnt + 1
                    End If
                    stRngTmp(RngCnt).ptX = enX
                    stRngTmp(RngCnt).ptY = enY
                    nstX = stTmpLine(i).EnPoint.ptX
                    nstY = stTmpLine(i).EnPoint.ptY
                    enX = stTmpLine(i).StPoint.ptX
                    enY = stTmpLine(i).StPoint.ptY
                    RngCnt = RngCnt + 1
                    CHKFlg = 1
                    RngCnt2 = i
                    Exit For
                Else
                    ' Clearing nstX and nstY marks "no link yet". They stay 0 only if no segment
                    ' matches.
                    nstX = 0
                    nstY = 0
                    ' Then tries the candidate's end. A hit walks the segment backwards, so its
                    ' start becomes the next far end.
                    enX = stTmpLine(i).EnPoint.ptX
                    enY = stTmpLine(i).EnPoint.ptY
                    '同じくマイナスの数字がいれば端点を検索
                    If (Math.Abs(nenX - enX) < 0.1) _
                        And (Math.Abs(nenY - enY) < 0.1) Then
                        If RngCnt = 0 Then
                            stRngTmp(0).ptX = stX
                            stRngTmp(0).ptY = stY
                            RngCnt = RngCnt + 1
                        End If
                        stRngTmp(RngCnt).ptX = enX
                        stRngTmp(RngCnt).ptY = enY
                        nstX = stTmpLine(i).StPoint.ptX
                        nstY = stTmpLine(i).StPoint.ptY
                        RngCnt = RngCnt + 1
                        CHKFlg = 1
                        RngCnt2 = i
                        Exit For
                    Else
                        nstX = 0
                        nstY = 0
                    End If
                End If
            Next
            ' A failed search leaves nstX and nstY at 0. A chain broken after its first
            ' link has every stored point reset to (0, 0), and the loop then ends because CHKFlg
            ' is 0.
            If (nstX = 0) And (nstY = 0) And (RngCnt = 0) Then
                ' With nothing stored, slot 0 is set to (0, 0) and RngCnt stays 0, so the loop
                ' re-seeds on every pass until LoopCnt stops it. A link whose far end is exactly
                ' (0, 0) counts as a failure too.
                stRngTmp(0).ptX = 0
                stRngTmp(0).ptY = 0
            ElseIf (nstX = 0) And (nstY = 0) And (RngCnt > 0) Then
                '視点が無いときは
                For i = 0 To RngCnt - 1
                    stRngTmp(i).ptX = 0
                    stRngTmp(i).ptY = 0
                Next
            End If
            LoopCnt = LoopCnt + 1
        Loop
        ' Keeps indexes 0 to RngCnt. On closure the last entry repeats the start. If LoopCnt ends
        ' the walk, the last slot is left at its default.
        ReDim Preserve stRngTmp(RngCnt)
        MakeRng = stRngTmp
    End Function


    '■ポイントがポリラインの範囲に収定しているかを調べて返す Function
    Public Function WlineCHK(ByVal i As Integer, _
                        ByVal T As Integer) As Boolean
        ' Returns True when some edge of outline i is parallel to edge 0 (vertex 0 to 1), lies at
        ' a MyCal.LineSegDst distance from vertex 0 between MinWallWdth and MaxClmnWdth, and takes
        ' the perpendicular foot from edge 0's midpoint. Example: edge 0 runs (10,10)-(10,20) and
        ' edge k runs (25,20)-(25,10), at distance 15. With limits 12 and 20, the midpoint (10,15)
        ' projects to (25,15) on that edge, so the result is True.
        Dim YesNoFlg As Boolean = False
        Dim k As Integer
        Dim pt1X As Double, pt1Y As Double, pt2X As Double, pt2Y As Double
        Dim pt3X As Double, pt3Y As Double, pt4X As Double, pt4Y As Double
        Dim vlX As Double, vlY As Double, SLen As Double, NPt_X As Double, NPt_Y As Double
        '最終座標と照らし合わせる
        pt1X = stPolylineRng(i, 0).ptX
        pt1Y = stPolylineRng(i, 0).ptY
        pt2X = stPolylineRng(i, 1).ptX
        pt2Y = stPolylineRng(i, 1).ptY
        ' T is the index of the last vertex. k runs from 0, which is edge 0 itself, up to T, where
        ' the closing edge from vertex T back to vertex 0 is used.
        For k = 0 To T
            If k <> T Then
                pt3X = stPolylineRng(i, k).ptX
                pt3Y = stPolylineRng(i, k).ptY
                pt4X = stPolylineRng(i, k + 1).ptX
                pt4Y = stPolylineRng(i, k + 1).ptY
            Else
                pt3X = stPolylineRng(i, T).ptX
                pt3Y = stPolylineRng(i, T).ptY
                pt4X = stPolylineRng(i, 0).ptX
                pt4Y = stPolylineRng(i, 0).ptY
            End If
            If MyCal.JdgParallelL(pt1X, pt1Y, pt2X, pt2Y, pt3X, pt3Y, pt4X, pt4Y) Then
                '平行であれば
                SLen = MyCal.LineSegDst(pt1X, pt1Y, pt3X, pt3Y, pt4X, pt4Y)
                If SLen >= MinWallWdth - 0.0001 And _
                    SLen <= MaxClmnWdth + 0.0001 Then
                    '∵距離が、最大Column幅～最小壁幅の距離にあれば
                    '下記を調べる
                    vlX = (pt1X + pt2X) / 2.0#
                    vlY = (pt1Y + pt2Y) / 2.0#
                    NPt_X = MyCal.NormalPntToSegLineC(vlX, vlY, pt3X, pt3Y, pt4X, pt4Y).ptX
                    NPt_Y = MyCal.NormalPntToSegLineC(vlX, vlY, pt3X, pt3Y, pt4X, pt4Y).ptY
                    '∵法線座標は、頂点座標内にあるか？
                    If MyCal.JdgLineSegPointL(NPt_X, NPt_Y, pt3X, pt3Y, pt4X, pt4Y) Then
                        YesNoFlg = True
                        Exit For
                    End If
                End If
            End If
        Next
        WlineCHK = YesNoFlg
    End Function

    ''' <summary>
    ''' Builds a box around the outlines in stPolylineRng and then repeatedly widens it. On each
    ''' pass it sets BaseLine and the pitches for the current LnAngl and has EachSepMake1 or
    ''' EachSepMake2 produce the hatch. It stops once the squared-length totals of HtchLineSep1 to
    ''' HtchLineSep3 stop changing, or after the pass limit. CHKFlg False skips the first-pass
    ''' baseline and allows fewer passes.
    ''' </summary>
    Public Sub HatchMake(ByVal CHKFlg As Boolean)
        Dim k As Integer, T As Integer, vl As Integer
        Dim pt1X As Double, pt1Y As Double, pt2X As Double, pt2Y As Double
        Dim rng As Single
        Dim MaxX As Double, MaxY As Double, MinX As Double, MinY As Double
        Dim LNCntFlg As Integer, CntI As Integer, LNmxCnt As Integer, SepCnt As Integer
        Dim LnPch As Double, GrpPch As Double
        Dim PchSl As Double, PchSn As Double, PtNm1 As Single
        Dim SumLen As Double, SumLen1 As Double, SumLen2 As Double, SumLen3 As Double
        Dim PreSumLen2 As Double, PreSumLen3 As Double

        LNCntFlg = 0
        rng = 0
        If Not stPolylineRng Is Nothing Then
            '丸印有のポリラインが対象
            LNmxCnt = stPolylineRng.GetLength(0) - 1
            ' Despite their names, MaxX and MaxY collect the smallest coordinates and MinX and
            ' MinY the largest. If no outline has two vertices, they keep these ±1000000 values.
            MaxX = 1000000.0#
            MaxY = 1000000.0#
            MinX = -1000000.0#
            MinY = -1000000.0#
            For vl = 0 To LNmxCnt
                T = -1
                ' T ends as the index of the last vertex before the (0, 0) terminator, or -1 for
                ' an empty row.
                For k = 0 To stPolylineRng.GetLength(1) - 1
                    If stPolylineRng(vl, k).ptX = 0.0# And _
                                stPolylineRng(vl, k).ptY = 0.0# Then
                        Exit For
                    End If
                    T = T + 1
                Next
                If T > 0 Then
                    '範囲周辺を調べる
                    LNCntFlg = 1
                    ' The pairs (k-1, k) for k from 1 to T-1 put vertices 0 to T-1 into the box.
                    For k = 1 To T - 1
                        pt1X = stPolylineRng(vl, k - 1).ptX
                        pt1Y = stPolylineRng(vl, k - 1).ptY
                        pt2X = stPolylineRng(vl, k).ptX
                        pt2Y = stPolylineRng(vl, k).ptY
                        If pt1X < MaxX Then
                            MaxX = pt1X
                        End If
                        If pt2X < MaxX Then
                            MaxX = pt2X
                        End If
                        If pt1X > MinX Then
                            MinX = pt1X
                        End If
                        If pt2X > MinX Then
                            MinX = pt2X
                        End If
                        If pt1Y < MaxY Then
                            MaxY = pt1Y
                        End If
                        If pt2Y < MaxY Then
                            MaxY = pt2Y
                        End If
                        If pt1Y > MinY Then
                            MinY = pt1Y
                        End If
                        If pt2Y > MinY Then
                            MinY = pt2Y
                        End If
                    Next
                End If
            Next
            ' CntI below 0 means "run another pass". When CHKFlg is False, the counter starts at
            ' 99, so there are at most 51 passes instead of 150.
            CntI = -1
            LNmxCnt = 0
            If CHKFlg = False Then
                LNmxCnt = 99
            End If
            Do While CntI < 0 And LNmxCnt < 150
                ' The growth adds up over passes. On pass 1 (rng 2), MaxX drops by 3.0004, and
                ' pass 2 (rng 4) takes away another 5.0004. The other sides grow the same way with
                ' their own offsets.
                rng = rng + 2
                '範囲を広げる
                MaxX = MaxX - 1.0004 - rng
                MinX = MinX + 2.0003 + rng
                MaxY = MaxY - 3.0002 - rng
                MinY = MinY + 4.0001 + rng
                If LNCntFlg = 1 Then
                    ' Each branch lays BaseLine across the box for the angle and converts LnPtch
                    ' and GrpPtch into spacing along the axis the hatch steps on. Angles below 0
                    ' go to the 45 branch, and angles above 180 match no branch, so no base line
                    ' is set.
                    If LnAngl = 0 Or LnAngl = 180 Then
                        BaseLine.StPoint.ptX = MaxX
                        BaseLine.StPoint.ptY = MaxY
                        BaseLine.EnPoint.ptX = MinX
                        BaseLine.EnPoint.ptY = MaxY
                        'y要素を取得
                        GrpPch = GrpPtch
                        LnPch = LnPtch
                        ' Group count to cover the height. Example: a height of 100 and a pitch of
                        ' 30 give Floor(3.33) + 1 = 4.
                        SepCnt = Math.Floor((MinY - MaxY) / GrpPch) + 1
                        EachSepMake1(SepCnt, GrpPch, LnPch, 0)
                    ElseIf LnAngl <= 45 Then
                        BaseLine.StPoint.ptX = MaxX
                        BaseLine.StPoint.ptY = MaxY
                        BaseLine.EnPoint.ptX = MaxX + (MinX - MaxX)
                        BaseLine.EnPoint.ptY = MaxY + (MinX - MaxX) * Math.Tan(MyCal.DegToRad(LnAngl))
                        ' Dividing by cos gives vertical spacing. Example: at 30 degrees, a pitch
                        ' of 10 gives 11.547.
                        LnPch = LnPtch / Math.Cos(MyCal.DegToRad(LnAngl))
                        GrpPch = GrpPtch / Math.Cos(MyCal.DegToRad(LnAngl))
                        'y要素を取得
                        SepCnt = Math.Abs(Math.Floor((MinY - MaxY) / GrpPch)) + 1
                        ' The same pitch measured along x (10 / sin 30 = 20). The larger of the
                        ' two counts is used, so both spans are covered.
                        PchSl = GrpPtch / Math.Sin(MyCal.DegToRad(LnAngl))
                        If SepCnt < Math.Abs(Math.Floor((MinX - MaxX) / PchSl)) + 1 Then
                            SepCnt = Math.Abs(Math.Floor((MinX - MaxX) / PchSl)) + 1
                        End If
                        EachSepMake2(SepCnt, GrpPch, LnPch, 0)
                    ElseIf LnAngl < 90 Then
                        BaseLine.StPoint.ptX = MaxX
                        BaseLine.StPoint.ptY = MaxY
                        ' BaseLine climbs across the box height, so its x-run is the height times
                        ' tan(90 - angle).
                        BaseLine.EnPoint.ptX = MaxX + (MinY - MaxY) * Math.Tan(MyCal.DegToRad(90 - LnAngl))
                        BaseLine.EnPoint.ptY = MaxY + (MinY - MaxY)
                        'x要素を取得
                        LnPch = LnPtch / Math.Sin(MyCal.DegToRad(LnAngl))
                        GrpPch = GrpPtch / Math.Sin(MyCal.DegToRad(LnAngl))
                        SepCnt = Math.Abs(Math.Floor((MinX - MaxX) / GrpPch)) + 1
                        PchSn = GrpPtch / Math.Cos(MyCal.DegToRad(LnAngl))
                        If SepCnt < Math.Abs(Math.Floor((MinY - MaxY) / PchSn)) + 1 Then
                            SepCnt = Math.Abs(Math.Floor((MinY - MaxY) / PchSn)) + 1
                        End If
                        EachSepMake2(SepCnt, GrpPch, LnPch, 90)
                    ElseIf LnAngl = 90 Then
                        BaseLine.StPoint.ptX = MaxX
                        BaseLine.StPoint.ptY = MaxY
                        BaseLine.EnPoint.ptX = MaxX
                        BaseLine.EnPoint.ptY = MinY
                        'x要素を取得
                        GrpPch = GrpPtch
                        LnPch = LnPtch
                        SepCnt = Math.Floor((MinX - MaxX) / GrpPch) + 1
                        EachSepMake1(SepCnt, GrpPch, LnPch, 90)
                    ElseIf LnAngl <= 135 Then
                        ' For 90 to 135 degrees, BaseLine starts at the largest x and leans left.
                        ' tan(90 - (180 - a)) is the x-run per unit of height.
                        BaseLine.StPoint.ptX = MaxX + (MinX - MaxX)
                        BaseLine.StPoint.ptY = MaxY
                        BaseLine.EnPoint.ptX = MaxX + (MinX - MaxX) - (MinY - MaxY) * Math.Tan(MyCal.DegToRad(90 - (180 - LnAngl)))
                        BaseLine.EnPoint.ptY = MaxY + (MinY - MaxY)
                        'x要素を取得
                        LnPch = LnPtch / Math.Sin(MyCal.DegToRad(180 - LnAngl))
                        GrpPch = GrpPtch / Math.Sin(MyCal.DegToRad(180 - LnAngl))
                        SepCnt = Math.Abs(Math.Floor((MinX - MaxX) / GrpPch)) + 1
                        PchSn = GrpPtch / Math.Cos(MyCal.DegToRad(180 - LnAngl))
                        If SepCnt < Math.Abs(Math.Floor((MinY - MaxY) / PchSn)) + 1 Then
                            SepCnt = Math.Abs(Math.Floor((MinY - MaxY) / PchSn)) + 1
                        End If
                        EachSepMake2(SepCnt, GrpPch, LnPch, 90)
                    ElseIf LnAngl < 180 Then
                        BaseLine.StPoint.ptX = MaxX + (MinX - MaxX)
                        BaseLine.StPoint.ptY = MaxY
                        BaseLine.EnPoint.ptX = MaxX
                        ' For 135 to 180 degrees, BaseLine runs from the largest x back to the
                        ' smallest, rising by the width times tan(180 - a).
                        BaseLine.EnPoint.ptY = MaxY + (MinX - MaxX) * Math.Tan(MyCal.DegToRad(90 - (LnAngl - 90)))
                        'y要素を取得
                        LnPch = LnPtch / Math.Cos(MyCal.DegToRad(180 - LnAngl))
                        GrpPch = GrpPtch / Math.Cos(MyCal.DegToRad(180 - LnAngl))
                        SepCnt = Math.Abs(Math.Floor((MinY - MaxY) / GrpPch)) + 1
                        PchSn = GrpPtch / Math.Sin(MyCal.DegToRad(180 - LnAngl))
                        If SepCnt < Math.Abs(Math.Floor((MinX - MaxX) / PchSn)) + 1 Then
                            SepCnt = Math.Abs(Math.Floor((MinX - MaxX) / PchSn)) + 1
                        End If
                        EachSepMake2(SepCnt, GrpPch, LnPch, 0)
                    End If
                End If
                '平行線が直行線と交わってなければ、
                SumLen1 = 0.0#
                SumLen2 = 0.0#
                SumLen3 = 0.0#
                If Not HtchLineSep1 Is Nothing Then
                    'ポリラインの数だけ繰り返す
                    For vl = 0 To HtchLineSep1.GetLength(0) - 1
                        '整理するポイントがなくなるまで繰り返す
                        T = -1
                        For k = 0 To HtchLineSep1.GetLength(1) - 1
                            If HtchLineSep1(vl, k).ptX = 0.0# And _
                                HtchLineSep1(vl, k).ptY = 0.0# Then
                                Exit For
                            End If
                            T = T + 1
                        Next
                        If T > 0 Then
                            ' For each even k, entries k-1 and k form a run, giving the pairs
                            ' (1,2), (3,4) and so on, up to the last entry before (0, 0).
                            For k = 1 To T
                                '平行線の終端座標と取得する
                                If k Mod 2 = 0 Then
                                    pt1X = HtchLineSep1(vl, k - 1).ptX
                                    pt1Y = HtchLineSep1(vl, k - 1).ptY
                                    pt2X = HtchLineSep1(vl, k).ptX
                                    pt2Y = HtchLineSep1(vl, k).ptY
                                    '距離を計算
                                    SumLen1 = SumLen1 + Math.Pow(pt1X - pt2X, 2.0) + Math.Pow(pt1Y - pt2Y, 2.0)
                                End If
                            Next
                        End If
                    Next
                End If
                If Not HtchLineSep2 Is Nothing Then
                    'ポリラインの数だけ繰り返す
                    For vl = 0 To HtchLineSep2.GetLength(0) - 1
                        '整理するポイントがなくなるまで繰り返す
                        T = -1
                        For k = 0 To HtchLineSep2.GetLength(1) - 1
                            If HtchLineSep2(vl, k).ptX = 0.0# And _
                                HtchLineSep2(vl, k).ptY = 0.0# Then
                                Exit For
                            End If
                            T = T + 1
                        Next
                        If T > 0 Then
                            For k = 1 To T
                                '平行線の終端座標と取得する
                                If k Mod 2 = 0 Then
                                    pt1X = HtchLineSep2(vl, k - 1).ptX
                                    pt1Y = HtchLineSep2(vl, k - 1).ptY
                                    pt2X = HtchLineSep2(vl, k).ptX
                                    pt2Y = HtchLineSep2(vl, k).ptY
                                    '距離を計算
                                    SumLen2 = SumLen2 + Math.Pow(pt1X - pt2X, 2.0) + Math.Pow(pt1Y - pt2Y, 2.0)
                                End If
                            Next
                        End If
                    Next
                End If
                If Not HtchLineSep3 Is Nothing Then
                    'ポリラインの数だけ繰り返す
                    For vl = 0 To HtchLineSep3.GetLength(0) - 1
                        '整理するポイントがなくなるまで繰り返す
                        T = -1
                        For k = 0 To HtchLineSep3.GetLength(1) - 1
                            If HtchLineSep3(vl, k).ptX = 0.0# And _
                                HtchLineSep3(vl, k).ptY = 0.0# Then
                                Exit For
                            End If
                            T = T + 1
                        Next
                        If T > 0 Then
                            For k = 1 To T
                                '平行線の終端座標と取得する
                                If k Mod 2 = 0 Then
                                    pt1X = HtchLineSep3(vl, k - 1).ptX
                                    pt1Y = HtchLineSep3(vl, k - 1).ptY
                                    pt2X = HtchLineSep3(vl, k).ptX
                                    pt2Y = HtchLineSep3(vl, k).ptY
                                    '距離を計算
                                    SumLen3 = SumLen3 + Math.Pow(pt1X - pt2X, 2.0) + Math.Pow(pt1Y - pt2Y, 2.0)
                                End If
                            Next
                        End If
                    Next
                End If
                CntI = 0
                ' The first counted pass only records the three totals and forces another pass.
                If LNmxCnt = 0 Then
                    CntI = -1
                    SumLen = SumLen1
                    PreSumLen2 = SumLen2
                    PreSumLen3 = SumLen3
                Else
                    ' The allowed change grows tenfold every 25 passes, from 100 up to 10000000,
                    ' so later passes settle more easily.
                    If LNmxCnt < 25 Then
                        PtNm1 = 100
                    ElseIf LNmxCnt < 50 Then
                        PtNm1 = 1000
                    ElseIf LNmxCnt < 75 Then
                        PtNm1 = 10000
                    ElseIf LNmxCnt < 100 Then
                        PtNm1 = 100000
                    ElseIf LNmxCnt < 125 Then
                        PtNm1 = 1000000
                    ElseIf LNmxCnt < 150 Then
                        PtNm1 = 10000000
                    End If
                    ' A total that moved by at least PtNm1 forces another pass and becomes the new
                    ' reference. Example: 5000 to 5050 with PtNm1 100 counts as settled. A total
                    ' that is zero on both sides is ignored.
                    If SumLen <> 0.0# Or SumLen1 <> 0.0# Then
                        If Not (Math.Abs(SumLen - SumLen1) < PtNm1) Then
                            CntI = CntI - 1
                            SumLen = SumLen1
                        End If
                    End If
                    If PreSumLen2 <> 0.0# Or SumLen2 <> 0.0# Then
                        If Not (Math.Abs(PreSumLen2 - SumLen2) < PtNm1) Then
                            CntI = CntI - 1
                            PreSumLen2 = SumLen2
                        End If
                    End If
                    If PreSumLen3 <> 0.0# Or SumLen3 <> 0.0# Then
                        If Not (Math.Abs(PreSumLen3 - SumLen3) < PtNm1) Then
                            CntI = CntI - 1
                            PreSumLen3 = SumLen3
                        End If
                    End If
                End If
                LNmxCnt = LNmxCnt + 1
            Loop
        End If

    End Sub

    ''' <summary>
    ''' Returns the segment start (X1,Y1) followed by every point where the segment crosses an
    ''' outline edge, ordered by distance from the start. The array has at least one slot per
    ''' outline, and unused slots stay at their default.
    ''' </summary>
    Public Function HtchSepMake(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double) As POINT()
        Dim i As Integer, k As Integer, CCnt As Integer, pCnt As Integer
        Dim pt3X As Double, pt3Y As Double, pt4X As Double, pt4Y As Double
        Dim pt(3) As Double, sTmpPt() As POINT
        Dim mTmpPt() As POINT, dst As Double, pTmpDst As Double
        Dim nCnt As Integer, nIdx As Integer

        ' CCnt is the last outline index here. The loop then reuses it for vertex counts, but the
        ' For limit was already fixed when the loop began.
        CCnt = stPolylineRng.GetLength(0) - 1
        ReDim sTmpPt(CCnt)
        ' Crossings start with room for 2*(outline count-1)+1 entries and grow when a line
        ' crosses more edges than that.
        ReDim mTmpPt(CCnt * 2)
        pCnt = 0
        For i = 0 To CCnt
            CCnt = -1
            For k = 0 To stPolylineRng.GetLength(1) - 1
                If stPolylineRng(i, k).ptX = 0.0# And _
                               stPolylineRng(i, k).ptY = 0.0# Then
                    Exit For
                End If
                CCnt = CCnt + 1
            Next
            If CCnt > 0 Then
                ' Edges run from vertex k-1 to k. The closing edge from the last vertex back to
                ' vertex 0 is not tested.
                For k = 1 To CCnt
                    pt3X = stPolylineRng(i, k - 1).ptX
                    pt3Y = stPolylineRng(i, k - 1).ptY
                    pt4X = stPolylineRng(i, k).ptX
                    pt4Y = stPolylineRng(i, k).ptY
                    nCnt = 0
                    If MyCal.JdgLineIntSec2S(X1, Y1, X2, Y2, pt3X, pt3Y, pt4X, pt4Y) Then
                        ' The first two values from MyCal.LineIntSec are kept as the crossing's x
                        ' and y.
                        For Each vl As Double In MyCal.LineIntSec(X1, Y1, X2, Y2, pt3X, pt3Y, pt4X, pt4Y)
                            pt(nCnt) = vl
                            nCnt = nCnt + 1
                        Next
                        ' The buffer doubles when it is full. With one outline it starts with one
                        ' slot and grows to 3 slots, then to 7.
                        If pCnt > UBound(mTmpPt) Then ReDim Preserve mTmpPt(pCnt * 2)
                        mTmpPt(pCnt).ptX = pt(0)
                        mTmpPt(pCnt).ptY = pt(1)
                        pCnt = pCnt + 1
                    End If
                Next
            End If
        Next
        ' With no crossings, mTmpPt becomes empty and sTmpPt is returned with only default points.
        ReDim Preserve mTmpPt(pCnt - 1)
        If pCnt <> 0 Then
            ' Index 0 is always the line's start point and crossings follow nearest first, so
            ' entry 1 is the crossing closest to (X1, Y1). The result grows past one slot per
            ' outline when there are more crossings.
            If pCnt > UBound(sTmpPt) Then ReDim sTmpPt(pCnt)
            sTmpPt(0).ptX = X1
            sTmpPt(0).ptY = Y1
            nCnt = 1
            ' Selection by distance: each pass takes the nearest remaining crossing and parks it
            ' at (1000000, 1000000) so later passes skip it. Example: start (2,5) with crossings
            ' (12,5) and (4,5) gives (2,5), (4,5), (12,5).
            For i = 0 To pCnt - 1
                dst = 1000000.0#
                For k = 0 To pCnt - 1
                    pt3X = mTmpPt(k).ptX
                    pt3Y = mTmpPt(k).ptY
                    pTmpDst = Math.Sqrt((X1 - pt3X) ^ 2 + (Y1 - pt3Y) ^ 2)
                    If pTmpDst < dst Then
                        dst = pTmpDst
                        nIdx = k
                    End If
                Next
                For k = 0 To pCnt - 1
                    If k = nIdx Then
                        sTmpPt(nCnt).ptX = mTmpPt(k).ptX
                        sTmpPt(nCnt).ptY = mTmpPt(k).ptY
                        mTmpPt(k).ptX = 1000000.0#
                        mTmpPt(k).ptY = 1000000.0#
                        Exit For
                    End If
                Next
                nCnt = nCnt + 1
            Next
        End If
        HtchSepMake = sTmpPt
    End Function

End Class
