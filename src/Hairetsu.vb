''' <summary>
''' 配列とデータ型。LineWork と ModelWork が共有する入力・途中結果・出力、幾何計算の MyCal、
''' 線の同一直線判定 JdgLineHolizon / JdgLineHolizonL。点 (0,0) は行の終わりを表す。
''' </summary>
Public Module Hairetsu

    ''' <summary>
    ''' Plain value type, so assigning a POINT copies both coordinates; a newly dimensioned element
    ''' is (0,0), which the module treats as a row terminator.
    ''' </summary>
    Public Structure POINT
        Public ptX As Double
        Public ptY As Double
    End Structure

    Public Structure Line
        Public StPoint As POINT
        Public EnPoint As POINT
    End Structure

    '線の一覧を列ごとの配列で持つ
    Public Structure LineType
        ''' <summary>
        ''' The four arrays run in parallel: index i across X1, Y1, X2 and Y2 is one segment, so all
        ''' four must be resized together to the same length.
        ''' </summary>
        Public X1() As Double
        Public Y1() As Double
        Public X2() As Double
        Public Y2() As Double
    End Structure

    '入力した線
    Public Structure EnterLine
        Public Line As Line
        Public lt As Integer         '線種（1:実線）
        Public lc As Integer         '線色
        Public Scale As Double       'レイヤグループの縮尺（1/100 なら 0.01）
        Public YFlg As Boolean       '分岐線
        Public MadoFlag As Boolean   '窓
        Public StFlg As Integer      '1:端部が開放　2:接続
        Public EnFlg As Integer
    End Structure

    '壁
    Public Structure Wall
        Public Scale As Double
        Public Width As Double
        Public Line1 As Line
        Public Line2 As Line
        Public StEdge As Integer     '1:開放　2:閉鎖
        Public StEdgeLine As Line
        Public EnEdge As Integer
        Public EnEdgeLine As Line
    End Structure

    '入れ子の領域の分割結果
    Public Structure IrekoRange
        ''' <summary>
        ''' Each row is one carved-out point list; under the module's rule, a row ends at its first
        ''' (0,0) point rather than at the array bound.
        ''' </summary>
        Public stRange1(,) As POINT  '切り出した領域
        Public stRange2() As POINT   '残りの外周
    End Structure

    Public Structure CandiLine
        Public Inum1 As Integer
        Public Jnum1 As Integer
        Public Inum2 As Integer
        Public Jnum2 As Integer
        Public CnctLine1 As Line
        Public CnctLine2 As Line
    End Structure

    Public Structure CandiRange
        Public Range() As POINT
    End Structure

    Public Structure TriAngle
        Public TopPnt As POINT
        Public BasePntA As POINT
        Public BasePntB As POINT
    End Structure

    Public Structure MojiData
        Public EchMoji As String
        Public ptX As Double
        Public ptY As Double
    End Structure

    '入力した文字
    Public Structure EnterMojiData
        Public Moji As MojiData
        Public Scale As Double
    End Structure

    ''' <summary>
    ''' One shared calculator, created when the module is first used; JdgOnLine and any other caller
    ''' use this same instance.
    ''' </summary>
    Public MyCal As New ClassLibraryThings.Calculation2D

    '入力
    Public iCngLnClr As Integer
    ''' <summary>
    ''' Created when the module loads, so it can be used at once, unlike the array fields, which
    ''' stay Nothing until ReDim.
    ''' </summary>
    Public LcLst As New List(Of Integer)
    Public ClrFree As Boolean
    ''' <summary>
    ''' Dynamic arrays like this one are Nothing until something runs ReDim, so reading Length or
    ''' indexing them before that throws.
    ''' </summary>
    Public stEnterLine() As EnterLine
    Public stEnterMojiH() As EnterMojiData
    Public stEnterMojiV() As EnterMojiData
    Public HtchType As Integer
    Public LnAngl As Double
    Public GrpPtch As Double
    Public LnPtch As Double
    Public stChckLine As LineType

    'ParaLineMake
    Public stEnterLineCnct() As EnterLine
    Public stWall() As Wall
    Public stPreLine() As Line
    Public stPolylineRng(,) As POINT
    Public OptRgnNum As Integer
    Public stPolylineRngIrk(,) As POINT
    Public stPolylineRngLft(,) As POINT
    Public stPolylineOt() As POINT
    Public stPolylineIn(,) As POINT
    Public stIrekoRange() As IrekoRange
    Public IrkFlg As Boolean

    'ハッチ
    Public BaseLine As Line
    Public HtchLine1() As Line
    Public HtchLine2() As Line
    Public HtchLine3() As Line
    Public HtchLineSep1(,) As POINT
    Public HtchLineSep2(,) As POINT
    Public HtchLineSep3(,) As POINT

    'ModelWork
    Public stCandiLine() As CandiLine
    Public stCandiRange() As CandiRange
    ''' <summary>
    ''' Module-level lines that share names with CandiLine's fields but are separate storage;
    ''' writing here does not change any stCandiLine element.
    ''' </summary>
    Public CnctLine1 As Line
    Public CnctLine2 As Line
    Public stTriAngle() As TriAngle
    Public lnLst() As Line
    Public lnLstSum(,) As Line
    Public SqareSum() As Double

    'RoomMake
    Public stRoomAll(,) As Line
    Public stRoomKaiko(,) As Line
    Public stRoomAll2(,) As Line
    Public stRoomKaiko2(,) As Line
    Public stRoomAll3(,) As Line
    Public EnterMoji() As EnterMojiData
    Public stRoomRouka(,) As Line
    Public stRoomRoukaOfst(,) As Line
    Public stRoomKaidan(,) As Line
    Public stRoomEach(,) As Line
    Public stRoomChoice() As Line
    Public stKaikoRouka(,) As Line
    Public stKaikoKaidan(,) As Line
    Public stKaikoEach(,) As Line
    Public stKaikoChoice() As Line
    Public stKaikoENTEach(,) As Line
    Public stKaikoENTKaidan(,) As Line
    Public stHokouEach(,) As POINT
    Public stHokou(,) As POINT

    '二線分が一本の直線の上にある（間のすき間は呼び出し側で調べる）
    Public Function JdgLineHolizon(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Boolean
        ' Strict variant: both ends of the second segment must be within 0.001 of the first
        ' segment, in the same units as the coordinates.
        JdgLineHolizon = JdgOnLine(x1, y1, x2, y2, x3, y3, x4, y4, 0.001)
    End Function

    '判定を甘くしたもの
    Public Function JdgLineHolizonL(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Boolean
        ' Same test with a tolerance ten times larger. If LineSegDst gives 0.005 for both ends,
        ' JdgLineHolizon returns False (0.005 > 0.001) but this returns True (0.005 <= 0.01).
        JdgLineHolizonL = JdgOnLine(x1, y1, x2, y2, x3, y3, x4, y4, 0.01)
    End Function

    Private Function JdgOnLine(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double, ByVal eps As Double) As Boolean
        ' AndAlso short-circuits, so the distances are computed only for pairs that pass
        ' JdgParallelL. Only the second segment's ends are measured against the first, so swapping
        ' the arguments can change the result. A distance exactly equal to eps still counts as on
        ' the line.
        JdgOnLine = MyCal.JdgParallelL(x1, y1, x2, y2, x3, y3, x4, y4) AndAlso
            MyCal.LineSegDst(x3, y3, x1, y1, x2, y2) <= eps AndAlso MyCal.LineSegDst(x4, y4, x1, y1, x2, y2) <= eps
    End Function
End Module
