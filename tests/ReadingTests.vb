''' <summary>
''' The rules of reading the data: the background's checks, defaults and failures of the dest and
''' origin fields, rows outside the study area and the regional adjustment.
''' </summary>
Public Class ReadingTests
    Inherits ProgramTest

    <Fact>
    Public Sub ReadBackgroundChecksTheAnalysisAreaAndBuffer()
        Frm.tb_DataDirectory.Text = Folder
        Frm.cmbo_BkGrndFileName.SelectedIndex = 0
        ' Keys hold the analysis area and the buffer, split by |. In the first, 1500 + 10 × 100 =
        ' 2500 passes the 2000 edge of the background. In the second, cell size 50 differs from
        ' the background's 100. In the third, a buffer of 150 is one and a half cells. Only the
        ' first message ends without a line break.
        Dim Failures As New Dictionary(Of String, String) From {
            {"1500,500,10,10,100|0", "Analysis area and buffer not specified properly"},
            {"500,500,10,10,50|0", "The background grid and analysis cell size do not match" & vbCrLf},
            {"500,500,10,10,100|150", "The chosen analysis area buffer must be a whole number of cells" & vbCrLf}}
        For Each Failure In Failures
            Frm.tb_AnalysisArea.Text = Failure.Key.Split("|"c)(0)
            Frm.tb_buffer.Text = Failure.Key.Split("|"c)(1)
            Press(Frm.bn_ReadAndDisplayBackground)
            ' Equal, not Contains: each press starts the failure text afresh.
            Assert.Equal(Failure.Value, DataReadFailTxt)
        Next
        ' A buffer reaching past the background is cut at its edge.
        Frm.tb_AnalysisArea.Text = "100,100,5,5,100"
        Frm.tb_buffer.Text = "300"
        Press(Frm.bn_ReadAndDisplayBackground)
        Assert.Equal("", DataReadFailTxt)
        ' 100 - 300 = -200 is cut to 0, and 100 + 500 + 300 = 900 gives 9 cells. The analysis
        ' area's 100..600 then lies in cells 1 to 6 of the study area.
        Assert.Equal(0, StudyArea_x1)
        Assert.Equal(9, MaxCols)
        Assert.Equal(1, AnalArea_x1Cells)
        Assert.Equal(6, AnalArea_x2Cells)
    End Sub

    <Fact>
    Public Sub BlankFieldsTakeDefaultsAndUnusableOnesStopTheRun()
        Dim Homes As String = DataFile("Origins", "homes.csv")
        ' O2's x becomes 12x0, which the converter cannot take, and O3's base population, a field
        ' with no default, is blanked.
        File.WriteAllText(Homes, File.ReadAllText(Homes).Replace("O2,1200,", "O2,12x0,").Replace("O3,900,1300,600,", "O3,900,1300,,"))
        ReadDemo()
        Dim DataLog As String = File.ReadAllText(DataFile("DataLogs", "demoDataLog.txt"))
        Assert.Contains("3 blank SpatialExtent values have been replaced by default values", DataLog)
        Assert.Contains("1 blank Region values have been replaced by default values", DataLog)
        Assert.Contains("Invalid data (12x0) for: x value at row: 2", DataLog)
        Assert.Contains("No data available for: homes.csv - Base pop for: O3", DataLog)
        Run("Cap1", #3/15/2010#, "12:00")
        ' Failures while reading stop the run, so no run log is written.
        Assert.False(File.Exists(DataFile("RunLogs", Frm.tb_RunName.Text & "RunLog.txt")))
    End Sub

    <Fact>
    Public Sub ShortRowsArePaddedAndEmptyRowsFailAlone()
        Dim Dests As String = DataFile("Dests", "dests.csv")
        ' Each edit inserts an empty line, at data row 2 of dests.csv and row 4 of homes.csv. D2
        ' also loses its last two fields.
        File.WriteAllText(Dests, File.ReadAllText(Dests).Replace("D2,1400,1200,300,,,SCHOOL,,", vbCrLf & "D2,1400,1200,300,,,SCHOOL,"))
        Dim Homes As String = DataFile("Origins", "homes.csv")
        File.WriteAllText(Homes, File.ReadAllText(Homes).Replace("O4,", vbCrLf & "O4,"))
        ReadDemo()
        ' For the empty rows only x and y are reported. Nothing is reported for D2's missing
        ' fields, which are read as blank.
        Assert.Equal("No data available for: x value at row: 2" & vbCrLf & "No data available for: y value at row: 2" & vbCrLf &
                     "No data available for: x value at row: 4" & vbCrLf & "No data available for: y value at row: 4" & vbCrLf, DataReadFailTxt)
        ' The empty rows leave the counts of dests and origins read unchanged.
        Assert.Equal("2", Frm.tb_DestsRead.Text)
        Assert.Equal("4", Frm.tb_OriginsRead.Text)
    End Sub

    <Fact>
    Public Sub RowsOutsideTheStudyAreaAreCountedAndNamed()
        ReadDemo()
        Assert.Contains("1 rows of " & Folder & "\Dests\dests.csv are out of study area:" & vbCrLf & "D3" & vbCrLf, ReadWarningTxt)
        Assert.Contains("1 rows of " & Folder & "\Origins\homes.csv are out of study area: " & vbCrLf & "O5" & vbCrLf, ReadWarningTxt)
        ' Reading again gives the same total, so the count starts over on each read.
        Assert.Contains("Outside study area (2)", DataReadingSummaryTxt)
        Press(Frm.bn_ReadData)
        Assert.Contains("Outside study area (2)", DataReadingSummaryTxt)
    End Sub

    <Fact>
    Public Sub RegionalAdjustmentScalesEachOriginOnce()
        ' The copy doubles every origin to 8 objects, and each must still be scaled by its own
        ' regions only once.
        File.Copy(DataFile("Origins", "homes.csv"), DataFile("Origins", "more homes.csv"))
        Frm.tb_DataDirectory.Text = Folder
        Frm.cmbo_DataSessionName.SelectedItem = "demo"
        Frm.clb_OriginFileName.SetItemChecked(Frm.clb_OriginFileName.Items.IndexOf("more homes.csv"), True)
        Press(Frm.bn_ReadData)
        ' Band Res before adjustment: O1 700 (N), O2 480 (S), O3 300 (N by default), O4 320 (N|S).
        Dim Expected As New Dictionary(Of String, Double) From {{"O1", 770}, {"O2", 432}, {"O3", 330}, {"O4", 316.8}}
        ' The expected values are 770 = 700 × 1.1, 432 = 480 × 0.9, 330 = 300 × 1.1 and 316.8 =
        ' 320 × 1.1 × 0.9. Each is checked to 6 decimal places as mobile plus immobile population
        ' of band 0.
        Assert.Equal(8, Origins.Count)
        For Each O As Origin In Origins
            Assert.Equal(Expected(O.IdentifyingCode), O.NightTimeMobilePop(0) + O.ImmobilePop(0), 6)
        Next
        Dim DataLog As String = File.ReadAllText(DataFile("DataLogs", "demoDataLog.txt"))
        Assert.Contains("Adjustments:" & vbCrLf & vbCrLf & "Origin: O1 region: N factor: 1.1" & vbCrLf, DataLog)
        Assert.Contains("Origin: O4 region: N factor: 1.1" & vbCrLf & "Origin: O4 region: S factor: 0.9" & vbCrLf, DataLog)
    End Sub
End Class
