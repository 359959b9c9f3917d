Option Explicit On

Partial Public Class LineWork
    ''' <summary>
    ''' Returns through iRgnNum the number of closed outlines traced, 0 when the requested lc value
    ''' is rejected, or -1 when an inner region could not be cut within 20 tries. iLcNum 0 means
    ''' take the value from Hairetsu.iCngLnClr, and -1 switches on ClrFree when -1 is not in LcLst.
    ''' CrtAng is an angle tolerance in degrees used when pairing lines, and PntDst is the per-axis
    ''' distance below which two endpoints count as the same point. PntDst is passed by value, so
    ''' widening it in the no-wall path does not reach the caller.
    ''' </summary>
    Public Sub ParaLineMake(iLcNum As Integer, bWallMake As Boolean, CrtAng As Single, PntDst As Single, ByRef iRgnNum As Integer)        'bWallMake:壁作成フラグ

        Dim i, j, k, m, n, q As Integer
        Dim lastNo, rngMax, pntMax, num, preNum, irkNo As Integer
        Dim x1, y1, x2, y2, x3, y3, x4, y4, x5, y5, x6, y6 As Double
        Dim scale1, scale2 As Double
        Dim dstAry() As Double
        Dim idxAry() As Integer
        Dim angle As Single
        Dim midX, midY, nrmX, nrmY, nrmX1, nrmY1, nrmX2, nrmY2, dst As Double
        ' lenAry holds the six endpoint-to-endpoint distances of the pair being joined in the
        ' merge stage; its index order decides which two endpoints the joined line keeps.
        Dim lenAry(5) As Double
        Dim scaleA, scaleB As Double
        Dim ltA, ltB, fndFlg As Integer
        ' usedList is cleared and reused by every stage to hold the indexes already consumed in
        ' that stage; nothing in it carries over from one stage to the next.
        Dim usedList As New List(Of Integer)
        Dim loopFlg, passNo As Integer
        Dim maxIdx As Integer
        Dim maxLen, maxNo, minDst As Double
        Dim nearNo As Integer
        Dim lt1, lc1, lt2, lc2 As Integer
        Dim len1, len2 As Double
        Dim lcNum, zeroFlg, curNo, curNo2, stCnt, enCnt, rgnCnt, maxPnt, stFlg, enFlg As Integer
        Dim ratio As Single
        Dim stLine() As Hairetsu.Line
        Dim bndLine() As Hairetsu.Line
        Dim pntCnt, outFlg, sanFlg, solFlg, mode, endFlg As Integer
        Dim rngPnt() As Hairetsu.POINT
        Dim intAryIrkOt() As Integer
        Dim intAryIrk() As Integer
        ' irkList collects rows of stPolylineRngIrk already claimed as an outer outline or as one
        ' of its children. List.Add does not check for duplicates, so a row can appear in it more
        ' than once.
        Dim irkList As New List(Of Integer)
        Dim Cnt() As Hairetsu.POINT
        ' rngPoly is the working copy of the traced outlines after their point order has been set
        ' through ChckLine; the nesting stage reads it instead of stPolylineRng.
        Dim rngPoly(,) As Hairetsu.POINT
        Dim madoFlg As Boolean

        ' Zero selects the value held in Hairetsu.iCngLnClr; any other value, including -1, is
        ' used as given.
        If iLcNum = 0 Then
            lcNum = Hairetsu.iCngLnClr
        Else
            lcNum = iLcNum
        End If

        ' A value missing from LcLst ends the call with iRgnNum 0, unless ClrFree is already set
        ' or the caller passed -1, in which case ClrFree is switched on. Nothing in this method
        ' switches ClrFree off again, so it stays set after the call returns.
        If Hairetsu.LcLst.Contains(lcNum) = False And Hairetsu.ClrFree = False Then
            ' With -1, lcNum is also -1, so the lt and lc tests in the merge stage pass only
            ' through ClrFree.
            If iLcNum = -1 Then
                Hairetsu.ClrFree = True
            Else
                iRgnNum = 0
                Exit Sub
            End If
        End If

        ' Branch detection. stEnterLineCnct is sized here to the number of entered lines. The
        ' merge stage writes at most one entry per entered line into it, so this size is enough
        ' for the first merge pass.
        lastNo = UBound(Hairetsu.stEnterLine)
        ReDim Hairetsu.stEnterLineCnct(lastNo)
        For i = 0 To lastNo
            x1 = Hairetsu.stEnterLine(i).Line.StPoint.ptX
            y1 = Hairetsu.stEnterLine(i).Line.StPoint.ptY
            x2 = Hairetsu.stEnterLine(i).Line.EnPoint.ptX
            y2 = Hairetsu.stEnterLine(i).Line.EnPoint.ptY
            stCnt = 0
            enCnt = 0
            For j = 0 To lastNo
                If i <> j Then
                    x3 = Hairetsu.stEnterLine(j).Line.StPoint.ptX
                    y3 = Hairetsu.stEnterLine(j).Line.StPoint.ptY
                    x4 = Hairetsu.stEnterLine(j).Line.EnPoint.ptX
                    y4 = Hairetsu.stEnterLine(j).Line.EnPoint.ptY
                    ' An end of line i is matched by any other line that has either endpoint
                    ' within PntDst of it on both axes, which makes a square window rather than a
                    ' circle. Neighbours for which JdgLineIncruding2 returns True are not counted.
                    If (System.Math.Abs(x3 - x1) < PntDst And System.Math.Abs(y3 - y1) < PntDst) Or (System.Math.Abs(x4 - x1) < PntDst _
                        And System.Math.Abs(y4 - y1) < PntDst) Then
                        If Hairetsu.MyCal.JdgLineIncruding2(x1, y1, x2, y2, x3, y3, x4, y4) = False Then
                            stCnt = stCnt + 1
                        End If
                    End If
                    If (System.Math.Abs(x3 - x2) < PntDst And System.Math.Abs(y3 - y2) < PntDst) Or (System.Math.Abs(x4 - x2) < PntDst _
                            And System.Math.Abs(y4 - y2) < PntDst) Then
                        If Hairetsu.MyCal.JdgLineIncruding2(x1, y1, x2, y2, x3, y3, x4, y4) = False Then
                            enCnt = enCnt + 1
                        End If
                    End If
                End If
            Next
            ' More than one neighbour at either end marks line i as a branch. Example: three lines
            ' meeting at (0,0) each get stCnt 2, so all three get YFlg True and the first merge
            ' pass will not join any of them to another line.
            If stCnt > 1 Or enCnt > 1 Then
                Hairetsu.stEnterLine(i).YFlg = True
            Else
                Hairetsu.stEnterLine(i).YFlg = False
            End If
        Next

        '窓設定（開始）*************************************
        lastNo = UBound(Hairetsu.stEnterLine)
        usedList.Clear()
        ' Window detection: a line of lt 1 longer than 149 looks for two partners of equal length
        ' within 0.1, with lt 1, the same lc and the same Scale, accepted by JdgParallel, and
        ' within MaxWallWdth + 0.1 of line i's start as LineSegDst measures it.
        For i = 0 To lastNo
            ' Both arrays are recreated for every i, so partner slots never carry over from one
            ' candidate line to the next.
            ReDim dstAry(1)
            ReDim idxAry(1)
            If usedList.Contains(i) = False Then
                x1 = Hairetsu.stEnterLine(i).Line.StPoint.ptX
                y1 = Hairetsu.stEnterLine(i).Line.StPoint.ptY
                x2 = Hairetsu.stEnterLine(i).Line.EnPoint.ptX
                y2 = Hairetsu.stEnterLine(i).Line.EnPoint.ptY
                lt1 = Hairetsu.stEnterLine(i).lt     '線種
                lc1 = Hairetsu.stEnterLine(i).lc     '色
                scale1 = Hairetsu.stEnterLine(i).Scale
                len1 = Math.Sqrt((x1 - x2) ^ 2 + (y1 - y2) ^ 2)
                If lt1 = 1 And len1 > 149 Then
                    num = 0
                    For j = 0 To lastNo
                        If i <> j Then
                            x3 = Hairetsu.stEnterLine(j).Line.StPoint.ptX
                            y3 = Hairetsu.stEnterLine(j).Line.StPoint.ptY
                            x4 = Hairetsu.stEnterLine(j).Line.EnPoint.ptX
                            y4 = Hairetsu.stEnterLine(j).Line.EnPoint.ptY
                            lt2 = Hairetsu.stEnterLine(j).lt
                            lc2 = Hairetsu.stEnterLine(j).lc     '色
                            scale2 = Hairetsu.stEnterLine(j).Scale
                            len2 = Math.Sqrt((x3 - x4) ^ 2 + (y3 - y4) ^ 2)
                            If lt2 = 1 And lc2 = lc1 And scale1 = scale2 Then
                                If Math.Abs(len1 - len2) < 0.1 Then
                                    If Hairetsu.MyCal.JdgParallel(x1, y1, x2, y2, x3, y3, x4, y4) = True Then
                                        ' NormalPntToSegLineC is called twice with the same
                                        ' arguments, once for each coordinate; the resulting point
                                        ' must pass JdgLineSegPoint against the partner before its
                                        ' distance is taken.
                                        x5 = Hairetsu.MyCal.NormalPntToSegLineC(x1, y1, x3, y3, x4, y4).ptX
                                        y5 = Hairetsu.MyCal.NormalPntToSegLineC(x1, y1, x3, y3, x4, y4).ptY
                                        If Hairetsu.MyCal.JdgLineSegPoint(x5, y5, x3, y3, x4, y4) = True Then
                                            ' The distance is stored before the width test. When
                                            ' the test fails, num does not advance and the next
                                            ' candidate overwrites the same slot.
                                            dstAry(num) = Hairetsu.MyCal.LineSegDst(x1, y1, x3, y3, x4, y4)
                                            If dstAry(num) < MaxWallWdth + 0.1 Then
                                                idxAry(num) = j
                                                num = num + 1
                                                ' Only the first two qualifying partners in index
                                                ' order are kept; later ones are never looked at,
                                                ' even if they lie closer.
                                                If num > 1 Then Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' Exactly two partners are needed. With one partner or none, the flags and
                    ' usedList are left as they were and line i is treated as an ordinary line.
                    If num = 2 Then
                        ' And binds tighter than Or here, so the triple is accepted when the two
                        ' distances are equal within 0.1 and the first is under half of
                        ' MaxWallWdth plus 0.1, or when either distance is twice the other within
                        ' 0.1. Example: distances 50 and 100 pass by the doubling test, and 60 and
                        ' 60 pass when MaxWallWdth is 150, since 60 is under 75.1.
                        If (Math.Abs(dstAry(0) - dstAry(1)) < 0.1) And (dstAry(0) < (MaxWallWdth / 2.0! + 0.1)) Or _
                            (Math.Abs(dstAry(0) * 2 - dstAry(1)) < 0.1) Or (Math.Abs(dstAry(0) - dstAry(1) * 2) < 0.1) Then
                            ' All three lines are flagged and put in usedList, so none of them
                            ' starts another search, though they can still be found as partners by
                            ' a later line. MadoFlag is only ever set to True here, so a line
                            ' keeps any True it already carried.
                            Hairetsu.stEnterLine(i).MadoFlag = True
                            Hairetsu.stEnterLine(idxAry(0)).MadoFlag = True
                            Hairetsu.stEnterLine(idxAry(1)).MadoFlag = True
                            usedList.Add(i)
                            usedList.Add(idxAry(0))
                            usedList.Add(idxAry(1))
                        End If
                    End If
                End If
            End If
        Next
        '窓設定（終了）************************************
        usedList.Clear()

        '開始***************************************
        passNo = 0
        ' Merge stage. Each pass joins every eligible line with at most one later line and writes
        ' the results into stEnterLineCnct. Passes repeat until one makes no join, and every pass
        ' after the first reads the previous pass's output instead of stEnterLine.
        loopFlg = 1      '終了フラグ、終了の場合 = 0
        Do While (loopFlg = 1)
            num = 0
            loopFlg = 0
            ' The bound is taken again on every pass because the pass before has shrunk
            ' stEnterLineCnct to the entries it wrote.
            If passNo = 0 Then
                lastNo = UBound(Hairetsu.stEnterLine)
            Else
                lastNo = UBound(Hairetsu.stEnterLineCnct)
            End If

            For i = 0 To lastNo
                ' A line already joined into an earlier line during this pass is skipped, and
                ' loopFlg is set so that another pass runs over the new output.
                If usedList.Contains(i) = False Then
                    curNo = 0
                    If passNo = 0 Then
                        x1 = Hairetsu.stEnterLine(i).Line.StPoint.ptX
                        y1 = Hairetsu.stEnterLine(i).Line.StPoint.ptY
                        x2 = Hairetsu.stEnterLine(i).Line.EnPoint.ptX
                        y2 = Hairetsu.stEnterLine(i).Line.EnPoint.ptY
                        lt1 = Hairetsu.stEnterLine(i).lt
                        lc1 = Hairetsu.stEnterLine(i).lc
                        ' CInt of a Boolean gives -1 for True and 0 for False, so curNo is 0
                        ' exactly when line i is not a branch.
                        curNo = CInt(Hairetsu.stEnterLine(i).YFlg)
                        scale1 = Hairetsu.stEnterLine(i).Scale
                        madoFlg = Hairetsu.stEnterLine(i).MadoFlag
                    Else
                        ' Later passes read and write stEnterLineCnct in place. This is consistent
                        ' because num, the write index, never exceeds i: each i is either skipped
                        ' or writes exactly one entry, so no entry is overwritten before it has
                        ' been read.
                        x1 = Hairetsu.stEnterLineCnct(i).Line.StPoint.ptX
                        y1 = Hairetsu.stEnterLineCnct(i).Line.StPoint.ptY
                        x2 = Hairetsu.stEnterLineCnct(i).Line.EnPoint.ptX
                        y2 = Hairetsu.stEnterLineCnct(i).Line.EnPoint.ptY
                        lc1 = Hairetsu.stEnterLineCnct(i).lc
                        curNo = CInt(Hairetsu.stEnterLineCnct(i).YFlg)
                        scale1 = Hairetsu.stEnterLineCnct(i).Scale
                        madoFlg = Hairetsu.stEnterLineCnct(i).MadoFlag
                    End If

                    ' In the first pass only lines with lt 1 and lc equal to lcNum take part,
                    ' unless ClrFree is set. Lines failing this test are neither joined nor
                    ' copied, so they are dropped from stEnterLineCnct altogether.
                    If (lt1 = 1 And lc1 = lcNum) Or Hairetsu.ClrFree = True Or passNo > 0 Then
                        fndFlg = 0

                        For j = 0 To lastNo
                            ' Branch lines never start a join, and only partners with a higher
                            ' index are tried, so each pair is looked at once per pass.
                            If (curNo = 0 And i < j) Then

                                If passNo = 0 Then
                                    x3 = Hairetsu.stEnterLine(j).Line.StPoint.ptX
                                    y3 = Hairetsu.stEnterLine(j).Line.StPoint.ptY
                                    x4 = Hairetsu.stEnterLine(j).Line.EnPoint.ptX
                                    y4 = Hairetsu.stEnterLine(j).Line.EnPoint.ptY
                                    lt2 = Hairetsu.stEnterLine(j).lt
                                    lc2 = Hairetsu.stEnterLine(j).lc
                                    ' curNo2 holds j's branch flag. The merge test below needs it
                                    ' to be 0 as well.
                                    curNo2 = CInt(Hairetsu.stEnterLine(j).YFlg)
                                Else
                                    x3 = Hairetsu.stEnterLineCnct(j).Line.StPoint.ptX
                                    y3 = Hairetsu.stEnterLineCnct(j).Line.StPoint.ptY
                                    x4 = Hairetsu.stEnterLineCnct(j).Line.EnPoint.ptX
                                    y4 = Hairetsu.stEnterLineCnct(j).Line.EnPoint.ptY
                                    curNo2 = CInt(Hairetsu.stEnterLineCnct(j).YFlg)
                                End If

                                ' Two lines whose endpoints match in either direction within 0.01
                                ' are left alone here: neither is joined into the other, so both
                                ' reach the output as separate entries.
                                If (System.Math.Abs(x3 - x1) < 0.01 And System.Math.Abs(y3 - y1) < 0.01 And _
                                    System.Math.Abs(x4 - x2) < 0.01 And System.Math.Abs(y4 - y2) < 0.01 Or System.Math.Abs(x4 - x1) < 0.01 And _
                                System.Math.Abs(y4 - y1) < 0.01 And System.Math.Abs(x3 - x2) < 0.01 And _
                                System.Math.Abs(y3 - y2) < 0.01) Then
                                Else
                                    ' A partner must itself be a non-branch and meet the same lt
                                    ' and lc rule as line i. Every entry written into
                                    ' stEnterLineCnct has YFlg False, so from the second pass on
                                    ' the branch test no longer holds any line back.
                                    If (curNo2 = 0 And ((lt2 = 1 And lc2 = lcNum) Or Hairetsu.ClrFree = True Or passNo > 0)) Then
                                        If Hairetsu.MyCal.JdgLineIncruding(x1, y1, x2, y2, x3, y3, x4, y4) = True Then
                                            ' The joined line spans the two endpoints that lie
                                            ' farthest apart among the four. lenAry holds
                                            ' start1-end1, start1-start2, start1-end2,
                                            ' end1-start2, end1-end2 and start2-end2, and the
                                            ' strict test picks the first largest. Example:
                                            ' (0,0)-(100,0) with (100,0)-(250,0) gives 100, 100,
                                            ' 250, 0, 150 and 150, so maxNo is 2 and the result is
                                            ' (0,0)-(250,0).
                                            lenAry(0) = Math.Sqrt((x1 - x2) ^ 2 + (y1 - y2) ^ 2)
                                            lenAry(1) = Math.Sqrt((x1 - x3) ^ 2 + (y1 - y3) ^ 2)
                                            lenAry(2) = Math.Sqrt((x1 - x4) ^ 2 + (y1 - y4) ^ 2)
                                            lenAry(3) = Math.Sqrt((x2 - x3) ^ 2 + (y2 - y3) ^ 2)
                                            lenAry(4) = Math.Sqrt((x2 - x4) ^ 2 + (y2 - y4) ^ 2)
                                            lenAry(5) = Math.Sqrt((x3 - x4) ^ 2 + (y3 - y4) ^ 2)
                                            maxLen = 0
                                            For k = 0 To 5
                                                If lenAry(k) > maxLen Then
                                                    maxLen = lenAry(k)
                                                    maxNo = k
                                                End If
                                            Next
                                            ' Each case writes the chosen endpoint pair with line
                                            ' i's lc, Scale and MadoFlag, sets lt to 1 and clears
                                            ' YFlg, then records j in usedList and leaves the j
                                            ' loop, so a line takes part in at most one join per
                                            ' pass.
                                            If maxNo = 0 Then
                                                Hairetsu.stEnterLineCnct(num).Line.StPoint.ptX = x1
                                                Hairetsu.stEnterLineCnct(num).Line.StPoint.ptY = y1
                                                Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptX = x2
                                                Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptY = y2
                                                Hairetsu.stEnterLineCnct(num).lt = 1
                                                Hairetsu.stEnterLineCnct(num).lc = lc1
                                                Hairetsu.stEnterLineCnct(num).Scale = scale1
                                                Hairetsu.stEnterLineCnct(num).YFlg = False
                                                Hairetsu.stEnterLineCnct(num).MadoFlag = madoFlg
                                                num = num + 1
                                                fndFlg = 1
                                                usedList.Add(j)
                                                Exit For
                                            ElseIf maxNo = 1 Then
                                                Hairetsu.stEnterLineCnct(num).Line.StPoint.ptX = x1
                                                Hairetsu.stEnterLineCnct(num).Line.StPoint.ptY = y1
                                                Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptX = x3
                                                Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptY = y3
                                                Hairetsu.stEnterLineCnct(num).lt = 1
                                                Hairetsu.stEnterLineCnct(num).lc = lc1
                                                Hairetsu.stEnterLineCnct(num).Scale = scale1
                                                Hairetsu.stEnterLineCnct(num).YFlg = False
                                                Hairetsu.stEnterLineCnct(num).MadoFlag = madoFlg
                                                num = num + 1
                                                fndFlg = 1
                                                usedList.Add(j)
                                                Exit For
                                            ElseIf maxNo = 2 Then
                                                Hairetsu.stEnterLineCnct(num).Line.StPoint.ptX = x1
                                                Hairetsu.stEnterLineCnct(num).Line.StPoint.ptY = y1
                                                Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptX = x4
                                                Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptY = y4
                                                Hairetsu.stEnterLineCnct(num).lt = 1
                                                Hairetsu.stEnterLineCnct(num).lc = lc1
                                                Hairetsu.stEnterLineCnct(num).Scale = scale1
                                                Hairetsu.stEnterLineCnct(num).YFlg = False
                                                Hairetsu.stEnterLineCnct(num).MadoFlag = madoFlg
                                                num = num + 1
                                                fndFlg = 1
                                                usedList.Add(j)
                                                Exit For
                                            ElseIf maxNo = 3 Then
                                                Hairetsu.stEnterLineCnct(num).Line.StPoint.ptX = x2
                                                Hairetsu.stEnterLineCnct(num).Line.StPoint.ptY = y2
                                                Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptX = x3
                                                Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptY = y3
                                                Hairetsu.stEnterLineCnct(num).lt = 1
                                                Hairetsu.stEnterLineCnct(num).lc = lc1
                                                Hairetsu.stEnterLineCnct(num).Scale = scale1
                                                Hairetsu.stEnterLineCnct(num).YFlg = False
                                                Hairetsu.stEnterLineCnct(num).MadoFlag = madoFlg
                                                num = num + 1
                                                fndFlg = 1
                                                usedList.Add(j)
                                                Exit For
                                            ElseIf maxNo = 4 Then
                                                Hairetsu.stEnterLineCnct(num).Line.StPoint.ptX = x2
                                                Hairetsu.stEnterLineCnct(num).Line.StPoint.ptY = y2
                                                Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptX = x4
                                                Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptY = y4
                                                Hairetsu.stEnterLineCnct(num).lt = 1
                                                Hairetsu.stEnterLineCnct(num).lc = lc1
                                                Hairetsu.stEnterLineCnct(num).Scale = scale1
                                                Hairetsu.stEnterLineCnct(num).YFlg = False
                                                Hairetsu.stEnterLineCnct(num).MadoFlag = madoFlg
                                                num = num + 1
                                                fndFlg = 1
                                                usedList.Add(j)
                                                Exit For
                                            ElseIf maxNo = 5 Then
                                                Hairetsu.stEnterLineCnct(num).Line.StPoint.ptX = x3
                                                Hairetsu.stEnterLineCnct(num).Line.StPoint.ptY = y3
                                                Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptX = x4
                                                Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptY = y4
                                                Hairetsu.stEnterLineCnct(num).lt = 1
                                                Hairetsu.stEnterLineCnct(num).lc = lc1
                                                Hairetsu.stEnterLineCnct(num).Scale = scale1
                                                Hairetsu.stEnterLineCnct(num).YFlg = False
                                                Hairetsu.stEnterLineCnct(num).MadoFlag = madoFlg
                                                num = num + 1
                                                fndFlg = 1
                                                usedList.Add(j)
                                                Exit For
                                            End If
                                        End If

                                        ' Second chance for pairs that JdgLineIncruding rejects:
                                        ' when JdgLineHolizon accepts them, they are joined only
                                        ' if some endpoint of one lies closer than MinWallWdth to
                                        ' some endpoint of the other.
                                        If fndFlg = 0 And Hairetsu.JdgLineHolizon(x1, y1, x2, y2, x3, y3, x4, y4) = True Then
                                            lenAry(0) = Math.Sqrt((x1 - x2) ^ 2 + (y1 - y2) ^ 2)
                                            lenAry(1) = Math.Sqrt((x1 - x3) ^ 2 + (y1 - y3) ^ 2)
                                            lenAry(2) = Math.Sqrt((x1 - x4) ^ 2 + (y1 - y4) ^ 2)
                                            lenAry(3) = Math.Sqrt((x2 - x3) ^ 2 + (y2 - y3) ^ 2)
                                            lenAry(4) = Math.Sqrt((x2 - x4) ^ 2 + (y2 - y4) ^ 2)
                                            lenAry(5) = Math.Sqrt((x3 - x4) ^ 2 + (y3 - y4) ^ 2)
                                            maxLen = 0
                                            For k = 0 To 5
                                                If lenAry(k) > maxLen Then
                                                    maxLen = lenAry(k)
                                                    maxNo = k
                                                End If
                                            Next

                                            ' minDst looks only at lenAry(1) to lenAry(4), the
                                            ' four cross distances between an end of line i and an
                                            ' end of line j. Example: (0,0)-(100,0) and
                                            ' (105,0)-(200,0) have a gap of 5, so with MinWallWdth
                                            ' 10 they are joined into (0,0)-(200,0).
                                            minDst = 1000000.0
                                            For k = 1 To 4
                                                If lenAry(k) < minDst Then
                                                    minDst = lenAry(k)
                                                End If
                                            Next

                                            If minDst < MinWallWdth Then

                                                If maxNo = 0 Then
                                                    Hairetsu.stEnterLineCnct(num).Line.StPoint.ptX = x1
                                                    Hairetsu.stEnterLineCnct(num).Line.StPoint.ptY = y1
                                                    Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptX = x2
                                                    Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptY = y2
                                                    Hairetsu.stEnterLineCnct(num).lt = 1
                                                    Hairetsu.stEnterLineCnct(num).lc = lc1
                                                    Hairetsu.stEnterLineCnct(num).Scale = scale1
                                                    Hairetsu.stEnterLineCnct(num).YFlg = False
                                                    Hairetsu.stEnterLineCnct(num).MadoFlag = madoFlg
                                                    num = num + 1
                                                    fndFlg = 1
                                                    usedList.Add(j)
                                                    Exit For
                                                ElseIf maxNo = 1 Then
                                                    Hairetsu.stEnterLineCnct(num).Line.StPoint.ptX = x1
                                                    Hairetsu.stEnterLineCnct(num).Line.StPoint.ptY = y1
                                                    Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptX = x3
                                                    Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptY = y3
                                                    Hairetsu.stEnterLineCnct(num).lt = 1
                                                    Hairetsu.stEnterLineCnct(num).lc = lc1
                                                    Hairetsu.stEnterLineCnct(num).Scale = scale1
                                                    Hairetsu.stEnterLineCnct(num).YFlg = False
                                                    Hairetsu.stEnterLineCnct(num).MadoFlag = madoFlg
                                                    num = num + 1
                                                    fndFlg = 1
                                                    usedList.Add(j)
                                                    Exit For
                                                ElseIf maxNo = 2 Then
                                                    Hairetsu.stEnterLineCnct(num).Line.StPoint.ptX = x1
                                                    Hairetsu.stEnterLineCnct(num).Line.StPoint.ptY = y1
                                                    Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptX = x4
                                                    Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptY = y4
                                                    Hairetsu.stEnterLineCnct(num).lt = 1
                                                    Hairetsu.stEnterLineCnct(num).lc = lc1
                                                    Hairetsu.stEnterLineCnct(num).Scale = scale1
                                                    Hairetsu.stEnterLineCnct(num).YFlg = False
                                                    Hairetsu.stEnterLineCnct(num).MadoFlag = madoFlg
                                                    num = num + 1
                                                    fndFlg = 1
                                                    usedList.Add(j)
                                                    Exit For
                                                ElseIf maxNo = 3 Then
                                                    Hairetsu.stEnterLineCnct(num).Line.StPoint.ptX = x2
                                                    Hairetsu.stEnterLineCnct(num).Line.StPoint.ptY = y2
                                                    Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptX = x3
                                                    Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptY = y3
                                                    Hairetsu.stEnterLineCnct(num).lt = 1
                                                    Hairetsu.stEnterLineCnct(num).lc = lc1
                                                    Hairetsu.stEnterLineCnct(num).Scale = scale1
                                                    Hairetsu.stEnterLineCnct(num).YFlg = False
                                                    Hairetsu.stEnterLineCnct(num).MadoFlag = madoFlg
                                                    num = num + 1
                                                    fndFlg = 1
                                                    usedList.Add(j)
                                                    Exit For
                                                ElseIf maxNo = 4 Then
                                                    Hairetsu.stEnterLineCnct(num).Line.StPoint.ptX = x2
                                                    Hairetsu.stEnterLineCnct(num).Line.StPoint.ptY = y2
                                                    Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptX = x4
                                                    Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptY = y4
                                                    Hairetsu.stEnterLineCnct(num).lt = 1
                                                    Hairetsu.stEnterLineCnct(num).lc = lc1
                                                    Hairetsu.stEnterLineCnct(num).Scale = scale1
                                                    Hairetsu.stEnterLineCnct(num).YFlg = False
                                                    Hairetsu.stEnterLineCnct(num).MadoFlag = madoFlg
                                                    num = num + 1
                                                    fndFlg = 1
                                                    usedList.Add(j)
                                                    Exit For
                                                ElseIf maxNo = 5 Then
                                                    Hairetsu.stEnterLineCnct(num).Line.StPoint.ptX = x3
                                                    Hairetsu.stEnterLineCnct(num).Line.StPoint.ptY = y3
                                                    Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptX = x4
                                                    Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptY = y4
                                                    Hairetsu.stEnterLineCnct(num).lt = 1
                                                    Hairetsu.stEnterLineCnct(num).lc = lc1
                                                    Hairetsu.stEnterLineCnct(num).Scale = scale1
                                                    Hairetsu.stEnterLineCnct(num).YFlg = False
                                                    Hairetsu.stEnterLineCnct(num).MadoFlag = madoFlg
                                                    num = num + 1
                                                    fndFlg = 1
                                                    usedList.Add(j)
                                                    Exit For
                                                End If
                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        Next

                        ' A line with no join is copied through with lt forced to 1 and YFlg
                        ' cleared. A join instead sets loopFlg, so the new output is scanned
                        ' again.
                        If fndFlg = 0 Then
                            Hairetsu.stEnterLineCnct(num).Line.StPoint.ptX = x1
                            Hairetsu.stEnterLineCnct(num).Line.StPoint.ptY = y1
                            Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptX = x2
                            Hairetsu.stEnterLineCnct(num).Line.EnPoint.ptY = y2
                            Hairetsu.stEnterLineCnct(num).lt = 1
                            Hairetsu.stEnterLineCnct(num).lc = lc1
                            Hairetsu.stEnterLineCnct(num).Scale = scale1
                            Hairetsu.stEnterLineCnct(num).YFlg = False
                            Hairetsu.stEnterLineCnct(num).MadoFlag = madoFlg
                            num = num + 1
                        ElseIf fndFlg = 1 Then
                            loopFlg = 1
                        End If

                    End If
                Else
                    loopFlg = 1
                End If
            Next

            ' The array is trimmed to the entries written in this pass. With no eligible lines num
            ' is 0 and the array becomes empty, which ends the loop because nothing set loopFlg.
            ReDim Preserve Hairetsu.stEnterLineCnct(num - 1)
            usedList.Clear()
            passNo = passNo + 1
        Loop
        '終了************************************

        usedList.Clear()
        ' MainScale takes scale1 from the last line read in the final merge pass, a single value
        ' even when lines of different Scale were entered.
        MainScale = scale1
        ' End state of each merged line: StFlg and EnFlg are 1 when that end is free and 2 when it
        ' lies within 0.1, on both axes, of an endpoint of another merged line. The pairing stage
        ' uses them to choose width limits and how to close wall ends.
        lastNo = UBound(Hairetsu.stEnterLineCnct)
        For i = 0 To lastNo
            x1 = Hairetsu.stEnterLineCnct(i).Line.StPoint.ptX
            y1 = Hairetsu.stEnterLineCnct(i).Line.StPoint.ptY
            x2 = Hairetsu.stEnterLineCnct(i).Line.EnPoint.ptX
            y2 = Hairetsu.stEnterLineCnct(i).Line.EnPoint.ptY
            Hairetsu.stEnterLineCnct(i).StFlg = 1
            Hairetsu.stEnterLineCnct(i).EnFlg = 1
            For j = 0 To lastNo
                If j <> i Then
                    x3 = Hairetsu.stEnterLineCnct(j).Line.StPoint.ptX
                    y3 = Hairetsu.stEnterLineCnct(j).Line.StPoint.ptY
                    x4 = Hairetsu.stEnterLineCnct(j).Line.EnPoint.ptX
                    y4 = Hairetsu.stEnterLineCnct(j).Line.EnPoint.ptY
                    If (System.Math.Abs(x1 - x3) < 0.1 And System.Math.Abs(y1 - y3) < 0.1) Or _
                        (System.Math.Abs(x1 - x4) < 0.1 And System.Math.Abs(y1 - y4) < 0.1) Then
                        Hairetsu.stEnterLineCnct(i).StFlg = 2
                    End If
                    If (System.Math.Abs(x2 - x3) < 0.1 And System.Math.Abs(y2 - y3) < 0.1) Or _
                        (System.Math.Abs(x2 - x4) < 0.1 And System.Math.Abs(y2 - y4) < 0.1) Then
                        Hairetsu.stEnterLineCnct(i).EnFlg = 2
                    End If
                    ' Once both ends touch, no further line can change either flag, so the search
                    ' for line i stops early.
                    If Hairetsu.stEnterLineCnct(i).StFlg = 2 And Hairetsu.stEnterLineCnct(i).EnFlg = 2 Then Exit For
                End If
            Next
        Next

        ' Room for 101 nested-region records, indexed by irkNo. It is trimmed to the used count
        ' at the end.
        ReDim Hairetsu.stIrekoRange(100)

        ' KabeYuka False skips wall pairing. Outlines are then traced straight from the raw
        ' entered lines in the Else branch below.
        If KabeYuka = True Then

            ' Capacity for walls and side/edge lines grows with the square of the merged count.
            ' With lastNo 0 the Else branch gives one slot, and no pair can form because j must
            ' differ from i. There are at most lastNo walls of up to four side/edge lines each.
            If lastNo = -1 Then
                ' lastNo -1 means nothing survived the merge stage; both arrays start empty and
                ' the pairing loop below does not run.
                ReDim Hairetsu.stWall(-1)
                ReDim Hairetsu.stPreLine(-1)
            ElseIf lastNo = 1 Then
                ReDim Hairetsu.stWall(3)
                ReDim Hairetsu.stPreLine(3)
            ElseIf lastNo = 2 Then
                ReDim Hairetsu.stWall(5)
                ReDim Hairetsu.stPreLine(7)
            Else
                ' Example: with lastNo 3, stWall gets bound 9 and stPreLine gets bound 12, the
                ' larger of 9 and 12.
                ReDim Hairetsu.stWall(lastNo * lastNo)
                ReDim Hairetsu.stPreLine(Math.Max(lastNo * lastNo, lastNo * 4))
            End If

            ' ratio sets how far an end edge's length may stray from the wall width. A looser
            ' angle tolerance gives a looser ratio. Example: CrtAng 4 gives 1.0, so with dst 100
            ' an edge from 1 to 199 passes; CrtAng 1.5 gives 0.3, so 71 to 129.
            If CrtAng > 5 Then
                ratio = 1.5
            ElseIf CrtAng > 3 Then
                ratio = 1!
            ElseIf CrtAng > 2 Then
                ratio = 0.6!
            ElseIf CrtAng > 1 Then
                ratio = 0.3!
            Else
                ratio = 0.2!
            End If
            ' num counts walls written to stWall and preNum counts lines written to stPreLine;
            ' each wall adds its two side lines and up to two edge lines.
            num = 0
            preNum = 0
            ' Wall pairing: each merged line that is neither already used as a partner nor flagged
            ' as a window looks for its nearest partner, and the pair becomes one wall.
            For i = 0 To lastNo
                If usedList.Contains(i) = False Then
                    ' Window lines are kept out of walls on both sides: here as line i, and
                    ' through the MadoFlag test on j as partners.
                    If Hairetsu.stEnterLineCnct(i).MadoFlag = False Then
                        x1 = Hairetsu.stEnterLineCnct(i).Line.StPoint.ptX
                        y1 = Hairetsu.stEnterLineCnct(i).Line.StPoint.ptY
                        x2 = Hairetsu.stEnterLineCnct(i).Line.EnPoint.ptX
                        y2 = Hairetsu.stEnterLineCnct(i).Line.EnPoint.ptY
                        stFlg = Hairetsu.stEnterLineCnct(i).StFlg
                        enFlg = Hairetsu.stEnterLineCnct(i).EnFlg
                        scaleA = Hairetsu.stEnterLineCnct(i).Scale
                        ltA = Hairetsu.stEnterLineCnct(i).lt
                        minDst = 1000000.0
                        nearNo = -1

                        For j = 0 To lastNo
                            If i <> j Then

                                scaleB = Hairetsu.stEnterLineCnct(j).Scale
                                ltB = Hairetsu.stEnterLineCnct(j).lt
                                x3 = Hairetsu.stEnterLineCnct(j).Line.StPoint.ptX
                                y3 = Hairetsu.stEnterLineCnct(j).Line.StPoint.ptY
                                x4 = Hairetsu.stEnterLineCnct(j).Line.EnPoint.ptX
                                y4 = Hairetsu.stEnterLineCnct(j).Line.EnPoint.ptY
                                ' The angle between the two lines is folded into the range 0 to 90
                                ' degrees, so the CrtAng test ignores direction. Example: 175
                                ' becomes 5, and 200 becomes 160 and then 20.
                                angle = Hairetsu.MyCal.RadToDeg(Math.Abs(Hairetsu.MyCal.SegAngle(x1, y1, x2, y2, x3, y3, x4, y4)))
                                If angle > 180 Then angle = 360! - angle '20170222 追加
                                If angle > 90 Then angle = 180! - angle '20170222 追加

                                ' Partners need the same Scale as line i, and both lines need lt
                                ' 1.
                                If scaleA = scaleB Then
                                    If ltA = 1 And ltB = 1 Then
                                        If Hairetsu.MyCal.JdgParallelL(x1, y1, x2, y2, x3, y3, x4, y4) = True Or angle < CrtAng Then
                                            If Hairetsu.stEnterLineCnct(j).MadoFlag = False Then
                                                ' LineSegDst is given only line i's start point and
                                                ' segment j, so line i's end point does not enter
                                                ' the width.
                                                dst = Hairetsu.MyCal.LineSegDst(x1, y1, x3, y3, x4, y4)

                                                ' The width must be at least MinWallWdth. Its upper
                                                ' limit depends on j's ends: MaxWallWdth when j has
                                                ' a free end, MaxClmnWdth when j has a touching end,
                                                ' so a j with one of each passes under either limit.
                                                ' The 0.0001 margins keep a width exactly at a limit
                                                ' from failing through rounding.
                                                If dst >= (MinWallWdth - 0.0001) Then
                                                    If ((Hairetsu.stEnterLineCnct(j).StFlg = 1 Or Hairetsu.stEnterLineCnct(j).EnFlg = 1) And dst <= (MaxWallWdth + 0.0001)) Or
                                                        ((Hairetsu.stEnterLineCnct(j).StFlg = 2 Or Hairetsu.stEnterLineCnct(j).EnFlg = 2) And dst <= (MaxClmnWdth + 0.0001)) Then

                                                        ' The midpoint of line i is passed to
                                                        ' NormalPntToSegLineC against segment j, and j is
                                                        ' kept only when JdgLineSegPointL accepts the
                                                        ' resulting point. Among the kept partners the
                                                        ' smallest nonzero dst wins, so a zero distance
                                                        ' never forms a wall.
                                                        midX = (x1 + x2) / 2.0#
                                                        midY = (y1 + y2) / 2.0#
                                                        nrmX = Hairetsu.MyCal.NormalPntToSegLineC(midX, midY, x3, y3, x4, y4).ptX
                                                        nrmY = Hairetsu.MyCal.NormalPntToSegLineC(midX, midY, x3, y3, x4, y4).ptY

                                                        If Hairetsu.MyCal.JdgLineSegPointL(nrmX, nrmY, x3, y3, x4, y4) = True Then
                                                            If dst <> 0.0# And dst < minDst Then
                                                                minDst = dst
                                                                nearNo = j
                                                            End If
                                                        End If
                                                    End If
                                                End If

                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next

                        ' When no partner passes the midpoint test, the search is repeated with a
                        ' looser rule: the result for either end of line i is enough. This admits
                        ' partners that overlap only part of line i.
                        If minDst = 1000000.0 Then

                            nearNo = -1
                            For j = 0 To lastNo
                                If i <> j Then
                                    scaleB = Hairetsu.stEnterLineCnct(j).Scale
                                    ltB = Hairetsu.stEnterLineCnct(j).lt
                                    x3 = Hairetsu.stEnterLineCnct(j).Line.StPoint.ptX
                                    y3 = Hairetsu.stEnterLineCnct(j).Line.StPoint.ptY
                                    x4 = Hairetsu.stEnterLineCnct(j).Line.EnPoint.ptX
                                    y4 = Hairetsu.stEnterLineCnct(j).Line.EnPoint.ptY
                                    angle = Hairetsu.MyCal.RadToDeg(Math.Abs(Hairetsu.MyCal.SegAngle(x1, y1, x2, y2, x3, y3, x4, y4)))
                                    If angle > 180 Then angle = 360! - angle '20170222 追加
                                    If angle > 90 Then angle = 180! - angle '20170222 追加

                                    If scaleA = scaleB Then

                                        If ltA = 1 And ltB = 1 Then
                                            If Hairetsu.MyCal.JdgParallelL(x1, y1, x2, y2, x3, y3, x4, y4) = True Or angle < CrtAng Then
                                                If Hairetsu.stEnterLineCnct(j).MadoFlag = False Then

                                                    dst = Hairetsu.MyCal.LineSegDst(x1, y1, x3, y3, x4, y4)

                                                    If dst >= (MinWallWdth - 0.0001) Then
                                                        If ((Hairetsu.stEnterLineCnct(j).StFlg = 1 Or Hairetsu.stEnterLineCnct(j).EnFlg = 1) And dst <= (MaxWallWdth + 0.0001)) Or
                                                            ((Hairetsu.stEnterLineCnct(j).StFlg = 2 Or Hairetsu.stEnterLineCnct(j).EnFlg = 2) And dst <= (MaxClmnWdth + 0.0001)) Then
                                                            midX = (x1 + x2) / 2.0#
                                                            midY = (y1 + y2) / 2.0#
                                                            nrmX1 = Hairetsu.MyCal.NormalPntToSegLineC(x1, y1, x3, y3, x4, y4).ptX
                                                            nrmY1 = Hairetsu.MyCal.NormalPntToSegLineC(x1, y1, x3, y3, x4, y4).ptY
                                                            nrmX2 = Hairetsu.MyCal.NormalPntToSegLineC(x2, y2, x3, y3, x4, y4).ptX
                                                            nrmY2 = Hairetsu.MyCal.NormalPntToSegLineC(x2, y2, x3, y3, x4, y4).ptY

                                                            If Hairetsu.MyCal.JdgLineSegPointL(nrmX1, nrmY1, x3, y3, x4, y4) = True Or _
                                                                Hairetsu.MyCal.JdgLineSegPointL(nrmX2, nrmY2, x3, y3, x4, y4) = True Then
                                                                If dst <> 0.0# And dst < minDst Then
                                                                    minDst = dst
                                                                    nearNo = j
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                        End If


                        ' A partner was found. It goes into usedList so that it does not start a
                        ' wall of its own.
                        If minDst < 1000000.0 Then
                            j = nearNo
                            usedList.Add(j)
                            x3 = Hairetsu.stEnterLineCnct(j).Line.StPoint.ptX
                            y3 = Hairetsu.stEnterLineCnct(j).Line.StPoint.ptY
                            x4 = Hairetsu.stEnterLineCnct(j).Line.EnPoint.ptX
                            y4 = Hairetsu.stEnterLineCnct(j).Line.EnPoint.ptY
                            ' dst is recomputed because the search loop left in it the value for
                            ' the last j tried, not for the chosen partner.
                            dst = Hairetsu.MyCal.LineSegDst(x1, y1, x3, y3, x4, y4)

                            ' stWall entries are filled only when bWallMake is True, but num
                            ' advances for every pair, so stWall is sized and trimmed the same
                            ' either way.
                            If bWallMake = True Then
                                Hairetsu.stWall(num).Scale = scaleA
                                Hairetsu.stWall(num).Width = dst
                                Hairetsu.stWall(num).Line1.StPoint.ptX = x1
                                Hairetsu.stWall(num).Line1.StPoint.ptY = y1
                                Hairetsu.stWall(num).Line1.EnPoint.ptX = x2
                                Hairetsu.stWall(num).Line1.EnPoint.ptY = y2
                                Hairetsu.stWall(num).Line2.StPoint.ptX = x3
                                Hairetsu.stWall(num).Line2.StPoint.ptY = y3
                                Hairetsu.stWall(num).Line2.EnPoint.ptX = x4
                                Hairetsu.stWall(num).Line2.EnPoint.ptY = y4
                            End If

                            ' Both side lines always go into stPreLine, so the outline walk later
                            ' sees them whether or not bWallMake is set.
                            Hairetsu.stPreLine(preNum).StPoint.ptX = x1
                            Hairetsu.stPreLine(preNum).StPoint.ptY = y1
                            Hairetsu.stPreLine(preNum).EnPoint.ptX = x2
                            Hairetsu.stPreLine(preNum).EnPoint.ptY = y2
                            preNum = preNum + 1
                            Hairetsu.stPreLine(preNum).StPoint.ptX = x3
                            Hairetsu.stPreLine(preNum).StPoint.ptY = y3
                            Hairetsu.stPreLine(preNum).EnPoint.ptX = x4
                            Hairetsu.stPreLine(preNum).EnPoint.ptY = y4
                            preNum = preNum + 1

                            ' Start edge: when line i's start is free, the wall end is closed by a
                            ' new edge from i's start to the nearer end of j, but only if the
                            ' edge's length is within dst times ratio of the wall width. Example:
                            ' dst 100 and ratio 0.6, with i starting at (0,0) and j running
                            ' (0,100)-(500,100): len1 is 100, len2 is about 510, and the
                            ' difference from dst is 0, under 60, so the edge is (0,0)-(0,100).
                            If stFlg = 1 And dst <= (MaxWallWdth + 0.01) Then
                                len1 = Math.Sqrt((x1 - x3) ^ 2 + (y1 - y3) ^ 2)
                                len2 = Math.Sqrt((x1 - x4) ^ 2 + (y1 - y4) ^ 2)
                                If len1 < len2 And Math.Abs(len1 - dst) < dst * ratio Then

                                    If bWallMake = True Then
                                        Hairetsu.stWall(num).StEdge = 2
                                        Hairetsu.stWall(num).StEdgeLine.StPoint.ptX = x1
                                        Hairetsu.stWall(num).StEdgeLine.StPoint.ptY = y1
                                        Hairetsu.stWall(num).StEdgeLine.EnPoint.ptX = x3
                                        Hairetsu.stWall(num).StEdgeLine.EnPoint.ptY = y3
                                    End If

                                    Hairetsu.stPreLine(preNum).StPoint.ptX = x1
                                    Hairetsu.stPreLine(preNum).StPoint.ptY = y1
                                    Hairetsu.stPreLine(preNum).EnPoint.ptX = x3
                                    Hairetsu.stPreLine(preNum).EnPoint.ptY = y3
                                    usedList.Add(j)
                                    preNum = preNum + 1
                                ElseIf len1 > len2 And Math.Abs(len2 - dst) < dst * ratio Then

                                    ' Here j's end is nearer to line i's start, so j runs opposite
                                    ' to line i; Line2 is stored reversed, from x4 to x3, so it
                                    ' starts beside Line1's start.
                                    If bWallMake = True Then
                                        Hairetsu.stWall(num).StEdge = 2
                                        Hairetsu.stWall(num).StEdgeLine.StPoint.ptX = x1
                                        Hairetsu.stWall(num).StEdgeLine.StPoint.ptY = y1
                                        Hairetsu.stWall(num).StEdgeLine.EnPoint.ptX = x4
                                        Hairetsu.stWall(num).StEdgeLine.EnPoint.ptY = y4
                                        Hairetsu.stWall(num).Line2.StPoint.ptX = x4
                                        Hairetsu.stWall(num).Line2.StPoint.ptY = y4
                                        Hairetsu.stWall(num).Line2.EnPoint.ptX = x3
                                        Hairetsu.stWall(num).Line2.EnPoint.ptY = y3
                                    End If

                                    Hairetsu.stPreLine(preNum).StPoint.ptX = x1
                                    Hairetsu.stPreLine(preNum).StPoint.ptY = y1
                                    Hairetsu.stPreLine(preNum).EnPoint.ptX = x4
                                    Hairetsu.stPreLine(preNum).EnPoint.ptY = y4
                                    usedList.Add(j)
                                    preNum = preNum + 1
                                Else
                                    ' Equal distances, or an edge length too far from the wall
                                    ' width, leave the start open, which StEdge 1 records.
                                    If bWallMake = True Then
                                        Hairetsu.stWall(num).StEdge = 1
                                    End If
                                End If
                            ElseIf stFlg = 2 And dst <= (MaxWallWdth + 0.01) Then

                                ' A touching start is closed by an existing merged line instead:
                                ' some line k other than i and j that joins i's start to the
                                ' nearer end of j within PntDst, in either direction. StEdge is
                                ' not assigned in this branch.
                                len1 = Math.Sqrt((x1 - x3) ^ 2 + (y1 - y3) ^ 2)
                                len2 = Math.Sqrt((x1 - x4) ^ 2 + (y1 - y4) ^ 2)

                                For k = 0 To lastNo

                                    x5 = Hairetsu.stEnterLineCnct(k).Line.StPoint.ptX
                                    y5 = Hairetsu.stEnterLineCnct(k).Line.StPoint.ptY
                                    x6 = Hairetsu.stEnterLineCnct(k).Line.EnPoint.ptX
                                    y6 = Hairetsu.stEnterLineCnct(k).Line.EnPoint.ptY

                                    If i <> k And j <> k Then

                                        If len1 < len2 Then
                                            If (System.Math.Abs(x1 - x5) < PntDst) And (System.Math.Abs(y1 - y5) < PntDst) And _
                                                    (System.Math.Abs(x3 - x6) < PntDst) And (System.Math.Abs(y3 - y6) < PntDst) Then

                                                If bWallMake = True Then
                                                    Hairetsu.stWall(num).StEdgeLine.StPoint.ptX = x5
                                                    Hairetsu.stWall(num).StEdgeLine.StPoint.ptY = y5
                                                    Hairetsu.stWall(num).StEdgeLine.EnPoint.ptX = x6
                                                    Hairetsu.stWall(num).StEdgeLine.EnPoint.ptY = y6
                                                End If

                                                Hairetsu.stPreLine(preNum).StPoint.ptX = x5
                                                Hairetsu.stPreLine(preNum).StPoint.ptY = y5
                                                Hairetsu.stPreLine(preNum).EnPoint.ptX = x6
                                                Hairetsu.stPreLine(preNum).EnPoint.ptY = y6
                                                usedList.Add(j)
                                                preNum = preNum + 1
                                                Exit For
                                            ElseIf (System.Math.Abs(x1 - x6) < PntDst) And (System.Math.Abs(y1 - y6) < PntDst) And _
                                                        (System.Math.Abs(x3 - x5) < PntDst) And (System.Math.Abs(y3 - y5) < PntDst) Then

                                                If bWallMake = True Then
                                                    Hairetsu.stWall(num).StEdgeLine.StPoint.ptX = x5
                                                    Hairetsu.stWall(num).StEdgeLine.StPoint.ptY = y5
                                                    Hairetsu.stWall(num).StEdgeLine.EnPoint.ptX = x6
                                                    Hairetsu.stWall(num).StEdgeLine.EnPoint.ptY = y6
                                                End If

                                                Hairetsu.stPreLine(preNum).StPoint.ptX = x5
                                                Hairetsu.stPreLine(preNum).StPoint.ptY = y5
                                                Hairetsu.stPreLine(preNum).EnPoint.ptX = x6
                                                Hairetsu.stPreLine(preNum).EnPoint.ptY = y6
                                                usedList.Add(j)
                                                preNum = preNum + 1
                                                Exit For
                                            End If
                                        Else
                                            If (System.Math.Abs(x1 - x5) < PntDst) And (System.Math.Abs(y1 - y5) < PntDst) And _
                                                            (System.Math.Abs(x4 - x6) < PntDst) And (System.Math.Abs(y4 - y6) < PntDst) Then

                                                If bWallMake = True Then
                                                    Hairetsu.stWall(num).StEdgeLine.StPoint.ptX = x5
                                                    Hairetsu.stWall(num).StEdgeLine.StPoint.ptY = y5
                                                    Hairetsu.stWall(num).StEdgeLine.EnPoint.ptX = x6
                                                    Hairetsu.stWall(num).StEdgeLine.EnPoint.ptY = y6
                                                End If

                                                Hairetsu.stPreLine(preNum).StPoint.ptX = x5
                                                Hairetsu.stPreLine(preNum).StPoint.ptY = y5
                                                Hairetsu.stPreLine(preNum).EnPoint.ptX = x6
                                                Hairetsu.stPreLine(preNum).EnPoint.ptY = y6
                                                usedList.Add(j)
                                                preNum = preNum + 1
                                                Exit For
                                            ElseIf (System.Math.Abs(x1 - x6) < PntDst) And (System.Math.Abs(y1 - y6) < PntDst) And _
                                                    (System.Math.Abs(x4 - x5) < PntDst) And (System.Math.Abs(y4 - y5) < PntDst) Then

                                                If bWallMake = True Then
                                                    Hairetsu.stWall(num).StEdgeLine.StPoint.ptX = x5
                                                    Hairetsu.stWall(num).StEdgeLine.StPoint.ptY = y5
                                                    Hairetsu.stWall(num).StEdgeLine.EnPoint.ptX = x6
                                                    Hairetsu.stWall(num).StEdgeLine.EnPoint.ptY = y6
                                                End If

                                                Hairetsu.stPreLine(preNum).StPoint.ptX = x5
                                                Hairetsu.stPreLine(preNum).StPoint.ptY = y5
                                                Hairetsu.stPreLine(preNum).EnPoint.ptX = x6
                                                Hairetsu.stPreLine(preNum).EnPoint.ptY = y6
                                                usedList.Add(j)
                                                preNum = preNum + 1
                                                Exit For
                                            End If
                                        End If

                                    End If
                                Next
                            End If

                            ' End edge: the same rule as the start edge, measured from line i's
                            ' end point.
                            If enFlg = 1 And dst <= (MaxWallWdth + 0.01) Then

                                len1 = Math.Sqrt((x2 - x3) ^ 2 + (y2 - y3) ^ 2)
                                len2 = Math.Sqrt((x2 - x4) ^ 2 + (y2 - y4) ^ 2)

                                If len1 < len2 And Math.Abs(len1 - dst) < dst * ratio Then
                                    ' j's start is nearer to line i's end, so j runs opposite to
                                    ' line i; Line2 is stored reversed from x4 to x3 so that it
                                    ' runs the same way as Line1.
                                    If bWallMake = True Then
                                        Hairetsu.stWall(num).EnEdge = 2
                                        Hairetsu.stWall(num).EnEdgeLine.StPoint.ptX = x2
                                        Hairetsu.stWall(num).EnEdgeLine.StPoint.ptY = y2
                                        Hairetsu.stWall(num).EnEdgeLine.EnPoint.ptX = x3
                                        Hairetsu.stWall(num).EnEdgeLine.EnPoint.ptY = y3
                                        Hairetsu.stWall(num).Line2.StPoint.ptX = x4
                                        Hairetsu.stWall(num).Line2.StPoint.ptY = y4
                                        Hairetsu.stWall(num).Line2.EnPoint.ptX = x3
                                        Hairetsu.stWall(num).Line2.EnPoint.ptY = y3
                                    End If

                                    Hairetsu.stPreLine(preNum).StPoint.ptX = x2
                                    Hairetsu.stPreLine(preNum).StPoint.ptY = y2
                                    Hairetsu.stPreLine(preNum).EnPoint.ptX = x3
                                    Hairetsu.stPreLine(preNum).EnPoint.ptY = y3
                                    usedList.Add(j)
                                    preNum = preNum + 1
                                ElseIf len1 > len2 And Math.Abs(len2 - dst) < dst * ratio Then
                                    ' j's end is nearer to line i's end, so j runs the same way as
                                    ' line i and Line2 keeps the direction already stored.
                                    If bWallMake = True Then
                                        Hairetsu.stWall(num).EnEdge = 2
                                        Hairetsu.stWall(num).EnEdgeLine.StPoint.ptX = x2
                                        Hairetsu.stWall(num).EnEdgeLine.StPoint.ptY = y2
                                        Hairetsu.stWall(num).EnEdgeLine.EnPoint.ptX = x4
                                        Hairetsu.stWall(num).EnEdgeLine.EnPoint.ptY = y4
                                    End If

                                    Hairetsu.stPreLine(preNum).StPoint.ptX = x2
                                    Hairetsu.stPreLine(preNum).StPoint.ptY = y2
                                    Hairetsu.stPreLine(preNum).EnPoint.ptX = x4
                                    Hairetsu.stPreLine(preNum).EnPoint.ptY = y4
                                    usedList.Add(j)
                                    preNum = preNum + 1
                                Else
                                    ' EnEdge 1 records an open end when neither distance test
                                    ' passes.
                                    If bWallMake = True Then
                                        Hairetsu.stWall(num).EnEdge = 1
                                    End If
                                End If

                            ElseIf enFlg = 2 And dst <= (MaxWallWdth + 0.01) Then

                                ' A touching end is closed by an existing line k from i's end to
                                ' the nearer end of j, searched the same way as for a touching
                                ' start.
                                len1 = Math.Sqrt((x2 - x3) ^ 2 + (y2 - y3) ^ 2)
                                len2 = Math.Sqrt((x2 - x4) ^ 2 + (y2 - y4) ^ 2)

                                For k = 0 To lastNo
                                    x5 = Hairetsu.stEnterLineCnct(k).Line.StPoint.ptX
                                    y5 = Hairetsu.stEnterLineCnct(k).Line.StPoint.ptY
                                    x6 = Hairetsu.stEnterLineCnct(k).Line.EnPoint.ptX
                                    y6 = Hairetsu.stEnterLineCnct(k).Line.EnPoint.ptY

                                    If i <> k And j <> k Then

                                        If len1 < len2 Then
                                            If (System.Math.Abs(x2 - x5) < PntDst) And (System.Math.Abs(y2 - y5) < PntDst) And _
                                                            (System.Math.Abs(x3 - x6) < PntDst) And (System.Math.Abs(y3 - y6) < PntDst) Then

                                                If bWallMake = True Then
                                                    Hairetsu.stWall(num).EnEdgeLine.StPoint.ptX = x5
                                                    Hairetsu.stWall(num).EnEdgeLine.StPoint.ptY = y5
                                                    Hairetsu.stWall(num).EnEdgeLine.EnPoint.ptX = x6
                                                    Hairetsu.stWall(num).EnEdgeLine.EnPoint.ptY = y6
                                                End If

                                                Hairetsu.stPreLine(preNum).StPoint.ptX = x5
                                                Hairetsu.stPreLine(preNum).StPoint.ptY = y5
                                                Hairetsu.stPreLine(preNum).EnPoint.ptX = x6
                                                Hairetsu.stPreLine(preNum).EnPoint.ptY = y6
                                                usedList.Add(j)
                                                preNum = preNum + 1
                                                Exit For
                                            ElseIf (System.Math.Abs(x2 - x6) < PntDst) And (System.Math.Abs(y2 - y6) < PntDst) And _
                                                            (System.Math.Abs(x3 - x5) < PntDst) And (System.Math.Abs(y3 - y5) < PntDst) Then

                                                If bWallMake = True Then
                                                    Hairetsu.stWall(num).EnEdgeLine.StPoint.ptX = x5
                                                    Hairetsu.stWall(num).EnEdgeLine.StPoint.ptY = y5
                                                    Hairetsu.stWall(num).EnEdgeLine.EnPoint.ptX = x6
                                                    Hairetsu.stWall(num).EnEdgeLine.EnPoint.ptY = y6
                                                End If

                                                Hairetsu.stPreLine(preNum).StPoint.ptX = x5
                                                Hairetsu.stPreLine(preNum).StPoint.ptY = y5
                                                Hairetsu.stPreLine(preNum).EnPoint.ptX = x6
                                                Hairetsu.stPreLine(preNum).EnPoint.ptY = y6
                                                usedList.Add(j)
                                                preNum = preNum + 1
                                                Exit For
                                            End If
                                        Else
                                            If (System.Math.Abs(x2 - x5) < PntDst) And (System.Math.Abs(y2 - y5) < PntDst) And _
                                                        (System.Math.Abs(x4 - x6) < PntDst) And (System.Math.Abs(y4 - y6) < PntDst) Then

                                                If bWallMake = True Then
                                                    Hairetsu.stWall(num).EnEdgeLine.StPoint.ptX = x5
                                                    Hairetsu.stWall(num).EnEdgeLine.StPoint.ptY = y5
                                                    Hairetsu.stWall(num).EnEdgeLine.EnPoint.ptX = x6
                                                    Hairetsu.stWall(num).EnEdgeLine.EnPoint.ptY = y6
                                                End If

                                                Hairetsu.stPreLine(preNum).StPoint.ptX = x5
                                                Hairetsu.stPreLine(preNum).StPoint.ptY = y5
                                                Hairetsu.stPreLine(preNum).EnPoint.ptX = x6
                                                Hairetsu.stPreLine(preNum).EnPoint.ptY = y6
                                                usedList.Add(j)
                                                preNum = preNum + 1
                                                Exit For
                                            ElseIf (System.Math.Abs(x2 - x6) < PntDst) And (System.Math.Abs(y2 - y6) < PntDst) And _
                                                    (System.Math.Abs(x4 - x5) < PntDst) And (System.Math.Abs(y4 - y5) < PntDst) Then

                                                If bWallMake = True Then
                                                    Hairetsu.stWall(num).EnEdgeLine.StPoint.ptX = x5
                                                    Hairetsu.stWall(num).EnEdgeLine.StPoint.ptY = y5
                                                    Hairetsu.stWall(num).EnEdgeLine.EnPoint.ptX = x6
                                                    Hairetsu.stWall(num).EnEdgeLine.EnPoint.ptY = y6
                                                End If

                                                Hairetsu.stPreLine(preNum).StPoint.ptX = x5
                                                Hairetsu.stPreLine(preNum).StPoint.ptY = y5
                                                Hairetsu.stPreLine(preNum).EnPoint.ptX = x6
                                                Hairetsu.stPreLine(preNum).EnPoint.ptY = y6
                                                usedList.Add(j)
                                                preNum = preNum + 1
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            ' The wall counter advances once per pair, whichever edges were found.
                            num = num + 1
                        End If

                    End If
                End If
            Next

            ' A count of 0 leaves both arrays empty.
            ReDim Preserve Hairetsu.stWall(num - 1)
            ReDim Preserve Hairetsu.stPreLine(preNum - 1)

            ' Deduplication: stLine receives each stPreLine entry once. Later copies with the same
            ' endpoints in either direction within 0.01 are skipped through usedList, and
            ' zero-length lines are dropped but still mark their copies. With no stPreLine entries
            ' this block is skipped, rgnCnt stays 0, and stPolylineRng keeps whatever it held
            ' before the call.
            If preNum > 0 Then
                lastNo = UBound(Hairetsu.stPreLine)
                ReDim stLine(lastNo)
                usedList.Clear()
                num = 0
                For i = 0 To lastNo
                    If usedList.Contains(i) = False Then
                        x1 = Hairetsu.stPreLine(i).StPoint.ptX
                        y1 = Hairetsu.stPreLine(i).StPoint.ptY
                        x2 = Hairetsu.stPreLine(i).EnPoint.ptX
                        y2 = Hairetsu.stPreLine(i).EnPoint.ptY
                        zeroFlg = 0
                        If (System.Math.Abs(x2 - x1) < 0.01 And System.Math.Abs(y2 - y1) < 0.01) Then zeroFlg = 1

                        For j = 0 To lastNo
                            x3 = Hairetsu.stPreLine(j).StPoint.ptX
                            y3 = Hairetsu.stPreLine(j).StPoint.ptY
                            x4 = Hairetsu.stPreLine(j).EnPoint.ptX
                            y4 = Hairetsu.stPreLine(j).EnPoint.ptY
                            If i <> j Then
                                If (System.Math.Abs(x1 - x3) < 0.01 And System.Math.Abs(y1 - y3) < 0.01 And _
                                    System.Math.Abs(x2 - x4) < 0.01 And System.Math.Abs(y2 - y4) < 0.01) Then
                                    usedList.Add(j)
                                ElseIf (System.Math.Abs(x1 - x4) < 0.01 And System.Math.Abs(y1 - y4) < 0.01 And _
                                    System.Math.Abs(x2 - x3) < 0.01 And System.Math.Abs(y2 - y3) < 0.01) Then
                                    usedList.Add(j)
                                End If
                            End If
                        Next
                        If zeroFlg = 0 Then
                            stLine(num).StPoint.ptX = x1
                            stLine(num).StPoint.ptY = y1
                            stLine(num).EnPoint.ptX = x2
                            stLine(num).EnPoint.ptY = y2
                            num = num + 1
                        End If
                    End If
                Next
                ReDim Preserve stLine(num - 1)

                lastNo = UBound(stLine)
                ' stPolylineRng gets 501 rows, one per traced outline, and 2 times lastNo plus 1
                ' columns of points.
                If lastNo = -1 Then
                    ReDim Hairetsu.stPolylineRng(500, -1)
                Else
                    ReDim Hairetsu.stPolylineRng(500, lastNo * 2)
                End If
                rgnCnt = 0
                usedList.Clear()
                maxPnt = 0
                curNo = 0
                ' OptRgnNum caps the number of outlines, and its value matches the row bound set
                ' just above, so a full run stays inside the array.
                Hairetsu.OptRgnNum = 500

                ' Outline walk: from each line not yet placed, follow touching endpoints line by
                ' line until the tip comes back within PntDst of the start point, writing points
                ' into row rgnCnt. Example: (0,0)-(10,0), (10,0)-(10,10), (10,10)-(0,10) and
                ' (0,10)-(0,0) give the row (0,0), (10,0), (10,10), (0,10), (0,0), the last point
                ' closing the loop, and rgnCnt becomes 1.
                For i = 0 To lastNo
                    passNo = 0
                    fndFlg = 0
                    num = 0
                    If usedList.Contains(i) = False Then

                        ' The first iteration always runs because num = 0. After that the walk
                        ' goes on only while each step finds a continuation and the region cap is
                        ' not reached. The passNo guard below ends walks that never close,
                        ' including a start line with no neighbour at all, where num stays 0.
                        Do While (rgnCnt < Hairetsu.OptRgnNum And fndFlg = 1) Or num = 0

                            ' passNo counts the steps of this walk. A walk that has taken one step
                            ' per line without closing is abandoned and the points it wrote are
                            ' zeroed, leaving the row free for the next walk.
                            If passNo = lastNo + 1 Then
                                For j = 0 To num - 1
                                    Hairetsu.stPolylineRng(rgnCnt, j).ptX = 0.0#
                                    Hairetsu.stPolylineRng(rgnCnt, j).ptY = 0.0#
                                Next
                                Exit Do
                            End If

                            ' Start of a walk: x1,y1 is the fixed start point and x4,y4 the
                            ' current tip, which begins at the far end of line i.
                            If num = 0 Then  '折線始点
                                x1 = stLine(i).StPoint.ptX
                                y1 = stLine(i).StPoint.ptY
                                x4 = stLine(i).EnPoint.ptX
                                y4 = stLine(i).EnPoint.ptY
                                curNo = i
                            ElseIf fndFlg = 1 Then
                                ' x3,y3 is the far end of the line added in the previous step. If
                                ' it is back at the start, the closing point is written, the rest
                                ' of the row is zeroed so stale points from earlier walks cannot
                                ' follow it, and the outline is counted.
                                If num <> 0 And Math.Abs(x1 - x3) < PntDst And Math.Abs(y1 - y3) < PntDst Then

                                    Hairetsu.stPolylineRng(rgnCnt, num).ptX = x3
                                    Hairetsu.stPolylineRng(rgnCnt, num).ptY = y3

                                    For k = num + 1 To lastNo * 2
                                        Hairetsu.stPolylineRng(rgnCnt, k).ptX = 0.0#
                                        Hairetsu.stPolylineRng(rgnCnt, k).ptY = 0.0#
                                    Next

                                    rgnCnt = rgnCnt + 1
                                    If num > maxPnt Then maxPnt = num

                                    ' On the last start line the outer loop is left at once, as
                                    ' nothing remains to walk.
                                    If i = lastNo Then Exit For
                                    usedList.Add(j)
                                    Exit Do

                                Else
                                    ' Not closed yet: the far end of the line just added becomes
                                    ' the new tip.
                                    x4 = x3
                                    y4 = y3
                                End If
                            End If

                            ' Reaching OptRgnNum outlines shows a warning and stops tracing
                            ' further start lines; the outlines already counted are kept.
                            If rgnCnt > Hairetsu.OptRgnNum - 1 Then
                                MessageBox.Show("対象領域が規定値の" & Hairetsu.OptRgnNum & "を超えています。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Exit For
                            End If

                            fndFlg = 0
                            ' The scan takes the first line in index order, other than the current
                            ' one, whose start or end lies within PntDst of the tip on both axes,
                            ' checking the start first. On the first step it also writes the
                            ' walk's start point and marks line i as used.
                            For j = 0 To lastNo
                                If j <> curNo Then

                                    x2 = stLine(j).StPoint.ptX
                                    y2 = stLine(j).StPoint.ptY
                                    If Math.Abs(x4 - x2) < PntDst And Math.Abs(y4 - y2) < PntDst Then
                                        If num = 0 Then
                                            Hairetsu.stPolylineRng(rgnCnt, 0).ptX = x1
                                            Hairetsu.stPolylineRng(rgnCnt, 0).ptY = y1
                                            num = num + 1
                                            usedList.Add(i)
                                        End If

                                        ' The point written is the touching end of the new line,
                                        ' and its other end becomes the candidate in x3,y3 for the
                                        ' closing test.
                                        Hairetsu.stPolylineRng(rgnCnt, num).ptX = x2
                                        Hairetsu.stPolylineRng(rgnCnt, num).ptY = y2
                                        usedList.Add(j)
                                        x3 = stLine(j).EnPoint.ptX
                                        y3 = stLine(j).EnPoint.ptY

                                        num = num + 1
                                        fndFlg = 1
                                        curNo = j
                                        Exit For
                                    Else
                                        ' (0,0) in x3/y3 means "no continuation found". The check
                                        ' after this loop relies on it, so a continuation point exactly at
                                        ' the origin reads as a dead end.
                                        x3 = 0.0#
                                        y3 = 0.0#
                                    End If

                                    x2 = stLine(j).EnPoint.ptX
                                    y2 = stLine(j).EnPoint.ptY
                                    If Math.Abs(x4 - x2) < PntDst And Math.Abs(y4 - y2) < PntDst Then
                                        If num = 0 Then
                                            Hairetsu.stPolylineRng(rgnCnt, 0).ptX = x1
                                            Hairetsu.stPolylineRng(rgnCnt, 0).ptY = y1
                                            num = num + 1
                                            usedList.Add(i)
                                        End If

                                        Hairetsu.stPolylineRng(rgnCnt, num).ptX = x2
                                        Hairetsu.stPolylineRng(rgnCnt, num).ptY = y2
                                        usedList.Add(j)
                                        x3 = stLine(j).StPoint.ptX
                                        y3 = stLine(j).StPoint.ptY

                                        num = num + 1
                                        fndFlg = 1
                                        curNo = j
                                        Exit For
                                    Else
                                        x3 = 0.0#
                                        y3 = 0.0#
                                    End If
                                End If
                            Next

                            ' No continuation: with num 0 only the first slot is cleared,
                            ' otherwise every point written so far is cleared. rgnCnt is not
                            ' advanced, so the next walk reuses the same row. fndFlg is 0, so the
                            ' walk ends, except when num is still 0, where the passNo guard ends
                            ' it.
                            If x3 = 0.0# And y3 = 0.0# And num = 0 Then
                                Hairetsu.stPolylineRng(rgnCnt, 0).ptX = 0.0#
                                Hairetsu.stPolylineRng(rgnCnt, 0).ptY = 0.0#
                            ElseIf x3 = 0.0# And y3 = 0.0# And num > 0 Then
                                For j = 0 To num - 1
                                    Hairetsu.stPolylineRng(rgnCnt, j).ptX = 0.0#
                                    Hairetsu.stPolylineRng(rgnCnt, j).ptY = 0.0#
                                Next
                            End If

                            ' passNo counts every step of the walk, whether or not it found a
                            ' continuation, for the guard at the top of the loop.
                            passNo = passNo + 1
                        Loop
                    End If
                Next
            End If

        Else

            ' Without wall pairing the point tolerance is widened by 1 for the rest of this call.
            ' Example: 0.5 becomes 1.5.
            PntDst = PntDst + 1

            ' stLine is sized from stEnterLine, so lines dropped or joined by the merge stage are
            ' still traced in their entered form here.
            lastNo = UBound(Hairetsu.stEnterLine)
            ReDim stLine(lastNo)
            ' The notice is shown on every call that takes this branch, before any outline is
            ' traced.
            MessageBox.Show("壁が特定できないため閉じた領域を解析します。", "注意")
            usedList.Clear()
            num = 0
            ' The raw lines are deduplicated the same way as the wall lines above. They are not merged, and
            ' type, colour and window flags are ignored.
            For i = 0 To lastNo
                If usedList.Contains(i) = False Then
                    x1 = Hairetsu.stEnterLine(i).Line.StPoint.ptX
                    y1 = Hairetsu.stEnterLine(i).Line.StPoint.ptY
                    x2 = Hairetsu.stEnterLine(i).Line.EnPoint.ptX
                    y2 = Hairetsu.stEnterLine(i).Line.EnPoint.ptY
                    zeroFlg = 0
                    If (System.Math.Abs(x2 - x1) < 0.01 And System.Math.Abs(y2 - y1) < 0.01) Then zeroFlg = 1

                    For j = 0 To lastNo
                        x3 = Hairetsu.stEnterLine(j).Line.StPoint.ptX
                        y3 = Hairetsu.stEnterLine(j).Line.StPoint.ptY
                        x4 = Hairetsu.stEnterLine(j).Line.EnPoint.ptX
                        y4 = Hairetsu.stEnterLine(j).Line.EnPoint.ptY
                        If i <> j Then
                            If (System.Math.Abs(x1 - x3) < 0.01 And System.Math.Abs(y1 - y3) < 0.01 And _
                                    System.Math.Abs(x2 - x4) < 0.01 And System.Math.Abs(y2 - y4) < 0.01) Then
                                usedList.Add(j)
                            ElseIf (System.Math.Abs(x1 - x4) < 0.01 And System.Math.Abs(y1 - y4) < 0.01 And _
                                    System.Math.Abs(x2 - x3) < 0.01 And System.Math.Abs(y2 - y3) < 0.01) Then
                                usedList.Add(j)
                            End If
                        End If
                    Next

                    If zeroFlg = 0 Then
                        stLine(num).StPoint.ptX = x1
                        stLine(num).StPoint.ptY = y1
                        stLine(num).EnPoint.ptX = x2
                        stLine(num).EnPoint.ptY = y2
                        num = num + 1
                    End If
                End If
            Next
            ReDim Preserve stLine(num - 1)

            lastNo = UBound(stLine)
            ' Same sizing as in the wall path: 501 rows and 2 times lastNo plus 1 columns.
            If lastNo = -1 Then
                ReDim Hairetsu.stPolylineRng(500, -1)
            Else
                ReDim Hairetsu.stPolylineRng(500, lastNo * 2)
            End If
            rgnCnt = 0
            usedList.Clear()
            maxPnt = 0
            curNo = 0
            Hairetsu.OptRgnNum = 500

            For i = 0 To lastNo
                passNo = 0
                fndFlg = 0
                num = 0
                If usedList.Contains(i) = False Then

                    ' The same walk as for the wall lines, run over the raw lines with the wider PntDst.
                    Do While (rgnCnt < Hairetsu.OptRgnNum And fndFlg = 1) Or num = 0

                        ' Same abandonment guard as in the wall path, with passNo counting steps
                        ' over the raw lines.
                        If passNo = lastNo + 1 Then
                            For j = 0 To num - 1
                                Hairetsu.stPolylineRng(rgnCnt, j).ptX = 0.0#
                                Hairetsu.stPolylineRng(rgnCnt, j).ptY = 0.0#
                            Next
                            Exit Do
                        End If

                        If num = 0 Then  '折線始点

                            x1 = stLine(i).StPoint.ptX
                            y1 = stLine(i).StPoint.ptY
                            x4 = stLine(i).EnPoint.ptX
                            y4 = stLine(i).EnPoint.ptY
                            curNo = i
                        ElseIf fndFlg = 1 Then
                            ' The closing test uses the widened PntDst, so a gap up to one unit
                            ' wider than the caller's tolerance still closes an outline.
                            If num <> 0 And Math.Abs(x1 - x3) < PntDst And Math.Abs(y1 - y3) < PntDst Then
                                Hairetsu.stPolylineRng(rgnCnt, num).ptX = x3
                                Hairetsu.stPolylineRng(rgnCnt, num).ptY = y3
                                For k = num + 1 To lastNo * 2
                                    Hairetsu.stPolylineRng(rgnCnt, k).ptX = 0.0#
                                    Hairetsu.stPolylineRng(rgnCnt, k).ptY = 0.0#
                                Next
                                rgnCnt = rgnCnt + 1
                                If num > maxPnt Then maxPnt = num
                                If i = lastNo Then Exit For
                                usedList.Add(j)
                                Exit Do
                            Else
                                x4 = x3
                                y4 = y3
                            End If
                        End If

                        ' Same cap and warning as in the wall path.
                        If rgnCnt > Hairetsu.OptRgnNum - 1 Then
                            MessageBox.Show("対象領域が規定値の" & Hairetsu.OptRgnNum & "を超えています。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Exit For
                        End If

                        fndFlg = 0
                        For j = 0 To lastNo
                            If j <> curNo Then

                                x2 = stLine(j).StPoint.ptX
                                y2 = stLine(j).StPoint.ptY

                                If Math.Abs(x4 - x2) < PntDst And Math.Abs(y4 - y2) < PntDst Then
                                    If num = 0 Then
                                        Hairetsu.stPolylineRng(rgnCnt, 0).ptX = x1
                                        Hairetsu.stPolylineRng(rgnCnt, 0).ptY = y1
                                        num = num + 1
                                        usedList.Add(i)
                                    End If

                                    Hairetsu.stPolylineRng(rgnCnt, num).ptX = x2
                                    Hairetsu.stPolylineRng(rgnCnt, num).ptY = y2
                                    usedList.Add(j)
                                    x3 = stLine(j).EnPoint.ptX
                                    y3 = stLine(j).EnPoint.ptY

                                    num = num + 1
                                    fndFlg = 1
                                    curNo = j
                                    Exit For
                                Else
                                    x3 = 0.0#
                                    y3 = 0.0#
                                End If

                                x2 = stLine(j).EnPoint.ptX
                                y2 = stLine(j).EnPoint.ptY

                                If Math.Abs(x4 - x2) < PntDst And Math.Abs(y4 - y2) < PntDst Then
                                    If num = 0 Then
                                        Hairetsu.stPolylineRng(rgnCnt, 0).ptX = x1
                                        Hairetsu.stPolylineRng(rgnCnt, 0).ptY = y1
                                        num = num + 1
                                        usedList.Add(i)
                                    End If

                                    Hairetsu.stPolylineRng(rgnCnt, num).ptX = x2
                                    Hairetsu.stPolylineRng(rgnCnt, num).ptY = y2
                                    usedList.Add(j)
                                    x3 = stLine(j).StPoint.ptX
                                    y3 = stLine(j).StPoint.ptY

                                    num = num + 1
                                    fndFlg = 1
                                    curNo = j
                                    Exit For
                                Else
                                    x3 = 0.0#
                                    y3 = 0.0#
                                End If
                            End If
                        Next

                        ' Same clearing as in the wall path: a walk with no continuation leaves
                        ' its row empty and rgnCnt unchanged.
                        If x3 = 0.0# And y3 = 0.0# And num = 0 Then
                            Hairetsu.stPolylineRng(rgnCnt, 0).ptX = 0.0#
                            Hairetsu.stPolylineRng(rgnCnt, 0).ptY = 0.0#
                        ElseIf x3 = 0.0# And y3 = 0.0# And num > 0 Then
                            For j = 0 To num - 1
                                Hairetsu.stPolylineRng(rgnCnt, j).ptX = 0.0#
                                Hairetsu.stPolylineRng(rgnCnt, j).ptY = 0.0#
                            Next
                        End If

                        passNo = passNo + 1
                    Loop
                End If
            Next

        End If


        ' The region count is returned before the nesting stage, which may still change it to -1
        ' when an inner region cannot be cut.
        iRgnNum = rgnCnt

        ' Orientation stage: each traced row with at least three points becomes a closed ring of
        ' boundary segments, is loaded into MyCal, and is copied into rngPoly in the order
        ' ChckLine selects. Points are counted up to the first one exactly at (0,0), so a vertex
        ' lying on the origin ends the row early.
        If Hairetsu.stPolylineRng IsNot Nothing Then

            num = -1
            ' rngMax is the last row index of stPolylineRng, which is 500 after either trace path.
            rngMax = Hairetsu.stPolylineRng.GetLength(0) - 1
            ' rngPoly has the same shape as stPolylineRng. The kept rows fill it from row 0, and
            ' rows left unset stay at (0,0) and read as empty.
            ReDim rngPoly(rngMax, Hairetsu.stPolylineRng.GetLength(1) - 1)

            For i = 0 To rngMax
                pntMax = -1
                For j = 0 To Hairetsu.stPolylineRng.GetLength(1) - 1
                    If Hairetsu.stPolylineRng(i, j).ptX = 0.0# And Hairetsu.stPolylineRng(i, j).ptY = 0.0# Then Exit For
                    pntMax = pntMax + 1
                Next

                ' pntMax is the index of the last point, so pntMax > 1 keeps rows of three or more
                ' points; unused rows, abandoned walks and shorter rows are dropped.
                If pntMax > 1 Then
                    ReDim bndLine(pntMax)
                    ReDim Cnt(pntMax)
                    ' bndLine(j) runs from point j to point j+1 and bndLine(pntMax) from the last
                    ' point back to point 0. A traced row already repeats its start as its last
                    ' point, so this final segment has zero length; in the square example it is
                    ' (0,0)-(0,0).
                    For j = 0 To pntMax

                        Cnt(j).ptX = Hairetsu.stPolylineRng(i, j).ptX
                        Cnt(j).ptY = Hairetsu.stPolylineRng(i, j).ptY

                        If j = 0 Then
                            x1 = Hairetsu.stPolylineRng(i, j).ptX
                            y1 = Hairetsu.stPolylineRng(i, j).ptY
                            bndLine(0).StPoint.ptX = x1
                            bndLine(0).StPoint.ptY = y1
                            bndLine(pntMax).EnPoint.ptX = x1
                            bndLine(pntMax).EnPoint.ptY = y1
                        Else
                            x1 = Hairetsu.stPolylineRng(i, j).ptX
                            y1 = Hairetsu.stPolylineRng(i, j).ptY
                            bndLine(j - 1).EnPoint.ptX = x1
                            bndLine(j - 1).EnPoint.ptY = y1
                            bndLine(j).StPoint.ptX = x1
                            bndLine(j).StPoint.ptY = y1
                        End If
                    Next

                    ' LineBoundary is called with the last segment index before the segments are
                    ' written into MyCal's BoundX1, BoundY1, BoundX2 and BoundY2 arrays, and
                    ' ChckLine follows; every later use of MyCal in this method keeps the same
                    ' order.
                    ClassLibraryThings.Calculation2D.LineBoundary(pntMax)

                    For j = 0 To pntMax
                        Hairetsu.MyCal.BoundX1(j) = bndLine(j).StPoint.ptX
                        Hairetsu.MyCal.BoundY1(j) = bndLine(j).StPoint.ptY
                        Hairetsu.MyCal.BoundX2(j) = bndLine(j).EnPoint.ptX
                        Hairetsu.MyCal.BoundY2(j) = bndLine(j).EnPoint.ptY
                    Next
                    Hairetsu.MyCal.LengthDft = 100

                    ' ChckLine picks the point order: True copies the points as traced, False
                    ' writes them back to front, with point j landing at index pntMax - j. The
                    ' closing repeat sits at both ends either way.
                    If Hairetsu.MyCal.ChckLine() = True Then
                        For j = 0 To pntMax
                            x1 = Cnt(j).ptX
                            y1 = Cnt(j).ptY
                            rngPoly(num + 1, j).ptX = x1
                            rngPoly(num + 1, j).ptY = y1
                        Next
                    Else
                        For j = 0 To pntMax
                            x1 = Cnt(j).ptX
                            y1 = Cnt(j).ptY
                            rngPoly(num + 1, pntMax - j).ptX = x1
                            rngPoly(num + 1, pntMax - j).ptY = y1
                        Next
                    End If
                    ' num is the last filled row of rngPoly; kept rows are packed from row 0 with
                    ' no gaps.
                    num = num + 1

                End If
            Next

            ' rngMax becomes the number of kept rows minus one. At -1 the nesting stage below is
            ' skipped and the two arrays get no rows.
            rngMax = num
            ' Both output arrays get one row per kept outline and as many columns as
            ' stPolylineRng, with unfilled points at (0,0). When Ireko is False they stay empty
            ' and stIrekoRange keeps all 101 slots.
            ReDim Hairetsu.stPolylineRngIrk(rngMax, Hairetsu.stPolylineRng.GetLength(1) - 1)
            ReDim Hairetsu.stPolylineRngLft(rngMax, Hairetsu.stPolylineRng.GetLength(1) - 1)

            ' The nesting stage runs only when Ireko is set and at least one outline was kept.
            If Ireko = True AndAlso rngMax > -1 Then
                ReDim intAryIrkOt(rngMax)
                ReDim intAryIrk(rngMax)

                ' First count, for each outline, how many other outlines lie wholly inside it: its
                ' boundary is loaded into MyCal, and every point of each other row is tested with
                ' JdgPntInPoly3.
                For i = 0 To rngMax

                    pntMax = -1
                    For j = 0 To rngPoly.GetLength(1) - 1
                        If rngPoly(i, j).ptX = 0.0# And rngPoly(i, j).ptY = 0.0# Then Exit For
                        pntMax = pntMax + 1
                    Next

                    If pntMax > 1 Then
                        ReDim bndLine(pntMax)
                        For j = 0 To pntMax
                            If j = 0 Then

                                x1 = rngPoly(i, j).ptX
                                y1 = rngPoly(i, j).ptY
                                bndLine(0).StPoint.ptX = x1
                                bndLine(0).StPoint.ptY = y1
                                bndLine(pntMax).EnPoint.ptX = x1
                                bndLine(pntMax).EnPoint.ptY = y1
                            Else
                                x1 = rngPoly(i, j).ptX
                                y1 = rngPoly(i, j).ptY
                                bndLine(j - 1).EnPoint.ptX = x1
                                bndLine(j - 1).EnPoint.ptY = y1
                                bndLine(j).StPoint.ptX = x1
                                bndLine(j).StPoint.ptY = y1
                            End If
                        Next

                        ' Same load sequence as in the orientation stage, putting row i's boundary
                        ' into MyCal for the point tests that follow.
                        ClassLibraryThings.Calculation2D.LineBoundary(pntMax)

                        For j = 0 To pntMax
                            Hairetsu.MyCal.BoundX1(j) = bndLine(j).StPoint.ptX
                            Hairetsu.MyCal.BoundY1(j) = bndLine(j).StPoint.ptY
                            Hairetsu.MyCal.BoundX2(j) = bndLine(j).EnPoint.ptX
                            Hairetsu.MyCal.BoundY2(j) = bndLine(j).EnPoint.ptY
                        Next

                        num = 0
                        For k = 0 To rngMax
                            If k <> i Then
                                pntCnt = -1
                                For j = 0 To rngPoly.GetLength(1) - 1
                                    If rngPoly(k, j).ptX = 0.0# And rngPoly(k, j).ptY = 0.0# Then Exit For
                                    pntCnt = pntCnt + 1
                                Next
                                ' Rows with at least two points are tested, and a single point
                                ' outside makes the whole row count as not contained.
                                If pntCnt > 0 Then
                                    outFlg = 0
                                    For j = 0 To pntCnt
                                        x1 = rngPoly(k, j).ptX
                                        y1 = rngPoly(k, j).ptY
                                        ' A point counts as outside only when both calls of
                                        ' JdgPntInPoly3 return False.
                                        If Hairetsu.MyCal.JdgPntInPoly3(x1, y1) = False Then
                                            If Hairetsu.MyCal.JdgPntInPoly3(x1, y1) = False Then
                                                outFlg = 1
                                            End If
                                        End If
                                    Next

                                    ' A row counts only when every one of its points passed, so
                                    ' num ends as the number of rows wholly inside row i and is
                                    ' stored in intAryIrkOt(i).
                                    If outFlg = 0 Then
                                        num = num + 1
                                    End If
                                End If
                            End If
                        Next
                    End If
                    intAryIrkOt(i) = num
                Next

                preNum = 0
                usedList.Clear()

                ' Selection sort: rows are copied into stPolylineRngIrk in falling order of
                ' contained count, ties going to the lower index, and intAryIrk keeps the matching
                ' counts. Example: counts 0, 2, 1 give the order row 1, row 2, row 0. Putting
                ' containers first lets each outer outline claim its inner ones before they are
                ' visited.
                For i = 0 To rngMax
                    ' Starting at -1 lets a count of 0 still be picked, so every row is placed
                    ' exactly once.
                    maxNo = -1.0#
                    For j = 0 To rngMax
                        If usedList.Contains(j) = False Then
                            If (intAryIrkOt(j) > maxNo) Then
                                maxNo = intAryIrkOt(j)
                                maxIdx = j
                            End If
                        End If
                    Next
                    usedList.Add(maxIdx)
                    intAryIrk(preNum) = intAryIrkOt(maxIdx)
                    For j = 0 To Hairetsu.stPolylineRngIrk.GetLength(1) - 1
                        Hairetsu.stPolylineRngIrk(preNum, j) = rngPoly(maxIdx, j)
                    Next
                    preNum = preNum + 1
                Next

                ' irkNo counts the groups sent to the solid loop and indexes stIrekoRange, and
                ' IrkFlg is cleared so it reflects only this call.
                irkList.Clear()
                irkNo = 0
                Hairetsu.IrkFlg = False

                ' Grouping: each row not yet claimed gathers the rows wholly inside it. The row
                ' and each child go into irkList, so a child is not taken as an outer outline
                ' later.
                For i = 0 To rngMax

                    If irkList.Contains(i) = False Then
                        ' intAryIrkOt is reused here as the list of child row indexes of row i,
                        ' sized for every row and trimmed after the search.
                        ReDim intAryIrkOt(rngMax)

                        pntMax = -1
                        For j = 0 To Hairetsu.stPolylineRngIrk.GetLength(1) - 1
                            If Hairetsu.stPolylineRngIrk(i, j).ptX = 0.0# And Hairetsu.stPolylineRngIrk(i, j).ptY = 0.0# Then Exit For
                            pntMax = pntMax + 1
                        Next

                        If pntMax > 1 Then
                            ReDim bndLine(pntMax)
                            For j = 0 To pntMax
                                If j = 0 Then

                                    x1 = Hairetsu.stPolylineRngIrk(i, j).ptX
                                    y1 = Hairetsu.stPolylineRngIrk(i, j).ptY
                                    bndLine(0).StPoint.ptX = x1
                                    bndLine(0).StPoint.ptY = y1
                                    bndLine(pntMax).EnPoint.ptX = x1
                                    bndLine(pntMax).EnPoint.ptY = y1
                                Else
                                    x1 = Hairetsu.stPolylineRngIrk(i, j).ptX
                                    y1 = Hairetsu.stPolylineRngIrk(i, j).ptY
                                    bndLine(j - 1).EnPoint.ptX = x1
                                    bndLine(j - 1).EnPoint.ptY = y1
                                    bndLine(j).StPoint.ptX = x1
                                    bndLine(j).StPoint.ptY = y1
                                End If
                            Next

                            ' Row i's boundary goes into MyCal; the containment test below is the
                            ' same as in the counting step but runs on the sorted rows.
                            ClassLibraryThings.Calculation2D.LineBoundary(pntMax)

                            For j = 0 To pntMax
                                Hairetsu.MyCal.BoundX1(j) = bndLine(j).StPoint.ptX
                                Hairetsu.MyCal.BoundY1(j) = bndLine(j).StPoint.ptY
                                Hairetsu.MyCal.BoundX2(j) = bndLine(j).EnPoint.ptX
                                Hairetsu.MyCal.BoundY2(j) = bndLine(j).EnPoint.ptY
                            Next

                            num = 0
                            For k = 0 To rngMax
                                If k <> i Then
                                    pntCnt = -1
                                    For j = 0 To Hairetsu.stPolylineRngIrk.GetLength(1) - 1
                                        If Hairetsu.stPolylineRngIrk(k, j).ptX = 0.0# And Hairetsu.stPolylineRngIrk(k, j).ptY = 0.0# Then Exit For
                                        pntCnt = pntCnt + 1
                                    Next
                                    If pntCnt > 0 Then
                                        outFlg = 0
                                        For j = 0 To pntCnt
                                            x1 = Hairetsu.stPolylineRngIrk(k, j).ptX
                                            y1 = Hairetsu.stPolylineRngIrk(k, j).ptY
                                            If Hairetsu.MyCal.JdgPntInPoly3(x1, y1) = False Then
                                                If Hairetsu.MyCal.JdgPntInPoly3(x1, y1) = False Then

                                                    outFlg = 1
                                                End If
                                            End If
                                        Next

                                        ' The outer row and the child are both added each time, so
                                        ' row i appears in irkList once per child.
                                        If outFlg = 0 Then
                                            irkList.Add(i)
                                            irkList.Add(k)
                                            intAryIrkOt(num) = k
                                            num = num + 1
                                        End If
                                    End If
                                End If
                            Next
                            ' The child list is trimmed to num entries. With no children it
                            ' becomes empty and UBound returns -1, so the loops over it do
                            ' nothing.
                            ReDim Preserve intAryIrkOt(num - 1)

                            ' Children nested inside another child are removed so only direct
                            ' children remain: each child's boundary is loaded into MyCal, and any
                            ' other child wholly inside it is marked -1 and taken off the count.
                            ' Example: A holding B and C, with C inside B, keeps only B for A, and
                            ' num falls from 2 to 1.
                            For k = 0 To rngMax
                                For n = 0 To UBound(intAryIrkOt)
                                    If intAryIrkOt(n) = k Then
                                        pntMax = -1
                                        For j = 0 To Hairetsu.stPolylineRngIrk.GetLength(1) - 1
                                            If Hairetsu.stPolylineRngIrk(k, j).ptX = 0.0# And Hairetsu.stPolylineRngIrk(k, j).ptY = 0.0# Then Exit For
                                            pntMax = pntMax + 1
                                        Next
                                        If pntMax > 1 Then
                                            ReDim bndLine(pntMax)
                                            For j = 0 To pntMax
                                                If j = 0 Then

                                                    x1 = Hairetsu.stPolylineRngIrk(k, j).ptX
                                                    y1 = Hairetsu.stPolylineRngIrk(k, j).ptY
                                                    bndLine(0).StPoint.ptX = x1
                                                    bndLine(0).StPoint.ptY = y1
                                                    bndLine(pntMax).EnPoint.ptX = x1
                                                    bndLine(pntMax).EnPoint.ptY = y1
                                                Else
                                                    x1 = Hairetsu.stPolylineRngIrk(k, j).ptX
                                                    y1 = Hairetsu.stPolylineRngIrk(k, j).ptY
                                                    bndLine(j - 1).EnPoint.ptX = x1
                                                    bndLine(j - 1).EnPoint.ptY = y1
                                                    bndLine(j).StPoint.ptX = x1
                                                    bndLine(j).StPoint.ptY = y1
                                                End If
                                            Next
                                        End If

                                        ' Child k's boundary replaces row i's in MyCal; row i's
                                        ' boundary is not loaded again for this group.
                                        ClassLibraryThings.Calculation2D.LineBoundary(pntMax)

                                        For j = 0 To pntMax
                                            Hairetsu.MyCal.BoundX1(j) = bndLine(j).StPoint.ptX
                                            Hairetsu.MyCal.BoundY1(j) = bndLine(j).StPoint.ptY
                                            Hairetsu.MyCal.BoundX2(j) = bndLine(j).EnPoint.ptX
                                            Hairetsu.MyCal.BoundY2(j) = bndLine(j).EnPoint.ptY
                                        Next

                                        ' m runs over the other children of row i: it must differ
                                        ' from k and appear in the child list.
                                        For m = 0 To rngMax
                                            If m <> k Then
                                                For q = 0 To UBound(intAryIrkOt)
                                                    If intAryIrkOt(q) = m Then
                                                        pntCnt = -1
                                                        For j = 0 To Hairetsu.stPolylineRngIrk.GetLength(1) - 1
                                                            If Hairetsu.stPolylineRngIrk(m, j).ptX = 0.0# And Hairetsu.stPolylineRngIrk(m, j).ptY = 0.0# Then Exit For
                                                            pntCnt = pntCnt + 1
                                                        Next
                                                        If pntCnt > 0 Then
                                                            outFlg = 0
                                                            For j = 0 To pntCnt
                                                                x1 = Hairetsu.stPolylineRngIrk(m, j).ptX
                                                                y1 = Hairetsu.stPolylineRngIrk(m, j).ptY
                                                                If Hairetsu.MyCal.JdgPntInPoly3(x1, y1) = False Then
                                                                    If Hairetsu.MyCal.JdgPntInPoly3(x1, y1) = False Then
                                                                        outFlg = 1
                                                                    End If
                                                                End If
                                                            Next
                                                            If outFlg = 0 Then
                                                                ' List.Remove drops only the first occurrence of m.
                                                                ' The entry marked -1 below is skipped by the later
                                                                ' copy, because k starts at 0.
                                                                irkList.Remove(m)
                                                                intAryIrkOt(q) = -1
                                                                num = num - 1
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        Next
                                    End If
                                Next
                            Next

                            ' Only outlines with at least one direct child produce work:
                            ' stPolylineOt gets the outer points and stPolylineIn one row per
                            ' remaining child.
                            If num > 0 Then

                                pntMax = -1
                                For j = 0 To Hairetsu.stPolylineRngIrk.GetLength(1) - 1
                                    If Hairetsu.stPolylineRngIrk(i, j).ptX = 0.0# And Hairetsu.stPolylineRngIrk(i, j).ptY = 0.0# Then Exit For
                                    pntMax = pntMax + 1
                                Next
                                ' stPolylineOt holds the outer row's points including the closing
                                ' repeat.
                                ReDim Hairetsu.stPolylineOt(pntMax)

                                If pntMax > 0 Then
                                    For j = 0 To pntMax
                                        Hairetsu.stPolylineOt(j).ptX = Hairetsu.stPolylineRngIrk(i, j).ptX
                                        Hairetsu.stPolylineOt(j).ptY = Hairetsu.stPolylineRngIrk(i, j).ptY
                                    Next
                                End If

                                ' stPolylineIn gets num rows. Children marked -1 are skipped by
                                ' the copy, and every remaining child has at least two points, so
                                ' preNum reaches num exactly.
                                ReDim Hairetsu.stPolylineIn(num - 1, Hairetsu.stPolylineRngIrk.GetLength(1) - 1)

                                preNum = 0
                                For k = 0 To rngMax
                                    For n = 0 To UBound(intAryIrkOt)
                                        If intAryIrkOt(n) = k Then
                                            pntMax = -1
                                            For j = 0 To Hairetsu.stPolylineRngIrk.GetLength(1) - 1
                                                If Hairetsu.stPolylineRngIrk(k, j).ptX = 0.0# And Hairetsu.stPolylineRngIrk(k, j).ptY = 0.0# Then Exit For
                                                pntMax = pntMax + 1
                                            Next

                                            If pntMax > 0 Then
                                                For j = 0 To pntMax
                                                    Hairetsu.stPolylineIn(preNum, j).ptX = Hairetsu.stPolylineRngIrk(k, j).ptX
                                                    Hairetsu.stPolylineIn(preNum, j).ptY = Hairetsu.stPolylineRngIrk(k, j).ptY
                                                Next
                                                preNum = preNum + 1
                                            End If

                                        End If
                                    Next
                                Next

                                ' Solid loop: up to 20 tries of ModelWork.SolidMake for this
                                ' group, mode 0 on the first try and 1 after. It ends when solFlg
                                ' is positive and sanFlg is 1, when solFlg is 2, or once twenty
                                ' tries have run.
                                sanFlg = 0
                                passNo = 0
                                solFlg = 0

                                Do While True
                                    If solFlg > 0 And sanFlg = 1 Or solFlg = 2 Or passNo > 19 Then Exit Do

                                    If passNo = 0 Then
                                        mode = 0
                                    Else
                                        mode = 1
                                    End If

                                    ' stRange1 of this group's stIrekoRange record is reset to a
                                    ' single element before every try.
                                    ReDim Hairetsu.stIrekoRange(irkNo).stRange1(0, 0)
                                    ' SolidMake receives solFlg, the try mode, the try number and
                                    ' the group index; the exit test at the top of the loop reads
                                    ' solFlg and sanFlg after these calls.
                                    ModelWork.SolidMake(solFlg, mode, passNo, irkNo)

                                    passNo = passNo + 1

                                    ' When stRange2 is present, its points are copied to rngPnt
                                    ' without repeats: a point within 0.01 of the one before it is
                                    ' skipped, and the first point is dropped when it matches the
                                    ' last. Example: (0,0), (10,0), (10,0), (10,10), (0,0) becomes
                                    ' (10,0), (10,10), (0,0).
                                    If solFlg > 0 And Hairetsu.stIrekoRange(irkNo).stRange2 IsNot Nothing Then
                                        ReDim rngPnt(UBound(Hairetsu.stIrekoRange(irkNo).stRange2))
                                        num = 0

                                        For j = 0 To UBound(Hairetsu.stIrekoRange(irkNo).stRange2)
                                            If j = 0 Then
                                                If Math.Abs(Hairetsu.stIrekoRange(irkNo).stRange2(0).ptX - Hairetsu.stIrekoRange(irkNo).stRange2(UBound(Hairetsu.stIrekoRange(irkNo).stRange2)).ptX) < 0.01 And
                                                           Math.Abs(Hairetsu.stIrekoRange(irkNo).stRange2(0).ptY - Hairetsu.stIrekoRange(irkNo).stRange2(UBound(Hairetsu.stIrekoRange(irkNo).stRange2)).ptY) < 0.01 Then
                                                Else
                                                    rngPnt(num).ptX = Hairetsu.stIrekoRange(irkNo).stRange2(0).ptX
                                                    rngPnt(num).ptY = Hairetsu.stIrekoRange(irkNo).stRange2(0).ptY
                                                    num = num + 1
                                                End If
                                            ElseIf Not (Math.Abs(Hairetsu.stIrekoRange(irkNo).stRange2(j).ptX - Hairetsu.stIrekoRange(irkNo).stRange2(j - 1).ptX) < 0.01 And
                                                           Math.Abs(Hairetsu.stIrekoRange(irkNo).stRange2(j).ptY - Hairetsu.stIrekoRange(irkNo).stRange2(j - 1).ptY) < 0.01) Then
                                                rngPnt(num).ptX = Hairetsu.stIrekoRange(irkNo).stRange2(j).ptX
                                                rngPnt(num).ptY = Hairetsu.stIrekoRange(irkNo).stRange2(j).ptY
                                                num = num + 1
                                            End If
                                        Next
                                        ' rngPnt was sized for the whole of stRange2 and is
                                        ' trimmed to the points kept.
                                        ReDim Preserve rngPnt(num - 1)
                                        sanFlg = 0
                                        ' sanFlg is cleared before each call, so the exit test
                                        ' reads only what this try left in it.
                                        ModelWork.SansyaMain(rngPnt, sanFlg, endFlg, passNo)

                                        ' Exit For here leaves the loop over rows of
                                        ' stPolylineRngIrk, since the loop over stRange2 has
                                        ' already ended; later rows are not grouped and irkNo is
                                        ' not advanced for this group.
                                        If endFlg = 1 Then
                                            Exit For
                                        Else
                                            ' IrkFlg is set once any try produced a nested range
                                            ' without endFlg 1.
                                            Hairetsu.IrkFlg = True
                                        End If
                                    End If
                                Loop

                                ' When all twenty tries are used up, the region count returned
                                ' becomes -1 and an error message reports that the inner region
                                ' could not be computed.
                                If passNo = 20 Then
                                    iRgnNum = -1
                                    MessageBox.Show("内側の領域算出に失敗しました。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End If

                                ' irkNo advances once per group handed to the solid loop, so it
                                ' indexes the next stIrekoRange record.
                                irkNo = irkNo + 1
                            End If
                        End If
                    End If
                Next

                ' Leftovers: each row never claimed as outer or child, with at least three points,
                ' is copied to stPolylineRngLft at the same row index, so the rows of that array
                ' between leftovers stay empty. A child removed as a grandchild is no longer in
                ' irkList unless it was added again, so it can land here.
                rngMax = Hairetsu.stPolylineRngIrk.GetLength(0) - 1
                For i = 0 To rngMax
                    If irkList.Contains(i) = False Then
                        pntMax = -1
                        For j = 0 To Hairetsu.stPolylineRngIrk.GetLength(1) - 1
                            If Hairetsu.stPolylineRngIrk(i, j).ptX = 0.0# And Hairetsu.stPolylineRngIrk(i, j).ptY = 0.0# Then Exit For
                            pntMax = pntMax + 1
                        Next
                        If pntMax > 1 Then
                            For j = 0 To pntMax
                                Hairetsu.stPolylineRngLft(i, j).ptX = Hairetsu.stPolylineRngIrk(i, j).ptX
                                Hairetsu.stPolylineRngLft(i, j).ptY = Hairetsu.stPolylineRngIrk(i, j).ptY
                            Next
                        End If
                    End If
                Next

                ' With no group handled, irkNo is 0 and stIrekoRange becomes empty.
                ReDim Preserve Hairetsu.stIrekoRange(irkNo - 1)
            End If
        End If
    End Sub

End Class
