' Lays out rows of hatch lines parallel to Hairetsu.BaseLine and splits each row into points with
' HtchSepMake, and separately traces a walking route along connected corridor offset segments. The
' two hatch methods share one pattern: size the Hairetsu.HtchLine1..3 arrays and the
' HtchLineSep1..3 point grids fresh, offset each row from the base line, store HtchSepMake's
' points per row, then trim the grids to the widest row. Hairetsu.stPolylineRng's first-dimension
' length sets the starting column count, so it must be assigned before either hatch method runs.
' HtchType 2 adds a second set of lines at TrnsAnglLPtch from the first, and HtchType 3 adds a
' third set beyond that. RoukaOfstMake uses none of that state; it chains segments by matching
' endpoints and returns the route and its length through ByRef arguments.
Imports ClassLibraryThings

Partial Public Class LineWork
    ''' <summary>
    ''' Builds RptNum + 1 rows, where row i is the base line moved i * TrnsAnglGPtch in Y when
    ''' AnglFlg is 0 or in X when AnglFlg is 90. Example: base (0,0)-(10,0), pitch 2, AnglFlg 0,
    ''' RptNum 2 gives rows at y = 0, 2 and 4. Any other AnglFlg moves nothing, so rows 1 onward
    ''' keep the values the ReDim gave them.
    ''' </summary>
    Public Sub EachSepMake1(ByVal RptNum As Integer, ByVal TrnsAnglGPtch As Double, ByVal TrnsAnglLPtch As Double, ByVal AnglFlg As Integer)

        Dim n As Integer
        Dim m As Integer

        ' The Sep arrays get kMax + 1 columns before trimming, and more when HtchSepMake
        ' returns more points for a row.
        Dim kMax As Integer = Hairetsu.stPolylineRng.GetLength(0) - 1

        ' ReDim without Preserve discards the previous call's rows and grids, so every cell
        ' HtchSepMake never writes starts from its default.
        ReDim Hairetsu.HtchLine1(RptNum)
        ReDim Hairetsu.HtchLine2(RptNum)
        ReDim Hairetsu.HtchLine3(RptNum)

        ReDim Hairetsu.HtchLineSep1(RptNum, kMax)
        ReDim Hairetsu.HtchLineSep2(RptNum, kMax)
        ReDim Hairetsu.HtchLineSep3(RptNum, kMax)

        Dim Sx1 As Double
        Dim Sy1 As Double
        Dim Ex1 As Double
        Dim Ey1 As Double

        Dim RecMaxCnt As Integer

        For i = 0 To RptNum
            ' Row 0 is the only place RecMaxCnt is reset, so this branch must run before any other
            ' row is counted.
            If i = 0 Then
                'ベース
                Hairetsu.HtchLine1(i).StPoint.ptX = Hairetsu.BaseLine.StPoint.ptX
                Hairetsu.HtchLine1(i).StPoint.ptY = Hairetsu.BaseLine.StPoint.ptY
                Hairetsu.HtchLine1(i).EnPoint.ptX = Hairetsu.BaseLine.EnPoint.ptX
                Hairetsu.HtchLine1(i).EnPoint.ptY = Hairetsu.BaseLine.EnPoint.ptY

                Sx1 = Hairetsu.HtchLine1(i).StPoint.ptX
                Sy1 = Hairetsu.HtchLine1(i).StPoint.ptY
                Ex1 = Hairetsu.HtchLine1(i).EnPoint.ptX
                Ey1 = Hairetsu.HtchLine1(i).EnPoint.ptY

                Dim Edt() As POINT = HtchSepMake(Sx1, Sy1, Ex1, Ey1)
                RecMaxCnt = 0
                ' ReDim Preserve can change only the last dimension of a multi-dimensional array,
                ' so growth is column-only and the row count stays RptNum + 1. Example: 5 columns
                ' (0..4) and a row of 7 points widen every row to columns 0..6.
                If UBound(Edt) > UBound(Hairetsu.HtchLineSep1, 2) Then ReDim Preserve Hairetsu.HtchLineSep1(RptNum, UBound(Edt))
                For j = 0 To UBound(Edt)
                    Hairetsu.HtchLineSep1(0, j).ptX = Edt(j).ptX
                    Hairetsu.HtchLineSep1(0, j).ptY = Edt(j).ptY


                    ' Points at exactly (0,0) are treated as empty, so the count is of non-origin
                    ' points, not of the array length.
                    If Not (Hairetsu.HtchLineSep1(0, j).ptX = 0 And Hairetsu.HtchLineSep1(0, j).ptY = 0) Then
                        RecMaxCnt = RecMaxCnt + 1
                    End If

                Next
            Else
                If AnglFlg = 0 Then
                    Hairetsu.HtchLine1(i).StPoint.ptX = Hairetsu.BaseLine.StPoint.ptX
                    Hairetsu.HtchLine1(i).StPoint.ptY = Hairetsu.BaseLine.StPoint.ptY + (TrnsAnglGPtch * i)
                    Hairetsu.HtchLine1(i).EnPoint.ptX = Hairetsu.BaseLine.EnPoint.ptX
                    Hairetsu.HtchLine1(i).EnPoint.ptY = Hairetsu.BaseLine.EnPoint.ptY + (TrnsAnglGPtch * i)
                ElseIf AnglFlg = 90 Then
                    Hairetsu.HtchLine1(i).StPoint.ptX = Hairetsu.BaseLine.StPoint.ptX + (TrnsAnglGPtch * i)
                    Hairetsu.HtchLine1(i).StPoint.ptY = Hairetsu.BaseLine.StPoint.ptY
                    Hairetsu.HtchLine1(i).EnPoint.ptX = Hairetsu.BaseLine.EnPoint.ptX + (TrnsAnglGPtch * i)
                    Hairetsu.HtchLine1(i).EnPoint.ptY = Hairetsu.BaseLine.EnPoint.ptY
                End If

                Sx1 = Hairetsu.HtchLine1(i).StPoint.ptX
                Sy1 = Hairetsu.HtchLine1(i).StPoint.ptY
                Ex1 = Hairetsu.HtchLine1(i).EnPoint.ptX
                Ey1 = Hairetsu.HtchLine1(i).EnPoint.ptY

                Dim Edt() As POINT = HtchSepMake(Sx1, Sy1, Ex1, Ey1)
                n = 0
                If UBound(Edt) > UBound(Hairetsu.HtchLineSep1, 2) Then ReDim Preserve Hairetsu.HtchLineSep1(RptNum, UBound(Edt))
                For j = 0 To UBound(Edt)
                    Hairetsu.HtchLineSep1(i, j).ptX = Edt(j).ptX
                    Hairetsu.HtchLineSep1(i, j).ptY = Edt(j).ptY

                    If Not (Hairetsu.HtchLineSep1(i, j).ptX = 0 And Hairetsu.HtchLineSep1(i, j).ptY = 0) Then
                        n = n + 1
                    End If

                Next

                ' RecMaxCnt ends as the largest non-origin point count over all rows of the first
                ' set.
                If n > RecMaxCnt Then RecMaxCnt = n
            End If

        Next

        ' Keeps only the first RecMaxCnt columns of every row, so each row's non-origin points are
        ' expected to fill its leading columns. Example: row counts 3, 5 and 4 trim the grid to
        ' columns 0..4.
        ReDim Preserve Hairetsu.HtchLineSep1(RptNum, RecMaxCnt - 1)

        ' Any HtchType other than 2 or 3 leaves HtchLine2/3 and their grids as the ReDim left
        ' them, with kMax + 1 untrimmed columns.
        If Hairetsu.HtchType = 2 Or Hairetsu.HtchType = 3 Then
            For i = 0 To RptNum
                If AnglFlg = 0 Then
                    Hairetsu.HtchLine2(i).StPoint.ptX = Hairetsu.HtchLine1(i).StPoint.ptX
                    ' Each second line is its first-set row shifted once more by TrnsAnglLPtch on
                    ' the same axis; the base-pitch offset is already inside HtchLine1.
                    Hairetsu.HtchLine2(i).StPoint.ptY = Hairetsu.HtchLine1(i).StPoint.ptY + TrnsAnglLPtch
                    Hairetsu.HtchLine2(i).EnPoint.ptX = Hairetsu.HtchLine1(i).EnPoint.ptX
                    Hairetsu.HtchLine2(i).EnPoint.ptY = Hairetsu.HtchLine1(i).EnPoint.ptY + TrnsAnglLPtch
                ElseIf AnglFlg = 90 Then
                    Hairetsu.HtchLine2(i).StPoint.ptX = Hairetsu.HtchLine1(i).StPoint.ptX + TrnsAnglLPtch
                    Hairetsu.HtchLine2(i).StPoint.ptY = Hairetsu.HtchLine1(i).StPoint.ptY
                    Hairetsu.HtchLine2(i).EnPoint.ptX = Hairetsu.HtchLine1(i).EnPoint.ptX + TrnsAnglLPtch
                    Hairetsu.HtchLine2(i).EnPoint.ptY = Hairetsu.HtchLine1(i).EnPoint.ptY
                End If

                Sx1 = Hairetsu.HtchLine2(i).StPoint.ptX
                Sy1 = Hairetsu.HtchLine2(i).StPoint.ptY
                Ex1 = Hairetsu.HtchLine2(i).EnPoint.ptX
                Ey1 = Hairetsu.HtchLine2(i).EnPoint.ptY

                Dim Edt() As POINT = HtchSepMake(Sx1, Sy1, Ex1, Ey1)
                m = 0
                If UBound(Edt) > UBound(Hairetsu.HtchLineSep2, 2) Then ReDim Preserve Hairetsu.HtchLineSep2(RptNum, UBound(Edt))
                For j = 0 To UBound(Edt)
                    Hairetsu.HtchLineSep2(i, j).ptX = Edt(j).ptX
                    Hairetsu.HtchLineSep2(i, j).ptY = Edt(j).ptY

                    If Not (Hairetsu.HtchLineSep2(i, j).ptX = 0 And Hairetsu.HtchLineSep2(i, j).ptY = 0) Then
                        m = m + 1
                    End If
                Next

                ' RecMaxCnt is not reset, so HtchLineSep2 is trimmed to the widest row across the
                ' first and second sets. Example: a first-set maximum of 4 and a second-set
                ' maximum of 3 still leaves 4 columns.
                If m > RecMaxCnt Then RecMaxCnt = m

            Next

            ReDim Preserve Hairetsu.HtchLineSep2(RptNum, RecMaxCnt - 1)

            If Hairetsu.HtchType = 3 Then
                For i = 0 To RptNum
                    If AnglFlg = 0 Then
                        Hairetsu.HtchLine3(i).StPoint.ptX = Hairetsu.HtchLine2(i).StPoint.ptX
                        ' Third lines are offset from the second ones, so they lie 2 *
                        ' TrnsAnglLPtch from the first set.
                        Hairetsu.HtchLine3(i).StPoint.ptY = Hairetsu.HtchLine2(i).StPoint.ptY + TrnsAnglLPtch
                        Hairetsu.HtchLine3(i).EnPoint.ptX = Hairetsu.HtchLine2(i).EnPoint.ptX
                        Hairetsu.HtchLine3(i).EnPoint.ptY = Hairetsu.HtchLine2(i).EnPoint.ptY + TrnsAnglLPtch
                    ElseIf AnglFlg = 90 Then
                        Hairetsu.HtchLine3(i).StPoint.ptX = Hairetsu.HtchLine2(i).StPoint.ptX + TrnsAnglLPtch
                        Hairetsu.HtchLine3(i).StPoint.ptY = Hairetsu.HtchLine2(i).StPoint.ptY
                        Hairetsu.HtchLine3(i).EnPoint.ptX = Hairetsu.HtchLine2(i).EnPoint.ptX + TrnsAnglLPtch
                        Hairetsu.HtchLine3(i).EnPoint.ptY = Hairetsu.HtchLine2(i).EnPoint.ptY
                    End If

                    Sx1 = Hairetsu.HtchLine3(i).StPoint.ptX
                    Sy1 = Hairetsu.HtchLine3(i).StPoint.ptY
                    Ex1 = Hairetsu.HtchLine3(i).EnPoint.ptX
                    Ey1 = Hairetsu.HtchLine3(i).EnPoint.ptY

                    Dim Edt() As POINT = HtchSepMake(Sx1, Sy1, Ex1, Ey1)
                    m = 0
                    If UBound(Edt) > UBound(Hairetsu.HtchLineSep3, 2) Then ReDim Preserve Hairetsu.HtchLineSep3(RptNum, UBound(Edt))
                    For j = 0 To UBound(Edt)

                        Hairetsu.HtchLineSep3(i, j).ptX = Edt(j).ptX
                        Hairetsu.HtchLineSep3(i, j).ptY = Edt(j).ptY

                        If Not (Hairetsu.HtchLineSep3(i, j).ptX = 0 And Hairetsu.HtchLineSep3(i, j).ptY = 0) Then
                            m = m + 1
                        End If
                    Next

                    ' The running maximum carries over again, so HtchLineSep3 is as wide as the
                    ' widest row of all three sets.
                    If m > RecMaxCnt Then RecMaxCnt = m

                Next

                ReDim Preserve Hairetsu.HtchLineSep3(RptNum, RecMaxCnt - 1)

            End If
        End If
    End Sub
    ''' <summary>
    ''' Same splitting, counting and trimming as EachSepMake1, but with rows on both sides of the
    ''' base line in arrays of RptNum * 2 + 2 rows. Indices 0..RptNum hold base plus i pitches,
    ''' indices RptNum + 2..RptNum * 2 + 1 hold base minus i pitches for i = 1..RptNum, and index
    ''' RptNum + 1 is not written by either HtchLine1 loop. Example: RptNum 2 gives 6 rows: 0, +1,
    ''' +2 pitches at 0..2, nothing at 3, -1 and -2 pitches at 4 and 5.
    ''' </summary>
    Public Sub EachSepMake2(ByVal RptNum As Integer, ByVal TrnsAnglGPtch As Double, ByVal TrnsAnglLPtch As Double, ByVal AnglFlg As Integer)

        Dim n As Integer
        Dim m As Integer


        Dim kMax As Integer = Hairetsu.stPolylineRng.GetLength(0) - 1

        ReDim Hairetsu.HtchLine1(RptNum * 2 + 1)
        ReDim Hairetsu.HtchLine2(RptNum * 2 + 1)
        ReDim Hairetsu.HtchLine3(RptNum * 2 + 1)

        ReDim Hairetsu.HtchLineSep1(RptNum * 2 + 1, kMax)
        ReDim Hairetsu.HtchLineSep2(RptNum * 2 + 1, kMax)
        ReDim Hairetsu.HtchLineSep3(RptNum * 2 + 1, kMax)

        Dim Sx1 As Double
        Dim Sy1 As Double
        Dim Ex1 As Double
        Dim Ey1 As Double

        Dim RecMaxCnt As Integer

        For i = 0 To RptNum
            If i = 0 Then
                'ベース
                Hairetsu.HtchLine1(i).StPoint.ptX = Hairetsu.BaseLine.StPoint.ptX
                Hairetsu.HtchLine1(i).StPoint.ptY = Hairetsu.BaseLine.StPoint.ptY
                Hairetsu.HtchLine1(i).EnPoint.ptX = Hairetsu.BaseLine.EnPoint.ptX
                Hairetsu.HtchLine1(i).EnPoint.ptY = Hairetsu.BaseLine.EnPoint.ptY

                Sx1 = Hairetsu.HtchLine1(i).StPoint.ptX
                Sy1 = Hairetsu.HtchLine1(i).StPoint.ptY
                Ex1 = Hairetsu.HtchLine1(i).EnPoint.ptX
                Ey1 = Hairetsu.HtchLine1(i).EnPoint.ptY

                Dim Edt() As POINT = HtchSepMake(Sx1, Sy1, Ex1, Ey1)
                RecMaxCnt = 0
                If UBound(Edt) > UBound(Hairetsu.HtchLineSep1, 2) Then ReDim Preserve Hairetsu.HtchLineSep1(RptNum * 2 + 1, UBound(Edt))
                For j = 0 To UBound(Edt)
                    Hairetsu.HtchLineSep1(0, j).ptX = Edt(j).ptX
                    Hairetsu.HtchLineSep1(0, j).ptY = Edt(j).ptY


                    If Not (Hairetsu.HtchLineSep1(0, j).ptX = 0 And Hairetsu.HtchLineSep1(0, j).ptY = 0) Then
                        RecMaxCnt = RecMaxCnt + 1
                    End If

                Next
            Else
                If AnglFlg = 0 Then
                    Hairetsu.HtchLine1(i).StPoint.ptX = Hairetsu.BaseLine.StPoint.ptX
                    Hairetsu.HtchLine1(i).StPoint.ptY = Hairetsu.BaseLine.StPoint.ptY + (TrnsAnglGPtch * i)
                    Hairetsu.HtchLine1(i).EnPoint.ptX = Hairetsu.BaseLine.EnPoint.ptX
                    Hairetsu.HtchLine1(i).EnPoint.ptY = Hairetsu.BaseLine.EnPoint.ptY + (TrnsAnglGPtch * i)
                ElseIf AnglFlg = 90 Then
                    Hairetsu.HtchLine1(i).StPoint.ptX = Hairetsu.BaseLine.StPoint.ptX + (TrnsAnglGPtch * i)
                    Hairetsu.HtchLine1(i).StPoint.ptY = Hairetsu.BaseLine.StPoint.ptY
                    Hairetsu.HtchLine1(i).EnPoint.ptX = Hairetsu.BaseLine.EnPoint.ptX + (TrnsAnglGPtch * i)
                    Hairetsu.HtchLine1(i).EnPoint.ptY = Hairetsu.BaseLine.EnPoint.ptY
                End If

                Sx1 = Hairetsu.HtchLine1(i).StPoint.ptX
                Sy1 = Hairetsu.HtchLine1(i).StPoint.ptY
                Ex1 = Hairetsu.HtchLine1(i).EnPoint.ptX
                Ey1 = Hairetsu.HtchLine1(i).EnPoint.ptY

                Dim Edt() As POINT = HtchSepMake(Sx1, Sy1, Ex1, Ey1)
                n = 0
                If UBound(Edt) > UBound(Hairetsu.HtchLineSep1, 2) Then ReDim Preserve Hairetsu.HtchLineSep1(RptNum * 2 + 1, UBound(Edt))
                For j = 0 To UBound(Edt)
                    Hairetsu.HtchLineSep1(i, j).ptX = Edt(j).ptX
                    Hairetsu.HtchLineSep1(i, j).ptY = Edt(j).ptY

                    If Not (Hairetsu.HtchLineSep1(i, j).ptX = 0 And Hairetsu.HtchLineSep1(i, j).ptY = 0) Then
                        n = n + 1
                    End If

                Next

                If n > RecMaxCnt Then RecMaxCnt = n
            End If

        Next

        For i = 0 To RptNum
            ' i = 0 would repeat the base row, so this loop fills only i >= 1, at index RptNum + 1
            ' + i.
            If Not i = 0 Then
                If AnglFlg = 0 Then
                    Hairetsu.HtchLine1(RptNum + 1 + i).StPoint.ptX = Hairetsu.BaseLine.StPoint.ptX
                    ' Subtracting the pitch puts these rows at lower Y for AnglFlg 0 or lower X
                    ' for AnglFlg 90.
                    Hairetsu.HtchLine1(RptNum + 1 + i).StPoint.ptY = Hairetsu.BaseLine.StPoint.ptY - (TrnsAnglGPtch * i)
                    Hairetsu.HtchLine1(RptNum + 1 + i).EnPoint.ptX = Hairetsu.BaseLine.EnPoint.ptX
                    Hairetsu.HtchLine1(RptNum + 1 + i).EnPoint.ptY = Hairetsu.BaseLine.EnPoint.ptY - (TrnsAnglGPtch * i)
                ElseIf AnglFlg = 90 Then
                    Hairetsu.HtchLine1(RptNum + 1 + i).StPoint.ptX = Hairetsu.BaseLine.StPoint.ptX - (TrnsAnglGPtch * i)
                    Hairetsu.HtchLine1(RptNum + 1 + i).StPoint.ptY = Hairetsu.BaseLine.StPoint.ptY
                    Hairetsu.HtchLine1(RptNum + 1 + i).EnPoint.ptX = Hairetsu.BaseLine.EnPoint.ptX - (TrnsAnglGPtch * i)
                    Hairetsu.HtchLine1(RptNum + 1 + i).EnPoint.ptY = Hairetsu.BaseLine.EnPoint.ptY
                End If

                Sx1 = Hairetsu.HtchLine1(RptNum + 1 + i).StPoint.ptX
                Sy1 = Hairetsu.HtchLine1(RptNum + 1 + i).StPoint.ptY
                Ex1 = Hairetsu.HtchLine1(RptNum + 1 + i).EnPoint.ptX
                Ey1 = Hairetsu.HtchLine1(RptNum + 1 + i).EnPoint.ptY

                Dim Edt() As POINT = HtchSepMake(Sx1, Sy1, Ex1, Ey1)
                m = 0
                If UBound(Edt) > UBound(Hairetsu.HtchLineSep1, 2) Then ReDim Preserve Hairetsu.HtchLineSep1(RptNum * 2 + 1, UBound(Edt))
                For j = 0 To UBound(Edt)
                    Hairetsu.HtchLineSep1(RptNum + 1 + i, j).ptX = Edt(j).ptX
                    Hairetsu.HtchLineSep1(RptNum + 1 + i, j).ptY = Edt(j).ptY

                    If Not (Hairetsu.HtchLineSep1(RptNum + 1 + i, j).ptX = 0 And Hairetsu.HtchLineSep1(RptNum + 1 + i, j).ptY = 0) Then
                        m = m + 1
                    End If

                Next

                ' The mirrored rows feed the same RecMaxCnt, so the trim below fits both sides.
                If m > RecMaxCnt Then RecMaxCnt = m
            End If
        Next

        ReDim Preserve Hairetsu.HtchLineSep1(RptNum * 2 + 1, RecMaxCnt - 1)

        If Hairetsu.HtchType = 2 Or Hairetsu.HtchType = 3 Then
            ' Runs over every index including RptNum + 1, so that row's second and third lines are
            ' derived from whatever HtchLine1 holds there.
            For i = 0 To RptNum * 2 + 1
                If AnglFlg = 0 Then
                    Hairetsu.HtchLine2(i).StPoint.ptX = Hairetsu.HtchLine1(i).StPoint.ptX
                    Hairetsu.HtchLine2(i).StPoint.ptY = Hairetsu.HtchLine1(i).StPoint.ptY + TrnsAnglLPtch
                    Hairetsu.HtchLine2(i).EnPoint.ptX = Hairetsu.HtchLine1(i).EnPoint.ptX
                    Hairetsu.HtchLine2(i).EnPoint.ptY = Hairetsu.HtchLine1(i).EnPoint.ptY + TrnsAnglLPtch
                ElseIf AnglFlg = 90 Then
                    Hairetsu.HtchLine2(i).StPoint.ptX = Hairetsu.HtchLine1(i).StPoint.ptX + TrnsAnglLPtch
                    Hairetsu.HtchLine2(i).StPoint.ptY = Hairetsu.HtchLine1(i).StPoint.ptY
                    Hairetsu.HtchLine2(i).EnPoint.ptX = Hairetsu.HtchLine1(i).EnPoint.ptX + TrnsAnglLPtch
                    Hairetsu.HtchLine2(i).EnPoint.ptY = Hairetsu.HtchLine1(i).EnPoint.ptY
                End If

                Sx1 = Hairetsu.HtchLine2(i).StPoint.ptX
                Sy1 = Hairetsu.HtchLine2(i).StPoint.ptY
                Ex1 = Hairetsu.HtchLine2(i).EnPoint.ptX
                Ey1 = Hairetsu.HtchLine2(i).EnPoint.ptY

                Dim Edt() As POINT = HtchSepMake(Sx1, Sy1, Ex1, Ey1)
                m = 0
                If UBound(Edt) > UBound(Hairetsu.HtchLineSep2, 2) Then ReDim Preserve Hairetsu.HtchLineSep2(RptNum * 2 + 1, UBound(Edt))
                For j = 0 To UBound(Edt)
                    Hairetsu.HtchLineSep2(i, j).ptX = Edt(j).ptX
                    Hairetsu.HtchLineSep2(i, j).ptY = Edt(j).ptY

                    If Not (Hairetsu.HtchLineSep2(i, j).ptX = 0 And Hairetsu.HtchLineSep2(i, j).ptY = 0) Then
                        m = m + 1
                    End If
                Next

                If m > RecMaxCnt Then RecMaxCnt = m

            Next

            ReDim Preserve Hairetsu.HtchLineSep2(RptNum * 2 + 1, RecMaxCnt - 1)

            If Hairetsu.HtchType = 3 Then
                For i = 0 To RptNum * 2 + 1
                    If AnglFlg = 0 Then
                        Hairetsu.HtchLine3(i).StPoint.ptX = Hairetsu.HtchLine2(i).StPoint.ptX
                        Hairetsu.HtchLine3(i).StPoint.ptY = Hairetsu.HtchLine2(i).StPoint.ptY + TrnsAnglLPtch
                        Hairetsu.HtchLine3(i).EnPoint.ptX = Hairetsu.HtchLine2(i).EnPoint.ptX
                        Hairetsu.HtchLine3(i).EnPoint.ptY = Hairetsu.HtchLine2(i).EnPoint.ptY + TrnsAnglLPtch
                    ElseIf AnglFlg = 90 Then
                        Hairetsu.HtchLine3(i).StPoint.ptX = Hairetsu.HtchLine2(i).StPoint.ptX + TrnsAnglLPtch
                        Hairetsu.HtchLine3(i).StPoint.ptY = Hairetsu.HtchLine2(i).StPoint.ptY
                        Hairetsu.HtchLine3(i).EnPoint.ptX = Hairetsu.HtchLine2(i).EnPoint.ptX + TrnsAnglLPtch
                        Hairetsu.HtchLine3(i).EnPoint.ptY = Hairetsu.HtchLine2(i).EnPoint.ptY
                    End If

                    Sx1 = Hairetsu.HtchLine3(i).StPoint.ptX
                    Sy1 = Hairetsu.HtchLine3(i).StPoint.ptY
                    Ex1 = Hairetsu.HtchLine3(i).EnPoint.ptX
                    Ey1 = Hairetsu.HtchLine3(i).EnPoint.ptY

                    Dim Edt() As POINT = HtchSepMake(Sx1, Sy1, Ex1, Ey1)
                    m = 0
                    If UBound(Edt) > UBound(Hairetsu.HtchLineSep3, 2) Then ReDim Preserve Hairetsu.HtchLineSep3(RptNum * 2 + 1, UBound(Edt))
                    For j = 0 To UBound(Edt)

                        Hairetsu.HtchLineSep3(i, j).ptX = Edt(j).ptX
                        Hairetsu.HtchLineSep3(i, j).ptY = Edt(j).ptY

                        If Not (Hairetsu.HtchLineSep3(i, j).ptX = 0 And Hairetsu.HtchLineSep3(i, j).ptY = 0) Then
                            m = m + 1
                        End If
                    Next

                    If m > RecMaxCnt Then RecMaxCnt = m

                Next

                ReDim Preserve Hairetsu.HtchLineSep3(RptNum * 2 + 1, RecMaxCnt - 1)

            End If
        End If
    End Sub
    ''' <summary>
    ''' Walks from StPoint along segments in row Num of RoomRoukaOfst, each step taking the first
    ''' segment whose start (RvrsFlg 1) or end (RvrsFlg 2) lies within 0.0001 of the current point
    ''' in both X and Y, and moving to its other end. Each step becomes one HokouRouka entry and
    ''' adds its length to TtlLng. The walk stops when a reached point meets a RoukaKaidanPreLn
    ''' endpoint in row Num, when no segment continues, or after Ts * 2 passes.
    ''' </summary>
    Sub RoukaOfstMake(ByVal Num As Integer, ByVal Ts As Integer, ByVal RvrsFlg As Integer, ByVal StPoint As POINT, ByVal RoomRoukaOfst(,) As Line, ByVal RoukaKaidanPreLn(,) As Line, ByVal RoukaKaidanLst(,) As Line, ByVal KaidanNum As Integer, ByRef HokouRouka() As Line, ByRef TtlLng As Double)
        ' Reserves Ts + 3 entries when Ts >= -2 and one entry otherwise; the array is resized
        ' again only for the two stair endings.
        If Ts + 2 > -1 Then
            ReDim HokouRouka(Ts + 2)
        Else
            ReDim HokouRouka(0)
        End If

        Dim i As Integer
        Dim j As Integer
        Dim n As Integer

        '次処理の始点
        Dim Ex As Double = StPoint.ptX
        Dim Ey As Double = StPoint.ptY
        'オフセット線が繋がっている始点から終点
        Dim Sx1 As Double
        Dim Sy1 As Double
        Dim Ex1 As Double
        Dim Ey1 As Double

        Dim EndFlg As Integer = 0

        ' Entry 0 starts at StPoint; each later entry starts where the previous one ended.
        HokouRouka(0).StPoint.ptX = Ex
        HokouRouka(0).StPoint.ptY = Ey


        Dim Ex2 As Double = Ex
        Dim Ey2 As Double = Ey
        Dim SetFlg As Integer
        Dim BasePointFlg As Integer
        Dim RecCnt As Integer = 0
        ' TtlLng is ByRef and reset here, so the caller's value is replaced, not added to.
        TtlLng = 0
        j = 0
        ' RecCnt counts passes whether or not they match, so a chain that returns to an earlier
        ' point still ends; with Ts of 0 or less the body never runs and only entry 0's start is
        ' set.
        Do While EndFlg = 0 And RecCnt < Ts * 2
            RecCnt = RecCnt + 1
            If j > 0 Then
                HokouRouka(j).StPoint.ptX = Ex2
                HokouRouka(j).StPoint.ptY = Ey2
                Ex = Ex2
                Ey = Ey2
            ElseIf j = 0 Then
                ' Direction is taken once from RvrsFlg and each later match reassigns the same
                ' value, so it never switches mid-walk. A value other than 1 or 2 matches nothing
                ' and ends the walk with EndFlg 3.
                BasePointFlg = RvrsFlg
            End If

            'Flg = 1 -> Sx --- Ex
            'Flg = 2 -> Ex --- Sx 
            SetFlg = 0
            ' Column i is used for i < Ts, column Ts at i = Ts and column i - Ts above that, so
            ' columns 0 to Ts are tried in that order and the first match wins.
            For i = 0 To Ts * 2
                If i < Ts Then
                    Sx1 = RoomRoukaOfst(Num, i).StPoint.ptX
                    Sy1 = RoomRoukaOfst(Num, i).StPoint.ptY
                    Ex1 = RoomRoukaOfst(Num, i).EnPoint.ptX
                    Ey1 = RoomRoukaOfst(Num, i).EnPoint.ptY
                ElseIf i = Ts Then
                    Sx1 = RoomRoukaOfst(Num, Ts).StPoint.ptX
                    Sy1 = RoomRoukaOfst(Num, Ts).StPoint.ptY
                    Ex1 = RoomRoukaOfst(Num, Ts).EnPoint.ptX
                    Ey1 = RoomRoukaOfst(Num, Ts).EnPoint.ptY
                Else
                    Sx1 = RoomRoukaOfst(Num, i - Ts).StPoint.ptX
                    Sy1 = RoomRoukaOfst(Num, i - Ts).StPoint.ptY
                    Ex1 = RoomRoukaOfst(Num, i - Ts).EnPoint.ptX
                    Ey1 = RoomRoukaOfst(Num, i - Ts).EnPoint.ptY
                End If
                ' Forward match: the walk continues from the segment's end. Example: at (0,0) with
                ' segment (0,0)-(3,4), the step ends at (3,4) and TtlLng grows by 5.
                If (Math.Abs(Ex - Sx1) < 0.0001 And Math.Abs(Ey - Sy1) < 0.0001) And BasePointFlg = 1 Then
                    Ex2 = Ex1
                    Ey2 = Ey1
                    HokouRouka(j).EnPoint.ptX = Ex1
                    HokouRouka(j).EnPoint.ptY = Ey1
                    BasePointFlg = 1
                    j = j + 1

                    SetFlg = 1
                    Exit For
                ElseIf (Math.Abs(Ex - Ex1) < 0.0001 And Math.Abs(Ey - Ey1) < 0.0001) And BasePointFlg = 2 Then
                    Ex2 = Sx1
                    Ey2 = Sy1
                    HokouRouka(j).EnPoint.ptX = Sx1
                    HokouRouka(j).EnPoint.ptY = Sy1
                    BasePointFlg = 2
                    j = j + 1

                    SetFlg = 2
                    Exit For
                End If
            Next
            ' When no line matched, Ex2 still equals Ex, so this adds zero.
            TtlLng = TtlLng + (Math.Sqrt(((Ex - Ex2) ^ 2) + ((Ey - Ey2) ^ 2)))

            ' Only points reached by a step are tested against the stair segments, so StPoint
            ' lying on one does not end the walk before the first step.
            If SetFlg > 0 Then

                'kaidan
                For n = 0 To KaidanNum
                    ' Tests n from 0 to KaidanNum inclusive; reaching a PreLn start gives EndFlg
                    ' 1, reaching its end gives EndFlg 2, and n keeps the matched index after Exit
                    ' For.
                    If Math.Abs(Ex2 - RoukaKaidanPreLn(Num, n).StPoint.ptX) < 0.0001 And Math.Abs(Ey2 - RoukaKaidanPreLn(Num, n).StPoint.ptY) < 0.0001 Then
                        EndFlg = 1
                        Exit For
                    ElseIf Math.Abs(Ex2 - RoukaKaidanPreLn(Num, n).EnPoint.ptX) < 0.0001 And Math.Abs(Ey2 - RoukaKaidanPreLn(Num, n).EnPoint.ptY) < 0.0001 Then
                        EndFlg = 2
                        Exit For
                    End If
                Next
            Else
                ' No segment continues from the current point, so the route stops with no stair
                ' tail and HokouRouka keeps its reserved size.
                EndFlg = 3
            End If
        Loop

        ' EndFlg 1 and 2 are set only together with the early exit from the stair loop, so n here
        ' is the matched stair index.
        If EndFlg = 1 Then
            ' Appends the matched RoukaKaidanLst segment reversed, from its end to its start,
            ' without adding its length to TtlLng.
            HokouRouka(j).StPoint.ptX = RoukaKaidanLst(Num, n).EnPoint.ptX
            HokouRouka(j).StPoint.ptY = RoukaKaidanLst(Num, n).EnPoint.ptY
            HokouRouka(j).EnPoint.ptX = RoukaKaidanLst(Num, n).StPoint.ptX
            HokouRouka(j).EnPoint.ptY = RoukaKaidanLst(Num, n).StPoint.ptY

            ' An upper bound of j keeps entries 0..j: every walked step plus the stair segment.
            ReDim Preserve HokouRouka(j - 1 + 1)
        ElseIf EndFlg = 2 Then
            ' EndFlg 2 appends the matched PreLn segment reversed and then the Lst segment
            ' reversed, leaving j + 2 entries.
            HokouRouka(j).StPoint.ptX = RoukaKaidanPreLn(Num, n).EnPoint.ptX
            HokouRouka(j).StPoint.ptY = RoukaKaidanPreLn(Num, n).EnPoint.ptY
            HokouRouka(j).EnPoint.ptX = RoukaKaidanPreLn(Num, n).StPoint.ptX
            HokouRouka(j).EnPoint.ptY = RoukaKaidanPreLn(Num, n).StPoint.ptY

            HokouRouka(j + 1).StPoint.ptX = RoukaKaidanLst(Num, n).EnPoint.ptX
            HokouRouka(j + 1).StPoint.ptY = RoukaKaidanLst(Num, n).EnPoint.ptY
            HokouRouka(j + 1).EnPoint.ptX = RoukaKaidanLst(Num, n).StPoint.ptX
            HokouRouka(j + 1).EnPoint.ptY = RoukaKaidanLst(Num, n).StPoint.ptY

            ReDim Preserve HokouRouka(j + 1)

            ' Only the PreLn length joins TtlLng; the Lst segment at j + 1 is not counted, as in
            ' the EndFlg 1 branch.
            TtlLng = TtlLng + (Math.Sqrt(((RoukaKaidanPreLn(Num, n).EnPoint.ptX - RoukaKaidanPreLn(Num, n).StPoint.ptX) ^ 2) + ((RoukaKaidanPreLn(Num, n).EnPoint.ptY - RoukaKaidanPreLn(Num, n).StPoint.ptY) ^ 2)))

        End If
    End Sub

End Class
