''' <summary>
''' Models a destination that draws population from origins and spreads it back over grid cells, one
''' band at a time. The constructor parses a spatial range profile into RadiusWeights. CalcDest then
''' runs the per-band sequence: major flows are removed from matching origins, which are flagged;
''' the remaining demand is removed from unflagged origins within MaxRadius; the in-travel share is
''' spread over those cells using background weighting; and the on-site share is spread locally. The
''' per-dest totals are reset by each CalcDest and read by the later steps, and each step appends
''' columns to the run log line.
''' </summary>
Friend MustInherit Class Dest
    Inherits SourceBase

    ''' <summary>
    ''' Orders dests by the weight of their innermost band, largest first, and places Nothing after
    ''' every dest. For example, dests at 60 and 40 sort as 60, 40.
    ''' </summary>
    Class CompareSizeOfWADInnerRadius
        Implements IComparer
        Function Compare(ByVal o1 As Object, ByVal o2 As Object) As Integer Implements IComparer.Compare
            If o1 Is Nothing And o2 Is Nothing Then
                Compare = 0
            ElseIf o1 Is Nothing Then
                Compare = 1
            ElseIf o2 Is Nothing Then
                Compare = -1
            Else
                Dim dest1 As Dest = o1
                Dim dest2 As Dest = o2
                ' dest2 is compared to dest1, which reverses the natural order so that larger
                ' percentages come first.
                Compare = dest2.PercentageInWADInnerRadius.CompareTo(dest1.PercentageInWADInnerRadius)
            End If
        End Function
    End Class
    ''' <summary>
    ''' These four totals belong to the band being calculated. CalcDest zeroes them, DoMajorFlow
    ''' adds to the two flow totals, and RemovePopFromSpecifiedOrigins adds to the two unmet-demand
    ''' totals. The dispersal steps then subtract them from PopAtT.
    ''' </summary>
    Public DestTotMajorFlowWithinStudyArea As Double

    Public DestTotMajorFlowOutsideStudyArea As Double

    Public DestMFDemandNotMet As Double

    Public DestWADDemandNotMet As Double

    ''' <summary>
    ''' Holds one dictionary per band, mapping an origin code prefix to a flow that GetMajorFlows
    ''' has already scaled to people. A band with a blank spec stays Nothing.
    ''' </summary>
    Protected MajorFlows As Dictionary(Of String, Object)()

    Public TimeSeriesChosen As TimeSeriesChosen

    ''' <summary>
    ''' Holds the weight of band 0 as set by DoSpatialRange; only CompareSizeOfWADInnerRadius reads
    ''' it.
    ''' </summary>
    Private PercentageInWADInnerRadius As Single

    Sub New(SourceID As Integer, IdentifyingCode As String, x As Double, y As Double, BasePop As Double, PopFactors As Integer(),
            timeSeriesChosen As TimeSeriesChosen, R_SpatialRangeProfile As String, F_MajorFlows As String(), E_SpatialExtent As Integer,
            DateOfApplic As String)

        MyBase.New(SourceID, IdentifyingCode, x, y, BasePop, PopFactors, E_SpatialExtent, DateOfApplic)

        Call DoSpatialRange(R_SpatialRangeProfile)
        Me.TimeSeriesChosen = timeSeriesChosen

    End Sub


    ''' <summary>
    ''' Parses a profile of the form radius&gt;percent|...|percent. Every band except the last gives
    ''' an outer radius and a population percentage, and the last gives only a percentage. Each
    ''' whole-profile check that fails calls FailMessage and exits before RadiusWeights is touched.
    ''' </summary>
    Private Sub DoSpatialRange(R_SpatialRangeProfile As String)
        Dim Band As Integer

        If R_SpatialRangeProfile = "" Then
            FailMessage("No spatial range specified for source: " & Me.IdentifyingCode)
            Exit Sub
        End If

        Dim InvalidCharacters As String = "+-"
        ' Signs are rejected outright, so negative radii or weights never reach the numeric
        ' checks.
        If R_SpatialRangeProfile.LastIndexOfAny(InvalidCharacters) >= 0 Then
            FailMessage("Invalid character of (" & InvalidCharacters & ") in spatial range specified for source: " & Me.IdentifyingCode)
            Exit Sub
        End If

        ' Count includes the trailing percentage-only band, so "5>60|40" gives 2.
        Dim Count As Integer = R_SpatialRangeProfile.Split("|"c).GetLength(0)
        Dim RadiiOfBands(Count - 1) As Double
        Dim Weights(Count - 1) As Single

        If Count < 2 Then
            FailMessage("Spatial range must have at least 2 bands for source: " & Me.IdentifyingCode)

            Exit Sub
        End If
        For Band = 0 To Count - 2
            Try
                ' A non-numeric part skips this band and leaves its radius and weight at 0.
                If Not (IsNumeric(R_SpatialRangeProfile.Split("|"c)(Band).Split(">")(0))) Then
                    FailMessage(R_SpatialRangeProfile.Split("|"c)(Band).Split(">")(0) & " is not numeric")
                    Continue For
                End If

                If Not (IsNumeric(R_SpatialRangeProfile.Split("|"c)(Band).Split(">")(1))) Then
                    FailMessage(R_SpatialRangeProfile.Split("|"c)(Band).Split(">")(1) & " is not numeric")
                    Continue For
                End If

                Try
                    RadiiOfBands(Band) = CType(R_SpatialRangeProfile.Split("|"c)(Band).Split(">")(0), Double)
                    Weights(Band) = CSng(R_SpatialRangeProfile.Split("|"c)(Band).Split(">")(1))
                Catch ex As Exception
                    FailMessage(ex.Message & " Adding Wide Area Dispersion function for : " & Me.IdentifyingCode & " " & R_SpatialRangeProfile.Split("|"c)(Band).Split(">")(0) & "-->" & R_SpatialRangeProfile.Split("|"c)(Band).Split(">")(1))
                End Try
            Catch ex As Exception
                FailMessage(ex.Message & " Adding Wide Area Dispersion function for : " & Me.IdentifyingCode)

            End Try
        Next

        ' uses x |y% of pop to specify X radius of band of y% pop (interior wt
        If Not (IsNumeric(R_SpatialRangeProfile.Split("|"c)(Count - 1))) Then
            FailMessage("Final band percentage invalid for Wide Area Dispersion function for dest: " & Me.IdentifyingCode)
            Exit Sub

        Else
            Try
                ' The last band carries only a percentage; its radius is derived below, once the
                ' other bands have been validated.
                Weights(Count - 1) = CSng(R_SpatialRangeProfile.Split("|"c)(Count - 1))
            Catch ex As Exception
                FailMessage(ex.Message & " final band percentage invalid for Wide Area Dispersion function for dest: " & Me.IdentifyingCode)
            End Try

        End If


        ' Summing in hundredths as an Integer rounds each addition, so the total is compared with
        ' 10000 as a whole number rather than with 100.0 as a float.
        Dim IntTotWt As Integer = 0
        Dim MaxWt As Single = 0
        Dim IndexLargestWt As Integer = -1

        For Band = 0 To Count - 1
            IntTotWt += Weights(Band) * 100
            If Weights(Band) > MaxWt Then
                MaxWt = Weights(Band)
                IndexLargestWt = Band
            End If
        Next

        ' A total within 0.10 of 100% is corrected by moving the difference onto the largest
        ' weight. For example, 50, 30, 20.05 sums to 10005, so the 50 becomes 49.95 and a warning
        ' lists the new values. Any total further off fails.
        Select Case Math.Abs(IntTotWt - 10000)
            Case 0
                ' no action needed
            Case Is <= 10
                Weights(IndexLargestWt) -= (IntTotWt / 100 - 100)
                Dim sString As String = ""
                For Band = 0 To Count - 1
                    sString &= "," & Weights(Band)
                Next Band
                Call RunWarningMessage("Wide area dispersion percentages changed to " & sString.Substring(1) & " to sum to 100% for " & Me.IdentifyingCode, 0)
            Case Else
                FailMessage("Wide area dispersion percentages add up to " & (IntTotWt / 100.0) & " for " & Me.IdentifyingCode)
                Exit Sub
        End Select

        ' Only the radii given in the profile are checked, since the last radius is computed.
        For Band = 1 To Count - 2
            If RadiiOfBands(Band) <= RadiiOfBands(Band - 1) Then
                FailMessage("Radii not increasing for Wide Area Dispersion function for : " & Me.IdentifyingCode)
                Exit Sub
            End If
        Next
        ' A final weight of 100 would make the square-root argument zero and the division below
        ' undefined.
        If Weights(Count - 1) = 100.0 Then
            FailMessage("Final band cannot have 100 percent of population in Wide Area Dispersion function for : " & Me.IdentifyingCode)
            Exit Sub
        End If

        ' Picks the outer radius so that the ring beyond the previous radius covers the final
        ' percentage of the disc area: 1 - (R/Rfinal)^2 = w/100. For example, R = 10 and w = 75
        ' give 10/sqrt(0.25) = 20.
        RadiiOfBands(Count - 1) = RadiiOfBands(Count - 2) / Math.Sqrt(1 - Weights(Count - 1) / 100)

        ' Trailing zero-weight bands are dropped. This also stops a final weight of 0, whose
        ' derived radius equals the previous radius, from adding a duplicate key.
        Dim IndexLastPositiveWt As Integer = 0
        For Band = 0 To Count - 1
            If Weights(Band) > 0 Then IndexLastPositiveWt = Band
        Next Band
        Me.RadiusWeights.Clear()
        Me.PercentageInWADInnerRadius = Weights(0)

        For Band = 0 To IndexLastPositiveWt
            ' Radii are added in increasing order, which SetUpWADScratchWeight and MaxRadius rely
            ' on when they enumerate the keys.
            Me.RadiusWeights.Add(RadiiOfBands(Band), Weights(Band))

        Next

    End Sub
    Function InTravelWt() As Integer
        Return TimeSeriesChosen.InTravelWt
    End Function
    Function OnSiteWt() As Integer
        Return TimeSeriesChosen.OnSiteWt
    End Function

    ''' <summary>
    ''' Gives the population present at the current time for the band, scaled by the sum of the two
    ''' percentage weights. For example, Pop 1000 with weights 30 and 50 gives 800.
    ''' </summary>
    Function PopAtT(Band As Integer) As Double
        Return Pop(Band) * (InTravelWt() + OnSiteWt()) / 100
    End Function

    ''' <summary>
    ''' Collects every dest listed in the given cells except this one, matched by SourceID.
    ''' </summary>
    Overrides Function SourcesWithinRadius(CellsWithinRadius As List(Of Cell)) As List(Of SourceBase)
        Dim OriginsWithinRadius As New List(Of SourceBase)
        Dim C As Cell
        Dim R As SourceBase

        For Each C In CellsWithinRadius
            If C.DestsInCell.Count <> 0 Then
                For Each R In C.DestsInCell
                    If R.SourceID <> Me.SourceID Then
                        OriginsWithinRadius.Add(R)
                    End If
                Next
            End If
        Next

        Return OriginsWithinRadius
    End Function
    ''' <summary>
    ''' Spreads the on-site share over cells within E_SpatialExtent, using weights from
    ''' PopWeightsLocalDispersal. It then logs the part attributed to major flows outside the study
    ''' area, the part within the study area and the cell count.
    ''' </summary>
    Sub DoLocalDispersion(Band As Integer)
        Dim CellsInLocalDispersion As List(Of Cell) = Me.CellsWithinRadius(E_SpatialExtent)
        PopWeightsLocalDispersal(CellsInLocalDispersion)

        Dim C As Cell
        Dim LocallyDispersedPopThisDest As Double = 0
        Dim LocallyDispersedOnSitePopWithinStudyAreaThisDest As Double = 0
        ' Guards the division: when both weights are zero, nothing is spread and zeros are logged.
        If InTravelWt() + OnSiteWt() > 0 Then
            ' Unmet demand is subtracted before the split. For example, 800 at T with weights 30
            ' and 50 puts 500 on site.
            LocallyDispersedPopThisDest = (PopAtT(Band) - DestMFDemandNotMet - DestWADDemandNotMet) * OnSiteWt() / (InTravelWt() + OnSiteWt())
            Call DoScratchPop(LocallyDispersedPopThisDest, CellsInLocalDispersion)


            For Each C In CellsInLocalDispersion
                C.CellDestPopOnSiteSpreadLD += C.ScratchPop
            Next

            LocallyDispersedOnSitePopWithinStudyAreaThisDest = (PopAtT(Band) - DestMFDemandNotMet - DestWADDemandNotMet - DestTotMajorFlowOutsideStudyArea) * OnSiteWt() / (InTravelWt() + OnSiteWt())
        End If
        RunLogFileWriter.WriteLine(vbTab & LocallyDispersedPopThisDest - LocallyDispersedOnSitePopWithinStudyAreaThisDest & vbTab & LocallyDispersedOnSitePopWithinStudyAreaThisDest & vbTab & CellsInLocalDispersion.Count)
    End Sub
    ''' <summary>
    ''' Removes each major flow for the band from origins whose code starts with its prefix. A flow
    ''' with no matching origin is counted as outside the study area. Matched origins are flagged so
    ''' that OriginsInWideAreaDispersal leaves them out of the wide area step.
    ''' </summary>
    Public Sub DoMajorFlow(Band As Integer)
        Dim OriginWithMajorFlowOutsideStudyArea As String = ""
        Dim OriginsWithMultipleMajorFlows As String = ""

        Dim TextOfAllMajorFlowsOutsideStudyAreaThisDest As String = ""
        Dim TextOfAllMajorFlowsWithinStudyAreaThisDest As String = ""
        Dim IndividualMajorFlowText As String
        Dim OriginsOfMajorFlow As New List(Of Origin)
        Dim O As Origin

        ' Clears the flags left by the previous call before new ones are set, so each dest
        ' excludes only its own major-flow origins.
        For Each O In OriginsWithMajorFlowsRemoved
            O.MajorFlowRemoved = False
        Next
        OriginsWithMajorFlowsRemoved.Clear()

        ' When the band has no flows, only the tabs are written and the flow totals stay zero.
        If MajorFlows(Band) Is Nothing Then
            RunLogFileWriter.Write(vbTab & vbTab)
            Exit Sub
        End If
        For Each OriginPrefix In MajorFlows(Band).Keys
            OriginsOfMajorFlow.Clear()

            For Each O In Origins
                If O.IdentifyingCode.StartsWith(OriginPrefix) Then
                    If O.MajorFlowRemoved Then
                        ' An origin already flagged during this call matches more than one prefix.
                        ' It is reported but still takes part in each flow it matches.
                        OriginsWithMultipleMajorFlows &= (O.IdentifyingCode & " | ")
                    Else
                        OriginsWithMajorFlowsRemoved.Add(O)
                    End If
                    O.MajorFlowRemoved = True
                    ' A uniform cell weight of 1 makes RemovePopFromSpecifiedOrigins give each
                    ' matched origin equal weight.
                    O.MyCell.ScratchWeight = 1
                    OriginsOfMajorFlow.Add(O)
                End If
            Next
            ' Scales the stored flow by the time-of-day weights. For example, 200 with weights 30
            ' and 50 gives 160.
            Dim FlowThisOrigin As Double = MajorFlows(Band).Item(OriginPrefix) * (InTravelWt() + OnSiteWt()) / 100
            IndividualMajorFlowText = "<" & FlowThisOrigin & "|" & MajorFlows(Band).Item(OriginPrefix) & "|" & OriginPrefix & "|" & OriginsOfMajorFlow.Count & ">"
            ' No origin in the study area matches, so the flow is only recorded, not removed.
            If OriginsOfMajorFlow.Count = 0 Then

                DestTotMajorFlowOutsideStudyArea += FlowThisOrigin
                TextOfAllMajorFlowsOutsideStudyAreaThisDest &= IndividualMajorFlowText
                OriginWithMajorFlowOutsideStudyArea = OriginWithMajorFlowOutsideStudyArea & "Flow of: " & FlowThisOrigin & " from origins with code starting with: " & OriginPrefix
            Else
                DestTotMajorFlowWithinStudyArea += FlowThisOrigin
                TextOfAllMajorFlowsWithinStudyAreaThisDest &= IndividualMajorFlowText
                Call RemovePopFromSpecifiedOrigins("Major flow", FlowThisOrigin, Band, OriginsOfMajorFlow)
            End If
        Next

        RunLogFileWriter.Write(vbTab & TextOfAllMajorFlowsWithinStudyAreaThisDest & vbTab & TextOfAllMajorFlowsOutsideStudyAreaThisDest & vbTab &
                                Me.PopAtT(Band))

        If OriginWithMajorFlowOutsideStudyArea <> "" Then
            RunWarningMessage("Dest: " & SourceID & "-" & IdentifyingCode & " has MajorFlows outside the current study area: " & OriginWithMajorFlowOutsideStudyArea, 1)
        End If

        If OriginsWithMultipleMajorFlows <> "" Then
            RunWarningMessage("Dest: " & SourceID & "-" & IdentifyingCode & " has multiple MajorFlows from same origins: " & vbCrLf & OriginsWithMultipleMajorFlows, 1)
        End If
    End Sub

    MustOverride Sub RemovePopFromSpecifiedOrigins(IdentifyingText As String, PopToBeRemoved As Double, Band As Integer, SpecifiedOrigins As List(Of Origin))

    ''' <summary>
    ''' Parses each band's "prefix&gt;percent|..." text into MajorFlows, converting each percentage
    ''' of BasePop into people. For example, BasePop 2000 with "AB&gt;10" stores 200 under "AB". A
    ''' blank band stays Nothing, and a repeated prefix within one band makes Dictionary.Add throw.
    ''' </summary>
    Public Sub GetMajorFlows(BasePop As Double, F_MajorFlows As String())

        Dim Count As Integer = F_MajorFlows.GetLength(0)

        ReDim MajorFlows(Count - 1)
        For Band = 0 To Count - 1
            If Not IsBlank(F_MajorFlows(Band)) Then
                MajorFlows(Band) = New Dictionary(Of String, Object)
                For Flow = 0 To F_MajorFlows(Band).Split("|"c).GetLength(0) - 1
                    MajorFlows(Band).Add(F_MajorFlows(Band).Split("|"c)(Flow).Split(">"c)(0),
                                         CDbl(F_MajorFlows(Band).Split("|"c)(Flow).Split(">"c)(1)) * BasePop / 100)
                Next
            End If
        Next

    End Sub


    ''' <summary>
    ''' Gives each cell the weight of the innermost band whose radius reaches it, optionally
    ''' multiplied by the cell background. Cells beyond every radius get 0. For example, with 5→60
    ''' and 10→40, a cell 7 away gets 40.
    ''' </summary>
    Public Sub SetUpWADScratchWeight(Cells As List(Of Cell), IncludeCellBackground As Boolean)
        Dim C As Cell
        Dim TotalScratchWeight As Double = 0
        For Each C In Cells
            Dim DistanceFromTarget As Double = C.distToPoint(x, y)
            C.ScratchWeight = 0
            ' Relies on the keys enumerating in the ascending order DoSpatialRange added them, so
            ' that Exit For stops at the innermost match.
            For Each Radius In RadiusWeights.Keys
                If DistanceFromTarget <= Radius Then
                    If IncludeCellBackground Then
                        C.ScratchWeight = RadiusWeights(Radius) * C.Bckgrnd
                    Else
                        C.ScratchWeight = RadiusWeights(Radius)
                    End If
                    Exit For
                End If
            Next
            TotalScratchWeight += C.ScratchWeight
        Next
        ' When no cell gets any weight, every cell falls back to 1, so that later spreading
        ' divides by a non-zero total.
        If TotalScratchWeight = 0 Then
            Console.WriteLine(IdentifyingCode & " has zero TotalScratchWeight" & IncludeCellBackground)
            If IncludeCellBackground Then
                For Each C In Cells
                    C.ScratchWeight = 1
                Next
            Else
                For Each C In Cells
                    C.ScratchWeight = 1
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Spreads the in-travel share over the wide area cells, recomputing the weights with cell
    ''' background. It then logs the unmet totals, the part attributed to major flows outside the
    ''' study area, the part within the study area and the cell count.
    ''' </summary>
    Public Sub WideAreaDispersalForInTravelPop(CellsInfluenced As List(Of Cell), Band As Integer)

        Dim WideAreaDispersedInTravelPopatT As Double = 0
        Dim WideAreaDispersedInTravelPopatTThatsWithinStudyArea As Double = 0
        Dim C As Cell
        If InTravelWt() + OnSiteWt() > 0 Then
            WideAreaDispersedInTravelPopatT = (PopAtT(Band) - DestMFDemandNotMet - DestWADDemandNotMet) * InTravelWt() / (InTravelWt() + OnSiteWt())

            ' Weights are rebuilt with background here because CalcDest last set them without
            ' background, for origin removal.
            SetUpWADScratchWeight(CellsInfluenced, True)
            Call DoScratchPop(WideAreaDispersedInTravelPopatT, CellsInfluenced)

            For Each C In CellsInfluenced
                C.CellDestPopInTravelSpreadWAD += C.ScratchPop
            Next
            WideAreaDispersedInTravelPopatTThatsWithinStudyArea = (PopAtT(Band) - DestMFDemandNotMet - DestWADDemandNotMet - DestTotMajorFlowOutsideStudyArea) * InTravelWt() / (InTravelWt() + OnSiteWt())
        End If
        RunLogFileWriter.Write(vbTab & DestMFDemandNotMet & vbTab & DestWADDemandNotMet & vbTab &
                        (WideAreaDispersedInTravelPopatT - WideAreaDispersedInTravelPopatTThatsWithinStudyArea) & vbTab & WideAreaDispersedInTravelPopatTThatsWithinStudyArea _
                        & vbTab & CellsInfluenced.Count)

    End Sub

    ''' <summary>
    ''' Returns the last key enumerated, which is the outermost radius given ascending keys, or 0
    ''' when RadiusWeights is empty. The loop body is empty because only the loop variable's final
    ''' value is needed.
    ''' </summary>
    Function MaxRadius() As Double
        Dim Radius As Double

        For Each Radius In RadiusWeights.Keys

        Next

        Return Radius
    End Function

    ''' <summary>
    ''' Returns the origins in the given cells that DoMajorFlow has not flagged. It logs how many
    ''' origins the cells hold in total, flagged or not.
    ''' </summary>
    Function OriginsInWideAreaDispersal(CellsInWideAreaDispersal As List(Of Cell)) As List(Of Origin)
        Dim OriginsFound As New List(Of Origin)
        Dim OriginsInRangeCount As Integer = 0
        For Each C In CellsInWideAreaDispersal
            For Each O As Origin In C.OriginsInCell
                OriginsInRangeCount += 1
                If Not O.MajorFlowRemoved Then
                    OriginsFound.Add(O)
                End If
            Next
            C = Nothing
        Next
        RunLogFileWriter.Write(vbTab & OriginsInRangeCount)

        Return OriginsFound
    End Function
    ''' <summary>
    ''' Runs one band for this dest, and the order matters. DoMajorFlow must flag origins before
    ''' OriginsInWideAreaDispersal filters them. DoMajorFlow also uses the uniform weights it sets,
    ''' before SetUpWADScratchWeight overwrites them for the WAD removal.
    ''' </summary>
    Sub CalcDest(Band As Integer)
        ' Sets the in-travel and on-site weights for the model time; every later step reads them
        ' through PopAtT.
        Me.TimeSeriesChosen.SetWeightsForChosenDateAndTime(ModelDate.TimeOfDay)
        RunLogFileWriter.Write(IdentifyingCode & vbTab & Pop(Band) & vbTab & " / " & TimeSeriesChosen.TSFamilyName & " / " & TimeSeriesChosen.TSUsed &
                               vbTab & TimeSeriesChosen.InTravelWt & vbTab & TimeSeriesChosen.OnSiteWt)
        ' These totals accumulate with +=, so they must start at zero for each band.
        DestTotMajorFlowWithinStudyArea = 0
        DestTotMajorFlowOutsideStudyArea = 0
        DestMFDemandNotMet = 0
        DestWADDemandNotMet = 0
        ' A zero population ends the log line and skips all removal and spreading.
        If Pop(Band) = 0 Then
            RunLogFileWriter.WriteLine()
            Exit Sub
        End If
        Dim O As Origin
        Dim CellsInWideAreaDispersal As New List(Of Cell)
        ' Cells are gathered out to the largest band radius.
        CellsInWideAreaDispersal = CellsWithinRadius(MaxRadius())

        DoMajorFlow(Band)

        Dim OriginsOfWAD As List(Of Origin) = OriginsInWideAreaDispersal(CellsInWideAreaDispersal)

        SetUpWADScratchWeight(CellsInWideAreaDispersal, False)
        ' Removes what is left after both kinds of major flow. For example, 800 at T with 160
        ' within and 40 outside leaves 600 for the WAD origins.
        RemovePopFromSpecifiedOrigins("WAD", PopAtT(Band) - DestTotMajorFlowWithinStudyArea - DestTotMajorFlowOutsideStudyArea, Band, OriginsOfWAD)
        TotDestPopToBeModelled += PopAtT(Band)
        TotMajorFlowWithinStudyArea += DestTotMajorFlowWithinStudyArea
        TotMajorFlowOutsideStudyArea += DestTotMajorFlowOutsideStudyArea

        RunLogFileWriter.Write(vbTab & OriginsOfWAD.Count & vbTab & DestTotMajorFlowWithinStudyArea & vbTab _
                                         & DestTotMajorFlowOutsideStudyArea _
                                         & vbTab & PopAtT(Band) - DestTotMajorFlowWithinStudyArea - DestTotMajorFlowOutsideStudyArea)

        WideAreaDispersalForInTravelPop(CellsInWideAreaDispersal, Band)

        DoLocalDispersion(Band)

        Dim TotPopDestOrigins As Single = 0
        For Each O In Origins
            TotPopDestOrigins += O.Pop(Band)
        Next
    End Sub

    ''' <summary>
    ''' This override is empty here; DestRealPop supplies the spreading.
    ''' </summary>
    Overrides Sub DoScratchPop(GranularPop As Double, CellsInfluenced As List(Of Cell))

    End Sub
End Class
