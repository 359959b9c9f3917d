Imports ClassLibraryThings

' Calculation2D の規則のうち、壁・ハッチ・ソリッド・歩行経路の処理が頼るもの
Public Class Calculation2DTests
    ''' <summary>
    ''' A single shared instance is enough because every check goes through the shared Bound arrays
    ''' or plain arguments.
    ''' </summary>
    Private ReadOnly cal As New Calculation2D

    ' 正方形 (0,0)-(10,10) を辺の並びで境界配列へ。reverse なら逆回り
    Private Sub SetSquare(reverse As Boolean)
        ' Vertex k is stored at p(2k), p(2k+1), so edge i runs from vertex a to vertex b.
        Dim p = {10.0, 0.0, 0.0, 0.0, 0.0, 10.0, 10.0, 10.0}   '時計回り (10,0)→(0,0)→(0,10)→(10,10)
        ' This is called before the four edges are written at indices 0 to 3 of BoundX1, BoundY1,
        ' BoundX2 and BoundY2.
        Calculation2D.LineBoundary(3)
        For i = 0 To 3
            ' With reverse, i=0 gives a=3 and b=(3+3) Mod 4=2, so the edge is (10,10)→(0,10). That
            ' is the forward edge (0,10)→(10,10) walked backwards, and every other edge flips the
            ' same way.
            Dim a = If(reverse, 3 - i, i)
            Dim b = If(reverse, (3 - i + 3) Mod 4, (i + 1) Mod 4)
            Calculation2D.BoundX1(i) = p(a * 2) : Calculation2D.BoundY1(i) = p(a * 2 + 1)
            Calculation2D.BoundX2(i) = p(b * 2) : Calculation2D.BoundY2(i) = p(b * 2 + 1)
        Next
    End Sub

    <Fact>
    Public Sub PointInPolygonReadsTheBoundArrays()
        SetSquare(False)
        ' JdgPntInPoly3 and JdgPntInPoly2 both read the square that SetSquare left in the Bound
        ' arrays, not any argument.
        Assert.True(cal.JdgPntInPoly3(5, 5))
        Assert.False(cal.JdgPntInPoly3(15, 5))
        Assert.True(cal.JdgPntInPoly2(5, 5))
        Assert.True(cal.JdgPntInPoly2(10, 5))      '辺の上は内側
        Assert.False(cal.JdgPntInPoly2(5, -1))
    End Sub

    <Fact>
    Public Sub ChckLineAcceptsOneSenseAndVecParaMoveRightMovesInwardForIt()
        SetSquare(False)
        ' The clockwise order is accepted and its reverse is rejected, so callers can tell the
        ' orientation from ChckLine alone.
        Assert.True(cal.ChckLine())
        ' 受け入れた向きの辺 (10,0)→(0,0) を右へ動かすと内側 (y>0) へ寄る
        Dim mv = cal.VecParaMoveRight(10, 0, 0, 0, 2)
        ' The edge heads toward -x, so its right-hand side is +y and both ends move up by the
        ' offset 2.
        Assert.Equal({10.0, 2.0, 0.0, 2.0}, mv)
        SetSquare(True)
        Assert.False(cal.ChckLine())
    End Sub

    <Fact>
    Public Sub StrictAndInclusiveIntersectionDifferAtASharedEnd()
        ' The two segments touch only at (10,0). The strict test rejects that shared end, while
        ' the inclusive test accepts it.
        Assert.False(cal.JdgLineIntSec(0, 0, 10, 0, 10, 0, 10, 10))
        Assert.True(cal.JdgLineIntSec2(0, 0, 10, 0, 10, 0, 10, 10))
        Assert.True(cal.JdgLineIntSec(0, 0, 10, 0, 5, -5, 5, 5))
        Assert.False(cal.JdgLineIntSec2(0, 0, 10, 0, 11, -5, 11, 5))
        ' ハッチ用：頂点を通る線は、その頂点を共有する二辺で一度だけ数える
        Dim hits = 0
        ' The horizontal line passes exactly through the vertex (5,0), which ends one edge and
        ' starts the next. If both edges counted it, the hatch would see two crossings there.
        If cal.JdgLineIntSec2S(-5, 0, 15, 0, 5, -5, 5, 0) Then hits += 1
        If cal.JdgLineIntSec2S(-5, 0, 15, 0, 5, 0, 5, 5) Then hits += 1
        Assert.Equal(1, hits)
    End Sub

    <Fact>
    Public Sub IncrudingNeedsOneLineAndASharedPoint()
        ' JdgLineIncruding is True only when the two segments lie on one line and share at least
        ' one point.
        Assert.True(cal.JdgLineIncruding(0, 0, 10, 0, 5, 0, 15, 0))     '重なり
        Assert.True(cal.JdgLineIncruding(0, 0, 10, 0, 10, 0, 20, 0))    '端で接する
        Assert.False(cal.JdgLineIncruding(0, 0, 10, 0, 12, 0, 20, 0))   'すき間
        Assert.False(cal.JdgLineIncruding(0, 0, 10, 0, 10, 0, 10, 10))  '直線が違う
        ' JdgLineHolizon accepts the gap case that JdgLineIncruding rejects just above.
        Assert.True(WindowsAppJwwPlanCHK.Hairetsu.JdgLineHolizon(0, 0, 10, 0, 12, 0, 20, 0))
    End Sub

    <Fact>
    Public Sub FootAndDistanceAreToTheInfiniteLine()
        ' The foot from (20,5) lands at (20,0), past the segment's end at x=10. This shows the
        ' foot is taken on the infinite line.
        Dim ft = cal.NormalPntToSegLineC(20, 5, 0, 0, 10, 0)
        Assert.Equal(20.0, ft.ptX, 9)
        Assert.Equal(0.0, ft.ptY, 9)
        Assert.Equal(5.0, cal.LineSegDst(20, 5, 0, 0, 10, 0), 9)
        ' Being on the segment is stricter than being on the line: the foot (20,0) fails, while
        ' the end point (10,0) passes.
        Assert.False(cal.JdgLineSegPoint(ft.ptX, ft.ptY, 0, 0, 10, 0))
        Assert.True(cal.JdgLineSegPoint(10, 0, 0, 0, 10, 0))
    End Sub

    <Fact>
    Public Sub SegAngleIsClockwiseInZeroToTwoPi()
        ' The first segment points along +x. Turning to -y gives π/2 and turning to +y gives 3π/2,
        ' so the angle is measured clockwise.
        Assert.Equal(Math.PI / 2, cal.SegAngle(0, 0, 1, 0, 0, 0, 0, -1), 9)
        Assert.Equal(3 * Math.PI / 2, cal.SegAngle(0, 0, 1, 0, 0, 0, 0, 1), 9)
        ' Parallel segments with the same direction give 0 even when they are far apart, so only
        ' direction matters.
        Assert.Equal(0.0, cal.SegAngle(0, 0, 1, 0, 5, 5, 9, 5), 9)
    End Sub

    <Fact>
    Public Sub OffsetCornersJoinOnTheInfiniteLinesOnlyPastTheEnd()
        ' 後退線の角の接続：B の終点の先の延長が A に届くときだけ True、交点は延長線の上
        Assert.True(cal.JdgLineExtendEnd(0, 0, 10, 0, 5, 10, 5, 5))
        ' Here B runs away from A, so extending it past its end point never reaches y=0.
        Assert.False(cal.JdgLineExtendEnd(0, 0, 10, 0, 5, 5, 5, 10))
        Assert.False(cal.JdgLineExtendEnd(0, 0, 10, 0, 0, 5, 10, 5))     '平行
        ' The result (5,0) lies on B's extension, because B itself stops at y=5.
        Assert.Equal({5.0, 0.0}, cal.LineIntSec(0, 0, 10, 0, 5, 10, 5, 5))
        Assert.Equal({10.0, 0.0}, cal.LineIntSecL(0, 0, 10, 0, 0, 5, 10, 5))   '平行なら一本目の終点
    End Sub
End Class
