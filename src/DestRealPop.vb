''' <summary>
''' Models a destination whose populations are real counts. The constructor builds per-band
''' populations and major flows from BasePop. DoScratchPop shares an amount over cells in proportion
''' to their ScratchWeight, and RemovePopFromSpecifiedOrigins takes demand out of a set of origins,
''' weighted by the ScratchWeight of each origin's cell. Any shortfall is added to the unmet-demand
''' totals that the Dest dispersal steps subtract.
''' </summary>
Class DestRealPop
    Inherits Dest

    Sub New(SourceID As Integer, IdentifyingCode As String, x As Double, y As Double, BasePop As Double, PopFactors As Integer(),
            timeSeriesChosen As TimeSeriesChosen, R_SpatialRangeProfile As String, F_MajorFlows As String(),
            E_SpatialExtent As Integer, DateOfApplic As String)

        MyBase.New(SourceID, IdentifyingCode, x, y, BasePop, PopFactors, timeSeriesChosen, R_SpatialRangeProfile, F_MajorFlows, E_SpatialExtent, DateOfApplic)

        Call GetPop(BasePop, PopFactors)
        Call GetMajorFlows(BasePop, F_MajorFlows)
    End Sub

    ''' <summary>
    ''' Factors are in hundredths of a percent: BasePop 2000 with factor 2500 gives 500 for that
    ''' band.
    ''' </summary>
    Public Sub GetPop(BasePop As Double, PopFactors As Integer())

        Dim Count As Integer = PopFactors.GetLength(0)
        Dim Pop(Count - 1) As Double

        For Band = 0 To Count - 1
            Pop(Band) = BasePop * PopFactors(Band) / 10000
        Next
        Me.Pop = Pop

    End Sub

    ''' <summary>
    ''' Shares RealPop over cells in proportion to ScratchWeight. For example, weights 1 and 3 with
    ''' 100 give 25 and 75. A zero total gives every cell 0.
    ''' </summary>
    Overrides Sub DoScratchPop(RealPop As Double, CellsInfluenced As List(Of Cell))

        Dim C As Cell
        Dim TotalScratchWeight As Double = 0

        For Each C In CellsInfluenced
            TotalScratchWeight += C.ScratchWeight
        Next
        For Each C In CellsInfluenced
            With C
                Try
                    If TotalScratchWeight = 0 Then
                        .ScratchPop = 0
                    Else
                        .ScratchPop = (.ScratchWeight * RealPop) / TotalScratchWeight
                    End If
                Catch ex As Exception
                    FailMessage("Invalid population for: " & IdentifyingCode)
                End Try
            End With
        Next

    End Sub

    Overrides Sub RemovePopFromSpecifiedOrigins(IdentifyingText As String, PopToBeRemoved As Double, Band As Integer, SpecifiedOrigins As List(Of Origin))

        ' An empty set removes nothing and records no unmet demand.
        If SpecifiedOrigins.Count = 0 Then
            RunWarningMessage("no origins found for the RemovePopFromSpecifiedOrigins(" & PopToBeRemoved & ") for Destid: " & SourceID, 3)
            Exit Sub
        End If
        Dim OriginsInWAD(SpecifiedOrigins.Count - 1) As Origin
        Dim WADScratchWtTotal As Double = 0
        Dim SpecifiedOriginTotalPop As Double = 0

        Dim O As Origin
        Dim PointerToArray As Integer = 0
        For Each O In SpecifiedOrigins
            WADScratchWtTotal += O.MyCell.ScratchWeight
            SpecifiedOriginTotalPop += O.Pop(Band)
            OriginsInWAD(PointerToArray) = O
            PointerToArray += 1
        Next O


        ' A zero total weight means nothing can be shared out, so the whole amount is counted as
        ' unmet WAD demand.
        If WADScratchWtTotal = 0 Then
            RunWarningMessage("The WAD for Dest " & IdentifyingCode & " has no origin population available", 4)
            TotWADDemandNotAvail += PopToBeRemoved
            DestWADDemandNotMet += PopToBeRemoved
            Exit Sub
        End If
        ' When demand exceeds the set's population, every origin is emptied and only the shortfall
        ' is recorded, under the type matching IdentifyingText.
        If SpecifiedOriginTotalPop - PopToBeRemoved < 0 Then
            For Each O In SpecifiedOrigins
                O.Pop(Band) = 0
            Next
            RunWarningMessage("Dest: " & SourceID & "-" & IdentifyingCode & " - RemovePopFromSpecifiedOrigins for " & IdentifyingText & "(" & Format(PopToBeRemoved) & ") exceeds the available population of " & Format(SpecifiedOriginTotalPop) & ". Dest pop not supplied: " & vbTab & PopToBeRemoved - SpecifiedOriginTotalPop, 5)

            Select Case IdentifyingText
                Case "WAD"
                    TotWADDemandNotAvail += PopToBeRemoved - SpecifiedOriginTotalPop
                    DestWADDemandNotMet += PopToBeRemoved - SpecifiedOriginTotalPop
                    Exit Sub
                Case "Major flow"
                    TotMFDemandNotAvail += PopToBeRemoved - SpecifiedOriginTotalPop
                    DestMFDemandNotMet += PopToBeRemoved - SpecifiedOriginTotalPop
                    Exit Sub
                Case Else
                    MsgBoxShow("Invalid IdentifyingText")
                    Exit Sub
            End Select
        End If

        Array.Sort(OriginsInWAD, New OriginRealPop.ComparePop(Band))

        ' After sorting with ComparePop, origins are taken in turn. Until one holds more than its
        ' weighted share of what is still owed, each gives all it has and drops out of the totals.
        ' From that origin on, each gives its share of the fixed remainder. For example, owing 100
        ' from A(10,w1), B(200,w1), C(200,w2): A gives 10, then B gives 90×1/3=30 and C gives
        ' 90×2/3=60.
        Dim IndexIfOriginThatExceedsAllocation As Integer = -1
        Dim PopToBeExtractedAllAfterIndex As Double = PopToBeRemoved

        For PointerToArray = 0 To OriginsInWAD.GetLength(0) - 1
            Dim OriginK As Origin = OriginsInWAD(PointerToArray)

            If IndexIfOriginThatExceedsAllocation = -1 Then
                ' Reached when the origins emptied so far held all the weight; the rest of the
                ' demand is left unremoved.
                If WADScratchWtTotal = 0 Then
                    RunWarningMessage("The WAD for Dest " & IdentifyingCode & " has no origin population available at origin " & OriginK.IdentifyingCode, 5)
                    Exit Sub
                End If
                If OriginK.Pop(Band) > PopToBeExtractedAllAfterIndex * OriginK.MyCell.ScratchWeight / WADScratchWtTotal Then

                    IndexIfOriginThatExceedsAllocation = PointerToArray
                End If
            End If
            If IndexIfOriginThatExceedsAllocation = -1 Then

                PopToBeExtractedAllAfterIndex -= OriginK.Pop(Band)
                WADScratchWtTotal -= OriginK.MyCell.ScratchWeight
                OriginK.Pop(Band) = 0
            Else
                If WADScratchWtTotal = 0 Then
                    RunWarningMessage("The WAD for Dest " & IdentifyingCode & " has no origin population available at origin " & OriginK.IdentifyingCode, 5)
                    Exit Sub
                End If
                OriginK.Pop(Band) -= PopToBeExtractedAllAfterIndex * OriginK.MyCell.ScratchWeight / WADScratchWtTotal

            End If

        Next
    End Sub

End Class
