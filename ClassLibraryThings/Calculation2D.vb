''' <summary>
''' 平面幾何の計算（線分・点・多角形）。座標は Jw_cad の実寸 mm、Y は上向き。
''' 境界配列 BoundX1/BoundY1/BoundX2/BoundY2 は LineBoundary(n) で 0..n に取り直し、
''' 呼び出し側が辺 (X1,Y1)-(X2,Y2) を書き込んでから JdgPntInPoly2/3 と ChckLine が読む。
''' 「右」は進行方向に対して (dy, -dx) の側。SegAngle も同じ時計回りで測る。
''' </summary>
Public Class Calculation2D

    Public Structure PNT
        Public ptX As Double
        Public ptY As Double
    End Structure

    Public Structure VECTOR
        Public amtX As Double
        Public amtY As Double
    End Structure

    ''' <summary>
    ''' Shared by every instance, so only one boundary can be loaded at a time; entry i of the four
    ''' arrays together forms edge i from (BoundX1, BoundY1) to (BoundX2, BoundY2).
    ''' </summary>
    Public Shared BoundX1() As Double
    Public Shared BoundY1() As Double
    Public Shared BoundX2() As Double
    Public Shared BoundY2() As Double
    'ChckLine の前に呼び出し側が設定する後退距離（ChckLine は向きを面積の符号で決めるので読まない）
    Public Shared LengthDft As Double

    ''' <summary>
    ''' Tolerances in drawing millimetres; the plain, N and L variants of a test differ only in
    ''' which of these three bounds they compare against.
    ''' </summary>
    Const EPS As Double = 0.000001      '厳密な判定
    Const EPS_N As Double = 0.0001      '〜N の判定
    Const EPS_L As Double = 0.001       '〜L の判定（甘い）

    '境界配列をクリアして 0..n の辺を用意する
    Public Shared Sub LineBoundary(ByVal n As Integer)
        ' ReDim without Preserve zeroes every slot, so n is the last edge index and n+1 edges
        ' exist until the caller fills them.
        ReDim BoundX1(n)
        ReDim BoundY1(n)
        ReDim BoundX2(n)
        ReDim BoundY2(n)
    End Sub

    '境界の辺の並びが、右への平行移動で内側へ寄る向き（時計回り）なら True
    Public Function ChckLine() As Boolean
        Dim i As Integer, sqr As Double
        sqr = 0.0#
        For i = 0 To UBound(BoundX1)
            ' The sum of x1*y2 - x2*y1 over all edges is twice the signed area, negative for a
            ' clockwise loop with Y up; the square (0,0)→(0,10)→(10,10)→(10,0) sums to -200, and
            ' unfilled zero slots add nothing.
            sqr = sqr + BoundX1(i) * BoundY2(i) - BoundX2(i) * BoundY1(i)
        Next
        ChckLine = sqr / 2.0# < 0.0#
    End Function

    '境界の内外判定（crossing 法、線上は不定）
    Public Function JdgPntInPoly3(ByVal px As Double, ByVal py As Double) As Boolean
        Dim i As Integer, cnt As Integer, x As Double
        cnt = 0
        ' Returns False when LineBoundary has not been called yet.
        If BoundX1 Is Nothing Then Return False
        For i = 0 To UBound(BoundX1)
            ' An edge counts only when exactly one end lies strictly above py, so horizontal edges
            ' are skipped (which also keeps the division below from dividing by zero) and a vertex
            ' touching the ray is counted once.
            If (BoundY1(i) > py) <> (BoundY2(i) > py) Then
                x = BoundX1(i) + (py - BoundY1(i)) * (BoundX2(i) - BoundX1(i)) / (BoundY2(i) - BoundY1(i))
                ' Counts crossings of the ray from (px, py) toward +X; for the square 0..10 and
                ' the point (5, 5) only the edge at x = 10 qualifies, cnt is 1, and the point is
                ' inside.
                If px < x Then cnt = cnt + 1
            End If
        Next
        JdgPntInPoly3 = (cnt Mod 2 = 1)
    End Function

    '境界の内外判定（辺の上は内側とする）
    Public Function JdgPntInPoly2(ByVal px As Double, ByVal py As Double) As Boolean
        Dim i As Integer
        If BoundX1 Is Nothing Then Return False
        For i = 0 To UBound(BoundX1)
            ' Each edge is tested with the clamped point-to-segment distance at EPS before the
            ' parity count runs.
            If JdgLineSegPoint(px, py, BoundX1(i), BoundY1(i), BoundX2(i), BoundY2(i)) Then Return True
        Next
        JdgPntInPoly2 = JdgPntInPoly3(px, py)
    End Function

    '点から直線（無限長）への垂線の足
    Public Function NormalPntToSegLineC(ByVal px As Double, ByVal py As Double, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As PNT
        Dim pt As PNT, dx As Double, dy As Double, t As Double
        dx = x2 - x1
        dy = y2 - y1
        ' A zero-length line has no direction, so the foot falls back to (x1, y1).
        If dx = 0.0# And dy = 0.0# Then
            t = 0.0#
        Else
            ' t is the projection parameter along the line and is not clamped; for (3, 4) against
            ' (0,0)-(10,0), t = 0.3 and the foot is (3, 0), while t outside 0..1 lands beyond the
            ' ends.
            t = ((px - x1) * dx + (py - y1) * dy) / (dx * dx + dy * dy)
        End If
        pt.ptX = x1 + t * dx
        pt.ptY = y1 + t * dy
        NormalPntToSegLineC = pt
    End Function

    '点が線分（両端を含む）の上にあるか
    Public Function JdgLineSegPoint(ByVal px As Double, ByVal py As Double, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Boolean
        ' Uses the clamped segment distance, so points past either end fail even if they lie on
        ' the extended line.
        JdgLineSegPoint = PntSegDst(px, py, x1, y1, x2, y2) <= EPS
    End Function

    Public Function JdgLineSegPointL(ByVal px As Double, ByVal py As Double, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Boolean
        JdgLineSegPointL = PntSegDst(px, py, x1, y1, x2, y2) <= EPS_L
    End Function

    Public Function JdgLineSegPointN(ByVal px As Double, ByVal py As Double, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Boolean
        JdgLineSegPointN = PntSegDst(px, py, x1, y1, x2, y2) <= EPS_N
    End Function

    '点から直線（無限長）までの距離
    Public Function LineSegDst(ByVal px As Double, ByVal py As Double, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        ' Because the foot comes from the infinite line, the distance ignores the segment's ends;
        ' for a zero-length line it is the distance to (x1, y1).
        Dim pt As PNT = NormalPntToSegLineC(px, py, x1, y1, x2, y2)
        LineSegDst = Math.Sqrt((px - pt.ptX) ^ 2 + (py - pt.ptY) ^ 2)
    End Function

    '平行（逆向きを含む）
    Public Function JdgParallel(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Boolean
        ' Compares |sinθ| of the two directions with EPS, so the test does not depend on segment
        ' lengths; a zero-length segment is never parallel.
        JdgParallel = UnitCross(x1, y1, x2, y2, x3, y3, x4, y4) <= EPS
    End Function

    Public Function JdgParallelL(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Boolean
        JdgParallelL = UnitCross(x1, y1, x2, y2, x3, y3, x4, y4) <= EPS_L
    End Function

    '線分が真に交差する（端点での接触・重なりは含まない）
    Public Function JdgLineIntSec(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Boolean
        Dim p() As Double = SideProducts(x1, y1, x2, y2, x3, y3, x4, y4)
        ' Side snaps values within EPS to 0, so an end touching the other line makes a product 0
        ' and the strict test rejects it.
        JdgLineIntSec = p(0) < 0 And p(1) < 0
    End Function

    '線分が交わる（端点での接触・重なりを含む）
    Public Function JdgLineIntSec2(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Boolean
        ' When both ends of segment 2 lie on segment 1's line, both products are 0 and would pass
        ' even for disjoint collinear segments, so the overlap test decides instead.
        If Side(x1, y1, x2, y2, x3, y3) = 0 And Side(x1, y1, x2, y2, x4, y4) = 0 Then Return Overlap(x1, y1, x2, y2, x3, y3, x4, y4, EPS)
        Dim p() As Double = SideProducts(x1, y1, x2, y2, x3, y3, x4, y4)
        JdgLineIntSec2 = p(0) <= 0 And p(1) <= 0
    End Function

    'ハッチ線と輪郭の辺：辺の両端が線の両側に分かれるときだけ数える（頂点を二重に数えない）
    Public Function JdgLineIntSec2S(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Boolean
        ' An end exactly on the hatch line (Side 0) falls on the non-positive side; at a vertex on
        ' the line only the edge whose other end is above counts, so a crossing vertex counts once
        ' and a touching one twice or not at all, keeping the parity.
        If (Side(x1, y1, x2, y2, x3, y3) > 0) = (Side(x1, y1, x2, y2, x4, y4) > 0) Then Return False
        ' The hatch segment must also reach the edge's line, with its ends on opposite sides of it
        ' or one end on it.
        JdgLineIntSec2S = Side(x3, y3, x4, y4, x1, y1) * Side(x3, y3, x4, y4, x2, y2) <= 0
    End Function

    '同一直線上にあって一点以上を共有する（重なり・包含・端点で接する）
    Public Function JdgLineIncruding(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Boolean
        ' Both the endpoint-to-line test and the overlap test use EPS_L, 0.001 mm.
        JdgLineIncruding = OnOneLine(x1, y1, x2, y2, x3, y3, x4, y4, EPS_L) AndAlso Overlap(x1, y1, x2, y2, x3, y3, x4, y4, EPS_L)
    End Function

    Public Function JdgLineIncruding2(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Boolean
        ' Same as JdgLineIncruding but with a 0.01 mm tolerance for both tests.
        JdgLineIncruding2 = OnOneLine(x1, y1, x2, y2, x3, y3, x4, y4, 0.01) AndAlso Overlap(x1, y1, x2, y2, x3, y3, x4, y4, 0.01)
    End Function

    '判定を甘くしたもの（JdgLineIncruding2 と同じ許容差）
    Public Function JdgLineIncrudingN(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Boolean
        JdgLineIncrudingN = JdgLineIncruding2(x1, y1, x2, y2, x3, y3, x4, y4)
    End Function

    '線分 B (b1→b2) を b2 の先へ延ばした直線が線分 A に届くか
    Public Function JdgLineExtendEnd(ByVal ax1 As Double, ByVal ay1 As Double, ByVal ax2 As Double, ByVal ay2 As Double, ByVal bx1 As Double, ByVal by1 As Double, ByVal bx2 As Double, ByVal by2 As Double) As Boolean
        Dim den, t, s As Double
        den = (ax2 - ax1) * (by2 - by1) - (ay2 - ay1) * (bx2 - bx1)
        ' Rejects pairs whose |sinθ| is within EPS; a zero-length segment makes both sides 0 and
        ' is also rejected.
        If Math.Abs(den) <= EPS * Math.Sqrt(((ax2 - ax1) ^ 2 + (ay2 - ay1) ^ 2) * ((bx2 - bx1) ^ 2 + (by2 - by1) ^ 2)) Then Return False
        s = ((bx1 - ax1) * (by2 - by1) - (by1 - ay1) * (bx2 - bx1)) / den
        t = ((bx1 - ax1) * (ay2 - ay1) - (by1 - ay1) * (ax2 - ax1)) / den
        ' s runs along A and t along B; for A (5,-1)-(5,1) and B (0,0)-(2,0), den is -4, s is 0.5
        ' and t is 2.5, so B extended past b2 meets A at (5, 0) and the result is True.
        JdgLineExtendEnd = s >= -EPS And s <= 1 + EPS And t >= 1 - EPS
    End Function

    '二直線（無限長）の交点 {x, y}。平行なら一本目の終点
    Public Function LineIntSec(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Double()
        Dim den, s As Double
        den = (x2 - x1) * (y4 - y3) - (y2 - y1) * (x4 - x3)
        ' Only an exact zero counts as parallel here; LineIntSecL applies a sine tolerance first.
        If den = 0.0# Then Return New Double() {x2, y2}
        s = ((x3 - x1) * (y4 - y3) - (y3 - y1) * (x4 - x3)) / den
        LineIntSec = New Double() {x1 + s * (x2 - x1), y1 + s * (y2 - y1)}
    End Function

    Public Function LineIntSecL(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Double()
        ' Near-parallel lines within EPS get the same end-point fallback instead of a far-off
        ' intersection.
        If UnitCross(x1, y1, x2, y2, x3, y3, x4, y4) <= EPS Then Return New Double() {x2, y2}
        LineIntSecL = LineIntSec(x1, y1, x2, y2, x3, y3, x4, y4)
    End Function

    '線分を進行方向の右へ dist だけ平行移動 {x1, y1, x2, y2}
    Public Function VecParaMoveRight(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal dist As Single) As Double()
        Dim lng, nx, ny As Double
        lng = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
        ' Zero length has no normal, so the segment is returned unmoved.
        If lng = 0.0# Then Return New Double() {x1, y1, x2, y2}
        ' (dy, -dx)/length is the unit normal to the right with Y up; (0,0)-(10,0) with dist 5
        ' moves to (0,-5)-(10,-5); dist is Single, so it carries only Single precision.
        nx = (y2 - y1) / lng * dist
        ny = -(x2 - x1) / lng * dist
        VecParaMoveRight = New Double() {x1 + nx, y1 + ny, x2 + nx, y2 + ny}
    End Function

    '線分1の向きから線分2の向きまでの時計回りの角度（ラジアン、0 以上 2π 未満）
    Public Function SegAngle(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Double
        Dim ang As Double
        ' Subtracting the second heading from the first measures clockwise; east to north gives 0
        ' - π/2 = -π/2, which wraps to 3π/2.
        ang = Math.Atan2(y2 - y1, x2 - x1) - Math.Atan2(y4 - y3, x4 - x3)
        If ang < 0 Then ang = ang + 2 * Math.PI
        ' Adding 2π to a tiny negative difference can round to exactly 2π, which this folds back
        ' to 0 so the result stays below 2π.
        If ang >= 2 * Math.PI Then ang = ang - 2 * Math.PI
        SegAngle = ang
    End Function

    Public Function AxisToVectorC(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As VECTOR
        Dim v As VECTOR
        v.amtX = x2 - x1
        v.amtY = y2 - y1
        AxisToVectorC = v
    End Function

    Public Function VectorToUnitC(ByVal v As VECTOR) As VECTOR
        Dim u As VECTOR, lng As Double
        lng = Math.Sqrt(v.amtX ^ 2 + v.amtY ^ 2)
        ' A zero vector stays (0, 0) because u starts zeroed.
        If lng > 0 Then
            u.amtX = v.amtX / lng
            u.amtY = v.amtY / lng
        End If
        VectorToUnitC = u
    End Function

    Public Function DegToRad(ByVal deg As Double) As Double
        DegToRad = deg * Math.PI / 180.0#
    End Function

    Public Function RadToDeg(ByVal rad As Double) As Double
        RadToDeg = rad * 180.0# / Math.PI
    End Function

    '点 (px,py) が線分1の左(+)・右(-)どちら側か。距離で返し、EPS 以内は 0
    Private Function Side(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal px As Double, ByVal py As Double) As Double
        Dim lng As Double = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
        ' A zero-length segment reports every point as lying on it.
        If lng = 0.0# Then Return 0.0#
        ' The cross product divided by the length is the signed perpendicular distance; for
        ' (0,0)-(10,0) and the point (3, 2) it is (10*2 - 0*3)/10 = 2, to the left of the travel
        ' direction.
        Side = ((x2 - x1) * (py - y1) - (y2 - y1) * (px - x1)) / lng
        If Math.Abs(Side) <= EPS Then Side = 0.0#
    End Function

    '{線分2の両端の Side の積, 線分1の両端の Side の積}。負なら互いに相手の直線をまたぐ
    Private Function SideProducts(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Double()
        SideProducts = New Double() {Side(x1, y1, x2, y2, x3, y3) * Side(x1, y1, x2, y2, x4, y4), Side(x3, y3, x4, y4, x1, y1) * Side(x3, y3, x4, y4, x2, y2)}
    End Function

    '単位ベクトルの外積の大きさ（|sinθ|）。長さ 0 は 1 を返して平行としない
    Private Function UnitCross(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Double
        Dim l1, l2 As Double
        l1 = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
        l2 = Math.Sqrt((x4 - x3) ^ 2 + (y4 - y3) ^ 2)
        ' Returning 1 makes a degenerate segment count as fully non-parallel in JdgParallel and
        ' LineIntSecL.
        If l1 = 0.0# Or l2 = 0.0# Then Return 1.0#
        UnitCross = Math.Abs((x2 - x1) * (y4 - y3) - (y2 - y1) * (x4 - x3)) / (l1 * l2)
    End Function

    '点から線分（両端を含む）までの距離
    Private Function PntSegDst(ByVal px As Double, ByVal py As Double, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Dim dx, dy, t As Double
        dx = x2 - x1
        dy = y2 - y1
        t = 0.0#
        ' t is clamped to 0..1 so the nearest point stays on the segment; for (15, 5) against
        ' (0,0)-(10,0), t = 1.5 becomes 1 and the distance is √50 ≈ 7.07.
        If dx <> 0.0# Or dy <> 0.0# Then t = Math.Max(0.0#, Math.Min(1.0#, ((px - x1) * dx + (py - y1) * dy) / (dx * dx + dy * dy)))
        PntSegDst = Math.Sqrt((px - x1 - t * dx) ^ 2 + (py - y1 - t * dy) ^ 2)
    End Function

    '二線分がともに一本の直線の上にある（互いの端点が相手の直線から eps 以内）
    Private Function OnOneLine(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double, ByVal eps As Double) As Boolean
        ' Degenerate segments have no line to lie on, so they never count as collinear.
        If (x1 = x2 And y1 = y2) Or (x3 = x4 And y3 = y4) Then Return False
        ' All four endpoint-to-line distances are checked, so the relation holds both ways and not
        ' just for segment 2 on segment 1's line.
        OnOneLine = LineSegDst(x3, y3, x1, y1, x2, y2) <= eps And LineSegDst(x4, y4, x1, y1, x2, y2) <= eps And _
            LineSegDst(x1, y1, x3, y3, x4, y4) <= eps And LineSegDst(x2, y2, x3, y3, x4, y4) <= eps
    End Function

    '同一直線上の二線分が一点以上を共有するか（線分1の方向への投影で判定）
    Private Function Overlap(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double, ByVal eps As Double) As Boolean
        Dim lng, t3, t4 As Double
        lng = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
        ' With segment 1 reduced to a point, sharing a point means that point lies on segment 2
        ' within eps.
        If lng = 0.0# Then Return PntSegDst(x1, y1, x3, y3, x4, y4) <= eps
        ' t3 and t4 are the projections of segment 2's ends onto segment 1's direction, measured
        ' in millimetres from (x1, y1), so segment 1 covers 0..lng.
        t3 = ((x3 - x1) * (x2 - x1) + (y3 - y1) * (y2 - y1)) / lng
        t4 = ((x4 - x1) * (x2 - x1) + (y4 - y1) * (y2 - y1)) / lng
        ' The intervals meet when segment 2's far end is not before 0 and its near end is not past
        ' lng, each with eps slack; with lng 10, t3 = 10.0005 and t4 = 15 still overlap under
        ' EPS_L.
        Overlap = Math.Max(t3, t4) >= -eps And Math.Min(t3, t4) <= lng + eps
    End Function
End Class
