Imports System.IO
Imports WindowsAppJwwPlanCHK

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' 処理を Program.Main から、Jw_cad と同じく作業フォルダの JWC_TEMP.TXT を通して動かす
Public Class JobTests
    ''' <summary>
    ''' Files are read and written in code page 932 (Shift_JIS) so that the Japanese texts
    ''' round-trip.
    ''' </summary>
    Private Shared ReadOnly SJis As Text.Encoding = Text.Encoding.GetEncoding(932)
    ''' <summary>
    ''' The invariant culture makes number parsing and formatting use "." regardless of the
    ''' machine's locale.
    ''' </summary>
    Private Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
    'plan.txt：外周 (1000,1000)-(8000,5000)、壁厚 150、部屋 2 つ
    Private Shared ReadOnly PlanRooms As Double(,) = {{1150, 1150, 4500, 4850}, {4650, 1150, 7850, 4850}}

    ' サンプルの行を "元の行=>新しい行|新しい行" で置き換える（右辺が空なら削除）
    Private Shared Function Sample(name As String, ParamArray edits() As String) As List(Of String)
        ' Sample files are read from the test output folder, not from the current directory, which
        ' RunJob changes.
        Dim recs = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), SJis).ToList()
        For Each e In edits
            ' The left side must match a whole line exactly. If it matches none, IndexOf returns
            ' -1 and RemoveAt throws. Edits apply in order, each to the list the previous edit
            ' produced.
            Dim i = recs.IndexOf(e.Substring(0, e.IndexOf("=>")))
            recs.RemoveAt(i)
            ' RemoveEmptyEntries makes an empty right side insert nothing, so the line is deleted.
            recs.InsertRange(i, e.Substring(e.IndexOf("=>") + 2).Split({"|"c}, StringSplitOptions.RemoveEmptyEntries))
        Next
        Return recs
    End Function

    Private Shared Function RunJob(recs As List(Of String), ParamArray args() As String) As String()
        ' Each run gets its own random folder, so one run's JWC_TEMP.TXT never feeds another run.
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim cur = Environment.CurrentDirectory
        Directory.CreateDirectory(dir)
        File.WriteAllLines(Path.Combine(dir, "JWC_TEMP.TXT"), recs, SJis)
        Try
            Environment.CurrentDirectory = dir
            Program.Main(args)
            Return File.ReadAllLines("JWC_TEMP.TXT", SJis)
        Finally
            ' The directory is restored in Finally, so a failing job does not leave later tests in
            ' the temp folder.
            Environment.CurrentDirectory = cur
        End Try
    End Function

    Private Shared Function Nums(rec As String) As Double()
        ' The "sl" tag is dropped so that solid and line records both become bare coordinate
        ' arrays. Text records would not parse here.
        Return rec.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).Where(Function(s) s <> "sl").Select(Function(s) Double.Parse(s, Inv)).ToArray()
    End Function

    Private Shared Function InRect(r As Double(,), i As Integer, x As Double, y As Double) As Boolean
        ' Row i holds x1, y1, x2, y2. The strict inequalities make points on a room's boundary
        ' count as outside, so hatch lines on wall faces pass.
        Return r(i, 0) < x And x < r(i, 2) And r(i, 1) < y And y < r(i, 3)
    End Function

    Private Shared Function InPlanRoom(x As Double, y As Double) As Boolean
        Return InRect(PlanRooms, 0, x, y) Or InRect(PlanRooms, 1, x, y)
    End Function

    ' sl の三角形の重心が plan.txt の部屋に入らないことを確かめ、面積の和を返す
    Private Shared Function AreaOutsideThePlanRooms(recs As IEnumerable(Of String)) As Double
        Dim area = 0.0
        For Each rec In recs
            Dim v = Nums(rec)
            ' This is half the cross product of two edge vectors. For (0,0), (10,0), (0,10) it
            ' gives |10·10 − 0·0| / 2 = 50.
            area += Math.Abs((v(2) - v(0)) * (v(5) - v(1)) - (v(4) - v(0)) * (v(3) - v(1))) / 2
            ' The triangle's centroid must not fall inside a room. The record is passed as the
            ' failure message.
            Assert.False(InPlanRoom((v(0) + v(2) + v(4)) / 3, (v(1) + v(3) + v(5)) / 3), rec)
        Next
        Return area
    End Function

    <Fact>
    Public Sub HatchLiesInTheWallsAndNotInTheRooms()
        ' The "lc=2" argument is passed to Program.Main alongside the mode name.
        Dim recs = RunJob(Sample("plan.txt"), "hatch", "lc=2")
        Assert.NotEmpty(recs)
        Dim partition = 0
        For Each rec In recs
            Dim v = Nums(rec)
            Assert.Equal(4, v.Length)
            ' Points are sampled along each hatch segment in steps of 0.05 of its length. Every
            ' sample must lie within the outer rectangle, with a 0.001 tolerance, and outside both
            ' rooms.
            For t = 0.0 To 1.0 Step 0.05
                Dim x = v(0) + (v(2) - v(0)) * t, y = v(1) + (v(3) - v(1)) * t
                Assert.InRange(x, 999.999, 8000.001)
                Assert.InRange(y, 999.999, 5000.001)
                Assert.False(InPlanRoom(x, y), rec)
            Next
            ' x=4500 is the left room's right face, where the partition wall between the rooms
            ' begins.
            If v(0) = 4500 Or v(2) = 4500 Then partition += 1
        Next
        Assert.True(partition > 10)     '部屋の間の壁にもかかる
    End Sub

    <Fact>
    Public Sub HatchArraysGrowWithTheCrossingsAndTheWalls()
        ' 外形が 1 行だけでも、ハッチ線ごとの交点（2 つ）がすべて残る
        Dim xy = {1000.0, 1000, 2000, 1000, 2000, 2000, 1000, 2000, 1000, 1000}
        ReDim Hairetsu.stPolylineRng(0, 4)
        For k = 0 To 4
            Hairetsu.stPolylineRng(0, k).ptX = xy(k * 2) : Hairetsu.stPolylineRng(0, k).ptY = xy(k * 2 + 1)
        Next
        ' These shared settings must be set before HatchMake, which reads them from Hairetsu.
        Hairetsu.LnAngl = 45 : Hairetsu.GrpPtch = 100 : Hairetsu.LnPtch = 30 : Hairetsu.HtchType = 1
        Call New LineWork().HatchMake(True)
        Dim segs = 0
        For i = 0 To Hairetsu.HtchLineSep1.GetLength(0) - 1
            ' Unused rows stay zero. Every real crossing of this square has x of at least 1000, so
            ' a nonzero second point marks a filled row.
            If Hairetsu.HtchLineSep1(i, 2).ptX <> 0 Then
                segs += 1
                For k = 1 To 2
                    Assert.InRange(Hairetsu.HtchLineSep1(i, k).ptX, 999.999, 2000.001)
                    Assert.InRange(Hairetsu.HtchLineSep1(i, k).ptY, 999.999, 2000.001)
                Next
            End If
        Next
        Assert.True(segs > 10)
        ' 平行な 3 本・4 本の線（窓にならない間隔）は、1 本の線を挟む壁が 2 つ・3 つになる
        For Each ys In {({1000, 1100, 1230}), ({1000, 1100, 1230, 1400})}
            ' Only the first 15 lines of plan.txt are kept, and three or four horizontal lines
            ' from x 1000 to 3000 are appended. Their spacing of 100, 130 and 170 is unequal.
            Dim recs = Sample("plan.txt").Take(15).ToList()
            recs.AddRange(ys.Select(Function(y) " 1000 " & y & " 3000 " & y))
            Dim outs = RunJob(recs, "hatch")
            ' Each output's first y must stay within the band of the added lines, 1000 to 1400.
            Assert.All(outs, Sub(r) Assert.InRange(Nums(r)(1), 999.999, 1400.001))
            Assert.NotEmpty(outs)
        Next
    End Sub

    <Fact>
    Public Sub MergeJoinsPastABranchLineAndKeepsEachLinesWindowFlag()
        ' 下の外壁線が 2 本に分かれ、その間に枝分かれした別色の線がある。窓（等間隔の平行線 3 本）は最後
        Dim p = Path.GetTempFileName()
        File.WriteAllLines(p, Sample("plan.txt", " 1000 1000 8000 1000=> 1000 1000 4000 1000|lc3| 1150 1150 1100 1100|lc2| 4000 1000 8000 1000",
                                     " 4650 4850 4650 1150=> 4650 4850 4650 1150| 2000 6000 3000 6000| 2000 6050 3000 6050| 2000 6100 3000 6100"), SJis)
        ' ReadTemp fills the shared Hairetsu arrays that ParaLineMake reads next.
        Program.ReadTemp(p)
        Dim lw As New LineWork With {.MaxWallWdth = 300, .MinWallWdth = 50, .MaxClmnWdth = 600, .KabeYuka = True}
        Dim n As Integer
        ' The count of regions found comes back in n.
        lw.ParaLineMake(2, False, 3, 1, n)
        Assert.Equal(3, n)      '窓の印が他の線に移らないので、外周と部屋 2 つ
        ' The two halves of the split bottom line come back as one line from x=1000 to x=8000 at
        ' y=1000, despite the differently coloured branch line between them.
        Assert.Contains(Hairetsu.stEnterLineCnct, Function(l) l.Line.StPoint.ptX = 1000 And l.Line.EnPoint.ptX = 8000 And l.Line.EnPoint.ptY = 1000)
        ' Only the three lines at y 6000, 6050 and 6100 carry MadoFlag.
        Assert.Equal(3, Hairetsu.stEnterLineCnct.Count(Function(l) l.MadoFlag))
    End Sub

    <Fact>
    Public Sub SolidTrianglesFillTheWallBand()
        Dim recs = RunJob(Sample("plan.txt"), "solid")
        Assert.All(recs, Sub(rec) Assert.StartsWith("sl ", rec))
        ' The wall area is 28,000,000 − 12,395,000 − 11,840,000 = 3,765,000. The rooms measure
        ' 3350×3700 and 3200×3700. A precision of 0 compares after rounding to whole units.
        Assert.Equal(7000.0 * 4000 - 3350 * 3700 - 3200 * 3700, AreaOutsideThePlanRooms(recs), 0)
    End Sub

    <Fact>
    Public Sub SolidKeepsTheRoomsAsHolesWhenARowIsCutAtTheOrigin()
        ' 原点にかかる小さな壁の囲み：外側の行は (0,0) で始まり空として読まれる
        Dim recs = RunJob(Sample("plan.txt", " 1000 1000 8000 1000=> 0 0 500 0| 500 0 500 500| 500 500 0 500| 0 500 0 0| 150 150 350 150|" &
                                                  " 350 150 350 350| 350 350 150 350| 150 350 150 150| 1000 1000 8000 1000"), "solid")
        ' Triangles of the small frame near the origin have x below 900 and are dropped. The rest
        ' must still total the plan's wall area.
        Assert.Equal(7000.0 * 4000 - 3350 * 3700 - 3200 * 3700, AreaOutsideThePlanRooms(recs.Where(Function(r) Nums(r)(0) > 900)), 0)
    End Sub

    <Fact>
    Public Sub OffsetMakeKeepsTheAreaOfEachSeparateLoop()
        ' 細い首でつながった 2 部屋（右回り）は、後退 300 で 1.96 m2 と 3.36 m2 の 2 つの輪になる
        Dim xy = {1000.0, 1000, 1000, 3000, 3000, 3000, 3000, 2100, 4000, 2100, 4000, 3000, 7000, 3000, 7000, 1000, 4000, 1000, 4000, 1900, 3000, 1900, 3000, 1000}
        Dim ln(11) As Hairetsu.Line
        For i = 0 To 11
            ln(i).StPoint.ptX = xy(i * 2) : ln(i).StPoint.ptY = xy(i * 2 + 1)
            ' Mod 12 joins the last point back to the first, closing the loop.
            ln(i).EnPoint.ptX = xy(((i + 1) Mod 12) * 2) : ln(i).EnPoint.ptY = xy(((i + 1) Mod 12) * 2 + 1)
        Next
        Dim sqr As Double
        ModelWork.OffsetMake(ln, 300, sqr)
        ' An inward offset of 300 removes the 200-wide neck. The left room shrinks to 1400×1400 =
        ' 1,960,000 and the right to 2400×1400 = 3,360,000, which is 1.96 and 3.36 in square
        ' metres. sqr receives the second loop's area.
        Assert.Equal(3.36, sqr, 6)
        Assert.Equal({1.96, 3.36}, Hairetsu.SqareSum.Select(Function(a) Math.Round(a, 6)))
        ' The second loop starts at 4000+300 = 4300, the right room's left side moved inward.
        Assert.Equal(4300.0, Hairetsu.lnLstSum(1, 0).StPoint.ptX)
    End Sub

    <Fact>
    Public Sub RouteRunsFromEachRoomThroughItsDoorToTheStair()
        'route.txt：洋室1 x 1150-4500・階段 x 4650-6650・洋室2 x 6800-10000（y 2500-6000）、出入口は
        'y 2350-2500 の壁の x 2000-2800・5250-6050・8000-8800、廊下 y 1150-2350
        Dim rooms = New Double(,) {{1150, 2500, 4500, 6000}, {6800, 2500, 10000, 6000}}
        Dim doors = {2000.0, 2800.0, 8000.0, 8800.0}
        Dim recs = RunJob(Sample("route.txt"), "route")
        Dim routes As New List(Of List(Of Double()))
        Dim texts As New List(Of String)
        ' Each route's segment records come before its "ch" text, so a new route starts after
        ' every text.
        For Each rec In recs
            If rec.StartsWith("ch ") Then
                texts.Add(rec)
            Else
                If routes.Count = texts.Count Then routes.Add(New List(Of Double()))
                routes.Last().Add(Nums(rec))
            End If
        Next
        Assert.Equal(2, routes.Count)
        Assert.Equal(2, texts.Count)
        For r = 0 To 1
            Dim segs = routes(r)
            ' A route's first point lies inside the room it belongs to.
            Assert.True(InRect(rooms, r, segs(0)(0), segs(0)(1)))
            ' 扉を通る：壁の帯 y 2350-2500 を扉の幅の中で横切る区間がある
            Assert.Contains(segs, Function(s) Math.Min(s(1), s(3)) <= 2350 And Math.Max(s(1), s(3)) >= 2500 And
                                           s(0) > doors(r * 2) And s(0) < doors(r * 2 + 1) And s(0) = s(2))
            Dim last = segs.Last()
            ' Every route ends on the stair's corridor-side door, at y=2500 within x 5250–6050.
            Assert.Equal(2500.0, last(3))
            Assert.InRange(last(2), 5250.0, 6050.0)
            ' 階段は部屋と同じ側に開くので、近い方の向きに歩けば廊下の向こう側へは回らない
            Assert.All(segs, Sub(s) Assert.True(s(1) > 2000 And s(3) > 2000))
            ' Segment lengths are summed in millimetres and divided by 1000 to give metres.
            Dim lng = segs.Sum(Function(s) Math.Sqrt((s(2) - s(0)) ^ 2 + (s(3) - s(1)) ^ 2)) / 1000
            ' The label is placed at the route's first point and shows the length with two
            ' decimals.
            Assert.Equal("ch " & segs(0)(0).ToString(Inv) & " " & segs(0)(1).ToString(Inv) & " 1 0 ""歩行距離 " & lng.ToString("0.00", Inv) & "m", texts(r))
        Next
    End Sub

    <Fact>
    Public Sub RouteTakesEveryDoorOfARoomAndTheStairsCorridorDoor()
        ' 洋室2 の名前を消し、洋室1 に 2 つ目の扉（x 3400-4000）：扉ごとに経路が 1 本ずつ
        Dim recs = RunJob(Sample("route.txt", "ch 8400 4500 1 0 ""洋室2=>",
                                 " 2800 2350 5250 2350=> 2800 2350 3400 2350| 4000 2350 5250 2350| 3400 2350 3400 2500| 4000 2350 4000 2500",
                                 " 2800 2500 4500 2500=> 2800 2500 3400 2500| 4000 2500 4500 2500"), "route")
        ' One label appears for each of 洋室1's two doors.
        Assert.Equal(2, recs.Count(Function(r) r.StartsWith("ch ")))
        ' 3700 is the middle of the new door, x 3400–4000.
        Assert.Contains(recs, Function(r) r.StartsWith(" 3700 2800 3700 2050"))
        ' 階段の最後の開口は洋室2 への横の扉（x 6650-6800、y 4000-4800）でも、経路は廊下側の扉に着く
        recs = RunJob(Sample("route.txt", " 6650 2500 6650 6000=> 6650 2500 6650 4000| 6650 4800 6650 6000| 6650 4000 6800 4000| 6650 4800 6800 4800",
                             " 6800 6000 6800 2500=> 6800 6000 6800 4800| 6800 4000 6800 2500"), "route")
        ' 5650 is the middle of the stair's corridor door, x 5250–6050. Both routes pass through
        ' it even though the stair also has a side door.
        Assert.Equal(2, recs.Count(Function(r) r.StartsWith(" 5650 2050 5650 2500")))
    End Sub

    <Fact>
    Public Sub ReaderTakesEachGroupsScaleAndTheTexts()
        Dim p = Path.GetTempFileName()
        ' The "-5 -6 7 8" line has no leading space and is still read as a line.
        File.WriteAllLines(p, {"hq", "hs 1 50 100 100 100 100 100 100 100 100 100 100 100 100 100 100", "lg0", "lc2", "lt1", "#",
                               " 10 20 30.5 40", "lg1", "lc3", "lt2", "-5 -6 7 8", "ch 100 200 1 0 ""洋室 1", "cv 300 400 0 1 ""廊下", "ci 1 2 3"}, SJis)
        Program.ReadTemp(p)
        ' Only the two coordinate lines become lines; the hq, hs, #, ch, cv and ci records add
        ' none.
        Assert.Equal(2, Hairetsu.stEnterLine.Length)
        Assert.Equal(30.5, Hairetsu.stEnterLine(0).Line.EnPoint.ptX)
        ' Group 1 lines carry scale 0.02 and group 0 lines carry 1.0, which are the reciprocals of
        ' 50 and 1 on the hs line.
        Assert.Equal(0.02, Hairetsu.stEnterLine(1).Scale, 9)
        Assert.Equal(1.0, Hairetsu.stEnterLine(0).Scale, 9)
        Assert.Equal(3, Hairetsu.stEnterLine(1).lc)
        Assert.Equal(2, Hairetsu.stEnterLine(1).lt)
        ' LcLst holds each colour used by the lines once, in the order read.
        Assert.Equal({2, 3}, Hairetsu.LcLst)
        Assert.Equal("洋室 1", Hairetsu.stEnterMojiH(0).Moji.EchMoji)
        Assert.Equal(200.0, Hairetsu.stEnterMojiH(0).Moji.ptY)
        ' The text takes the scale of the group current when it is read, here group 1.
        Assert.Equal(0.02, Hairetsu.stEnterMojiH(0).Scale, 9)
        Assert.Equal("廊下", Hairetsu.stEnterMojiV(0).Moji.EchMoji)
    End Sub

    <Fact>
    Public Sub WallColourDialogStoresAWholeNumberOnly()
        Using dlg As New 追加入力
            ' The dialog is shown so its controls are visible, because PerformClick raises Click
            ' only on a button that can be selected.
            dlg.Show()
            Dim ok = CType(dlg.Controls("ButtonOK"), Button)
            dlg.Controls("TextBoxLnClr").Text = ""
            ok.PerformClick()
            ' Empty and non-numeric input both leave DialogResult at None, so the dialog stays
            ' open.
            Assert.Equal(DialogResult.None, dlg.DialogResult)
            dlg.Controls("TextBoxLnClr").Text = "x"
            ok.PerformClick()
            Assert.Equal(DialogResult.None, dlg.DialogResult)
            dlg.Controls("TextBoxLnClr").Text = "7"
            ok.PerformClick()
            Assert.Equal(DialogResult.OK, dlg.DialogResult)
            ' On OK the colour is stored in the shared Hairetsu.iCngLnClr, which later
            ' ParaLineMake calls in this process also see.
            Assert.Equal(7, Hairetsu.iCngLnClr)
        End Using
        Using dlg As New 追加入力
            dlg.Show()
            CType(dlg.Controls("ButtonCancel"), Button).PerformClick()
            Assert.Equal(DialogResult.Cancel, dlg.DialogResult)
        End Using
    End Sub

    <Fact>
    Public Sub WallColourNotAmongTheLinesFindsNoRegionUntilTheDialogsColour()
        Program.ReadTemp(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "plan.txt"))
        Dim lw As New LineWork With {.MaxWallWdth = 300, .MinWallWdth = 50, .MaxClmnWdth = 600, .KabeYuka = True}
        Dim n As Integer
        ' No lines in plan.txt have colour 5, so no region is found.
        lw.ParaLineMake(5, False, 3, 1, n)
        Assert.Equal(0, n)
        Hairetsu.iCngLnClr = 2
        ' With 0 as the first argument, the colour comes from iCngLnClr, here 2, and the regions
        ' are found again.
        lw.ParaLineMake(0, False, 3, 1, n)
        Assert.Equal(3, n)      '外周と部屋 2 つ
    End Sub

    <Fact>
    Public Sub SansyaMainSplitsAConcavePolygonWithoutLeavingIt()
        ' L 字形の凹んだ角 (1500,1500) のまわりの切り欠きに三角形が出ない
        Dim xy = {0.5, 0.5, 2.5, 0.5, 2.5, 1.5, 1.5, 1.5, 1.5, 2.5, 0.5, 2.5}
        Dim poly(5) As Hairetsu.POINT
        For i = 0 To 5
            poly(i).ptX = xy(i * 2) * 1000 : poly(i).ptY = xy(i * 2 + 1) * 1000
        Next
        Dim ok, ng As Integer
        ModelWork.SansyaMain(poly, ok, ng, 0)
        Assert.Equal(1, ok)
        ' Six vertices give 6 − 2 = 4 triangles.
        Assert.Equal(4, Hairetsu.stTriAngle.Length)
        For Each tri In Hairetsu.stTriAngle
            Dim cx = (tri.TopPnt.ptX + tri.BasePntA.ptX + tri.BasePntB.ptX) / 3
            Dim cy = (tri.TopPnt.ptY + tri.BasePntA.ptY + tri.BasePntB.ptY) / 3
            ' No triangle's centroid may fall in the notch, where both x and y exceed 1500.
            Assert.False(cx > 1500 And cy > 1500)
        Next
    End Sub
End Class
