''' <summary>
''' An origin whose banded populations come from a base population, per-band factors and mobility
''' percentages. It splits a population over cells in proportion to their ScratchWeight. The nested
''' comparer orders such origins by band population divided by the weight of their own cell.
''' </summary>
Friend Class OriginRealPop
    Inherits Origin
    Public Sub New(ByVal SourceID As Integer, ByVal OACode As String, ByVal x As Double, ByVal y As Double, ByVal BasePop As Double, ByVal PopFactors() As Integer, ByVal e_SpatialExtent As Integer, ByVal K_RegionPiped As String, ByVal dateOfApplic As String, ByVal Mobility() As Integer)
        MyBase.New(SourceID, OACode, x, y, BasePop, PopFactors, e_SpatialExtent, K_RegionPiped, dateOfApplic, Mobility)
        GetPop(BasePop, PopFactors)
    End Sub

    Public Sub GetPop(ByVal BasePop As Double, ByVal PopFactors() As Integer)
        Dim nb As Integer = PopFactors.GetLength(0)
        Dim nm(0 To nb - 1) As Double
        ReDim ImmobilePop(0 To nb - 1)
        For i As Integer = 0 To nb - 1
            ' Mobility(i) is the mobile percentage, so the mobile and immobile parts sum to
            ' BasePop * PopFactors(i) / 10000. For example, BasePop 1000, factor 50 and mobility
            ' 80 give 4 mobile and 1 immobile. Mobility needs at least as many entries as
            ' PopFactors.
            nm(i) = BasePop * PopFactors(i) * Mobility(i) / 1000000.0
            ImmobilePop(i) = BasePop * PopFactors(i) * (100 - Mobility(i)) / 1000000.0
        Next
        NightTimeMobilePop = nm
    End Sub

    Public Overloads Overrides Sub DoScratchPop(ByVal RealPop As Double, ByVal CellsInfluenced As List(Of Cell))
        Dim TotWeight As Double
        For Each c As Cell In CellsInfluenced
            TotWeight += c.ScratchWeight
        Next

        For Each c As Cell In CellsInfluenced
            Try
                ' The shares are normalised so that they sum to RealPop: weights 0.6, 0.2 and 0.2
                ' with RealPop 50 give 30, 10 and 10. A failure on one cell is reported through
                ' FailMessage, and the loop then continues.
                c.ScratchPop = c.ScratchWeight * RealPop / TotWeight
            Catch ex As Exception
                FailMessage(ex.Message & " in DoScratchPop for origin: " & IdentifyingCode)
            End Try
        Next
    End Sub

    Public Class ComparePop
        Implements System.Collections.IComparer
        Private Band As Integer
        Public Sub New(ByVal band As Integer)
            MyClass.Band = band
        End Sub
        Public Function Compare(ByVal o1 As Object, ByVal o2 As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim ComparePop As Integer
            ' Nothing sorts after any origin, and two Nothing values compare as equal.
            If o1 Is Nothing And o2 Is Nothing Then
                ComparePop = 0
            ElseIf o1 Is Nothing Then
                ComparePop = 1
            ElseIf o2 Is Nothing Then
                ComparePop = -1
            Else
                Dim Origin1 As OriginRealPop = CType(o1, OriginRealPop)
                Dim Origin2 As OriginRealPop = CType(o2, OriginRealPop)
                Dim pop1 As Double = Origin1.Pop(Band) / Origin1.MyCell.ScratchWeight
                Dim pop2 As Double = Origin2.Pop(Band) / Origin2.MyCell.ScratchWeight
                ComparePop = pop1.CompareTo(pop2)
            End If
            Return ComparePop
        End Function
    End Class
End Class
