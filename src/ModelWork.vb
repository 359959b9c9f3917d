' Splits planar regions into pieces, cuts polygons into triangles and builds offset outlines,
' working on arrays of Hairetsu points and lines. Most results go into shared arrays such as
' stIrekoRange, stTriAngle, stChckLine, SqareSum, lnLstSum and lnLst rather than return values.
' SolidMake joins one inner polygon of stPolylineIn at a time to the current outer ring with two
' connecting lines that cross nothing. It saves the loop on one side as a piece and carries the
' other side forward as the next outer ring. SansyaMain calls SansyaCalc once per triangle,
' shrinking the polygon by one vertex each time, and retries with shuffled vertex orders from
' RndmAry when the triangle areas do not add up. ChckLine and OffsetMake both merge overlapping
' lines, shift every line sideways with MyCal.VecParaMoveRight and rejoin neighbours at their
' corners; OffsetMake then traces closed loops through the crossings and keeps the largest one.
Imports ClassLibraryThings

Module ModelWork
    ' One generator for every shuffle, so that calls made close together do not share a seed.
    Private ReadOnly RndmGen As New Random
    '分割する閉領域を作る点列を順にたどった際の面積を求める
    '面積が正であれば左回り、負であれば右回り(%_area_of_polygon)
    Public Function AreaCal(ByVal PolyLine() As Hairetsu.POINT) As Double
        ' Shoelace sum in the form x_i·(y_{i+1} − y_{i−1}); index 0 takes its previous point from
        ' the last vertex, and the last vertex takes its next point from vertex 0. For the square
        ' (0,0),(1,0),(1,1),(0,1) the terms are 0, 1, 1 and 0, so the sum is 2 and the area is 1.
        Dim AreaSum = 0.0
        ' LoopNum is the last index, not a count; at least two points are needed, because the
        ' first step reads PolyLine(1).
        Dim LoopNum = UBound(PolyLine)
        Dim x1 As Double
        Dim y0 As Double
        Dim y2 As Double
        For i = 0 To LoopNum
            If i = 0 Then
                x1 = PolyLine(i).ptX
                y0 = PolyLine(LoopNum).ptY
                y2 = PolyLine(i + 1).ptY
            ElseIf i < LoopNum Then
                x1 = PolyLine(i).ptX
                y0 = PolyLine(i - 1).ptY
                y2 = PolyLine(i + 1).ptY
            Else
                x1 = PolyLine(LoopNum).ptX
                y0 = PolyLine(LoopNum - 1).ptY
                y2 = PolyLine(0).ptY
            End If
            AreaSum += x1 * (y2 - y0)
        Next
        ' The absolute value drops the orientation, so a clockwise ring gives the same positive
        ' area as its reverse. SansyaCalc relies on this when it compares a polygon, its remainder
        ' and a triangle that may each be listed in either direction.
        AreaCal = Math.Abs(AreaSum / 2.0)
    End Function
    '分割する閉領域を作る点列を順にたどった際の面積を求める
    '面積が正であれば左回り、負であれば右回り(%_area_of_polygon)
    Public Function AreaCal2(ByVal stLine() As Hairetsu.Line) As Double
        ' Same shoelace sum as AreaCal, taken over each line's start point only; the chain of
        ' lines is read as the ring of its start points, and end points never enter the sum.
        Dim AreaSum = 0.0
        Dim LoopNum = UBound(stLine)
        Dim x1 As Double
        Dim y0 As Double
        Dim y2 As Double
        ' Fewer than three lines enclose no area, so 0 is returned without reading any element.
        If LoopNum < 2 Then
            AreaCal2 = 0.0
        Else
            For i = 0 To LoopNum
                If i = 0 Then
                    x1 = stLine(i).StPoint.ptX
                    y0 = stLine(LoopNum).StPoint.ptY
                    y2 = stLine(i + 1).StPoint.ptY
                ElseIf i < LoopNum Then
                    x1 = stLine(i).StPoint.ptX
                    y0 = stLine(i - 1).StPoint.ptY
                    y2 = stLine(i + 1).StPoint.ptY
                Else
                    x1 = stLine(LoopNum).StPoint.ptX
                    y0 = stLine(LoopNum - 1).StPoint.ptY
                    y2 = stLine(0).StPoint.ptY
                End If
                AreaSum += x1 * (y2 - y0)
            Next
            ' The sign is kept: with the y axis pointing up, a counterclockwise ring of start
            ' points is positive and a clockwise one negative. OffsetMake takes the absolute
            ' value.
            AreaCal2 = AreaSum / 2.0
        End If
    End Function
    '0からまとまった整数の乱数を作る
    Public Function RndmAry(ByVal num As Integer) As Integer()
        ' Starts from the identity 0..num, so the result is always a permutation of num + 1
        ' distinct values. A negative num gives an empty array, and num = 0 gives {0} with no
        ' swaps.
        Dim ary(num) As Integer
        For i = 0 To num
            ary(i) = i
        Next i
        Dim leftNum As Integer = ary.Length
        Dim swapNum As Integer = 0
        Dim tmp As Integer = 1
        ' Fisher–Yates shuffle from the back: each step swaps slot leftNum with a slot drawn from
        ' 0..leftNum. For num = 2, the first step swaps slot 2 with one of slots 0..2, the second
        ' step swaps slot 1 with slot 0 or 1, and slot 0 keeps whatever is left.
        While (leftNum > 1)
            leftNum -= 1
            ' The upper bound of Random.Next is exclusive, so leftNum + 1 lets a slot be swapped
            ' with itself, which keeps every order equally likely.
            swapNum = RndmGen.Next(leftNum + 1)
            tmp = ary(swapNum)
            ary(swapNum) = ary(leftNum)
            ary(leftNum) = tmp
        End While
        RndmAry = ary
    End Function
    'ねじれを含めたポリゴンの乱数抽出による分割数の最大化
    '返り値：LstFlg = 0:再検討 =1:終了 =2:強制終了
    Public Sub SolidMake(ByRef LstFlg As Integer, ByVal RndmFlg As Integer, ByVal ChrngCnt As Integer, ByVal Num As Integer)
        ' Cuts the region between the outer outline stPolylineOt and the inner polygons of
        ' stPolylineIn into pieces, one inner polygon J at a time. For J it looks for pairs of
        ' lines from J's vertices to the current outer ring. It closes the loop on one side of the
        ' first pair that passes into stIrekoRange(Num).stRange1(SaveNum, *), and stores the other
        ' side in stRange2 as the ring the next cut starts from. LstFlg returns 1 when no failed
        ' cut is left, or 0 or 2 from the retry dialog; ChrngCnt only feeds the dialog text.
        Dim colX As Integer '多角形の数
        Dim rowY As Integer '多角形を作る座標点の数
        Dim rowZ As Integer
        Dim I As Integer
        Dim I1 As Integer
        Dim RndmNum As Integer
        Dim J As Integer
        Dim K As Integer
        Dim K1 As Integer
        Dim K2 As Integer
        Dim L As Integer
        Dim Loop01 As Integer
        Dim lpEnd As Integer
        Dim PolyNum As Integer
        Dim Pnt1 As Integer
        Dim Pnt2 As Integer
        Dim PntMax As Integer
        Dim PntCnt As Integer
        Dim cX As Double
        Dim cY As Double
        Dim fX As Double
        Dim fY As Double
        Dim TmpX As Double
        Dim TmpY As Double
        Dim NumX As Integer
        Dim SelfFlg As Integer
        Dim FlgA As Integer
        Dim FlgB As Integer
        Dim HitCnt As Integer
        Dim LoopNum As Integer
        Dim A1 As Double
        Dim B1 As Double
        Dim A2 As Double
        Dim B2 As Double
        Dim CndNum As Integer
        Dim SaveNum As Integer
        Dim Isave As Integer
        Dim Jsave As Integer
        Dim TempFlg As Integer
        Dim InxulFlg As Integer
        Dim CutNGFlg As Integer
        Dim AryRndm() As Integer
        Dim stPolyLine() As Hairetsu.POINT
        Dim cdIJsave As New List(Of Integer)
        Dim cdJsave As New List(Of Integer)
        Dim cdInum1 As New List(Of Integer)
        Dim cdInum2 As New List(Of Integer)
        Dim SaveLoop As New List(Of Integer)  'Loopのループカウント

        ' stPolylineIn is a polygons × points grid whose rows are padded; a point at (0,0) marks
        ' the end of a polygon's real points, and every scan below stops there.
        colX = stPolylineIn.GetLength(0) - 1
        rowY = stPolylineIn.GetLength(1) - 1
        rowZ = UBound(stPolylineOt)
        ' Each saved piece gets one row of stRange1. The column bound comes from the grid width
        ' times the outer point count plus slack, and columns a piece does not fill stay at (0,0)
        ' from this ReDim.
        ReDim stIrekoRange(Num).stRange1(colX, rowY * rowZ + 1000)

        ' With RndmFlg 0, Loop01 runs 0..colX, which gives colX + 1 passes that start from the
        ' first polygon.
        If RndmFlg = 0 Then
            RndmNum = 0
            lpEnd = colX
        ElseIf RndmFlg = 1 Then
            ' RndmGen.Next(colX) gives a start in 0..colX-1. lpEnd is offset by the same amount, so
            ' there are still colX + 1 passes. RndmFlg values other than 0 and 1 leave both at 0,
            ' giving one pass.
            RndmNum = RndmGen.Next(colX)
            lpEnd = RndmNum + colX
        End If

        ' SaveLoop holds the indices of polygons already cut, SaveNum counts the saved pieces, and
        ' CutNGFlg records whether the latest attempt failed.
        SaveLoop.Clear()
        SaveNum = 0
        CutNGFlg = 0

        ' Loop01 also serves as the rotation offset that decides which polygon each pass visits
        ' first.
        For Loop01 = RndmNum To lpEnd
            If colX > -1 Then
                ' AryRndm is refilled on every pass, so a retry pass visits the polygons in a new
                ' random order. With RndmFlg 0 it stays all zeros and is never read.
                ReDim AryRndm(colX)
                If RndmFlg = 1 Then
                    K = 0
                    For Each rndmIdx In RndmAry(colX)
                        AryRndm(K) = rndmIdx
                        K += 1
                    Next
                End If
            Else
                ' With no inner polygons (colX = −1), the polygon loop below does not run.
                ReDim AryRndm(0)
            End If
            ' Only the first pass, or a pass following a failed cut (CutNGFlg = 1), does any work.
            ' Passes after a success fall straight through.
            If Loop01 = RndmNum Or CutNGFlg = 1 Then
                ' This stops the pass loop once colX polygons have been cut or more than colX
                ' pieces are saved. CutNGFlg is left unchanged when the remainder's upper index
                ' equals colX, and is set to 1 otherwise.
                If colX <> 0 And (SaveLoop.Count >= colX Or SaveNum > colX) Then '頭点以外からスタートして全部回っている場合
                    If UBound(stIrekoRange(Num).stRange2) = colX Then      '後ろから3点目まで回っている場合
                        Exit For
                    Else
                        CutNGFlg = 1
                        Exit For
                    End If
                Else
                    ' Clearing the flag here means a pass that then cuts every remaining polygon
                    ' ends with CutNGFlg at 0, and the method returns LstFlg 1.
                    CutNGFlg = 0
                End If
                For I = 0 To colX
                    If RndmFlg = 0 Then
                        I1 = I
                    ElseIf RndmFlg = 1 Then
                        I1 = AryRndm(I)
                    End If
                    ' J rotates the visiting order by Loop01 and wraps around once. For example,
                    ' colX = 3, Loop01 = 2 and I1 = 3 give 5 > 3, so J = 5 − 3 − 1 = 1.
                    If I1 + Loop01 > colX Then      '書き足しの頭を手前の閉区間の頭から一個ずらす
                        J = I1 + Loop01 - colX - 1
                    Else
                        J = I1 + Loop01
                    End If
                    ' One wrap is not enough once I1 + Loop01 exceeds 2·colX + 1, which RndmFlg 1
                    ' can reach because Loop01 runs up to RndmNum + colX. For example, colX = 3,
                    ' Loop01 = 5 and I1 = 3 give J = 4, which is clamped to 3 with a warning.
                    If J > colX Then        'Jがループを超えた場合の制限
                        J = colX
                        MessageBox.Show("領域分割の上限に達しています。", "注意", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                    ' Polygons already cut are skipped. Each new search starts with empty
                    ' exclusion lists and fresh candidate stores of 10001 entries.
                    If SaveLoop.Contains(J) = False Then
                        Call cdIJsave.Clear()
                        Call cdJsave.Clear()
                        Call cdInum1.Clear()
                        Call cdInum2.Clear()
                        ReDim stCandiLine(10000)    '候補線の備忘録を初期化
                        ReDim stCandiRange(10000)    '候補線の組合せを初期化
                        ' Until a cut has succeeded, cuts work on the original outline
                        ' stPolylineOt. Every later cut works on the remainder left in stRange2,
                        ' copied point by point.
                        If SaveNum = 0 Then
                            rowZ = UBound(stPolylineOt)
                            stPolyLine = stPolylineOt
                        Else
                            If stIrekoRange(Num).stRange2 Is Nothing Then
                                ReDim stPolyLine(0)
                            Else
                                rowZ = UBound(stIrekoRange(Num).stRange2)
                                ReDim stPolyLine(rowZ)
                                For K = 0 To rowZ
                                    stPolyLine(K).ptX = stIrekoRange(Num).stRange2(K).ptX
                                    stPolyLine(K).ptY = stIrekoRange(Num).stRange2(K).ptY
                                Next
                            End If
                        End If

                        '接続線候補の探索
                        rowY = -1
                        ' rowY becomes the last index of polygon J's real points, counted up to
                        ' the first (0,0) entry; it stays −1 if the row starts with (0,0).
                        For K = 0 To stPolylineIn.GetLength(1) - 1
                            cX = stPolylineIn(J, K).ptX
                            cY = stPolylineIn(J, K).ptY
                            If cX = 0.0 And cY = 0.0 Then
                                Exit For
                            End If
                            rowY += 1
                        Next
                        NumX = 0
                        HitCnt = 0
                        '内ポリゴンの頂点数で規模別に対応
                        If rowZ > 200 Then
                            ' LoopNum + 1 is the number of search rounds. An outer ring of up to
                            ' 21 points gets rowZ + 1 rounds; larger rings are capped at 21 to 41
                            ' rounds as they grow.
                            LoopNum = 40
                        ElseIf rowZ > 100 Then
                            LoopNum = 30
                        ElseIf rowZ > 50 Then
                            LoopNum = 25
                        ElseIf rowZ > 20 Then
                            LoopNum = 20
                        Else
                            LoopNum = rowZ
                        End If
                        '点列分荒いサーチを実施
                        For L = 0 To LoopNum Step 1
                            For K = 0 To rowY
                                ' Each round walks J's points as line starts. The search stops
                                ' while a completed first line waits for its partner, and it also
                                ' stops after a first line found from J's last point (cdJsave then
                                ' holds 0). Lines are paired, and each completed pair becomes
                                ' stCandiLine(NumX).
                                If HitCnt < 2 And cdJsave.Contains(0) = False Then
                                    cX = stPolylineIn(J, K).ptX
                                    cY = stPolylineIn(J, K).ptY
                                    If cX = 0.0 And cY = 0.0 Then   'データの都合上、x,yが0,0の点は外す
                                        Exit For
                                    End If
                                    ' Every outer ring point Pnt1 is tried as the far end of a
                                    ' line from inner point K. Skipped are ends already taken by
                                    ' the pending first line (cdIJsave), and any combination where
                                    ' K has served as a first-line start and Pnt1 as a first-line
                                    ' end before.
                                    For Pnt1 = 0 To UBound(stPolyLine)
                                        If cdIJsave.Contains(Pnt1) = True Then Continue For     '線としてはたどわないので除外が必要
                                        If cdInum1.Contains(K) = True And cdInum2.Contains(Pnt1) = True Then Continue For
                                        fX = stPolyLine(Pnt1).ptX
                                        fY = stPolyLine(Pnt1).ptY
                                        ' SelfFlg becomes nonzero if the candidate meets any edge
                                        ' of any inner polygon under one of three MyCal tests;
                                        ' polygon J's own edges are included.
                                        SelfFlg = 0
                                        For PolyNum = 0 To colX
                                            ' PntMax is recounted for each polygon so that its
                                            ' edges stop at its last real point before the (0,0)
                                            ' terminator.
                                            PntMax = -1
                                            For Pnt2 = 0 To stPolylineIn.GetLength(1) - 1
                                                TmpX = stPolylineIn(PolyNum, Pnt2).ptX
                                                TmpY = stPolylineIn(PolyNum, Pnt2).ptY
                                                If TmpX = 0.0 And TmpY = 0.0 Then
                                                    Exit For
                                                End If
                                                PntMax += 1
                                            Next
                                            For Pnt2 = 0 To PntMax
                                                ' The closing edge of an inner polygon is taken from
                                                ' point 0 to point PntMax, the reverse direction of
                                                ' its other edges.
                                                If Pnt2 <> PntMax Then
                                                    A1 = stPolylineIn(PolyNum, Pnt2).ptX
                                                    B1 = stPolylineIn(PolyNum, Pnt2).ptY
                                                    A2 = stPolylineIn(PolyNum, Pnt2 + 1).ptX
                                                    B2 = stPolylineIn(PolyNum, Pnt2 + 1).ptY
                                                Else
                                                    A1 = stPolylineIn(PolyNum, 0).ptX
                                                    B1 = stPolylineIn(PolyNum, 0).ptY
                                                    A2 = stPolylineIn(PolyNum, PntMax).ptX
                                                    B2 = stPolylineIn(PolyNum, PntMax).ptY
                                                End If
                                                If MyCal.JdgLineIntSec(cX, cY, fX, fY, A1, B1, A2, B2) = True Then   '線が交差すれば
                                                    SelfFlg = 1
                                                End If
                                                If MyCal.JdgLineIncruding2(cX, cY, fX, fY, A1, B1, A2, B2) = True Then   '線が重複すれば
                                                    SelfFlg = 2
                                                End If
                                                ' The third test is skipped for an edge that begins,
                                                ' within 0.0001, at the candidate's own start point,
                                                ' because such an edge shares that endpoint with the
                                                ' candidate.
                                                If Not (Math.Abs(A1 - cX) < 0.0001 And Math.Abs(B1 - cY) < 0.0001) Then
                                                    If MyCal.JdgLineSegPointN(A1, B1, cX, cY, fX, fY) Then   '重複点の少ない交差を判定
                                                        SelfFlg = 3
                                                    End If
                                                End If
                                            Next
                                        Next
                                        ' FlgA flags a candidate that meets any edge of the
                                        ' current outer ring, including the closing edge from the
                                        ' last point back to point 0. JdgLineIncrudingN is the
                                        ' looser overlap test, as its own note says.
                                        FlgA = 0
                                        For Pnt2 = 0 To UBound(stPolyLine)
                                            If Pnt2 <> UBound(stPolyLine) Then
                                                A1 = stPolyLine(Pnt2).ptX
                                                B1 = stPolyLine(Pnt2).ptY
                                                A2 = stPolyLine(Pnt2 + 1).ptX
                                                B2 = stPolyLine(Pnt2 + 1).ptY
                                            Else
                                                A1 = stPolyLine(UBound(stPolyLine)).ptX
                                                B1 = stPolyLine(UBound(stPolyLine)).ptY
                                                A2 = stPolyLine(0).ptX
                                                B2 = stPolyLine(0).ptY
                                            End If
                                            If MyCal.JdgLineIntSec(cX, cY, fX, fY, A1, B1, A2, B2) = True Then    '線が交差すれば
                                                FlgA = 1
                                            End If
                                            If MyCal.JdgLineIncrudingN(cX, cY, fX, fY, A1, B1, A2, B2) = True Then   '線が重複すれば
                                                FlgA = 1    'JdgLineIncrudingNは判定を甘くしている
                                            End If
                                        Next

                                        ' While a first line is pending (HitCnt = 1), the second
                                        ' line must not cross it (FlgB 1) and must share neither
                                        ' its outer end (FlgB 2) nor its inner start (FlgB 3).
                                        ' When both ends match, FlgB is 2, because the end is
                                        ' tested first.
                                        FlgB = 0
                                        If HitCnt = 1 Then    'HitCnt=0の時は1thの判定をする
                                            A1 = stCandiLine(NumX).CnctLine1.StPoint.ptX
                                            B1 = stCandiLine(NumX).CnctLine1.StPoint.ptY
                                            A2 = stCandiLine(NumX).CnctLine1.EnPoint.ptX
                                            B2 = stCandiLine(NumX).CnctLine1.EnPoint.ptY
                                            If MyCal.JdgLineIntSec(cX, cY, fX, fY, A1, B1, A2, B2) = True Then    '線が交差すれば
                                                FlgB = 1
                                            End If
                                            If Math.Abs(fX - A2) < 0.0001 And Math.Abs(fY - B2) < 0.0001 Then   '交差点2を判定
                                                FlgB = 2
                                            ElseIf Math.Abs(cX - A1) < 0.0001 And Math.Abs(cY - B1) < 0.0001 Then   '交差点b1を判定
                                                FlgB = 3
                                            End If
                                        End If

                                        If SelfFlg = 0 And FlgA = 0 And FlgB = 0 Then   '自己交差してなくて、各ポリゴンと交差しない場合の線を記録して次の処理に移る
                                            HitCnt += 1
                                            If HitCnt = 1 Then    '初めは1
                                                ' The first line's outer end is barred for the
                                                ' second line. Indices 0 and rowZ are barred
                                                ' together, so when one of them is used the other is
                                                ' excluded as well.
                                                Call cdIJsave.Add(Pnt1)
                                                If Pnt1 = 0 Then
                                                    Call cdIJsave.Add(rowZ)
                                                ElseIf Pnt1 = rowZ Then
                                                    Call cdIJsave.Add(0)
                                                End If
                                                stCandiLine(NumX).Inum1 = K
                                                stCandiLine(NumX).Jnum1 = Pnt1
                                                stCandiLine(NumX).CnctLine1.StPoint.ptX = cX
                                                stCandiLine(NumX).CnctLine1.StPoint.ptY = cY
                                                stCandiLine(NumX).CnctLine1.EnPoint.ptX = fX
                                                stCandiLine(NumX).CnctLine1.EnPoint.ptY = fY
                                                Call cdInum1.Add(K)
                                                Call cdInum2.Add(Pnt1)
                                                If K <> rowY Then   '正回りの時に終点点が次点になった場合は2thの判定をパスする
                                                    Exit For
                                                End If
                                                Call cdJsave.Add(0)
                                                Exit For
                                            ElseIf HitCnt = 2 Then    'その後2回目の候補にあたる
                                                stCandiLine(NumX).Inum2 = K     'stPolylineInの点の番号　K
                                                stCandiLine(NumX).Jnum2 = Pnt1     'stPolyLineの点の番号　Pnt1
                                                stCandiLine(NumX).CnctLine2.StPoint.ptX = cX
                                                stCandiLine(NumX).CnctLine2.StPoint.ptY = cY
                                                stCandiLine(NumX).CnctLine2.EnPoint.ptX = fX
                                                stCandiLine(NumX).CnctLine2.EnPoint.ptY = fY
                                                ' Completing a pair resets HitCnt and the end
                                                ' exclusions, so the same search goes on to look for
                                                ' further pairs. cdInum1 and cdInum2 are kept, so
                                                ' later first lines avoid earlier combinations of
                                                ' start and end.
                                                HitCnt = 0
                                                Call cdIJsave.Clear()
                                                Call cdJsave.Clear()
                                                NumX = NumX + 1
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        Next


                        ' With NumX = 0 this leaves an empty array, and the cut fails through
                        ' CutNGFlg.
                        ReDim Preserve stCandiLine(NumX - 1)
                        If NumX = 0 Then    '接続可能な候補がない場合
                            CutNGFlg = 1
                        End If
                        ' Candidates are tried in the order they were found. The first whose loop
                        ' has no vertex of another inner polygon reported inside is taken, and the
                        ' rest are dropped.
                        TempFlg = 0
                        For CndNum = 0 To NumX - 1
                            ' The piece lists, in order: the first line's inner start and outer
                            ' end, the outer points strictly between the two outer ends going
                            ' forward, the second line's outer end and inner start, and then
                            ' polygon J's points between the two inner starts in descending index
                            ' order.
                            ReDim stCandiRange(CndNum).Range(rowY * rowZ + 10)        '組み合わせ可能な始点候補がある状態のストック領域残り
                            Isave = stCandiLine(CndNum).Inum1
                            Jsave = stCandiLine(CndNum).Inum2
                            K1 = stCandiLine(CndNum).Jnum1
                            K2 = stCandiLine(CndNum).Jnum2
                            PntCnt = 0
                            stCandiRange(CndNum).Range(0).ptX = stCandiLine(CndNum).CnctLine1.StPoint.ptX '交差点1を記録
                            stCandiRange(CndNum).Range(0).ptY = stCandiLine(CndNum).CnctLine1.StPoint.ptY
                            stCandiRange(CndNum).Range(1).ptX = stCandiLine(CndNum).CnctLine1.EnPoint.ptX '交差点2を記録
                            stCandiRange(CndNum).Range(1).ptY = stCandiLine(CndNum).CnctLine1.EnPoint.ptY

                            '拡張ポリゴンの連続点を記録
                            If K1 < K2 Then
                                For K = 0 To rowZ
                                    If K > K1 And K < K2 Then
                                        stCandiRange(CndNum).Range(2 + PntCnt).ptX = stPolyLine(K).ptX    '連続する点を記録
                                        stCandiRange(CndNum).Range(2 + PntCnt).ptY = stPolyLine(K).ptY
                                        PntCnt = PntCnt + 1
                                    End If
                                Next
                            Else
                                For K = 0 To rowZ
                                    If K > K1 Then
                                        stCandiRange(CndNum).Range(2 + PntCnt).ptX = stPolyLine(K).ptX    '連続する点を記録
                                        stCandiRange(CndNum).Range(2 + PntCnt).ptY = stPolyLine(K).ptY
                                        PntCnt = PntCnt + 1
                                    End If
                                Next
                                For K = 0 To K2 - 1
                                    stCandiRange(CndNum).Range(2 + PntCnt).ptX = stPolyLine(K).ptX    '連続する点を記録
                                    stCandiRange(CndNum).Range(2 + PntCnt).ptY = stPolyLine(K).ptY
                                    PntCnt = PntCnt + 1
                                Next
                            End If
                            stCandiRange(CndNum).Range(2 + PntCnt).ptX = stCandiLine(CndNum).CnctLine2.EnPoint.ptX
                            stCandiRange(CndNum).Range(2 + PntCnt).ptY = stCandiLine(CndNum).CnctLine2.EnPoint.ptY
                            PntCnt += 1
                            stCandiRange(CndNum).Range(2 + PntCnt).ptX = stCandiLine(CndNum).CnctLine2.StPoint.ptX
                            stCandiRange(CndNum).Range(2 + PntCnt).ptY = stCandiLine(CndNum).CnctLine2.StPoint.ptY
                            PntCnt += 1
                            '分割する多角形が分断された場合は頂点が減り点不足で多角形として不足するため点を補う
                            If Jsave > Isave Then
                                '描かれる順番が逆になっているので、終点から追記していく点に注意する
                                For K = 0 To rowY
                                    Pnt1 = rowY - K
                                    If Pnt1 > Isave And Pnt1 < Jsave Then
                                        stCandiRange(CndNum).Range(2 + PntCnt).ptX = stPolylineIn(J, Pnt1).ptX   '連続する点を記録
                                        stCandiRange(CndNum).Range(2 + PntCnt).ptY = stPolylineIn(J, Pnt1).ptY
                                        PntCnt = PntCnt + 1
                                    End If
                                Next
                            Else
                                For K = 0 To rowY
                                    Pnt1 = rowY - K
                                    If Pnt1 < Jsave Then
                                        stCandiRange(CndNum).Range(2 + PntCnt).ptX = stPolylineIn(J, Pnt1).ptX   '連続する点を記録
                                        stCandiRange(CndNum).Range(2 + PntCnt).ptY = stPolylineIn(J, Pnt1).ptY
                                        PntCnt = PntCnt + 1
                                    End If
                                Next
                                For K = 0 To rowY
                                    Pnt1 = rowY - K
                                    If Pnt1 > Isave Then
                                        stCandiRange(CndNum).Range(2 + PntCnt).ptX = stPolylineIn(J, Pnt1).ptX   '連続する点を記録
                                        stCandiRange(CndNum).Range(2 + PntCnt).ptY = stPolylineIn(J, Pnt1).ptY
                                        PntCnt = PntCnt + 1
                                    End If
                                Next
                            End If
                            'ついてに点列不足の接続領域を生成するストックへ点を追記
                            ReDim Preserve stCandiRange(CndNum).Range(2 + PntCnt - 1)   'POINTの隙間を詰める
                            '終点と始点が接続していない一連の点列を開区間として次の処理に渡す
                            LoopNum = UBound(stCandiRange(CndNum).Range)
                            ' The candidate's closed edge list, ending with the edge from the last
                            ' point back to point 0, is written into MyCal's BoundX1..BoundY2 just
                            ' before the JdgPntInPoly3 checks that follow.
                            ' Calculation2D.LineBoundary receives the last edge index first.
                            Call Calculation2D.LineBoundary(LoopNum)
                            For K = 0 To LoopNum
                                If K <> LoopNum Then
                                    cX = stCandiRange(CndNum).Range(K).ptX
                                    cY = stCandiRange(CndNum).Range(K).ptY
                                    fX = stCandiRange(CndNum).Range(K + 1).ptX
                                    fY = stCandiRange(CndNum).Range(K + 1).ptY
                                Else
                                    cX = stCandiRange(CndNum).Range(LoopNum).ptX
                                    cY = stCandiRange(CndNum).Range(LoopNum).ptY
                                    fX = stCandiRange(CndNum).Range(0).ptX
                                    fY = stCandiRange(CndNum).Range(0).ptY
                                End If
                                MyCal.BoundX1(K) = cX
                                MyCal.BoundY1(K) = cY
                                MyCal.BoundX2(K) = fX
                                MyCal.BoundY2(K) = fY
                            Next

                            '連続領域に点列によって生じた複数領域にまたがるものが始まった場合は除外する
                            InxulFlg = 0
                            ' Vertices of every polygon other than J are tested against the
                            ' candidate loop, and a single vertex reported inside rejects the
                            ' candidate.
                            For PolyNum = 0 To colX
                                If J <> PolyNum Then
                                    For Pnt2 = 0 To rowY
                                        cX = stPolylineIn(PolyNum, Pnt2).ptX
                                        cY = stPolylineIn(PolyNum, Pnt2).ptY
                                        If MyCal.JdgPntInPoly3(cX, cY) Then  'crossing法を使用する　'線上にある場合は結果が不定
                                            InxulFlg = 1
                                        End If
                                    Next
                                End If
                            Next
                            If InxulFlg = 0 Then
                                Isave = stCandiLine(CndNum).Inum1
                                Jsave = stCandiLine(CndNum).Inum2
                                K1 = stCandiLine(CndNum).Jnum1
                                K2 = stCandiLine(CndNum).Jnum2
                                ' CnctLine1 and CnctLine2 keep the chosen pair after this loop,
                                ' because the remainder ring below is built from them.
                                CnctLine1 = stCandiLine(CndNum).CnctLine1
                                CnctLine2 = stCandiLine(CndNum).CnctLine2
                                '要素数がスムージングポイント格納領域数と一致しないため制御が面倒
                                '面倒を避けるためにスムージングを後回しにする
                                For PolyNum = 0 To 2 + PntCnt - 1         '切れ目を挟んだ連続点を記録
                                    stIrekoRange(Num).stRange1(SaveNum, PolyNum).ptX = stCandiRange(CndNum).Range(PolyNum).ptX
                                    stIrekoRange(Num).stRange1(SaveNum, PolyNum).ptY = stCandiRange(CndNum).Range(PolyNum).ptY
                                    ' The Contains guard keeps J listed only once in SaveLoop,
                                    ' even though the check runs for every point copied.
                                    If SaveLoop.Contains(J) = False Then
                                        Call SaveLoop.Add(J)
                                    End If
                                Next
                                ' SaveNum > 0 from here on makes the next polygon start from
                                ' stRange2 instead of stPolylineOt.
                                SaveNum += 1
                                TempFlg = 1
                                Exit For
                            End If
                        Next
                        If TempFlg = 0 Then '必ず切断線が見つかるため必要ない。データの欠けの確認用として残す
                            CutNGFlg = 1
                            ' Exit For leaves the polygon loop, so the rest of this pass is
                            ' abandoned. The next pass, with CutNGFlg set, tries again from a
                            ' rotated start.
                            Exit For
                        End If

                        PntCnt = 0
                        '引き返し線の始点と終点を使った接続ループを作る
                        ReDim stIrekoRange(Num).stRange2(rowY * rowY + rowZ * 10 + 100)         '領域を設定
                        stIrekoRange(Num).stRange2(0).ptX = CnctLine2.StPoint.ptX     '交差点b1
                        stIrekoRange(Num).stRange2(0).ptY = CnctLine2.StPoint.ptY
                        stIrekoRange(Num).stRange2(1).ptX = CnctLine2.EnPoint.ptX     '交差点b2
                        stIrekoRange(Num).stRange2(1).ptY = CnctLine2.EnPoint.ptY

                        '拡張ポリゴンの連続点を記録
                        If K2 < K1 Then
                            For K = 0 To rowZ
                                If K > K2 And K < K1 Then
                                    stIrekoRange(Num).stRange2(2 + PntCnt).ptX = stPolyLine(K).ptX   '連続する点を記録
                                    stIrekoRange(Num).stRange2(2 + PntCnt).ptY = stPolyLine(K).ptY
                                    PntCnt = PntCnt + 1
                                End If
                            Next
                        Else
                            For K = 0 To rowZ
                                If K > K2 Then
                                    stIrekoRange(Num).stRange2(2 + PntCnt).ptX = stPolyLine(K).ptX    '連続する点を記録
                                    stIrekoRange(Num).stRange2(2 + PntCnt).ptY = stPolyLine(K).ptY
                                    PntCnt = PntCnt + 1
                                End If
                            Next
                            For K = 0 To K1 - 1
                                stIrekoRange(Num).stRange2(2 + PntCnt).ptX = stPolyLine(K).ptX    '連続する点を記録
                                stIrekoRange(Num).stRange2(2 + PntCnt).ptY = stPolyLine(K).ptY
                                PntCnt = PntCnt + 1
                            Next
                        End If

                        stIrekoRange(Num).stRange2(2 + PntCnt).ptX = CnctLine1.EnPoint.ptX     '交差点b2
                        stIrekoRange(Num).stRange2(2 + PntCnt).ptY = CnctLine1.EnPoint.ptY
                        PntCnt = PntCnt + 1
                        stIrekoRange(Num).stRange2(2 + PntCnt).ptX = CnctLine1.StPoint.ptX     '交差点b1
                        stIrekoRange(Num).stRange2(2 + PntCnt).ptY = CnctLine1.StPoint.ptY
                        PntCnt = PntCnt + 1
                        '分割する多角形が分断された場合は頂点が減り点不足で多角形として不足するため点を補う
                        If Isave > Jsave Then
                            '描かれる順番が逆になっているので、終点から追記していく点に注意する
                            For K = 0 To rowY
                                Pnt1 = rowY - K
                                If Pnt1 > Jsave And Pnt1 < Isave Then
                                    stIrekoRange(Num).stRange2(2 + PntCnt).ptX = stPolylineIn(J, Pnt1).ptX   '連続する点を記録
                                    stIrekoRange(Num).stRange2(2 + PntCnt).ptY = stPolylineIn(J, Pnt1).ptY
                                    PntCnt = PntCnt + 1
                                End If
                            Next
                        Else
                            For K = 0 To rowY
                                Pnt1 = rowY - K
                                If Pnt1 < Isave Then
                                    stIrekoRange(Num).stRange2(2 + PntCnt).ptX = stPolylineIn(J, Pnt1).ptX   '連続する点を記録
                                    stIrekoRange(Num).stRange2(2 + PntCnt).ptY = stPolylineIn(J, Pnt1).ptY
                                    PntCnt = PntCnt + 1
                                End If
                            Next
                            For K = 0 To rowY
                                Pnt1 = rowY - K
                                If Pnt1 > Jsave Then
                                    stIrekoRange(Num).stRange2(2 + PntCnt).ptX = stPolylineIn(J, Pnt1).ptX   '連続する点を記録
                                    stIrekoRange(Num).stRange2(2 + PntCnt).ptY = stPolylineIn(J, Pnt1).ptY
                                    PntCnt = PntCnt + 1
                                End If
                            Next
                        End If
                        'ついてに点列不足の接続領域を生成するストックへ点を追記
                        ReDim Preserve stIrekoRange(Num).stRange2(2 + PntCnt - 1)      'POINTの隙間を詰める
                    End If
                Next
            End If
        Next

        ' A CutNGFlg still set after all passes means a polygon could not be cut. The dialog shows
        ' attempt ChrngCnt + 1. Either answer shrinks stRange2 to one element, so no partial
        ' remainder is kept.
        If CutNGFlg = 1 Then
            If MessageBox.Show("領域が複雑なためパラメーターを変えて再試行します。 " & CStr(ChrngCnt + 1) & "回目", "通知", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                LstFlg = 0 'リトライする
            Else
                LstFlg = 2 '強制終了する
            End If
            ReDim stIrekoRange(Num).stRange2(0)
            Exit Sub
        End If

        ' Reached only when no pass leaves CutNGFlg set, so the caller is told the cutting is
        ' finished.
        LstFlg = 1

    End Sub
    '境界の内側の面積を求め入力の面積と比較する
    '三角形を順にたどった際
    '面積の総和が全体の面積と一致すれば面積は保存されている
    Public Sub SansyaCalc(ByVal stStrtPoly() As Hairetsu.POINT, ByRef flg As Integer, ByRef MaxNum As Integer, ByVal m As Integer, ByVal TtlSubSqr As Double, ByVal RndmMode As Integer)
        ' Finds one triangle to cut from stStrtPoly and stores it in stTriAngle(m), so the caller
        ' must already have sized that array. A vertex is picked (in mode 0 the start of the
        ' longest edge, in mode 1 the next vertex in a shuffled order) and removed. The cut is
        ' accepted when the remaining area equals TtlSubSqr minus the triangle's area within 0.1
        ' and no other vertex is reported inside the triangle. flg returns 0 on success and 1 on
        ' failure, and MaxNum returns the last vertex tried.
        Dim rowY As Integer
        Dim J As Integer
        Dim J1 As Integer
        Dim K As Integer
        Dim Npnt As Integer
        Dim L As Integer
        Dim X0 As Double
        Dim Y0 As Double
        Dim X1 As Double
        Dim Y1 As Double
        Dim X2 As Double
        Dim Y2 As Double
        Dim CX As Double
        Dim CY As Double
        Dim SS As Double
        Dim AryNo As Integer
        Dim FlgA As Integer
        Dim SaveNum As New List(Of Integer)
        Dim AryRndm() As Integer
        Dim StrtPoly(2) As Hairetsu.POINT
        Dim TriTemp(2) As Hairetsu.POINT
        Dim Sqr As Double

        rowY = UBound(stStrtPoly)
        ' flg starts at 1 so that the loop runs; each attempt clears it, and any rejection sets it
        ' back to 1.
        flg = 1
        AryNo = 0
        Call SaveNum.Clear()
        ReDim AryRndm(0)
        ' One shuffle serves the whole call, so mode 1 tries each vertex at most once, in that
        ' order.
        If RndmMode = 1 Then
            If rowY > -1 Then
                ReDim AryRndm(rowY)
                K = 0
                For Each rndmIdx In RndmAry(rowY)        '乱数の生成
                    AryRndm(K) = rndmIdx
                    K += 1
                Next
            End If
        End If

        ' AryNo counts attempts, so at most rowY + 1 vertices are tried, and SaveNum keeps a
        ' vertex already tried from being picked again.
        Do Until flg = 0 Or AryNo > rowY       '三角形ができない場合のループ
            flg = 0

            If RndmMode = 0 Then        '三角形ポリゴンの生成
                ' Mode 0 picks the untried vertex whose edge to the next vertex is longest. With
                ' equal lengths the lowest index wins, because the comparison is strict.
                SS = 0.0
                For J = 0 To rowY
                    If SaveNum.Contains(J) = True Then Continue For
                    If J <> rowY Then
                        X1 = stStrtPoly(J).ptX
                        Y1 = stStrtPoly(J).ptY
                        X2 = stStrtPoly(J + 1).ptX
                        Y2 = stStrtPoly(J + 1).ptY
                    Else
                        X1 = stStrtPoly(rowY).ptX
                        Y1 = stStrtPoly(rowY).ptY
                        X2 = stStrtPoly(0).ptX
                        Y2 = stStrtPoly(0).ptY
                    End If
                    Sqr = Math.Sqrt((X2 - X1) ^ 2 + (Y2 - Y1) ^ 2)
                    If SS < Sqr Then
                        SS = Sqr
                        MaxNum = J      '最大の辺の始点を記録
                    End If
                Next
            ElseIf RndmMode = 1 Then
                For J1 = 0 To UBound(AryRndm)
                    J = AryRndm(J1)
                    If SaveNum.Contains(J) = False Then
                        MaxNum = J
                        Exit For
                    End If
                Next
            End If

            Call SaveNum.Add(MaxNum)     '保存済の番号は保存する

            '三角形と残りの頂点に分別する
            Npnt = 0
            ' StrtPoly is the polygon without MaxNum, in the same order, so its edge between the
            ' two neighbours replaces the two edges that met at MaxNum.
            ReDim StrtPoly(rowY)
            For J = 0 To rowY
                If J <> MaxNum Then
                    StrtPoly(Npnt) = stStrtPoly(J)
                    Npnt += 1
                End If
            Next
            ReDim Preserve StrtPoly(Npnt - 1)       'POINTの隙間を詰める

            ' Worked case: the square (0,0),(2,0),(2,2),(0,2) has area 4; with vertex 0 removed,
            ' the remaining three points have area 2 and the triangle has area 2, so 2 − (4 − 2) =
            ' 0 and the cut passes. When the triangle lies outside the polygon, removing the
            ' vertex adds its area instead, the difference is twice that area, and the cut fails
            ' unless the triangle's area is under 0.05.
            Sqr = Math.Abs(AreaCal(StrtPoly))     '残りの頂点を順にみていった合計面積
            ' Vertex 0 and vertex rowY take their missing neighbour from the other end of the
            ' array; all three branches then run the same two checks.
            If MaxNum = 0 Then
                X0 = stStrtPoly(rowY).ptX      '配列の終点
                Y0 = stStrtPoly(rowY).ptY
                X1 = stStrtPoly(0).ptX         '配列の始点
                Y1 = stStrtPoly(0).ptY
                X2 = stStrtPoly(1).ptX         '次点
                Y2 = stStrtPoly(1).ptY
                CX = (X0 + X1 + X2) / 3.0      '重心座標
                CY = (Y0 + Y1 + Y2) / 3.0

                TriTemp(0).ptX = X0         ' データの蓄積
                TriTemp(0).ptY = Y0
                TriTemp(1).ptX = X1
                TriTemp(1).ptY = Y1
                TriTemp(2).ptX = X2
                TriTemp(2).ptY = Y2
                SS = AreaCal(TriTemp)

                '多角形の面積対三角形の面積
                If Math.Abs(Sqr - (TtlSubSqr - SS)) < 0.1 Then ' 三角形の面積+残り頂点を通る多角形の面積 在り得る組み合わせか？
                    Call Calculation2D.LineBoundary(2)    '表示のためにすべてをクリアしないと描かれてしまう
                    MyCal.BoundX1(0) = X0        '線分配列へ連続図面を記録 輪郭を1つずつスライドしていく
                    MyCal.BoundY1(0) = Y0
                    MyCal.BoundX2(0) = X1
                    MyCal.BoundY2(0) = Y1
                    MyCal.BoundX1(1) = X1
                    MyCal.BoundY1(1) = Y1
                    MyCal.BoundX2(1) = X2
                    MyCal.BoundY2(1) = Y2
                    MyCal.BoundX1(2) = X2
                    MyCal.BoundY1(2) = Y2
                    MyCal.BoundX2(2) = X0
                    MyCal.BoundY2(2) = Y0
                    '三角形の内側にバックアップ線の頂点が無いことを確認
                    FlgA = 0
                    For L = 0 To rowY
                        ' The triangle's own three corners are skipped; every other vertex is
                        ' checked against the triangle just written into the Bound arrays, and one
                        ' vertex reported inside rejects the cut.
                        If L <> 0 And L <> rowY And L <> 1 Then
                            CX = stStrtPoly(L).ptX
                            CY = stStrtPoly(L).ptY
                            If MyCal.JdgPntInPoly2(CX, CY) Then
                                FlgA = 1
                                Exit For
                            End If
                        End If
                    Next
                    If FlgA = 1 Then
                        flg = 1
                    Else
                        ' Written only when the cut is accepted, so a rejected attempt leaves
                        ' stTriAngle(m) as it was.
                        stTriAngle(m).TopPnt = stStrtPoly(0)
                        stTriAngle(m).BasePntA = stStrtPoly(rowY)
                        stTriAngle(m).BasePntB = stStrtPoly(1)
                    End If
                Else
                    flg = 1
                End If

            ElseIf MaxNum = rowY Then
                X0 = stStrtPoly(rowY - 1).ptX
                Y0 = stStrtPoly(rowY - 1).ptY
                X1 = stStrtPoly(rowY).ptX
                Y1 = stStrtPoly(rowY).ptY
                X2 = stStrtPoly(0).ptX
                Y2 = stStrtPoly(0).ptY
                TriTemp(0).ptX = X0         ' データの蓄積
                TriTemp(0).ptY = Y0
                TriTemp(1).ptX = X1
                TriTemp(1).ptY = Y1
                TriTemp(2).ptX = X2
                TriTemp(2).ptY = Y2
                SS = AreaCal(TriTemp)

                If Math.Abs(Sqr - (TtlSubSqr - SS)) < 0.1 Then
                    Call Calculation2D.LineBoundary(2)    '表示のためにすべてをクリアしないと描かれてしまう
                    MyCal.BoundX1(0) = X0        '線分配列へ連続図面を記録 輪郭を1つずつスライドしていく
                    MyCal.BoundY1(0) = Y0
                    MyCal.BoundX2(0) = X1
                    MyCal.BoundY2(0) = Y1
                    MyCal.BoundX1(1) = X1
                    MyCal.BoundY1(1) = Y1
                    MyCal.BoundX2(1) = X2
                    MyCal.BoundY2(1) = Y2
                    MyCal.BoundX1(2) = X2
                    MyCal.BoundY1(2) = Y2
                    MyCal.BoundX2(2) = X0
                    MyCal.BoundY2(2) = Y0

                    '三角形の内側にバックアップ線の頂点が無いことを確認
                    FlgA = 0
                    For L = 0 To rowY
                        If L <> rowY - 1 And L <> rowY And L <> 0 Then
                            CX = stStrtPoly(L).ptX
                            CY = stStrtPoly(L).ptY
                            If MyCal.JdgPntInPoly2(CX, CY) Then
                                FlgA = 1
                                Exit For
                            End If
                        End If
                    Next

                    If FlgA = 1 Then
                        flg = 1
                    Else
                        stTriAngle(m).TopPnt = stStrtPoly(rowY)
                        stTriAngle(m).BasePntA = stStrtPoly(rowY - 1)
                        stTriAngle(m).BasePntB = stStrtPoly(0)
                    End If
                Else
                    flg = 1
                End If

            Else    '普通の場合
                X0 = stStrtPoly(MaxNum - 1).ptX
                Y0 = stStrtPoly(MaxNum - 1).ptY
                X1 = stStrtPoly(MaxNum).ptX
                Y1 = stStrtPoly(MaxNum).ptY
                X2 = stStrtPoly(MaxNum + 1).ptX         '次点
                Y2 = stStrtPoly(MaxNum + 1).ptY
                CX = (X0 + X1 + X2) / 3.0      '重心座標
                CY = (Y0 + Y1 + Y2) / 3.0

                TriTemp(0).ptX = X0         ' データの蓄積
                TriTemp(0).ptY = Y0
                TriTemp(1).ptX = X1
                TriTemp(1).ptY = Y1
                TriTemp(2).ptX = X2
                TriTemp(2).ptY = Y2
                SS = AreaCal(TriTemp)

                '多角形の面積対三角形の面積
                If Math.Abs(Sqr - (TtlSubSqr - SS)) < 0.1 Then
                    Call Calculation2D.LineBoundary(2)    '表示のためにすべてをクリアしないと描かれてしまう
                    MyCal.BoundX1(0) = X0        '線分配列へ連続図面を記録 輪郭を1つずつスライドしていく
                    MyCal.BoundY1(0) = Y0
                    MyCal.BoundX2(0) = X1
                    MyCal.BoundY2(0) = Y1
                    MyCal.BoundX1(1) = X1
                    MyCal.BoundY1(1) = Y1
                    MyCal.BoundX2(1) = X2
                    MyCal.BoundY2(1) = Y2
                    MyCal.BoundX1(2) = X2
                    MyCal.BoundY1(2) = Y2
                    MyCal.BoundX2(2) = X0
                    MyCal.BoundY2(2) = Y0
                    '三角形の内側にバックアップ線の頂点が無いことを確認
                    FlgA = 0
                    For L = 0 To rowY
                        If L <> MaxNum - 1 And L <> MaxNum And L <> MaxNum + 1 Then
                            CX = stStrtPoly(L).ptX
                            CY = stStrtPoly(L).ptY
                            If MyCal.JdgPntInPoly2(CX, CY) Then
                                FlgA = 1
                                Exit For
                            End If
                        End If
                    Next
                    If FlgA = 1 Then
                        flg = 1
                    Else
                        stTriAngle(m).TopPnt = stStrtPoly(MaxNum)
                        stTriAngle(m).BasePntA = stStrtPoly(MaxNum - 1)
                        stTriAngle(m).BasePntB = stStrtPoly(MaxNum + 1)
                    End If
                Else
                    flg = 1
                End If
            End If
            ' The loop ends on success (flg 0) or after rowY + 1 attempts with flg still at 1.
            AryNo += 1
        Loop
    End Sub
    '2点間の距離がSetDist下回るまで点を削除
    Public Sub SansyaMain(ByVal stStrtPoly() As Hairetsu.POINT, ByRef ChckFlg As Integer, ByRef NGFlg As Integer, ByVal PreCnt As Integer)
        ' Cuts stStrtPoly into triangles held in the shared stTriAngle array, using repeated
        ' SansyaCalc calls, and then checks that the triangle areas add up to the polygon's area.
        ' ChckFlg returns 1 when they agree within 1.0, −1 when no attempt worked, and stays 0 for
        ' fewer than three points. NGFlg is set to 1 only when the user declines to continue, and
        ' PreCnt = 1 makes the slow retry phase ask first.
        Dim Flg As Integer
        Dim SS As Double
        Dim SS2 As Double
        Dim SS3 As Double
        Dim SubSqr As Double
        Dim rowY As Integer
        Dim rowY2 As Integer
        Dim i As Integer
        Dim J As Integer
        Dim L As Integer
        Dim X0 As Double
        Dim Y0 As Double
        Dim X1 As Double
        Dim Y1 As Double
        Dim X2 As Double
        Dim Y2 As Double
        Dim TempX As Double
        Dim CnctLineDist As Double
        Dim SetDist As Integer
        Dim MinTriDst As Double
        Dim StrtCount As Integer
        Dim StrtPolyNp() As Hairetsu.POINT
        Dim StrtPolyOrg() As Hairetsu.POINT
        Dim StrtPoly2() As Hairetsu.POINT
        Dim TriTemp(2) As Hairetsu.POINT
        ChckFlg = 0
        rowY = UBound(stStrtPoly)
        ' Fewer than three points cannot form a triangle, so stTriAngle is left untouched and
        ' ChckFlg stays 0.
        If rowY < 2 Then
            Exit Sub
        End If
        SS = AreaCal(stStrtPoly)

        ' stStrtPoly is only ever reassigned, never written element by element, so StrtPolyOrg
        ' keeps the original points for the retries.
        StrtPolyOrg = stStrtPoly
        ReDim stTriAngle(0)       'stTriAngleの初期化

        If rowY > 2 Then
            ' rowY + 1 points give rowY − 1 triangles, which fill slots 0..rowY − 2.
            ReDim stTriAngle(rowY - 2)
            For i = 0 To rowY - 2
                ' The current polygon's area is recomputed at every step and passed to SansyaCalc
                ' as the total that the cut is checked against.
                SubSqr = AreaCal(stStrtPoly)
                rowY = UBound(stStrtPoly)
                If rowY > 2 Then        '残余の三角形が切り出せる場合
                    ' TempX receives SansyaCalc's flag, where 0 means a triangle was found; rowY2
                    ' receives the removed vertex index, and the triangle goes into slot i.
                    Call SansyaCalc(stStrtPoly, TempX, rowY2, i, SubSqr, 0)
                    If TempX = 0.0 Then   '点列から三角形が見つかった場合
                        ' On success the removed vertex is dropped, so the polygon loses one point
                        ' for each triangle found. On failure nothing changes and slot i stays
                        ' unfilled.
                        ReDim StrtPolyNp(rowY - 1)
                        L = 0
                        For J = 0 To rowY
                            If J <> rowY2 Then
                                StrtPolyNp(L) = stStrtPoly(J)       '三角形の頂点を除いた点列を作成
                                L += 1
                            End If
                        Next
                        ReDim Preserve StrtPolyNp(L - 1)       'POINTの隙間を詰める
                        stStrtPoly = StrtPolyNp

                        X0 = stTriAngle(i).TopPnt.ptX
                        Y0 = stTriAngle(i).TopPnt.ptY
                        X1 = stTriAngle(i).BasePntA.ptX
                        Y1 = stTriAngle(i).BasePntA.ptY
                        X2 = stTriAngle(i).BasePntB.ptX
                        Y2 = stTriAngle(i).BasePntB.ptY
                        CnctLineDist = MyCal.LineSegDst(X0, Y0, X1, Y1, X2, Y2)
                        ' When the triangle's LineSegDst value is under 0.0001, its slot is
                        ' reused: lowering the For variable makes the next step write slot i
                        ' again.
                        If Math.Abs(CnctLineDist) < 0.0001 Then
                            i -= 1      '見つかった三角形が直線の場合
                        End If
                    End If
                Else
                    ' With three points left, they form the last triangle and the loop ends.
                    stTriAngle(i).TopPnt = stStrtPoly(0)
                    stTriAngle(i).BasePntA = stStrtPoly(1)
                    stTriAngle(i).BasePntB = stStrtPoly(2)
                    Exit For
                End If
            Next
        Else
            ReDim stTriAngle(0)       'stTriAngleの初期化
            ' With exactly three points, the polygon itself is the only triangle.
            stTriAngle(0).TopPnt = stStrtPoly(0)
            stTriAngle(0).BasePntA = stStrtPoly(1)
            stTriAngle(0).BasePntB = stStrtPoly(2)
        End If

        '三角形の面積の和と分割前の面積を比較
        Flg = -1
        SS2 = 0.0
        If stTriAngle Is Nothing = False Then
            rowY = UBound(stTriAngle)
            For i = 0 To rowY
                TriTemp(0) = stTriAngle(i).TopPnt
                TriTemp(1) = stTriAngle(i).BasePntA
                TriTemp(2) = stTriAngle(i).BasePntB
                SS3 = AreaCal(TriTemp)
                If SS3 > 0.0 Then Flg += 1
                SS2 += SS3
            Next i
            If Math.Abs(SS - SS2) < 1.0 Then     '分割による面積の誤差がほぼない、彼を作れれば終了
                ChckFlg = 1
                ReDim Preserve stTriAngle(Flg)
            Else
                ChckFlg = -1
            End If
        End If

        '正常に終了した場合
        '解析不能なため始点をずらして再トライ
        If ChckFlg = -1 Then
            SetDist = 150 'この値は250とかにすると結構時間がかかるぞ
            ' The continue prompt appears only when PreCnt is 1. Declining sets NGFlg and leaves
            ' stTriAngle holding the failed first result.
            If PreCnt = 1 Then
                If MessageBox.Show("領域が複雑なため解析には時間がかかります。" & vbCrLf &
                                "解析を継続しますか？", "継続確認", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then

                Else
                    MessageBox.Show("作業を中止します。", "通知")
                    NGFlg = 1
                    Exit Sub
                End If
            End If
            ' Up to 30 attempts run, each starting over from the original points with a new random
            ' vertex order; once ChckFlg is no longer −1, the remaining attempts do nothing.
            For StrtCount = 0 To 29
                If ChckFlg = -1 Then
                    ' SetDist falls by StrtCount on each attempt: 150, 149, 147, 144 and so on,
                    ' down to 150 − (0 + 1 + … + 29) = −285 on the thirtieth, so later attempts
                    ' accept triangles with smaller LineSegDst values.
                    SetDist -= StrtCount * 1
                    rowY = UBound(StrtPolyOrg)       '配列の始点＝＞終点
                    ' Points are copied one by one into StrtPoly2, so a retry never changes
                    ' StrtPolyOrg.
                    ReDim StrtPoly2(rowY)
                    If rowY > 2 Then
                        For i = 0 To rowY
                            X0 = StrtPolyOrg(i).ptX
                            Y0 = StrtPolyOrg(i).ptY
                            StrtPoly2(i).ptX = X0       'データを上書きしないため複写
                            StrtPoly2(i).ptY = Y0
                        Next
                    End If
                    ReDim stTriAngle(rowY - 2)       'stTriAngleの初期化
                    ' MinTriDst tracks the smallest LineSegDst among this attempt's triangles,
                    ' leaving out those whose slot is reused.
                    MinTriDst = 1000000.0
                    For i = 0 To rowY - 2
                        SubSqr = AreaCal(StrtPoly2)
                        rowY = UBound(StrtPoly2)       '配列の始点＝＞終点
                        TempX = 1.0
                        If rowY > 2 Then        '残余の三角形が切り出せる場合
                            ' Up to 21 SansyaCalc calls in random mode, each with its own shuffle,
                            ' run until one returns 0.
                            For J = 0 To 20
                                If TempX = 1.0 Then
                                    Call SansyaCalc(StrtPoly2, TempX, rowY2, i, SubSqr, 1)
                                End If
                            Next
                            If TempX = 0.0 Then      '点列から三角形が見つかった場合
                                ReDim StrtPolyNp(rowY - 1)
                                L = 0
                                For J = 0 To rowY
                                    If J <> rowY2 Then
                                        StrtPolyNp(L) = StrtPoly2(J)       '三角形の頂点を除いた点列を作成
                                        L += 1
                                    End If
                                Next
                                ReDim Preserve StrtPolyNp(L - 1)       'POINTの隙間を詰める
                                StrtPoly2 = StrtPolyNp

                                X0 = stTriAngle(i).TopPnt.ptX
                                Y0 = stTriAngle(i).TopPnt.ptY
                                X1 = stTriAngle(i).BasePntA.ptX
                                Y1 = stTriAngle(i).BasePntA.ptY
                                X2 = stTriAngle(i).BasePntB.ptX
                                Y2 = stTriAngle(i).BasePntB.ptY
                                CnctLineDist = MyCal.LineSegDst(X0, Y0, X1, Y1, X2, Y2)
                                If Math.Abs(CnctLineDist) < 0.0001 Then
                                    i -= 1      '見つかった三角形が直線の場合
                                Else
                                    If MinTriDst > CnctLineDist Then       '最も小さな三角形を記録
                                        MinTriDst = CnctLineDist
                                    End If
                                End If
                            End If
                        Else
                            stTriAngle(i).TopPnt = StrtPoly2(0)
                            stTriAngle(i).BasePntA = StrtPoly2(1)
                            stTriAngle(i).BasePntB = StrtPoly2(2)
                            Exit For
                        End If
                    Next
                    ' An attempt counts only if every triangle's LineSegDst exceeds SetDist and
                    ' the areas add up within 1.0; otherwise ChckFlg stays −1 and the next attempt
                    ' runs.
                    If SetDist < MinTriDst Then
                        '三角形の面積の和と分割前の面積を比較
                        Flg = -1
                        SS2 = 0.0
                        If stTriAngle Is Nothing = False Then
                            rowY = UBound(stTriAngle)
                            For i = 0 To rowY
                                TriTemp(0) = stTriAngle(i).TopPnt
                                TriTemp(1) = stTriAngle(i).BasePntA
                                TriTemp(2) = stTriAngle(i).BasePntB
                                SS3 = AreaCal(TriTemp)
                                If SS3 > 0.0 Then Flg += 1
                                SS2 += SS3
                            Next i
                            If Math.Abs(SS - SS2) < 1.0 Then     '分割による面積の誤差がほぼない、彼を作れれば終了
                                ChckFlg = 1
                                ReDim Preserve stTriAngle(Flg)
                            Else
                                ChckFlg = -1
                            End If
                        Else
                            ChckFlg = -1
                        End If
                    Else
                        ChckFlg = -1
                    End If
                End If
            Next
        End If

    End Sub
    'まったく別の分割法
    Public Function ChckLine() As Boolean

        ' Works on the shared line list stChckLine in place. It merges overlapping lines, shifts
        ' every line sideways by DB = 100 with MyCal.VecParaMoveRight, rejoins neighbours at
        ' corner points and compares the area of the new outline with the original. It returns
        ' True only when the shifted outline's area is positive and smaller than the original's,
        ' both divided by 1000².
        Dim TempFlg As Boolean
        Dim LoopCnt As Integer
        Dim Num1 As Integer
        Dim i As Integer
        Dim j As Integer
        Dim Cnt As Integer
        Dim Cnt2 As Integer
        Dim X1 As Double
        Dim Y1 As Double
        Dim X2 As Double
        Dim Y2 As Double
        Dim SX1 As Double
        Dim SY1 As Double
        Dim SX2 As Double
        Dim SY2 As Double
        Dim DX1 As Double
        Dim DY1 As Double
        Dim DX2 As Double
        Dim DY2 As Double
        Dim Flat As Object
        Dim WX1() As Double
        Dim WY1() As Double
        Dim CX1 As Double
        Dim CY1 As Double
        Dim CX2 As Double
        Dim CY2 As Double
        Dim DB As Double
        Dim Sqr1 As Double
        Dim Sqr2 As Double
        Dim DivNum As Single
        Dim stLineLst As Hairetsu.LineType

        DB = 100.0

        LoopCnt = 0
Retry01:
        ' Num1 is read from stChckLine only on the first pass; later passes use the count left by
        ' the previous compaction.
        If LoopCnt = 0 Then
            Num1 = UBound(stChckLine.X1)
        End If
        Cnt = 0

        ' Each pass compacts stChckLine in place: line i is either merged with the first line j it
        ' overlaps or copied to slot Cnt unchanged. Cnt never passes i, so every write lands on a
        ' slot the outer loop has already read.
        For i = 0 To Num1
            X1 = stChckLine.X1(i)
            Y1 = stChckLine.Y1(i)
            X2 = stChckLine.X2(i)
            Y2 = stChckLine.Y2(i)
            Cnt2 = 0
            For j = 0 To Num1
                SX1 = stChckLine.X1(j)
                SY1 = stChckLine.Y1(j)
                SX2 = stChckLine.X2(j)
                SY2 = stChckLine.Y2(j)
                ' A merge needs JdgLineIncruding and both JdgLineSegPointL tests, i's end on j and
                ' j's start on i; the merged line runs from i's start to j's end. The first j that
                ' passes JdgLineIncruding ends the search, whether or not the merge happens.
                If i <> j And MyCal.JdgLineIncruding(X1, Y1, X2, Y2, SX1, SY1, SX2, SY2) Then

                    If MyCal.JdgLineSegPointL(X2, Y2, SX1, SY1, SX2, SY2) = True And MyCal.JdgLineSegPointL(SX1, SY1, X1, Y1, X2, Y2) = True Then
                        Cnt2 = 1
                        stChckLine.X1(Cnt) = X1 '重複の終点を始点にする
                        stChckLine.Y1(Cnt) = Y1
                        stChckLine.X2(Cnt) = SX2
                        stChckLine.Y2(Cnt) = SY2
                        Cnt += 1
                        If i >= Num1 Then
                            Exit For
                        Else
                            ' i is advanced so the following line is not copied again; the Next
                            ' then advances it once more.
                            i += 1
                        End If
                        Exit For
                    Else
                        Exit For
                    End If
                End If
            Next
            If Cnt2 = 0 Then
                stChckLine.X1(Cnt) = X1
                stChckLine.Y1(Cnt) = Y1
                stChckLine.X2(Cnt) = X2
                stChckLine.Y2(Cnt) = Y2
                Cnt += 1
            End If
        Next
        ' The arrays are trimmed to the Cnt lines written; passes repeat until 21 have run.
        ReDim Preserve stChckLine.X1(Cnt - 1)
        ReDim Preserve stChckLine.Y1(Cnt - 1)
        ReDim Preserve stChckLine.X2(Cnt - 1)
        ReDim Preserve stChckLine.Y2(Cnt - 1)
        Num1 = Cnt - 1
        LoopCnt = LoopCnt + 1
        If LoopCnt <= 20 Then
            GoTo Retry01
        End If

        ' The last line is tested against the first; if they overlap in the same way, the last
        ' line is cut to end at the first line's start, which closes the ring.
        X1 = stChckLine.X1(Num1)
        Y1 = stChckLine.Y1(Num1)
        X2 = stChckLine.X2(Num1)
        Y2 = stChckLine.Y2(Num1)
        SX1 = stChckLine.X1(0)
        SY1 = stChckLine.Y1(0)
        SX2 = stChckLine.X2(0)
        SY2 = stChckLine.Y2(0)

        If i <> j And MyCal.JdgLineIncruding(X1, Y1, X2, Y2, SX1, SY1, SX2, SY2) = True Then
            If MyCal.JdgLineSegPointL(X2, Y2, SX1, SY1, SX2, SY2) = True And MyCal.JdgLineSegPointL(SX1, SY1, X1, Y1, X2, Y2) = True Then
                stChckLine.X1(Num1) = X1
                stChckLine.Y1(Num1) = Y1
                stChckLine.X2(Num1) = SX1
                stChckLine.Y2(Num1) = SY1
            End If
        End If

        ' Num1 now counts the lines. The shifted arrays get 2·Num1 slots, so unwritten slots stay
        ' at (0,0) and can be counted off afterwards.
        Num1 = Num1 + 1
        ReDim WX1(3)
        ReDim WY1(3)
        ReDim stLineLst.X1(Num1 * 2 - 1)
        ReDim stLineLst.Y1(Num1 * 2 - 1)
        ReDim stLineLst.X2(Num1 * 2 - 1)
        ReDim stLineLst.Y2(Num1 * 2 - 1)
        ' The original area is the shoelace area of the line start points.
        Sqr1 = Math.Abs(AreaCalC(stChckLine, Num1 - 1) / (1000 ^ 2))

        For i = 1 To Num1
            X1 = stChckLine.X1(i - 1)
            Y1 = stChckLine.Y1(i - 1)
            X2 = stChckLine.X2(i - 1)
            Y2 = stChckLine.Y2(i - 1)

            DivNum = DB
            j = 0
            ' VecParaMoveRight yields four values, which are read as the shifted start x and y and
            ' the shifted end x and y.
            For Each Flat In MyCal.VecParaMoveRight(X1, Y1, X2, Y2, DivNum)
                WX1(j) = Flat
                j += 1
            Next
            CX1 = WX1(0)
            CY1 = WX1(1)
            CX2 = WX1(2)
            CY2 = WX1(3)
            If i <> Num1 Then
                SX1 = stChckLine.X1(i - 1 + 1)
                SY1 = stChckLine.Y1(i - 1 + 1)
                SX2 = stChckLine.X2(i - 1 + 1)
                SY2 = stChckLine.Y2(i - 1 + 1)
                j = 0
                ReDim WX1(3)
                For Each Flat In MyCal.VecParaMoveRight(SX1, SY1, SX2, SY2, DivNum)
                    WX1(j) = Flat
                    j += 1
                Next
                DX1 = WX1(0)
                DY1 = WX1(1)
                DX2 = WX1(2)
                DY2 = WX1(3)
                ' If line i's shifted end meets the next line's shifted start within 0.001, that
                ' point becomes the corner. Otherwise the corner is the LineIntSecL point of the
                ' two shifted lines, whose first two values are x and y. The corner ends line i
                ' and starts the next line.
                If Math.Abs(CX2 - DX1) < 0.001 And Math.Abs(CY2 - DY1) < 0.001 Then
                    stLineLst.X2(i - 1) = CX2
                    stLineLst.Y2(i - 1) = CY2
                    stLineLst.X1(i - 1 + 1) = CX2
                    stLineLst.Y1(i - 1 + 1) = CY2
                Else
                    j = 0
                    For Each Flat In MyCal.LineIntSecL(CX1, CY1, CX2, CY2, DX1, DY1, DX2, DY2)
                        WY1(j) = Flat
                        j += 1
                    Next
                    stLineLst.X2(i - 1) = WY1(0)
                    stLineLst.Y2(i - 1) = WY1(1)
                    stLineLst.X1(i - 1 + 1) = WY1(0)
                    stLineLst.Y1(i - 1 + 1) = WY1(1)
                End If
            ElseIf i = Num1 Then
                SX1 = stChckLine.X1(0)
                SY1 = stChckLine.Y1(0)
                SX2 = stChckLine.X2(0)
                SY2 = stChckLine.Y2(0)
                j = 0
                ReDim WX1(3)
                For Each Flat In MyCal.VecParaMoveRight(SX1, SY1, SX2, SY2, DivNum)
                    WX1(j) = Flat
                    j += 1
                Next
                DX1 = WX1(0)
                DY1 = WX1(1)
                DX2 = WX1(2)
                DY2 = WX1(3)
                If Math.Abs(CX2 - DX1) < 0.001 And Math.Abs(CY2 - DY1) < 0.001 Then
                    stLineLst.X2(i - 1) = CX2
                    stLineLst.Y2(i - 1) = CY2
                    stLineLst.X1(0) = CX2
                    stLineLst.Y1(0) = CY2
                Else
                    j = 0
                    For Each Flat In MyCal.LineIntSecL(CX1, CY1, CX2, CY2, DX1, DY1, DX2, DY2)
                        WY1(j) = Flat
                        j += 1
                    Next
                    stLineLst.X2(i - 1) = WY1(0)
                    stLineLst.Y2(i - 1) = WY1(1)
                    stLineLst.X1(0) = WY1(0)
                    stLineLst.Y1(0) = WY1(1)
                End If
            End If
        Next
        ' Only indices 0..Num1 − 1 were written. With no corner at the origin, the count of (0,0)
        ' starts equals the line count: for 4 lines the arrays run 0..7, Cnt is 4 and the trim
        ' keeps 0..3.
        Cnt = 0
        Num1 = Num1 * 2 - 1
        For i = 0 To Num1
            If stLineLst.X1(i) = 0 And stLineLst.Y1(i) = 0 Then
                Cnt = Cnt + 1
            End If
        Next
        If Num1 - Cnt > 0 Then
            ReDim Preserve stLineLst.X1(Num1 - Cnt)
            ReDim Preserve stLineLst.Y1(Num1 - Cnt)
            ReDim Preserve stLineLst.X2(Num1 - Cnt)
            ReDim Preserve stLineLst.Y2(Num1 - Cnt)
        Else
            ReDim Preserve stLineLst.X1(0)
            ReDim Preserve stLineLst.Y1(0)
            ReDim Preserve stLineLst.X2(0)
            ReDim Preserve stLineLst.Y2(0)
        End If

        Sqr2 = Math.Abs(AreaCalC(stLineLst, Num1 - Cnt)) / (1000 ^ 2)
        ' True needs the shifted area to be nonzero and below the original area.
        If Sqr2 > 0.0 And Sqr1 > Sqr2 Then
            TempFlg = True
        Else
            TempFlg = False
        End If

        Return TempFlg
    End Function
    Public Function AreaCalC(ByVal stLine As Hairetsu.LineType, ByVal PointNm As Integer) As Double
        ' Signed shoelace area over the start points X1/Y1 at indices 0..PointNm, the same sum as
        ' AreaCal2; PointNm is the last index, not a count. PointNm ≤ 0 returns 0. PointNm = 1
        ' also gives 0, because each term's two y values come from the same point.
        Dim AreaSum = 0.0
        Dim LoopNum = PointNm
        Dim x1 As Double
        Dim y0 As Double
        Dim y2 As Double
        If LoopNum <= 0 Then
            AreaCalC = 0
        Else
            For i = 0 To LoopNum
                If i = 0 Then
                    x1 = stLine.X1(i)
                    y0 = stLine.Y1(LoopNum)
                    y2 = stLine.Y1(i + 1)
                ElseIf i < LoopNum Then
                    x1 = stLine.X1(i)
                    y0 = stLine.Y1(i - 1)
                    y2 = stLine.Y1(i + 1)
                Else
                    x1 = stLine.X1(LoopNum)
                    y0 = stLine.Y1(LoopNum - 1)
                    y2 = stLine.Y1(0)
                End If
                AreaSum += x1 * (y2 - y0)
            Next
            AreaCalC = AreaSum / 2.0
        End If
    End Function
    'ポリゴンの平行線を作成する
    Public Sub OffsetMake(ByVal iLine() As Hairetsu.Line, ByVal SetBckDst As Single, ByRef OffSqr As Double)
        ' Builds an offset of the closed line ring iLine at distance SetBckDst. It merges
        ' overlapping lines, shifts each line with MyCal.VecParaMoveRight and rejoins neighbours.
        ' It then drops shifted lines whose direction no longer matches their source, closes gaps
        ' at extension crossings and merges overlaps again. Finally it walks the lines from
        ' several starts, turning at the nearest crossing, and stores each distinct closed loop in
        ' lnLstSum with its area in SqareSum; the largest loop goes to lnLst and its area, divided
        ' by 1000², to OffSqr.
        Dim i As Integer
        Dim j As Integer
        Dim I1 As Integer
        Dim Num1 As Integer
        Dim Num2 As Integer
        Dim Num3 As Integer
        Dim CoutNum1 As Integer
        Dim CoutNum2 As Integer
        Dim FlgA As Integer
        Dim X1 As Double
        Dim Y1 As Double
        Dim X2 As Double
        Dim Y2 As Double
        Dim SX1 As Double
        Dim SY1 As Double
        Dim SX2 As Double
        Dim SY2 As Double
        Dim tX1 As Double
        Dim tY1 As Double
        Dim tX2 As Double
        Dim tY2 As Double
        Dim nX1 As Double
        Dim nY1 As Double
        Dim nX2 As Double
        Dim nY2 As Double
        Dim Flat As Object
        Dim WX1() As Double
        Dim WY1() As Double
        Dim cX1 As Double
        Dim cY1 As Double
        Dim cX2 As Double
        Dim cY2 As Double
        Dim dX1 As Double
        Dim dY1 As Double
        Dim dX2 As Double
        Dim dY2 As Double
        Dim Sqr1 As Double
        Dim SegDst As Single
        Dim DivNum As Single
        Dim DB As Single
        Dim LoopCnt As Integer
        Dim Others As Integer
        Dim FlatNum As Double
        Dim ed As Double
        Dim FlxSt As Double
        Dim FltNum As Integer
        Dim TempFlg As Integer
        Dim SegAngX As Double
        Dim SegAngY As Double
        Dim CurLine As Hairetsu.Line
        Dim lnRange1() As Hairetsu.Line
        Dim lnRange2() As Hairetsu.Line
        Dim lnRange3() As Hairetsu.Line
        Dim lnCut() As Hairetsu.Line
        Dim stLineLstB() As Hairetsu.Line
        Dim stLineEnd() As Hairetsu.Line
        Dim stLineT() As Hairetsu.Line
        Dim CoutX As Integer
        Dim DLinePnt() As Hairetsu.POINT
        Dim dtVal As Integer
        'オフセット法 閉区間は保たれる
        LoopCnt = 0
Retry01:
        ' Same in-place merge as ChckLine, with 11 passes. iLine is passed ByVal, but element
        ' writes still reach the caller's array, while ReDim Preserve replaces only the local
        ' reference.
        CoutNum1 = 0
        Num1 = UBound(iLine)
        For i = 0 To Num1
            X1 = iLine(i).StPoint.ptX
            Y1 = iLine(i).StPoint.ptY
            X2 = iLine(i).EnPoint.ptX
            Y2 = iLine(i).EnPoint.ptY
            CoutNum2 = 0
            For j = 0 To Num1
                SX1 = iLine(j).StPoint.ptX
                SY1 = iLine(j).StPoint.ptY
                SX2 = iLine(j).EnPoint.ptX
                SY2 = iLine(j).EnPoint.ptY
                If i <> j And MyCal.JdgLineIncruding(X1, Y1, X2, Y2, SX1, SY1, SX2, SY2) = True Then

                    If MyCal.JdgLineSegPointL(X2, Y2, SX1, SY1, SX2, SY2) = True And MyCal.JdgLineSegPointL(SX1, SY1, X1, Y1, X2, Y2) = True Then
                        CoutNum2 = 1
                        iLine(CoutNum1).StPoint.ptX = X1 '重複の終点を始点にする
                        iLine(CoutNum1).StPoint.ptY = Y1
                        iLine(CoutNum1).EnPoint.ptX = SX2
                        iLine(CoutNum1).EnPoint.ptY = SY2
                        CoutNum1 += 1
                        If i >= Num1 Then
                            Exit For
                        Else
                            i += 1
                        End If
                        Exit For
                    Else
                        Exit For
                    End If
                End If
            Next
            If CoutNum2 = 0 Then
                iLine(CoutNum1).StPoint.ptX = X1
                iLine(CoutNum1).StPoint.ptY = Y1
                iLine(CoutNum1).EnPoint.ptX = X2
                iLine(CoutNum1).EnPoint.ptY = Y2
                CoutNum1 += 1
            End If
        Next
        ReDim Preserve iLine(CoutNum1 - 1)
        LoopCnt = LoopCnt + 1
        If LoopCnt <= 10 Then
            GoTo Retry01
        End If

        X1 = iLine(Num1).StPoint.ptX
        Y1 = iLine(Num1).StPoint.ptY
        X2 = iLine(Num1).EnPoint.ptX
        Y2 = iLine(Num1).EnPoint.ptY
        SX1 = iLine(0).StPoint.ptX
        SY1 = iLine(0).StPoint.ptY
        SX2 = iLine(0).EnPoint.ptX
        SY2 = iLine(0).EnPoint.ptY

        If i <> j And MyCal.JdgLineIncruding(X1, Y1, X2, Y2, SX1, SY1, SX2, SY2) = True Then
            If MyCal.JdgLineSegPointL(X2, Y2, SX1, SY1, SX2, SY2) = True And MyCal.JdgLineSegPointL(SX1, SY1, X1, Y1, X2, Y2) = True Then
                iLine(Num1).StPoint.ptX = X1
                iLine(Num1).StPoint.ptY = Y1
                iLine(Num1).EnPoint.ptX = SX1
                iLine(Num1).EnPoint.ptY = SY1
            End If
        End If

        ' lnRange1 keeps the source lines and lnRange2 their shifted versions, both with 2·count
        ' slots so that unwritten slots stay at (0,0).
        Num1 = UBound(iLine) + 1
        ReDim lnRange2(Num1 * 2 - 1)
        ReDim lnRange1(Num1 * 2 - 1)
        ReDim WX1(3)
        ReDim WY1(3)

        For i = 1 To Num1
            X1 = iLine(i - 1).StPoint.ptX
            Y1 = iLine(i - 1).StPoint.ptY
            X2 = iLine(i - 1).EnPoint.ptX
            Y2 = iLine(i - 1).EnPoint.ptY

            DivNum = SetBckDst
            j = 0
            For Each Flat In MyCal.VecParaMoveRight(X1, Y1, X2, Y2, DivNum)
                WX1(j) = Flat
                j += 1
            Next
            cX1 = WX1(0)
            cY1 = WX1(1)
            cX2 = WX1(2)
            cY2 = WX1(3)
            If i <> Num1 Then
                nX1 = iLine(i - 1 + 1).StPoint.ptX
                nY1 = iLine(i - 1 + 1).StPoint.ptY
                nX2 = iLine(i - 1 + 1).EnPoint.ptX
                nY2 = iLine(i - 1 + 1).EnPoint.ptY
                ' LoopCnt is reused here as an index into the four shifted coordinates; the merge
                ' passes are already over.
                LoopCnt = 0
                ReDim WX1(3)
                For Each Flat In MyCal.VecParaMoveRight(nX1, nY1, nX2, nY2, DivNum)
                    WX1(LoopCnt) = Flat
                    LoopCnt += 1
                Next
                dX1 = WX1(0)
                dY1 = WX1(1)
                dX2 = WX1(2)
                dY2 = WX1(3)
                ' Corner rule as in ChckLine: a shared shifted point within 0.001, otherwise the
                ' LineIntSecL crossing, ends one shifted line and starts the next.
                If Math.Abs(cX2 - dX1) < 0.001 And Math.Abs(cY2 - dY1) < 0.001 Then

                    lnRange2(i - 1).EnPoint.ptX = cX2
                    lnRange2(i - 1).EnPoint.ptY = cY2
                    lnRange2(i - 1 + 1).StPoint.ptX = cX2
                    lnRange2(i - 1 + 1).StPoint.ptY = cY2
                Else
                    j = 0
                    For Each Flat In MyCal.LineIntSecL(cX1, cY1, cX2, cY2, dX1, dY1, dX2, dY2)
                        WY1(j) = Flat
                        j += 1
                    Next
                    lnRange2(i - 1).EnPoint.ptX = WY1(0)
                    lnRange2(i - 1).EnPoint.ptY = WY1(1)
                    lnRange2(i - 1 + 1).StPoint.ptX = WY1(0)
                    lnRange2(i - 1 + 1).StPoint.ptY = WY1(1)
                End If

                lnRange1(i - 1).StPoint.ptX = X1
                lnRange1(i - 1).StPoint.ptY = Y1
                lnRange1(i - 1).EnPoint.ptX = X2
                lnRange1(i - 1).EnPoint.ptY = Y2

            ElseIf i = Num1 Then '円には最後がない
                nX1 = iLine(0).StPoint.ptX
                nY1 = iLine(0).StPoint.ptY
                nX2 = iLine(0).EnPoint.ptX
                nY2 = iLine(0).EnPoint.ptY
                LoopCnt = 0
                ReDim WX1(3)
                For Each Flat In MyCal.VecParaMoveRight(nX1, nY1, nX2, nY2, DivNum)
                    WX1(LoopCnt) = Flat
                    LoopCnt += 1
                Next
                dX1 = WX1(0)
                dY1 = WX1(1)
                dX2 = WX1(2)
                dY2 = WX1(3)
                If Math.Abs(cX2 - dX1) < 0.001 And Math.Abs(cY2 - dY1) < 0.001 Then

                    lnRange2(i - 1).EnPoint.ptX = cX2
                    lnRange2(i - 1).EnPoint.ptY = cY2
                    lnRange2(0).StPoint.ptX = cX2
                    lnRange2(0).StPoint.ptY = cY2
                Else
                    j = 0
                    For Each Flat In MyCal.LineIntSecL(cX1, cY1, cX2, cY2, dX1, dY1, dX2, dY2)
                        WY1(j) = Flat
                        j += 1
                    Next
                    lnRange2(i - 1).EnPoint.ptX = WY1(0)
                    lnRange2(i - 1).EnPoint.ptY = WY1(1)
                    lnRange2(0).StPoint.ptX = WY1(0)
                    lnRange2(0).StPoint.ptY = WY1(1)
                End If
                lnRange1(i - 1).StPoint.ptX = X1
                lnRange1(i - 1).StPoint.ptY = Y1
                lnRange1(i - 1).EnPoint.ptX = X2
                lnRange1(i - 1).EnPoint.ptY = Y2

            End If
        Next

        ' Counting (0,0) starts and trimming keeps one shifted line per source line, as long as no
        ' corner falls on the origin.
        CoutNum1 = 0
        Num1 = UBound(lnRange2)
        For i = 0 To Num1
            If lnRange2(i).StPoint.ptX = 0 And lnRange2(i).StPoint.ptY = 0 Then
                CoutNum1 += 1
            End If
        Next
        If Num1 - CoutNum1 > 0 Then
            ReDim Preserve lnRange2(Num1 - CoutNum1)
        Else
            ReDim Preserve lnRange2(0)
        End If

        Num1 = UBound(lnRange2) + 1

        For i = 1 To Num1
            X1 = lnRange1(i - 1).StPoint.ptX
            Y1 = lnRange1(i - 1).StPoint.ptY
            X2 = lnRange1(i - 1).EnPoint.ptX
            Y2 = lnRange1(i - 1).EnPoint.ptY
            tX1 = lnRange2(i - 1).StPoint.ptX
            tY1 = lnRange2(i - 1).StPoint.ptY
            tX2 = lnRange2(i - 1).EnPoint.ptX
            tY2 = lnRange2(i - 1).EnPoint.ptY

            ' Each shifted line is compared with its source by unit direction, and is blanked to
            ' (0,0) if either component differs by 0.01 or more. A source along (1,0) whose
            ' corners cross so that the shifted line runs along (−1,0) differs by 2 and is
            ' removed.
            Dim Angle1x As Double = MyCal.VectorToUnitC(MyCal.AxisToVectorC(X1, Y1, X2, Y2)).amtX
            Dim Angle1y As Double = MyCal.VectorToUnitC(MyCal.AxisToVectorC(X1, Y1, X2, Y2)).amtY
            Dim Angle2x As Double = MyCal.VectorToUnitC(MyCal.AxisToVectorC(tX1, tY1, tX2, tY2)).amtX
            Dim Angle2y As Double = MyCal.VectorToUnitC(MyCal.AxisToVectorC(tX1, tY1, tX2, tY2)).amtY
            If Not (Math.Abs(Angle1x - Angle2x) < 0.01 And Math.Abs(Angle1y - Angle2y) < 0.01) Then
                lnRange2(i - 1).StPoint.ptX = 0.0
                lnRange2(i - 1).StPoint.ptY = 0.0
                lnRange2(i - 1).EnPoint.ptX = 0.0
                lnRange2(i - 1).EnPoint.ptY = 0.0
            End If
        Next
        '幽霊点を排除するため、角度が異なるものをすべてのオフセット線から消去

        Num1 = UBound(lnRange2)
        ' Each sweep moves lines forward over blanked slots. Num1 − 1 sweeps are enough for every
        ' blank to reach the back, and the kept lines stay in their order.
        For j = 1 To Num1 - 1
            For i = 0 To Num1 - 1
                If lnRange2(i).StPoint.ptX = 0 And lnRange2(i).StPoint.ptY = 0 Then
                    lnRange2(i).StPoint.ptX = lnRange2(i + 1).StPoint.ptX
                    lnRange2(i).StPoint.ptY = lnRange2(i + 1).StPoint.ptY
                    lnRange2(i).EnPoint.ptX = lnRange2(i + 1).EnPoint.ptX
                    lnRange2(i).EnPoint.ptY = lnRange2(i + 1).EnPoint.ptY
                    lnRange2(i + 1).StPoint.ptX = 0.0
                    lnRange2(i + 1).StPoint.ptY = 0.0
                    lnRange2(i + 1).EnPoint.ptX = 0.0
                    lnRange2(i + 1).EnPoint.ptY = 0.0
                End If
            Next
        Next
        '幽霊点を排除するため、前に詰める

        CoutNum1 = 0
        ' Counts the blanks now at the back and trims them off.
        Num1 = UBound(lnRange2)
        For i = 0 To Num1

            If lnRange2(i).StPoint.ptX = 0 And lnRange2(i).StPoint.ptY = 0 Then
                CoutNum1 += 1
            End If
        Next
        If Num1 - CoutNum1 > 0 Then
            ReDim Preserve lnRange2(Num1 - CoutNum1)
        Else
            ReDim Preserve lnRange2(0)
        End If

        '幽霊点を排除するため、不要な数を0値の数だけ削って詰める
        Num1 = UBound(lnRange2)
        ReDim lnRange3(Num1)
        For i = 0 To Num1
            X1 = lnRange2(i).StPoint.ptX
            Y1 = lnRange2(i).StPoint.ptY
            X2 = lnRange2(i).EnPoint.ptX
            Y2 = lnRange2(i).EnPoint.ptY

            If i > 0 Then
                nX1 = lnRange2(i - 1).StPoint.ptX
                nY1 = lnRange2(i - 1).StPoint.ptY
                nX2 = lnRange2(i - 1).EnPoint.ptX
                nY2 = lnRange2(i - 1).EnPoint.ptY
                j = 0
                If Math.Abs(X1 - nX2) < 0.000001 And Math.Abs(Y1 - nY2) < 0.000001 Then
                    lnRange3(i - 1).EnPoint.ptX = X1
                    lnRange3(i - 1).EnPoint.ptY = Y1
                    lnRange3(i).StPoint.ptX = X1
                    lnRange3(i).StPoint.ptY = Y1

                ElseIf MyCal.JdgLineExtendEnd(X1, Y1, X2, Y2, nX1, nY1, nX2, nY2) Then
                    For Each Flat In MyCal.LineIntSec(X1, Y1, X2, Y2, nX1, nY1, nX2, nY2)
                        WY1(j) = Flat
                        j += 1
                    Next
                    lnRange3(i - 1).EnPoint.ptX = WY1(0)
                    lnRange3(i - 1).EnPoint.ptY = WY1(1)
                    lnRange3(i).StPoint.ptX = WY1(0)
                    lnRange3(i).StPoint.ptY = WY1(1)


                ElseIf MyCal.JdgLineExtendEnd(nX1, nY1, nX2, nY2, X2, Y2, X1, Y1) Then
                    For Each Flat In MyCal.LineIntSec(X1, Y1, X2, Y2, nX1, nY1, nX2, nY2)
                        WY1(j) = Flat
                        j += 1
                    Next
                    lnRange3(i - 1).EnPoint.ptX = WY1(0)
                    lnRange3(i - 1).EnPoint.ptY = WY1(1)
                    lnRange3(i).StPoint.ptX = WY1(0)
                    lnRange3(i).StPoint.ptY = WY1(1)
                Else
                    lnRange3(i - 1).EnPoint.ptX = nX2
                    lnRange3(i - 1).EnPoint.ptY = nY2
                    lnRange3(i).StPoint.ptX = X1
                    lnRange3(i).StPoint.ptY = Y1
                End If
            ElseIf i = 0 Then
                nX1 = lnRange2(Num1).StPoint.ptX
                nY1 = lnRange2(Num1).StPoint.ptY
                nX2 = lnRange2(Num1).EnPoint.ptX
                nY2 = lnRange2(Num1).EnPoint.ptY
                j = 0
                If Math.Abs(X1 - nX2) < 0.000001 And Math.Abs(Y1 - nY2) < 0.000001 Then
                    lnRange3(Num1).EnPoint.ptX = X1
                    lnRange3(Num1).EnPoint.ptY = Y1
                    lnRange3(i).StPoint.ptX = X1
                    lnRange3(i).StPoint.ptY = Y1

                ElseIf MyCal.JdgLineExtendEnd(X1, Y1, X2, Y2, nX1, nY1, nX2, nY2) Then
                    For Each Flat In MyCal.LineIntSec(X1, Y1, X2, Y2, nX1, nY1, nX2, nY2)
                        WY1(j) = Flat
                        j += 1
                    Next
                    lnRange3(i).StPoint.ptX = WY1(0)
                    lnRange3(i).StPoint.ptY = WY1(1)
                    lnRange3(Num1).EnPoint.ptX = WY1(0)
                    lnRange3(Num1).EnPoint.ptY = WY1(1)

                ElseIf MyCal.JdgLineExtendEnd(nX1, nY1, nX2, nY2, X2, Y2, X1, Y1) Then
                    For Each Flat In MyCal.LineIntSec(X1, Y1, X2, Y2, nX1, nY1, nX2, nY2)
                        WY1(j) = Flat
                        j += 1
                    Next
                    lnRange3(i).StPoint.ptX = WY1(0)
                    lnRange3(i).StPoint.ptY = WY1(1)
                    lnRange3(Num1).EnPoint.ptX = WY1(0)
                    lnRange3(Num1).EnPoint.ptY = WY1(1)
                Else
                    lnRange3(Num1).EnPoint.ptX = nX2
                    lnRange3(Num1).EnPoint.ptY = nY2
                    lnRange3(i).StPoint.ptX = X1
                    lnRange3(i).StPoint.ptY = Y1
                End If
            End If
        Next
        'lnRange3の延長線の交点までを補正する

        Num1 = UBound(lnRange3)
        ' Second overlap merge, from lnRange3 into stLineT. When line i and line j pass
        ' JdgLineIncruding and one end of each lies on the other, the pair becomes one line from
        ' the outer start to the outer end, and j is blanked. A pair that fits neither pattern
        ' only sets CoutX for the warning below. Num3 counts the lines written, and slots after it
        ' stay at (0,0).
        CoutX = 0
        ReDim stLineT(Num1)
        Num3 = 0
        For i = 0 To Num1
            X1 = lnRange3(i).StPoint.ptX
            Y1 = lnRange3(i).StPoint.ptY
            X2 = lnRange3(i).EnPoint.ptX
            Y2 = lnRange3(i).EnPoint.ptY
            If X1 <> 0 Or Y1 <> 0 Or X2 <> 0 Or Y2 <> 0 Then
                CoutNum2 = 0
                For j = 0 To Num1
                    SX1 = lnRange3(j).StPoint.ptX
                    SY1 = lnRange3(j).StPoint.ptY
                    SX2 = lnRange3(j).EnPoint.ptX
                    SY2 = lnRange3(j).EnPoint.ptY
                    If SX1 <> 0 Or SY1 <> 0 Or SX2 <> 0 Or SY2 <> 0 Then
                        If i <> j And MyCal.JdgLineIncruding(X1, Y1, X2, Y2, SX1, SY1, SX2, SY2) = True Then

                            If MyCal.JdgLineSegPoint(X2, Y2, SX1, SY1, SX2, SY2) = True And MyCal.JdgLineSegPoint(SX1, SY1, X1, Y1, X2, Y2) = True Then
                                CoutNum2 = 1
                                stLineT(Num3).StPoint.ptX = X1 '重複の終点を始点にする
                                stLineT(Num3).StPoint.ptY = Y1
                                stLineT(Num3).EnPoint.ptX = SX2
                                stLineT(Num3).EnPoint.ptY = SY2
                                Num3 += 1
                                lnRange3(j).StPoint.ptX = 0.0
                                lnRange3(j).StPoint.ptY = 0.0
                                lnRange3(j).EnPoint.ptX = 0.0
                                lnRange3(j).EnPoint.ptY = 0.0
                            ElseIf MyCal.JdgLineSegPoint(X1, Y1, SX1, SY1, SX2, SY2) = True And MyCal.JdgLineSegPoint(SX2, SY2, X1, Y1, X2, Y2) = True Then
                                CoutNum2 = 1
                                stLineT(Num3).StPoint.ptX = SX1 '重複の終点を始点にする
                                stLineT(Num3).StPoint.ptY = SY1
                                stLineT(Num3).EnPoint.ptX = X2
                                stLineT(Num3).EnPoint.ptY = Y2
                                Num3 += 1
                                lnRange3(j).StPoint.ptX = 0.0
                                lnRange3(j).StPoint.ptY = 0.0
                                lnRange3(j).EnPoint.ptX = 0.0
                                lnRange3(j).EnPoint.ptY = 0.0
                            Else
                                CoutX = 1
                            End If
                        End If
                    End If
                Next
                If CoutNum2 = 0 Then
                    stLineT(Num3).StPoint.ptX = X1
                    stLineT(Num3).StPoint.ptY = Y1
                    stLineT(Num3).EnPoint.ptX = X2
                    stLineT(Num3).EnPoint.ptY = Y2
                    Num3 += 1
                End If
            End If
        Next

        If CoutX = 1 Then
            MessageBox.Show("後退が深くなると適切に描画できない場合があります。" & vbCrLf &
                            "開始点を変えることで改善する場合があります。", "通知", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

        ' FlxSt holds the largest loop area found so far. SqareSum and lnLstSum get one row per
        ' stLineT index, each row sized to 2·UBound(stLineT) pieces like stLineEnd.
        FlxSt = 0.0
        ReDim WX1(3)
        ReDim stLineLstB(UBound(stLineT))
        ReDim SqareSum(UBound(stLineT))
        ReDim lnLstSum(UBound(stLineT), UBound(stLineT) * 2 - 1)
        For I1 = 1 To UBound(stLineT)   '始点の切り替え
            lnCut = stLineT
            For i = 0 To UBound(stLineT) '切り出しループ
                If i + I1 - 1 < UBound(stLineT) + 1 Then
                    stLineLstB(i).StPoint.ptX = lnCut(i + I1 - 1).StPoint.ptX
                    stLineLstB(i).StPoint.ptY = lnCut(i + I1 - 1).StPoint.ptY
                    stLineLstB(i).EnPoint.ptX = lnCut(i + I1 - 1).EnPoint.ptX
                    stLineLstB(i).EnPoint.ptY = lnCut(i + I1 - 1).EnPoint.ptY
                Else
                    stLineLstB(i).StPoint.ptX = lnCut(i - UBound(stLineT) + I1 - 2).StPoint.ptX
                    stLineLstB(i).StPoint.ptY = lnCut(i - UBound(stLineT) + I1 - 2).StPoint.ptY
                    stLineLstB(i).EnPoint.ptX = lnCut(i - UBound(stLineT) + I1 - 2).EnPoint.ptX
                    stLineLstB(i).EnPoint.ptY = lnCut(i - UBound(stLineT) + I1 - 2).EnPoint.ptY
                End If
            Next
            FlgA = 0

            CoutNum1 = 1
            LoopCnt = 1
            Num2 = 1
            dtVal = 0
            ReDim stLineEnd(UBound(stLineT) * 2 - 1)
            ReDim DLinePnt(UBound(stLineT))
            ' The walk lasts until a loop closes (FlgA) or the step count passes 2·UBound(stLineT)
            ' − 1, the number of slots in stLineEnd.
            Do Until LoopCnt > UBound(stLineT) * 2 - 1 Or FlgA > 0
                ' DB starts very large, so the first real crossing distance replaces it.
                DB = 10000000.0F
                Others = 0
                ' A line whose start is (0,0) counts as an empty slot.
                If stLineLstB(0).StPoint.ptX <> 0 Or stLineLstB(0).StPoint.ptY <> 0 Then
                    ' The first step follows stLineLstB(0), the rotated start line; later steps
                    ' follow CurLine, which runs from the last crossing toward the endpoint chosen
                    ' there.
                    If LoopCnt = 1 Then
                        nX1 = stLineLstB(Num2 - 1).StPoint.ptX
                        nY1 = stLineLstB(Num2 - 1).StPoint.ptY
                        nX2 = stLineLstB(Num2 - 1).EnPoint.ptX
                        nY2 = stLineLstB(Num2 - 1).EnPoint.ptY
                    Else
                        nX1 = CurLine.StPoint.ptX
                        nY1 = CurLine.StPoint.ptY
                        nX2 = CurLine.EnPoint.ptX
                        nY2 = CurLine.EnPoint.ptY
                    End If
                    ' Every other nonblank line is a candidate. Skipped are lines equal to the
                    ' current one within 1e-5, lines with both ends on the current line, lines
                    ' holding both ends of the current line, and lines failing
                    ' MyCal.JdgLineIntSec2.
                    For i = 1 To UBound(stLineT) + 1
                        If stLineLstB(i - 1).StPoint.ptX <> 0 Or stLineLstB(i - 1).StPoint.ptY <> 0 Then
                            X1 = stLineLstB(i - 1).StPoint.ptX
                            Y1 = stLineLstB(i - 1).StPoint.ptY
                            X2 = stLineLstB(i - 1).EnPoint.ptX
                            Y2 = stLineLstB(i - 1).EnPoint.ptY
                            If Not (Math.Abs(nX1 - X1) < 0.00001 And Math.Abs(nY1 - Y1) < 0.00001 And Math.Abs(nX2 - X2) < 0.00001 And Math.Abs(nY2 - Y2) < 0.00001) Then
                                If MyCal.JdgLineSegPoint(X1, Y1, nX1, nY1, nX2, nY2) = False Or MyCal.JdgLineSegPoint(X2, Y2, nX1, nY1, nX2, nY2) = False Then
                                    If MyCal.JdgLineSegPoint(nX1, nY1, X1, Y1, X2, Y2) = False Or MyCal.JdgLineSegPoint(nX2, nY2, X1, Y1, X2, Y2) = False Then
                                        If MyCal.JdgLineIntSec2(nX1, nY1, nX2, nY2, X1, Y1, X2, Y2) = True Then
                                            j = 0
                                            ' If the current line ends on the candidate's start or
                                            ' end, that shared end is the crossing; otherwise
                                            ' MyCal.LineIntSec supplies it.
                                            If Math.Abs(nX2 - X1) < 0.00001 And Math.Abs(nY2 - Y1) < 0.00001 Then
                                                If MyCal.JdgLineSegPoint(nX1, nY1, X1, Y1, X2, Y2) = False Then
                                                    WX1(0) = nX2
                                                    WX1(1) = nY2
                                                End If
                                            ElseIf Math.Abs(nX2 - X2) < 0.00001 And Math.Abs(nY2 - Y2) < 0.00001 Then
                                                If MyCal.JdgLineSegPoint(nX1, nY1, X1, Y1, X2, Y2) = False Then
                                                    WX1(0) = nX2
                                                    WX1(1) = nY2
                                                End If
                                            Else
                                                j = 0
                                                For Each Flat In MyCal.LineIntSec(nX1, nY1, nX2, nY2, X1, Y1, X2, Y2)
                                                    WX1(j) = Flat
                                                    j += 1
                                                Next
                                            End If
                                            ' SegDst ranks crossings by distance from the current
                                            ' line's start. A crossing at that start, at the
                                            ' candidate's end, or at the candidate's start with a
                                            ' SegAngle above π gets DB + 10, which can never be
                                            ' below DB. A crossing at the current line's end where
                                            ' the candidate begins gets 10 added, so any crossing
                                            ' before the end beats it.
                                            If Math.Abs(WX1(0) - nX1) < 0.00001 And Math.Abs(WX1(1) - nY1) < 0.00001 Then
                                                SegDst = DB + 10
                                            ElseIf Math.Abs(WX1(0) - nX2) < 0.00001 And Math.Abs(WX1(1) - nY2) < 0.00001 And Math.Abs(X1 - nX2) < 0.00001 And Math.Abs(Y1 - nY2) < 0.00001 Then
                                                SegDst = CSng(Math.Sqrt((WX1(0) - nX1) ^ 2 + (WX1(1) - nY1) ^ 2) + 10)
                                            ElseIf Math.Abs(WX1(0) - X1) < 0.00001 And Math.Abs(WX1(1) - Y1) < 0.00001 And MyCal.SegAngle(nX1, nY1, nX2, nY2, X1, Y1, X2, Y2) > Math.PI Then
                                                SegDst = DB + 10
                                            ElseIf Math.Abs(WX1(0) - X2) < 0.00001 And Math.Abs(WX1(1) - Y2) < 0.00001 Then
                                                SegDst = DB + 10
                                            Else
                                                SegDst = CSng(Math.Sqrt((WX1(0) - nX1) ^ 2 + (WX1(1) - nY1) ^ 2))
                                            End If

                                            ' The smallest SegDst wins: CoutNum1 keeps the 1-based
                                            ' index of the line hit, and (ed, FlatNum) the
                                            ' crossing point.
                                            If SegDst < DB Then
                                                CoutNum1 = i
                                                DB = SegDst
                                                ed = WX1(0)
                                                FlatNum = WX1(1)
                                                Others = 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                    If Others = 1 Then
                        ' The piece from the current start to the crossing is recorded unless it
                        ' has zero length, in which case that stLineEnd slot stays empty.
                        If Math.Abs(nX1 - ed) > 0.00001 Or Math.Abs(nY1 - FlatNum) > 0.00001 Then
                            stLineEnd(LoopCnt - 1).StPoint.ptX = nX1
                            stLineEnd(LoopCnt - 1).StPoint.ptY = nY1
                            stLineEnd(LoopCnt - 1).EnPoint.ptX = ed
                            stLineEnd(LoopCnt - 1).EnPoint.ptY = FlatNum
                        End If
                        ' The next current line starts at the crossing and heads for an endpoint
                        ' of the line hit. It goes to that line's start if the crossing is its
                        ' end, to its end if the crossing is its start, and otherwise to its end
                        ' when SegAngX is larger, else its start. If either JdgLineSegPoint test
                        ' in the guard holds, CurLine keeps its previous end point.
                        CurLine.StPoint.ptX = ed
                        CurLine.StPoint.ptY = FlatNum
                        SegAngX = MyCal.SegAngle(nX1, nY1, nX2, nY2, ed, FlatNum, stLineLstB(CoutNum1 - 1).StPoint.ptX, stLineLstB(CoutNum1 - 1).StPoint.ptY)
                        SegAngY = MyCal.SegAngle(nX1, nY1, nX2, nY2, ed, FlatNum, stLineLstB(CoutNum1 - 1).EnPoint.ptX, stLineLstB(CoutNum1 - 1).EnPoint.ptY)
                        '1次判定同線上の場合の統合線を判定
                        If Not MyCal.JdgLineSegPoint(stLineLstB(CoutNum1 - 1).EnPoint.ptX, stLineLstB(CoutNum1 - 1).EnPoint.ptY, nX1, nY1, nX2, nY2) _
                            AndAlso Not MyCal.JdgLineSegPoint(nX1, nY1, ed, FlatNum, stLineLstB(CoutNum1 - 1).EnPoint.ptX, stLineLstB(CoutNum1 - 1).EnPoint.ptY) Then
                            If Math.Abs(ed - stLineLstB(CoutNum1 - 1).EnPoint.ptX) < 0.00001 And Math.Abs(FlatNum - stLineLstB(CoutNum1 - 1).EnPoint.ptY) < 0.00001 Then
                                CurLine.EnPoint.ptX = stLineLstB(CoutNum1 - 1).StPoint.ptX
                                CurLine.EnPoint.ptY = stLineLstB(CoutNum1 - 1).StPoint.ptY
                            ElseIf Math.Abs(ed - stLineLstB(CoutNum1 - 1).StPoint.ptX) < 0.00001 And Math.Abs(FlatNum - stLineLstB(CoutNum1 - 1).StPoint.ptY) < 0.00001 Then
                                CurLine.EnPoint.ptX = stLineLstB(CoutNum1 - 1).EnPoint.ptX
                                CurLine.EnPoint.ptY = stLineLstB(CoutNum1 - 1).EnPoint.ptY
                            Else
                                If SegAngX > SegAngY Then
                                    CurLine.EnPoint.ptX = stLineLstB(CoutNum1 - 1).EnPoint.ptX
                                    CurLine.EnPoint.ptY = stLineLstB(CoutNum1 - 1).EnPoint.ptY
                                Else
                                    CurLine.EnPoint.ptX = stLineLstB(CoutNum1 - 1).StPoint.ptX
                                    CurLine.EnPoint.ptY = stLineLstB(CoutNum1 - 1).StPoint.ptY
                                End If
                                For i = 0 To UBound(DLinePnt)
                                    If DLinePnt(i).ptX <> 0 Or DLinePnt(i).ptY <> 0 Then
                                        If Math.Abs(DLinePnt(i).ptX - ed) < 0.0001 And Math.Abs(DLinePnt(i).ptY - FlatNum) < 0.0001 Then
                                            dtVal = 1
                                        Else
                                            DLinePnt(Num2).ptX = ed
                                            DLinePnt(Num2).ptY = FlatNum
                                        End If
                                    End If
                                Next
                            End If
                        End If

                        '最初の始点と終点が一致する場合は終了#終点が一致を判定しないと別閉区間の振り分けでエラー#一部を集計してメニュー利用可能
                        If (stLineEnd(0).StPoint.ptX <> 0.0 Or stLineEnd(0).StPoint.ptY <> 0.0) And
                            Math.Abs(stLineEnd(0).StPoint.ptX - stLineEnd(LoopCnt - 1).EnPoint.ptX) < 0.0001 And
                            Math.Abs(stLineEnd(0).StPoint.ptY - stLineEnd(LoopCnt - 1).EnPoint.ptY) < 0.0001 And
                            dtVal = 0 Then   'stLineEndに新しい（各）ポリゴン
                            ' The loop closes when the last piece ends at the first piece's start,
                            ' within 0.0001. Its area is AreaCal2 made absolute and divided by
                            ' 1000². It is stored unless an equal area (within 0.0001) is already
                            ' stored, because different start lines can trace the same loop.
                            ' FltNum advances only for a stored loop, so the areas stay in step
                            ' with the rows of lnLstSum.
                            FlgA = 1
                            ReDim Preserve stLineEnd(LoopCnt - 1)
                            Sqr1 = Math.Abs(AreaCal2(stLineEnd) / (1000 ^ 2))
                            If FltNum = 0 Then
                                SqareSum(0) = Sqr1
                                For i = 0 To LoopCnt - 1
                                    lnLstSum(FltNum, i).StPoint.ptX = stLineEnd(i).StPoint.ptX
                                    lnLstSum(FltNum, i).StPoint.ptY = stLineEnd(i).StPoint.ptY
                                    lnLstSum(FltNum, i).EnPoint.ptX = stLineEnd(i).EnPoint.ptX
                                    lnLstSum(FltNum, i).EnPoint.ptY = stLineEnd(i).EnPoint.ptY
                                    '灰色の重複領域があるため2ループ目に重複は判定し保存しないが、重複しない個別領域を作る
                                Next
                            Else
                                TempFlg = 0
                                For i = 0 To FltNum - 1
                                    If Math.Abs(SqareSum(i) - Sqr1) < 0.0001 Then
                                        TempFlg = 1
                                    End If
                                Next
                                If TempFlg = 0 Then
                                    SqareSum(FltNum) = Sqr1
                                    For i = 0 To LoopCnt - 1
                                        lnLstSum(FltNum, i).StPoint.ptX = stLineEnd(i).StPoint.ptX
                                        lnLstSum(FltNum, i).StPoint.ptY = stLineEnd(i).StPoint.ptY
                                        lnLstSum(FltNum, i).EnPoint.ptX = stLineEnd(i).EnPoint.ptX
                                        lnLstSum(FltNum, i).EnPoint.ptY = stLineEnd(i).EnPoint.ptY
                                        '灰色の重複領域があるため2ループ目に重複は判定し保存しないが、重複しない個別領域を作る
                                    Next
                                End If
                            End If
                            If FltNum = 0 Or TempFlg = 0 Then FltNum = FltNum + 1
                            ' lnLst and OffSqr follow the largest area, which must beat FlxSt by
                            ' more than 0.00001 to replace it.
                            If Sqr1 > FlxSt + 0.00001 Then
                                FlxSt = Sqr1
                                lnLst = stLineEnd
                                OffSqr = FlxSt
                            End If
                        End If
                    End If
                End If
                ' When no crossing is found, CurLine is unchanged, so the same search repeats
                ' until the step limit ends the walk.
                LoopCnt = LoopCnt + 1
            Loop
        Next
        'オフセット図面から個別の領域を作り、その面積を求める
        CoutNum1 = -1
        For i = 0 To UBound(SqareSum)
            If SqareSum(i) <> 0 Then
                CoutNum1 += 1
            End If
        Next
        ReDim Preserve SqareSum(CoutNum1)
    End Sub
End Module
