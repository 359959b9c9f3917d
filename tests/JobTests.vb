Imports System.IO
Imports WindowsAppJwwPlanCHK

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' 処理を Program.Main から、Jw_cad と同じく作業フォルダの JWC_TEMP.TXT を通して動かす
Public Class JobTests
    Private Shared ReadOnly SJis As Text.Encoding = Text.Encoding.GetEncoding(932)
    Private Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
    'plan.txt：外周 (1000,1000)-(8000,5000)、壁厚 150、部屋 2 つ
    Private Shared ReadOnly PlanRooms As Double(,) = {{1150, 1150, 4500, 4850}, {4650, 1150, 7850, 4850}}

    Private Shared Function RunJob(sample As String, ParamArray args() As String) As String()
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim cur = Environment.CurrentDirectory
        Directory.CreateDirectory(dir)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sample), Path.Combine(dir, "JWC_TEMP.TXT"))
        Try
            Environment.CurrentDirectory = dir
            Program.Main(args)
            Return File.ReadAllLines("JWC_TEMP.TXT", SJis)
        Finally
            Environment.CurrentDirectory = cur
        End Try
    End Function

    Private Shared Function Nums(rec As String) As Double()
        Return rec.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).Where(Function(s) s <> "sl").Select(Function(s) Double.Parse(s, Inv)).ToArray()
    End Function

    Private Shared Function InRect(r As Double(,), i As Integer, x As Double, y As Double) As Boolean
        Return r(i, 0) < x And x < r(i, 2) And r(i, 1) < y And y < r(i, 3)
    End Function

    Private Shared Function InPlanRoom(x As Double, y As Double) As Boolean
        Return InRect(PlanRooms, 0, x, y) Or InRect(PlanRooms, 1, x, y)
    End Function

    <Fact>
    Public Sub HatchLiesInTheWallsAndNotInTheRooms()
        Dim recs = RunJob("plan.txt", "hatch", "lc=2")
        Assert.NotEmpty(recs)
        Dim partition = 0
        For Each rec In recs
            Dim v = Nums(rec)
            Assert.Equal(4, v.Length)
            For t = 0.0 To 1.0 Step 0.05
                Dim x = v(0) + (v(2) - v(0)) * t, y = v(1) + (v(3) - v(1)) * t
                Assert.InRange(x, 999.999, 8000.001)
                Assert.InRange(y, 999.999, 5000.001)
                Assert.False(InPlanRoom(x, y), rec)
            Next
            If v(0) = 4500 Or v(2) = 4500 Then partition += 1
        Next
        Assert.True(partition > 10)     '部屋の間の壁にもかかる
    End Sub

    <Fact>
    Public Sub SolidTrianglesFillTheWallBand()
        Dim recs = RunJob("plan.txt", "solid")
        Dim area = 0.0
        For Each rec In recs
            Assert.StartsWith("sl ", rec)
            Dim v = Nums(rec)
            area += Math.Abs((v(2) - v(0)) * (v(5) - v(1)) - (v(4) - v(0)) * (v(3) - v(1))) / 2
            Assert.False(InPlanRoom((v(0) + v(2) + v(4)) / 3, (v(1) + v(3) + v(5)) / 3), rec)
        Next
        Assert.Equal(7000.0 * 4000 - 3350 * 3700 - 3200 * 3700, area, 0)
    End Sub

    <Fact>
    Public Sub RouteRunsFromEachRoomThroughItsDoorToTheStair()
        'route.txt：洋室1 x 1150-4500・階段 x 4650-6650・洋室2 x 6800-10000（y 2500-6000）、出入口は
        'y 2350-2500 の壁の x 2000-2800・5250-6050・8000-8800、廊下 y 1150-2350
        Dim rooms = New Double(,) {{1150, 2500, 4500, 6000}, {6800, 2500, 10000, 6000}}
        Dim doors = {2000.0, 2800.0, 8000.0, 8800.0}
        Dim recs = RunJob("route.txt", "route")
        Dim routes As New List(Of List(Of Double()))
        Dim texts As New List(Of String)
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
            Assert.True(InRect(rooms, r, segs(0)(0), segs(0)(1)))
            ' 扉を通る：壁の帯 y 2350-2500 を扉の幅の中で横切る区間がある
            Assert.Contains(segs, Function(s) Math.Min(s(1), s(3)) <= 2350 And Math.Max(s(1), s(3)) >= 2500 And
                                           s(0) > doors(r * 2) And s(0) < doors(r * 2 + 1) And s(0) = s(2))
            Dim last = segs.Last()
            Assert.Equal(2500.0, last(3))
            Assert.InRange(last(2), 5250.0, 6050.0)
            ' 階段は部屋と同じ側に開くので、近い方の向きに歩けば廊下の向こう側へは回らない
            Assert.All(segs, Sub(s) Assert.True(s(1) > 2000 And s(3) > 2000))
            Dim lng = segs.Sum(Function(s) Math.Sqrt((s(2) - s(0)) ^ 2 + (s(3) - s(1)) ^ 2)) / 1000
            Assert.Equal("ch " & segs(0)(0).ToString(Inv) & " " & segs(0)(1).ToString(Inv) & " 1 0 ""歩行距離 " & lng.ToString("0.00", Inv) & "m", texts(r))
        Next
    End Sub

    <Fact>
    Public Sub ReaderTakesEachGroupsScaleAndTheTexts()
        Dim p = Path.GetTempFileName()
        File.WriteAllLines(p, {"hq", "hs 1 50 100 100 100 100 100 100 100 100 100 100 100 100 100 100", "lg0", "lc2", "lt1", "#",
                               " 10 20 30.5 40", "lg1", "lc3", "lt2", "-5 -6 7 8", "ch 100 200 1 0 ""洋室 1", "cv 300 400 0 1 ""廊下", "ci 1 2 3"}, SJis)
        Program.ReadTemp(p)
        Assert.Equal(2, Hairetsu.stEnterLine.Length)
        Assert.Equal(30.5, Hairetsu.stEnterLine(0).Line.EnPoint.ptX)
        Assert.Equal(0.02, Hairetsu.stEnterLine(1).Scale, 9)
        Assert.Equal(1.0, Hairetsu.stEnterLine(0).Scale, 9)
        Assert.Equal(3, Hairetsu.stEnterLine(1).lc)
        Assert.Equal(2, Hairetsu.stEnterLine(1).lt)
        Assert.Equal({2, 3}, Hairetsu.LcLst)
        Assert.Equal("洋室 1", Hairetsu.stEnterMojiH(0).Moji.EchMoji)
        Assert.Equal(200.0, Hairetsu.stEnterMojiH(0).Moji.ptY)
        Assert.Equal(0.02, Hairetsu.stEnterMojiH(0).Scale, 9)
        Assert.Equal("廊下", Hairetsu.stEnterMojiV(0).Moji.EchMoji)
    End Sub

    <Fact>
    Public Sub WallColourDialogStoresAWholeNumberOnly()
        Using dlg As New 追加入力
            dlg.Show()
            Dim ok = CType(dlg.Controls("詳細"), Button)
            dlg.Controls("TextBox2").Text = ""
            ok.PerformClick()
            Assert.Equal(DialogResult.None, dlg.DialogResult)
            dlg.Controls("TextBox2").Text = "x"
            ok.PerformClick()
            Assert.Equal(DialogResult.None, dlg.DialogResult)
            dlg.Controls("TextBox2").Text = "7"
            ok.PerformClick()
            Assert.Equal(DialogResult.OK, dlg.DialogResult)
            Assert.Equal(7, Hairetsu.iCngLnClr)
        End Using
        Using dlg As New 追加入力
            dlg.Show()
            CType(dlg.Controls("Button3"), Button).PerformClick()
            Assert.Equal(DialogResult.Cancel, dlg.DialogResult)
        End Using
    End Sub

    <Fact>
    Public Sub WallColourNotAmongTheLinesFindsNoRegionUntilTheDialogsColour()
        Program.ReadTemp(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "plan.txt"))
        Dim lw As New LineWork With {.MaxWallWdth = 300, .MinWallWdth = 50, .MaxClmnWdth = 600, .KabeYuka = True}
        Dim n As Integer
        lw.ParaLineMake(5, False, 3, 1, n)
        Assert.Equal(0, n)
        Hairetsu.iCngLnClr = 2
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
        Assert.Equal(4, Hairetsu.stTriAngle.Length)
        For Each tri In Hairetsu.stTriAngle
            Dim cx = (tri.TopPnt.ptX + tri.BasePntA.ptX + tri.BasePntB.ptX) / 3
            Dim cy = (tri.TopPnt.ptY + tri.BasePntA.ptY + tri.BasePntB.ptY) / 3
            Assert.False(cx > 1500 And cy > 1500)
        Next
    End Sub
End Class
