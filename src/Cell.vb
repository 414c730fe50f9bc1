''' <summary>
''' Represents one square of a regular grid of side csize, placed by column i and row j, with its
''' corner and centre coordinates derived from them. Each cell lists the origins and destinations
''' inside it and sums their banded populations when asked. Dispersal code writes per-source working
''' values into ScratchWeight and ScratchPop, then adds the results into the four accumulator fields
''' that TotPop sums. Bckgrnd is overridable so that a subclass can scale the stored background
''' value.
''' </summary>
Public Class Cell
    Public Shared NoDataValue As Double
    Public Property i As Integer
    Public Property j As Integer
    Public Property BckgrndBase As Double
    Public Sub New(ByVal i As Integer, ByVal j As Integer, ByVal bckgrndBase As Double)
        MyClass.i = i : MyClass.j = j : MyClass.BckgrndBase = bckgrndBase
    End Sub

    Public ReadOnly Property BottomLeftHandCornerx As Double
        Get
            Return csize * i
        End Get
    End Property
    Public ReadOnly Property BottomLeftHandCornery As Double
        Get
            Return csize * j
        End Get
    End Property
    Default Public ReadOnly Property distToPointSq(ByVal x As Double, ByVal y As Double)
        Get
            ' This is the squared distance from the cell centre, not from the corner, and
            ' CellsWithinRadius compares it with the squared radius.
            Return PythagSq(x, y, cx, cy)
        End Get
    End Property
    Public ReadOnly Property distToPoint(ByVal x As Double, ByVal y As Double)
        Get
            Return Pythag(x, y, cx, cy)
        End Get
    End Property
    Public ReadOnly Property cx As Double
        Get
            ' The centre lies half a cell past the corner: with csize 100 and i of 2 this gives
            ' 250.
            Return csize * i + csize / 2
        End Get
    End Property
    Public ReadOnly Property cy As Double
        Get
            Return csize * j + csize / 2
        End Get
    End Property
    Public Function HasBackGroundValue() As Boolean
        ' The comparison with the shared NoDataValue is exact, so a cell has background unless its
        ' value equals that marker.
        Return (BckgrndBase <> NoDataValue)
    End Function

    Public ScratchPop As Double

    Public ScratchWeight As Double
    Public CellOriginMobilePopSpreadLD As Double
    Public CellOriginImmobilePop As Double

    Public CellDestPopInTravelSpreadWAD As Double
    Public CellDestPopOnSiteSpreadLD As Double

    Public Function TotPop() As Double
        Return CellOriginMobilePopSpreadLD + CellOriginImmobilePop + CellDestPopInTravelSpreadWAD + CellDestPopOnSiteSpreadLD
    End Function

    Public Shared Function CellFromxy(ByVal x As Double, ByVal y As Double) As Cell
        ' Int floors each quotient, so x of 250 with csize 100 maps to column 2, the reverse of
        ' cx.
        Return Cells(Int(x / csize), Int(y / csize))
    End Function

    Public Function CellNightTimeOriginPop(ByVal Band As Integer) As Double
        Dim NightTimePop As Double
        For Each o As Origin In OriginsInCell
            NightTimePop += o.NightTimeMobilePop(Band) + o.ImmobilePop(Band)
        Next
        Return NightTimePop
    End Function

    Public Function CellOriginPop(ByVal Band As Integer) As Integer
        Dim Pop As Integer
        For Each o As Origin In OriginsInCell
            Pop += o.Pop(Band)
        Next
        Return Pop
    End Function

    Public Function CellDestPop(ByVal Band As Integer) As Integer
        Dim Pop As Integer
        For Each d As Dest In DestsInCell
            Pop += d.Pop(Band)
        Next
        Return Pop
    End Function
    Public Function CellDestPopAtT(ByVal Band As Integer) As Double
        Dim Pop As Double
        For Each d As Dest In DestsInCell
            Pop += d.PopAtT(Band)
        Next
        Return Pop
    End Function

    Friend DestsInCell As New List(Of Dest)
    Friend OriginsInCell As New List(Of Origin)

    Public Function WithinAnalysisArea() As Boolean
        Return Module1.WithinAnalysisArea(cx, cy)
    End Function

    Public Overridable Function Bckgrnd() As Double
        Return BckgrndBase
    End Function
End Class
