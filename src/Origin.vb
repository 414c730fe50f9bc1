''' <summary>
''' A population source that spreads its mobile population for a band over nearby cells and puts its
''' immobile population into its own cell. DoLocalDispersion runs the steps in order: it picks cells
''' within the spatial extent, weights them by the spacing of neighbouring origins, splits the
''' population by those weights, and adds each share into the cell. The weights and shares live in
''' shared Cell scratch fields, so each origin must finish these steps before the next one starts.
''' </summary>
Friend MustInherit Class Origin
    Inherits SourceBase

    Public Mobility() As Integer

    Public MajorFlowRemoved As Boolean
    Public WideAreaDispersalWt As Double
    Public NightTimeMobilePop() As Double
    Public ImmobilePop() As Double

    Sub New(ByVal SourceID As Integer, ByVal OACode As String,
            ByVal x As Double, ByVal y As Double, ByVal BasePop As Double, ByVal PopFactors() As Integer,
            ByVal e_SpatialExtent As Integer, ByVal K_RegionPiped As String, ByVal dateOfApplic As String,
            ByVal Mobility() As Integer)
        MyBase.New(SourceID, OACode, x, y, BasePop, PopFactors, e_SpatialExtent, dateOfApplic)
        Me.Mobility = Mobility
        For i As Integer = 0 To Mobility.GetLength(0) - 1
            ' Mobility values outside 0 to 100 are not rejected. They are appended to
            ' MobilityErrorTxt together with the origin code and a band number that counts from 1.
            If Mobility(i) > 100 Or Mobility(i) < 0 Then
                MobilityErrorTxt &= Mobility(i) & " for origin: " & OACode & " in pop band: " & i + 1 & vbCrLf
            End If
        Next
        Me.DateOfApplic = dateOfApplic
        ' RegionCount is the number of pipe-separated parts; for example, "a|b" gives 2.
        Dim RegionCount As Integer = K_RegionPiped.Split("|"c).GetLength(0)
        ReDim K_Region(0 To RegionCount - 1)
        For i As Integer = 0 To RegionCount - 1
            K_Region(i) = K_RegionPiped.Split("|"c)(i)
        Next
    End Sub

    Public Overrides Function SourcesWithinRadius(ByVal CellsWithinRadius As List(Of Cell)) As List(Of SourceBase)
        Dim SourcesWithinR As New List(Of SourceBase)
        For Each cell As Cell In CellsWithinRadius
            If cell.OriginsInCell IsNot Nothing Then
                For Each so As SourceBase In cell.OriginsInCell
                    ' This origin is excluded by SourceID, so its own zero distance does not enter
                    ' the mean spacing.
                    If so.SourceID <> SourceID Then SourcesWithinR.Add(so)
                Next
            End If
        Next
        Return SourcesWithinR
    End Function

    Public Sub DoLocalDispersion(ByVal Band As Integer)
        Dim CellsWithinDispRange As List(Of Cell) = CellsWithinRadius(E_SpatialExtent)
        PopWeightsLocalDispersal(CellsWithinDispRange)
        DoScratchPop(Pop(Band), CellsWithinDispRange)
        For Each cell As Cell In CellsWithinDispRange
            ' ScratchPop is read straight after DoScratchPop sets it, and += keeps the
            ' contributions from every origin that reaches the cell.
            cell.CellOriginMobilePopSpreadLD += cell.ScratchPop
        Next
        MyCell.CellOriginImmobilePop += ImmobilePop(Band)
    End Sub
End Class
