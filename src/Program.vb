''' <summary>
''' Jw_cad の外部変形として起動する。カレントフォルダの JWC_TEMP.TXT を読み、args(0) の処理
''' （hatch・solid・route）を行って、その結果だけで JWC_TEMP.TXT を書き換える。
''' 続く引数は 名前=値 の設定。中止したときはファイルをそのまま残す（Jw_cad は「未実行」）。
''' </summary>
Module Program

    ''' <summary>
    ''' The external process reads its input from this file in the working directory and writes its
    ''' output back to the same file. The file is overwritten only when at least one output record
    ''' was produced, so an aborted or empty run leaves the input exactly as it was.
    ''' </summary>
    Const TEMP_FILE As String = "JWC_TEMP.TXT"

    ReadOnly SJis As System.Text.Encoding = System.Text.Encoding.GetEncoding(932)
    ''' <summary>
    ''' Every number that is parsed or formatted uses this culture, so decimal points stay '.'
    ''' whatever the system locale is.
    ''' </summary>
    ReadOnly Inv As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

    <STAThread>
    Sub Main(ByVal args() As String)
        Dim job As String = ""
        ' These are the defaults. Each name=value argument overwrites an entry or adds a new one.
        ' Values stay strings until they are used, where CSng, CBool or CInt convert them.
        Dim stt As New Dictionary(Of String, String) From {
            {"lc", "-1"}, {"CrtAng", "3"}, {"PntDst", "1"}, {"MaxWallWdth", "300"}, {"MinWallWdth", "50"},
            {"MaxClmnWdth", "600"}, {"KabeYuka", "True"}, {"Ireko", "False"}, {"LnAngl", "45"}, {"GrpPtch", "100"},
            {"LnPtch", "30"}, {"HtchType", "1"}, {"CrdrDist", "300"}, {"ChoiceRoom", ""}}
        Dim i, n, ok, ng As Integer
        Dim lw As New LineWork
        Dim bWallMake As Boolean
        Dim outLst As New List(Of String)

        If args.Length > 0 Then job = args(0)
        If job <> "hatch" And job <> "solid" And job <> "route" Then
            MessageBox.Show("処理名（hatch・solid・route）が正しくありません：" & job, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        If IO.File.Exists(TEMP_FILE) = False Then
            MessageBox.Show(TEMP_FILE & " がありません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' The loop starts at 1 to skip the job name. Each argument is split at its first '=', so
        ' "a=b=c" gives key "a" and value "b=c". Arguments without '=' are ignored.
        For i = 1 To UBound(args)
            If args(i).Contains("=") Then stt(args(i).Substring(0, args(i).IndexOf("="))) = args(i).Substring(args(i).IndexOf("=") + 1)
        Next

        ' ReadTemp fills the shared Hairetsu arrays and resets ClrFree, and it does this before
        ' any LineWork call below.
        ReadTemp(TEMP_FILE)
        lw.MaxWallWdth = CSng(stt("MaxWallWdth"))
        lw.MinWallWdth = CSng(stt("MinWallWdth"))
        lw.MaxClmnWdth = CSng(stt("MaxClmnWdth"))
        ' The route job always turns KabeYuka on, and the solid job always turns Ireko on,
        ' whatever the settings say.
        lw.KabeYuka = CBool(stt("KabeYuka")) Or job = "route"
        lw.Ireko = CBool(stt("Ireko")) Or job = "solid"
        lw.ChoiceRoom = stt("ChoiceRoom")
        Hairetsu.LnAngl = CDbl(stt("LnAngl"))
        Hairetsu.GrpPtch = CDbl(stt("GrpPtch"))
        Hairetsu.LnPtch = CDbl(stt("LnPtch"))
        Hairetsu.HtchType = CInt(stt("HtchType"))
        bWallMake = (job = "route")

        ' ParaLineMake returns its count through n. Zero leads to the retry loop, and a negative
        ' value ends the run without writing.
        lw.ParaLineMake(CInt(stt("lc")), bWallMake, CSng(stt("CrtAng")), CSng(stt("PntDst")), n)
        '壁の線色が見つからないときは、追加入力で線色を聞き直す
        Do While n = 0
            ' Cancelling the dialog leaves the temp file untouched. After OK, the call is repeated
            ' with lc 0 and ClrFree False, and this continues while n stays 0.
            Using dlg As New 追加入力
                If dlg.ShowDialog() <> DialogResult.OK Then Exit Sub
            End Using
            Hairetsu.ClrFree = False
            lw.ParaLineMake(0, bWallMake, CSng(stt("CrtAng")), CSng(stt("PntDst")), n)
        Loop
        If n < 0 Then Exit Sub

        If job = "hatch" Then
            lw.HatchMake(True)
            ' Any of the three separated hatch arrays may be Nothing, and those are skipped.
            For Each sep In {Hairetsu.HtchLineSep1, Hairetsu.HtchLineSep2, Hairetsu.HtchLineSep3}
                If sep IsNot Nothing Then
                    For i = 0 To sep.GetLength(0) - 1
                        Dim pts() As Hairetsu.POINT = RowPoints(sep, i)
                        ' Points are paired from index 1, so index 0 is never output. With five
                        ' points (indices 0 to 4), k takes 2 and 4, which gives segments 1–2 and
                        ' 3–4.
                        For k = 2 To UBound(pts) Step 2
                            outLst.Add(LineRec(pts(k - 1), pts(k)))
                        Next
                    Next
                End If
            Next
        ElseIf job = "solid" Then
            Dim polys As New List(Of Hairetsu.POINT())
            ' Polygons are gathered in this order: each row of stRange1, then stRange2 for every
            ' Ireko range, and finally the rows of stPolylineRngLft.
            For Each irk In Hairetsu.stIrekoRange
                For i = 0 To irk.stRange1.GetLength(0) - 1
                    polys.Add(RowPoints(irk.stRange1, i))
                Next
                polys.Add(irk.stRange2)
            Next
            For i = 0 To Hairetsu.stPolylineRngLft.GetLength(0) - 1
                polys.Add(RowPoints(Hairetsu.stPolylineRngLft, i))
            Next
            For Each poly In polys
                poly = OpenPoly(poly)
                ' After OpenPoly, only polygons with at least three distinct points are
                ' triangulated.
                If UBound(poly) >= 2 Then
                    ModelWork.SansyaMain(poly, ok, ng, 1)
                    ' ng = 1 stops the whole run before anything is written, even if earlier
                    ' polygons already produced "sl" records.
                    If ng = 1 Then Exit Sub
                    For Each tri In Hairetsu.stTriAngle
                        outLst.Add("sl " & Num(tri.TopPnt.ptX) & " " & Num(tri.TopPnt.ptY) & " " & Num(tri.BasePntA.ptX) & " " & Num(tri.BasePntA.ptY) & " " & Num(tri.BasePntB.ptX) & " " & Num(tri.BasePntB.ptY))
                    Next
                End If
            Next
        Else
            ' Erase sets the array to Nothing, so a Nothing value afterwards means RoomMake
            ' produced no routes.
            Erase Hairetsu.stHokou
            lw.RoomMake(CSng(stt("CrdrDist")))
            If Hairetsu.stHokou IsNot Nothing Then
                For i = 0 To Hairetsu.stHokou.GetLength(0) - 1
                    Dim pts() As Hairetsu.POINT = RowPoints(Hairetsu.stHokou, i)
                    Dim lng As Double = 0
                    For k = 1 To UBound(pts)
                        outLst.Add(LineRec(pts(k - 1), pts(k)))
                        lng = lng + Math.Sqrt((pts(k).ptX - pts(k - 1).ptX) ^ 2 + (pts(k).ptY - pts(k - 1).ptY) ^ 2)
                    Next
                    ' The label is placed at the first point of the route. The summed length is
                    ' divided by 1000, so segments of 3000 and 4000 give "7.00m".
                    If UBound(pts) > 0 Then outLst.Add("ch " & Num(pts(0).ptX) & " " & Num(pts(0).ptY) & " 1 0 ""歩行距離 " & (lng / 1000).ToString("0.00", Inv) & "m")
                Next
            End If
        End If

        If outLst.Count > 0 Then IO.File.WriteAllLines(TEMP_FILE, outLst, SJis)
    End Sub

    'JWC_TEMP.TXT の線と文字を Hairetsu へ読み込む
    Sub ReadTemp(ByVal path As String)
        ' Sixteen scale entries are indexed by lg, and each defaults to 1 until an "hs" record
        ' sets it.
        Dim hs(15) As Double
        Dim lg, lc, lt As Integer
        Dim lines As New List(Of Hairetsu.EnterLine)
        Dim mojiH As New List(Of Hairetsu.EnterMojiData)
        Dim mojiV As New List(Of Hairetsu.EnterMojiData)
        Dim ln As Hairetsu.EnterLine
        Dim moji As Hairetsu.EnterMojiData
        Dim v() As String

        For i = 0 To 15
            hs(i) = 1
        Next
        lc = 1
        lt = 1
        For Each rec In IO.File.ReadAllLines(path, SJis)
            v = rec.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If v.Length = 0 Then Continue For
            If v(0) = "hs" Then
                For i = 1 To Math.Min(16, UBound(v))
                    hs(i - 1) = Double.Parse(v(i), Inv)
                Next
            ElseIf v(0).StartsWith("lg") Then
                ' The group number after "lg" is read as hexadecimal, so "lga" selects hs(10).
                lg = Convert.ToInt32(v(0).Substring(2), 16)
            ElseIf v(0).StartsWith("lc") Then
                lc = CInt(v(0).Substring(2))
            ElseIf v(0).StartsWith("lt") Then
                lt = CInt(v(0).Substring(2))
            ElseIf (rec.StartsWith(" ") Or Char.IsDigit(rec(0)) Or rec(0) = "-"c) And v.Length = 4 Then
                ln = New Hairetsu.EnterLine
                ln.Line.StPoint.ptX = Double.Parse(v(0), Inv)
                ln.Line.StPoint.ptY = Double.Parse(v(1), Inv)
                ln.Line.EnPoint.ptX = Double.Parse(v(2), Inv)
                ln.Line.EnPoint.ptY = Double.Parse(v(3), Inv)
                ln.lt = lt
                ln.lc = lc
                ln.Scale = 1 / hs(lg)
                lines.Add(ln)
            ElseIf (v(0) = "ch" Or v(0) = "cv") And rec.Contains("""") And v.Length >= 5 Then
                moji = New Hairetsu.EnterMojiData
                ' The text is everything after the first quote, spaces included. Fields 1 and 2
                ' give its position.
                moji.Moji.EchMoji = rec.Substring(rec.IndexOf("""") + 1)
                moji.Moji.ptX = Double.Parse(v(1), Inv)
                moji.Moji.ptY = Double.Parse(v(2), Inv)
                moji.Scale = 1 / hs(lg)
                If v(0) = "ch" Then mojiH.Add(moji) Else mojiV.Add(moji)
            End If
        Next
        Hairetsu.stEnterLine = lines.ToArray()
        Hairetsu.stEnterMojiH = mojiH.ToArray()
        Hairetsu.stEnterMojiV = mojiV.ToArray()
        ' LcLst holds each line colour once, in the order it first appears.
        Hairetsu.LcLst = lines.Select(Function(x) x.lc).Distinct().ToList()
        Hairetsu.ClrFree = False
    End Sub

    '二次元配列の行 row を最初の (0,0) の手前まで取り出す
    Function RowPoints(ByVal ary(,) As Hairetsu.POINT, ByVal row As Integer) As Hairetsu.POINT()
        Dim pts As New List(Of Hairetsu.POINT)
        For k = 0 To ary.GetLength(1) - 1
            ' (0,0) marks the end of a row, so a real point at the origin also cuts the row short
            ' there.
            If ary(row, k).ptX = 0.0# And ary(row, k).ptY = 0.0# Then Exit For
            pts.Add(ary(row, k))
        Next
        RowPoints = pts.ToArray()
    End Function

    '最初の (0,0) までの点列から、続けて重なる点（0.01 以内）と始点に重なる閉じ点を除く
    Function OpenPoly(ByVal poly() As Hairetsu.POINT) As Hairetsu.POINT()
        Dim pts As New List(Of Hairetsu.POINT)
        If poly Is Nothing Then Return pts.ToArray()
        For Each pt In poly
            If pt.ptX = 0.0# And pt.ptY = 0.0# Then Exit For
            ' Consecutive duplicates are dropped: (0,0.005) after (0,0.001) is skipped. The
            ' closing point is then removed if it matches the start, so a square given as five
            ' points ends with four.
            If pts.Count = 0 OrElse Not SamePnt(pt, pts(pts.Count - 1)) Then pts.Add(pt)
        Next
        If pts.Count > 1 AndAlso SamePnt(pts(0), pts(pts.Count - 1)) Then pts.RemoveAt(pts.Count - 1)
        OpenPoly = pts.ToArray()
    End Function

    Function SamePnt(ByVal a As Hairetsu.POINT, ByVal b As Hairetsu.POINT) As Boolean
        ' Both axes must differ by strictly less than 0.01 for two points to count as the same.
        SamePnt = Math.Abs(a.ptX - b.ptX) < 0.01 And Math.Abs(a.ptY - b.ptY) < 0.01
    End Function

    '線のレコード（Jw_cad と同じく先頭に空白）
    Function LineRec(ByVal a As Hairetsu.POINT, ByVal b As Hairetsu.POINT) As String
        LineRec = " " & Num(a.ptX) & " " & Num(a.ptY) & " " & Num(b.ptX) & " " & Num(b.ptY)
    End Function

    Function Num(ByVal d As Double) As String
        ' Up to six decimals are kept and trailing zeros are dropped, so 2 becomes "2" and 1.50
        ' becomes "1.5".
        Num = d.ToString("0.######", Inv)
    End Function
End Module
