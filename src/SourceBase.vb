''' <summary>
''' Common base for population sources located at a point, giving each one a grid cell, a
''' neighbourhood of cells and distance-based weights over that neighbourhood. CellsWithinRadius
''' first takes a square block of cells around the source's own cell. It then keeps the cells that
''' have background data and whose centres lie strictly inside the radius. PopWeightsLocalDispersal
''' writes a ScratchWeight onto each of those cells, and the subclass's DoScratchPop reads these
''' weights to share out population, so the two must run in that order.
''' </summary>
Public MustInherit Class SourceBase
    Public IdentifyingCode As String
    Public Property x As Double
    Public Property y As Double
    Public Property Pop As Double()
    Protected TotalWeight As Double
    Public SourceID As Integer

    Protected E_SpatialExtent As Integer
    Protected Friend K_Region() As String
    Protected DateOfApplic As String

    Protected RadiusWeights As New Dictionary(Of Double, Single)

    Public Function MyCell() As Cell
        ' The cell is recomputed from x and y on every call rather than stored.
        Return Cell.CellFromxy(x, y)
    End Function

    Public MustOverride Function SourcesWithinRadius(ByVal CellsWithinRadius As List(Of Cell)) As List(Of SourceBase)
    Public MustOverride Sub DoScratchPop(ByVal GranularPop As Double, ByVal CellsInfluenced As List(Of Cell))

    Public Sub New(ByVal SourceID As Integer, ByVal IdentifyingCode As String, ByVal x As Double, ByVal y As Double, ByVal BasePop As Double, ByVal PopFactors() As Integer, ByVal e_SpatialExtent As Integer, ByVal dateOfApplic As String)
        MyClass.SourceID = SourceID : MyClass.IdentifyingCode = IdentifyingCode : MyClass.x = x : MyClass.y = y : MyClass.E_SpatialExtent = e_SpatialExtent : MyClass.DateOfApplic = dateOfApplic
    End Sub

    Public Function WithinAnalysisArea() As Boolean
        Return Module1.WithinAnalysisArea(x, y)
    End Function

    Public Function CellsWithinWindowConstrainedByRadius(ByVal Radius As Double) As List(Of Cell)
        Dim CellsWithinWindow As New List(Of Cell)
        ' Assigning a Double to an Integer rounds to the nearest value, with ties going to even:
        ' Radius 150 with csize 100 gives 2 cells, and Radius 250 also gives 2.
        Dim WindowRadInCells As Integer = Radius / csize
        For iw As Integer = iWindowFrom(MyCell.i, WindowRadInCells) To iWindowTo(MyCell.i, WindowRadInCells)
            For jw As Integer = jWindowFrom(MyCell.j, WindowRadInCells) To jWindowTo(MyCell.j, WindowRadInCells)
                CellsWithinWindow.Add(Cells(iw, jw))
            Next
        Next
        Return CellsWithinWindow
    End Function

    Public Function CellsWithinRadius(ByVal Radius As Double) As List(Of Cell)
        Dim CellsWithinR As New List(Of Cell)
        Dim r As Double
        For Each cell As Cell In CellsWithinWindowConstrainedByRadius(Radius)
            r = cell.distToPointSq(x, y)
            If cell.HasBackGroundValue AndAlso r < Radius ^ 2 Then CellsWithinR.Add(cell)
        Next
        ' The list falls back to the source's own cell, so callers always get at least one cell,
        ' even when that cell has no background data.
        If CellsWithinR.Count = 0 Then CellsWithinR.Add(Me.MyCell)
        Return CellsWithinR
    End Function

    Public Sub PopWeightsLocalDispersal(ByVal CellsInfluenced As List(Of Cell))
        Dim SourcesWithinSpatialExtent As List(Of SourceBase) = SourcesWithinRadius(CellsInfluenced)
        Dim MBD As Double
        ' MBD is the mean distance to the other sources in the neighbourhood. When there are none,
        ' or all of them sit at the source's own point, MBD falls back to the spatial extent.
        If SourcesWithinSpatialExtent.Count = 0 Then
            MBD = E_SpatialExtent
        Else
            MBD = 0
            For Each so As SourceBase In SourcesWithinSpatialExtent
                MBD += Pythag(x, y, so.x, so.y)
            Next
            MBD = MBD / SourcesWithinSpatialExtent.Count
        End If

        If MBD = 0 Then MBD = E_SpatialExtent

        Dim d1 As Double = MBD ^ 2
        Dim r, r1 As Double
        For Each cell As Cell In CellsInfluenced
            r = cell.distToPointSq(x, y)
            ' The weight (d1 - r) / (d1 + r) is 1 at the source, 0 at distance MBD, and negative
            ' beyond. Example: MBD 200 and a cell at 100 give (40000 - 10000) / (40000 + 10000) =
            ' 0.6. Cells beyond the spatial extent get 0.
            r1 = (d1 - r) / (d1 + r)
            If cell.distToPoint(x, y) > E_SpatialExtent Then r1 = 0
            If r1 > 0 Then cell.ScratchWeight = r1 Else cell.ScratchWeight = 0
        Next
        Dim tot_weight As Double
        For Each cell As Cell In CellsInfluenced
            tot_weight = tot_weight + cell.ScratchWeight
        Next
        ' When every weight is zero, the source's own cell is set to weight 1 after all the listed
        ' cells have been set to zero.
        If tot_weight = 0 Then
            For Each cell As Cell In CellsInfluenced
                cell.ScratchWeight = 0
            Next
            Me.MyCell.ScratchWeight = 1
        End If
    End Sub
End Class
