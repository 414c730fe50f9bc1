Imports System.Reflection

''' <summary>
''' The rules the jobs rest on: population percentages, time-series choice and reading, the
''' analysis area, spatial range profiles and the removal of population from origins.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Reads every field, columns 1 to n, through PercentageCalc and returns what it stores, which
    ''' is each percentage times 100.
    ''' </summary>
    Private Shared Function Percentages(ByVal Defaults As Object(), ByVal Fields As String(), ByRef DefaultCount As Integer) As Object()
        Dim ret(Fields.Length - 1) As Object
        PercentageCalc("row 1", Defaults, Enumerable.Range(1, Fields.Length).ToArray, Fields, Fields.Length, ret, DefaultCount)
        Return ret
    End Function

    <Fact>
    Public Sub PercentageCalcKeepsExactRowsAndAdjustsNearOnes()
        Dim Count As Integer = 0
        RunWarningTxt = ""
        ' A row summing to exactly 100 is kept without a warning.
        Assert.Equal(New Object() {6000, 4000}, Percentages({50, 50}, {"60", "40"}, Count))
        Assert.Equal("", RunWarningTxt)
        ' 60.05 + 40 = 100.05 is near enough to be adjusted back to 60,40 with a warning. No field
        ' is blank, so the default count stays 0.
        Assert.Equal(New Object() {6000, 4000}, Percentages({50, 50}, {"60.05", "40"}, Count))
        Assert.Contains("Population percentages changed to 60,40 to sum to 100%", RunWarningTxt)
        Assert.Equal(0, Count)
    End Sub

    <Fact>
    Public Sub PercentageCalcFillsBlanksFromTheDefaults()
        Dim Count As Integer = 0
        ' An empty field and a space-only field both count as blank, so they take the defaults 60
        ' and 40 and add 2 to the count.
        Assert.Equal(New Object() {6000, 4000}, Percentages({60, 40}, {"", " "}, Count))
        Assert.Equal(2, Count)
        RunWarningTxt = ""
        ImputationUsed = False
        ' The 60 % left is shared 3 to 1, as the defaults of the blanks are.
        Assert.Equal(New Object() {4000, 4500, 1500}, Percentages({0, 30, 10}, {"40", "", ""}, Count))
        ' The count carries on from 2, so two more blanks make 4.
        Assert.Equal(4, Count)
        Assert.True(ImputationUsed)
        Assert.Contains("Blank percentages imputed 40,45,15", RunWarningTxt)
    End Sub

    <Fact>
    Public Sub PercentageCalcLogsRowsItCannotUse()
        Dim Count As Integer = 0
        DataLogTxt = ""
        ' 70 + 40 = 110 is too far off to adjust and is logged.
        Percentages({50, 50}, {"70", "40"}, Count)
        Assert.Contains("Population percentages add up to 110 in row 1", DataLogTxt)
        ' The given fields already sum to 110, leaving nothing to share among the blanks.
        Percentages({30, 30, 40}, {"70", "", "40"}, Count)
        Assert.Contains("Cannot impute missing values when population percentages add up to 110 in row 1", DataLogTxt)
        ' The blanks' defaults sum to 0, so the remaining 50 has no ratio to be shared by.
        Percentages({100, 0, 0}, {"50", "", ""}, Count)
        Assert.Contains("Cannot impute missing values of population percentages for row 1", DataLogTxt)
        ' A field that is not a number is logged with its column.
        Percentages({50, 50}, {"x", "40"}, Count)
        Assert.Contains("Error in converting population percentages for row 1 col: 1", DataLogTxt)
    End Sub

    <Fact>
    Public Sub DateCodeGivesSeasonTermAndDay()
        ' Each code is three |-led parts followed by # and the date as yyyymmdd. 13 March 2010 is
        ' a Saturday and changes only the last part from 15 March's, while 20 December changes the
        ' first two.
        Assert.Equal("|sp|sd|wd#20100315", DateCode(#3/15/2010#))
        Assert.Equal("|sp|sd|we#20100313", DateCode(#3/13/2010#))
        Assert.Equal("|sp|sh|bh#20100405", DateCode(#4/5/2010#))
        Assert.Equal("|wi|sh|wd#20101220", DateCode(#12/20/2010#))
    End Sub

    <Fact>
    Public Sub ChooseTimeSeriesFallsBackFromTheDateToTheFamily()
        ' Each pass leaves one SHOP key, from the full date down to the bare family, and
        ' ChooseTimeSeries must find it from the lower-case code. SCHOOL is there to show another
        ' family is not taken.
        For Each Key As String In {"SHOP#20100315", "SHOP#201003", "SHOP#2010", "SHOP|SP|SD|WD", "SHOP|SP|SD", "SHOP|SP", "SHOP"}
            TimeSeriesDic.Clear()
            TimeSeriesDic.Add(Key, New TimeSeries)
            TimeSeriesDic.Add("SCHOOL", New TimeSeries)
            Assert.Equal(Key, ChooseTimeSeries("shop|sp|sd|wd#20100315"))
        Next
        TimeSeriesDic.Remove("SHOP")
        ' With no SHOP key at any level, Nothing comes back rather than another family's series.
        Assert.Null(ChooseTimeSeries("shop|sp|sd|wd#20100315"))
    End Sub

    <Fact>
    Public Sub AnalysisAreaIncludesItsLowerBoundsOnly()
        StudyArea_x1 = 1000 : StudyArea_y1 = 1000 : csize = 100
        AnalArea_x1Cells = 2 : AnalArea_x2Cells = 5 : AnalArea_y1Cells = 2 : AnalArea_y2Cells = 5
        ' The area spans 1000 + 2 × 100 = 1200 up to 1000 + 5 × 100 = 1500 each way. So 1200 and
        ' 1499.9 are in, while 1199.9 and 1500 are out.
        Assert.True(WithinAnalysisArea(1200, 1200))
        Assert.True(WithinAnalysisArea(1499.9, 1499.9))
        Assert.False(WithinAnalysisArea(1199.9, 1300))
        Assert.False(WithinAnalysisArea(1300, 1500))
    End Sub

    <Fact>
    Public Sub GetTicksTakesIncreasingDayFractionsOnly()
        ' A one-row sheet holding text, 0.25 and 1.5 of a day, and 0.2.
        Dim Sheet As New Microsoft.Office.Interop.Excel.Worksheet(New List(Of Object()) From {New Object() {"time", 0.25, 1.5, 0.2}})
        Dim GetTicks As MethodInfo = GetType(Form1).GetMethod("GetTicks", BindingFlags.NonPublic Or BindingFlags.Instance)
        Using Frm As New Form1
            DataReadFailTxt = ""
            ' GetTicks is private, so it is called by reflection with the sheet, row, column, the
            ' previous slot's ticks and the file name. 0.25 of a day is 6 hours.
            Assert.Equal(TimeSpan.FromHours(6).Ticks, GetTicks.Invoke(Frm, {Sheet, 1, 2, -1L, "ts.xls"}))
            ' Text is not a time, and 1.5 is more than a day; both give -1 and log a line each.
            Assert.Equal(-1L, GetTicks.Invoke(Frm, {Sheet, 1, 1, -1L, "ts.xls"}))
            Assert.Equal(-1L, GetTicks.Invoke(Frm, {Sheet, 1, 3, -1L, "ts.xls"}))
            Assert.Equal("Invalid time in row: 1, col: 1 for ts.xls" & vbCrLf & "Invalid time in row: 1, col: 3 for ts.xls" & vbCrLf, DataReadFailTxt)
            ' 0.2 of a day is 4.8 hours, earlier than the 6 hours passed in as the previous slot,
            ' so it fails too.
            Assert.Equal(-1L, GetTicks.Invoke(Frm, {Sheet, 1, 4, TimeSpan.FromHours(6).Ticks, "ts.xls"}))
            Assert.EndsWith("Times must increase for each slot - row: 1, col: 4 for ts.xls" & vbCrLf, DataReadFailTxt)
        End Using
    End Sub

    <Fact>
    Public Sub ValidateTxtListsTimesOverAHundredPercent()
        Dim Series As New TimeSeries
        Series.TransEls = {New TimeSeriesElement(TimeSpan.FromHours(6), 50), New TimeSeriesElement(TimeSpan.FromHours(9), 10)}
        Series.OnSiteEls = {New TimeSeriesElement(TimeSpan.FromHours(8), 60)}
        ' At 08:00 the in-travel value is still the 50 set at 06:00, and 60 + 50 = 110 passes 100.
        ' So that time is listed with both parts and their sum.
        Assert.Equal(vbNewLine & "08:00:00|60|50|110", Series.ValidateTxt)
    End Sub

    Private Shared Function NewDest(ByVal Profile As String) As DestRealPop
        ' Only the profile varies between calls.
        Return New DestRealPop(1, "D", 150, 50, 100, {10000}, Nothing, Profile, {""}, 100, "2010")
    End Function

    <Fact>
    Public Sub SpatialRangeProfileIsCheckedAndCompleted()
        DataReadFailTxt = ""
        RunWarningTxt = ""
        ' The outer radius comes out as 600 / √0.8, about 670.8, checked to 3 places.
        Assert.Equal(600 / Math.Sqrt(0.8), NewDest("300>50|600>30|20").MaxRadius, 3)
        Assert.Equal("", DataReadFailTxt)
        ' 100.05 is brought back to 100 by taking 0.05 from the first band.
        NewDest("300>50|600>30|20.05")
        Assert.Contains("Wide area dispersion percentages changed to 49.95,30,20.05 to sum to 100% for D", RunWarningTxt)
        ' Each bad profile logs exactly its one message: no profile at all, a negative share, one
        ' band only, shares summing to 105, radii falling from 600 to 300, and a last band given
        ' all 100 %.
        Dim Failures As New Dictionary(Of String, String) From {
            {"", "No spatial range specified for source: D"},
            {"300>50|600>-30|20", "Invalid character of (+-) in spatial range specified for source: D"},
            {"300", "Spatial range must have at least 2 bands for source: D"},
            {"300>50|600>30|25", "Wide area dispersion percentages add up to 105 for D"},
            {"600>50|300>30|20", "Radii not increasing for Wide Area Dispersion function for : D"},
            {"300>0|100", "Final band cannot have 100 percent of population in Wide Area Dispersion function for : D"}}
        For Each Failure In Failures
            DataReadFailTxt = ""
            NewDest(Failure.Key)
            Assert.Equal(Failure.Value & vbCrLf, DataReadFailTxt)
        Next
    End Sub

    ''' <summary>
    ''' Origins A, holding 20, and B, holding 200, in two cells of weight 1.
    ''' </summary>
    Private Shared Function TwoOrigins() As List(Of Origin)
        ' Two cells of 100 side by side in one row: A at x 50 lies in the first and B at x 150 in
        ' the second, both at y 50.
        csize = 100 : MaxCols = 2 : MaxRows = 1
        Cells = New Cell(1, 0) {}
        Cells(0, 0) = New Cell(0, 0, 1) With {.ScratchWeight = 1}
        Cells(1, 0) = New Cell(1, 0, 1) With {.ScratchWeight = 1}
        Dim A As New OriginRealPop(1, "A", 50, 50, 20, {10000}, 100, "N", "2010", {100})
        Dim B As New OriginRealPop(2, "B", 150, 50, 200, {10000}, 100, "N", "2010", {100})
        A.Pop = {20.0} : B.Pop = {200.0}
        Return New List(Of Origin) From {A, B}
    End Function

    <Fact>
    Public Sub RemovalEmptiesSmallOriginsFirstThenSharesTheRest()
        Dim Origins As List(Of Origin) = TwoOrigins()
        Dim Dest As DestRealPop = NewDest("300>50|600>30|20")
        ' 100 of the 220 is asked for. A's 20 goes entirely and B gives the other 80, leaving it
        ' 120.
        Dest.RemovePopFromSpecifiedOrigins("WAD", 100, 0, Origins)
        Assert.Equal(0, Origins(0).Pop(0))
        Assert.Equal(120, Origins(1).Pop(0))
        Assert.Equal(0, Dest.DestWADDemandNotMet)
    End Sub

    <Fact>
    Public Sub RemovalBeyondTheOriginsIsDemandNotMet()
        Dim Dest As DestRealPop = NewDest("300>50|600>30|20")
        ' These totals are shared state, so they are zeroed before being checked.
        TotWADDemandNotAvail = 0 : TotMFDemandNotAvail = 0
        Dim Origins As List(Of Origin) = TwoOrigins()
        Dest.RemovePopFromSpecifiedOrigins("WAD", 300, 0, Origins)
        Assert.Equal({0.0, 0.0}, Origins.Select(Function(O) O.Pop(0)))
        ' 300 asked of 220 leaves 80 unmet, both on the dest and in the running total.
        Assert.Equal(80, Dest.DestWADDemandNotMet)
        Assert.Equal(80, TotWADDemandNotAvail)
        ' A Major flow removal keeps its shortfall in separate counters.
        Dest.RemovePopFromSpecifiedOrigins("Major flow", 300, 0, TwoOrigins())
        Assert.Equal(80, Dest.DestMFDemandNotMet)
        Assert.Equal(80, TotMFDemandNotAvail)
        ' With every weight at 0 and the origins already empty, nothing can be taken.
        For Each Cell As Cell In Cells
            Cell.ScratchWeight = 0
        Next
        Dest.RemovePopFromSpecifiedOrigins("WAD", 50, 0, Origins)
        ' All 50 is unmet and adds to the 80 already held, giving 130.
        Assert.Equal(130, Dest.DestWADDemandNotMet)
    End Sub
End Class
