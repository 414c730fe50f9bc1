' Splits a destination's base population into whole-number counts, first across time slots in
' proportion to integer factors and then across influenced cells or origins in proportion to cell
' scratch weights. Each routine rounds every proportional share and then repairs the rounding
' error by adding or removing one unit at a time at random positions until the exact total is
' reached. The constructor runs the base constructor first and then calls GetPop and
' GetMajorFlows. The random generator and LoopCount counter are shared by all three correction
' loops.
Option Explicit On

Friend Class DestIntPop

    Inherits Dest

    ''' <summary>
    ''' GetPop runs after the base constructor, so the Pop array it builds replaces whatever the
    ''' base constructor set.
    ''' </summary>
    Public Sub New(ByVal SourceID As Integer, ByVal IdentifyingCode As String,
                   ByVal x As Double, ByVal y As Double, ByVal BasePop As Double,
                   ByVal PopFactors As Integer(), ByVal timeSeriesChosen As TimeSeriesChosen,
                   ByVal R_SpatialRangeProfile As String,
                   ByVal F_MajorFlows As String(), ByVal e_SpatialExtent As Integer, ByVal DateOfApplic As String)
        MyBase.New(SourceID, IdentifyingCode, x, y, BasePop, PopFactors,
                   timeSeriesChosen, R_SpatialRangeProfile, F_MajorFlows,
                   e_SpatialExtent, DateOfApplic)
        GetPop(BasePop, PopFactors)
        GetMajorFlows(BasePop, F_MajorFlows)
    End Sub

    ''' <summary>
    ''' Each slot gets BasePop times its factor over the factor sum, rounded by CInt. For example,
    ''' BasePop 10 with factors {1,1,1} gives 3 per slot and a total of 9, so one random slot gets
    ''' an extra unit to make 10.
    ''' </summary>
    Sub GetPop(ByVal BasePop As Double, ByVal PopFactors As Integer())
        'this needs to be checked via a proper algorithm
        MsgBoxShow("This routine is no longer valid")
        Dim T As Integer = PopFactors.GetLength(0)
        Dim PopArr(T - 1) As Integer
        Dim Tot As Double = 0
        Dim i, ttot, y As Integer
        For i = 0 To T - 1
            Tot += PopFactors(i)
        Next
        ttot = 0
        ' With a zero factor sum every slot stays 0, so the whole of BasePop is added later, one
        ' unit at a time, by the negative branch.
        If Tot > 0 Then
            For i = 0 To T - 1
                Try
                    PopArr(i) = CInt(BasePop * PopFactors(i) / Tot)
                Catch ex As Exception
                    FailMessage("Invalid population for: " & IdentifyingCode)
                End Try
                ttot += PopArr(i)
            Next
        End If
        'correct small errors in Popg
        y = CInt(ttot - BasePop)
        Select Case y
            Case Is > 0
                Do
                    i = random.Next(0, PopArr.GetLength(0))
                    ' Only slots that are above zero lose a unit, so no count goes negative, and
                    ' the loop repeats until y reaches zero.
                    If PopArr(i) > 0 Then
                        'allocate to all with at least on event
                        PopArr(i) -= 1
                        y -= 1
                    End If
                    LoopCount += 1
                Loop While y <> 0
            Case Is < 0
                Do
                    i = random.Next(0, PopArr.GetLength(0))
                    ' Shortfall units can land on any slot, including slots whose factor was zero.
                    PopArr(i) += 1
                    y += 1
                    LoopCount += 1
                Loop While y <> 0
        End Select
        Pop = Array.ConvertAll(PopArr, Function(a) CDbl(a))
    End Sub

    ''' <summary>
    ''' Sets each cell's ScratchPop to its share of GranularPop by ScratchWeight, then corrects the
    ''' total. For example, weights 1 and 3 with GranularPop 10 give CLng(2.5)=2 and CLng(7.5)=8,
    ''' which sum to 10, so no correction runs.
    ''' </summary>
    Public Overrides Sub DoScratchPop(ByVal GranularPop As Double, ByVal CellsInfluenced As List(Of Cell))
        Dim CellsTotalPop As Long = 0
        Dim Cell As Cell
        Dim TotalScratchWeight As Double = 0
        For Each Cell In CellsInfluenced
            TotalScratchWeight += Cell.ScratchWeight
        Next
        For Each Cell In CellsInfluenced
            With Cell
                ' A zero total weight makes the quotient NaN or infinite, which CLng rejects. The
                ' failure is reported and the cell's existing ScratchPop is still counted.
                Try
                    .ScratchPop = CLng(.ScratchWeight * GranularPop / TotalScratchWeight)
                Catch ex As Exception
                    FailMessage(ex.Message & "dest: " & SourceID & "-" & IdentifyingCode & " in DoScratchPop")
                End Try
                CellsTotalPop += .ScratchPop
            End With
        Next
        Dim y As Integer = CInt(CellsTotalPop - GranularPop)
        Select Case y
            Case Is > 0
                Do
                    Dim T As Integer = random.Next(0, CellsInfluenced.Count)
                    If CellsInfluenced(T).ScratchPop > 0 Then
                        'allocate to all with at least on event
                        CellsInfluenced(T).ScratchPop -= 1
                        y -= 1
                    End If
                    LoopCount += 1
                Loop While y <> 0
            Case Is < 0
                Do
                    CellsInfluenced(random.Next(0, CellsInfluenced.Count)).ScratchPop += 1
                    y += 1
                    LoopCount += 1
                Loop While y <> 0
        End Select
    End Sub
    ''' <summary>
    ''' Takes PopToBeRemoved out of the given Band of each origin in proportion to its cell's
    ''' ScratchWeight, clamping each origin at zero, and then corrects the rounding.
    ''' </summary>
    Public Overrides Sub RemovePopFromSpecifiedOrigins(ByVal IdentifyingText As String, ByVal PopToBeRemoved As Double, ByVal Band As Integer, ByVal SpecifiedOrigins As List(Of Origin))
        Dim PopActuallyRemoved As Long = 0
        ' Returning on an empty list happens before the weight division.
        If SpecifiedOrigins.Count = 0 Then
            RunWarningMessage("no origins found for the RemovePopFromSpecifiedOrigins(" & PopToBeRemoved & ") for Destid: " & SourceID, 3)
            Exit Sub
        End If
        Dim origin As Origin
        Dim TotalScratchWeight As Double = 0
        For Each origin In SpecifiedOrigins
            TotalScratchWeight += origin.MyCell.ScratchWeight
        Next
        Dim CellsTotalPop As Integer = 0
        Dim PopToBeRemovedFromOrigin As Long
        For Each origin In SpecifiedOrigins
            ' CellsTotalPop records each origin's population before anything is removed.
            CellsTotalPop += origin.Pop(Band)
            PopToBeRemovedFromOrigin = CLng(PopToBeRemoved * origin.MyCell.ScratchWeight / TotalScratchWeight)
            With origin
                ' If an origin's share exceeds what it holds, only what it holds is removed, and
                ' PopActuallyRemoved counts that amount.
                If .Pop(Band) - PopToBeRemovedFromOrigin < 0 Then
                    PopToBeRemovedFromOrigin = CLng(.Pop(Band))
                    .Pop(Band) = 0
                Else
                    .Pop(Band) -= PopToBeRemovedFromOrigin
                End If
                PopActuallyRemoved += PopToBeRemovedFromOrigin
            End With
        Next
        ' The proportional removals have already been applied at this point, so on this exit the
        ' origins keep them and skip the one-unit correction.
        If CellsTotalPop - PopToBeRemoved < 0 Then
            RunWarningMessage("Dest: " & SourceID & "-" & IdentifyingCode & " RemovePopFromSpecifiedOrigins(" & Format(PopToBeRemoved) & ") exceeds the available population of " & Format(CellsTotalPop), 5)
            Exit Sub
        End If
        ' For example, removing 5 from two equally weighted origins takes CLng(2.5)=2 from each,
        ' so y=1 and one more unit comes from a random origin that still has population.
        Dim y As Integer = CInt(PopToBeRemoved - PopActuallyRemoved)
        Select Case y
            Case Is > 0
                Do
                    Dim T As Integer = random.Next(0, SpecifiedOrigins.Count)
                    If SpecifiedOrigins(T).Pop(Band) > 0 Then
                        'allocate to all with at least on event
                        SpecifiedOrigins(T).Pop(Band) -= 1
                        y -= 1
                    End If
                    LoopCount += 1
                Loop While y <> 0
            Case Is < 0
                Do
                    ' A negative y means rounding removed too much, so units are handed back to
                    ' random origins.
                    SpecifiedOrigins(random.Next(0, SpecifiedOrigins.Count)).Pop(Band) += 1
                    y += 1
                    LoopCount += 1
                Loop While y <> 0
        End Select
    End Sub
End Class
