Imports System.Drawing
Imports System.Threading

''' <summary>
''' One test for each job the program offers, driven through its window.
''' </summary>
Public Class JobTests
    Inherits ProgramTest

    ''' <summary>
    ''' Reads Items late-bound, so one helper serves both the combo boxes and the checked list
    ''' boxes. It turns each entry into its text so the result can be compared with a plain string
    ''' array.
    ''' </summary>
    Private Shared Function Items(ByVal List As Object) As String()
        Return CType(List.Items, IEnumerable).Cast(Of Object).Select(Function(Item) Item.ToString).ToArray
    End Function

    <Fact>
    Public Sub StartBuildsTheMainWindow()
        ' ProgramTest's constructor has already raised OnLoad, so these are the values that
        ' loading alone leaves: the title, the shared frm1 pointing at this very form, and an
        ' intensity of 1.
        Assert.Equal("24/7", Frm.Text)
        Assert.Same(Frm, frm1)
        Assert.Equal("1", Frm.tb_intensity.Text)
    End Sub

    <Fact>
    Public Sub DataFolderFillsTheLists()
        ' Typing the folder is enough to fill every list, with no button pressed. The session list
        ' shows demo, which is the name of SessionParas/demoParas.txt without its suffix.
        Frm.tb_DataDirectory.Text = Folder
        Assert.Equal({"grid.txt"}, Items(Frm.cmbo_BkGrndFileName))
        Assert.Equal({"ts.xls"}, Items(Frm.clb_TimeSeriesFileName))
        Assert.Equal({"homes.csv"}, Items(Frm.clb_OriginFileName))
        Assert.Equal({"dests.csv"}, Items(Frm.clb_DestFileName))
        Assert.Equal({"demo"}, Items(Frm.cmbo_DataSessionName))
    End Sub

    <Fact>
    Public Sub BackgroundHeaderThenGridIsReadAndDrawn()
        Frm.tb_DataDirectory.Text = Folder
        ' Choosing the background file reads its header into both area boxes and sets the buffer
        ' to 0.
        Frm.cmbo_BkGrndFileName.SelectedIndex = 0
        Assert.Equal("0,0,20,20,100", Frm.tb_BackgroundArea.Text)
        Assert.Equal("0,0,20,20,100", Frm.tb_AnalysisArea.Text)
        Assert.Equal("0", Frm.tb_buffer.Text)

        ' With cells of 100, a buffer of 300 is three cells on each side, so 3 + 10 + 3 gives the
        ' 16 cells checked below.
        Frm.tb_AnalysisArea.Text = "500,500,10,10,100"
        Frm.tb_buffer.Text = "300"
        Press(Frm.bn_ReadAndDisplayBackground)
        ' The study area runs from 200 to 1800 each way; its first cell is column 2 of the 18th line.
        Assert.Equal(16, MaxCols)
        Assert.Equal(16, MaxRows)
        Assert.Equal(5, Cells(0, 0).Bckgrnd)
        ' Integer division makes the bitmap MaxCols whole squares wide, which may fall short of
        ' the picture box's width.
        Dim Sq As Integer = Frm.pb.Width \ MaxCols
        Dim Map As Bitmap = Frm.pb.Image
        Assert.Equal(MaxCols * Sq, Map.Width)
        ' The background is drawn in shades of red: its largest value at full strength.
        Assert.Equal(Color.FromArgb(255, 127, 127).ToArgb, Map.GetPixel(1, (MaxRows - 1) * Sq + 1).ToArgb)
        ' The analysis area starts three cells in: its bottom edge is drawn in red.
        Assert.Equal(Color.Red.ToArgb, Map.GetPixel(3 * Sq + 5, (MaxRows - 3) * Sq - 1).ToArgb)
    End Sub

    <Fact>
    Public Sub ValidateSingleFileWritesItsLog()
        Frm.tb_DataDirectory.Text = Folder
        Frm.clb_TimeSeriesFileName.SetItemChecked(0, True)
        ' Validating the checked ts.xls writes its log as ValidationLogs/ts.txt, the file's name
        ' with .txt, and selects that log in the show list.
        Press(Frm.bn_ValidateSingleFile)
        Assert.Contains("No errors found", File.ReadAllText(DataFile("ValidationLogs", "ts.txt")))
        Assert.Contains("No errors have been found", DataReadingSummaryTxt)
        Assert.Equal("ts.txt", Frm.cmbo_ShowValidationLog.Text)
    End Sub

    <Fact>
    Public Sub ReadDataSavesTheSessionAndLogsTheData()
        Frm.tb_DataDirectory.Text = Folder
        ' Selecting demo loads its settings, and typing trial afterwards gives a new name. Reading
        ' then saves a copy of demo's parameter lines as trialParas.txt and names the data log
        ' after trial.
        Frm.cmbo_DataSessionName.SelectedItem = "demo"
        Frm.cmbo_DataSessionName.Text = "trial"
        Press(Frm.bn_ReadData)
        Assert.Equal(File.ReadAllLines(DataFile("SessionParas", "demoParas.txt")), File.ReadAllLines(DataFile("SessionParas", "trialParas.txt")))
        Assert.Contains("Warnings:", File.ReadAllText(DataFile("DataLogs", "trialDataLog.txt")))
        Assert.Equal("trialDataLog.txt", Frm.cmbo_ShowDataLog.Text)
        ' The sample files hold D3 and O5 outside the study area, as
        ' RowsOutsideTheStudyAreaAreCountedAndNamed shows, and these counts leave them out.
        Assert.Equal("2", Frm.tb_DestsRead.Text)
        Assert.Equal("4", Frm.tb_OriginsRead.Text)
        ' The bands read fill the dest and origin band lists.
        Assert.Equal({"Cap1", "Cap2"}, Items(Frm.cmbo_PopBand))
        Assert.Equal({"Res", "Work"}, Items(Frm.cmbo_CorrespOriginPopBand))
    End Sub

    <Fact>
    Public Sub ChoosingASavedSessionRestoresIt()
        Frm.tb_DataDirectory.Text = Folder
        Frm.cmbo_DataSessionName.SelectedItem = "demo"
        ' These are the values saved in demoParas.txt, the same ones
        ' BackgroundHeaderThenGridIsReadAndDrawn types by hand.
        Assert.Equal("500,500,10,10,100", Frm.tb_AnalysisArea.Text)
        Assert.Equal("300", Frm.tb_buffer.Text)
        Assert.Equal("grid.txt", Frm.cmbo_BkGrndFileName.Text)
        Assert.Equal({"ts.xls"}, Frm.clb_TimeSeriesFileName.CheckedItems.Cast(Of String).ToArray)
        Assert.Equal({"homes.csv"}, Frm.clb_OriginFileName.CheckedItems.Cast(Of String).ToArray)
        Assert.Equal({"dests.csv"}, Frm.clb_DestFileName.CheckedItems.Cast(Of String).ToArray)
    End Sub

    <Fact>
    Public Sub RunWritesItsLogAndResults()
        ReadDemo()
        Run("Cap1", #3/15/2010#, "12:00")
        ' Each run gets a name in tb_RunName, and every output file is that name plus a suffix.
        Dim RunLog As String = File.ReadAllText(DataFile("RunLogs", Frm.tb_RunName.Text & "RunLog.txt"))
        ' D1 has 300 in band Cap1 and D2 150; at 12:00 they hold 80 % and 90 % of them. D1 draws
        ' 10 % of its base population of 500 from O2, 40 of them at 12:00.
        Assert.Matches("(?m)^D1\t300\t / SHOP / SHOP\t20\t60\t<40\|50\|O2\|1>\t", RunLog)
        Assert.Matches("(?m)^D2\t150\t / SCHOOL / SCHOOL\t30\t60\t", RunLog)
        ' 375 is 80 % of 300 plus 90 % of 150, that is 240 + 135. The origins give up the same
        ' amount, so all demand is met.
        Assert.Contains("Dest pop to model: " & vbTab & "375", RunLog)
        Assert.Contains("Origins transferred to dests: " & vbTab & "375", RunLog)
        ' Past 12 lines, the counts match the 100 cells of the 10 by 10 analysis area for Results
        ' and the 256 of the 16 by 16 study area for Disp.
        Assert.Equal(12 + 100, File.ReadAllLines(DataFile("Results", Frm.tb_RunName.Text & "Results.txt")).Length)
        Assert.Equal(12 + 256, File.ReadAllLines(DataFile("Results", Frm.tb_RunName.Text & "Disp.txt")).Length)
        Assert.Equal(Frm.tb_RunName.Text, Frm.cmbo_ResultsAvailable.Text)
        Assert.StartsWith("ElapsedTime: ", Frm.tb_RunDetails.Text)
    End Sub

    <Fact>
    Public Sub ChoosingAResultsFileLoadsItAndShowDrawsALayer()
        ReadDemo()
        Run("Cap1", #3/15/2010#, "12:00")
        Dim FirstRun As String = Frm.tb_RunName.Text
        Run("Cap2", #3/15/2010#, "12:00")
        ' The Cap2 run left its values in Cells. Selecting the first run's file replaces them, so
        ' the on-site total is the Cap1 figure, compared to 6 decimal places.
        Frm.cmbo_ResultsAvailable.SelectedItem = FirstRun
        Dim OnSite As Double = 0
        For Each Cell As Cell In Cells
            OnSite += Cell.CellDestPopOnSiteSpreadLD
        Next
        Assert.Equal(270, OnSite, 6)
        ' The title names the layer shown and the results file it comes from.
        Press(Frm.bn_ShowDestsOnSite)
        Assert.Equal("24/7 Currently displaying Dests OnSite spread for results file: " & FirstRun, Frm.Text)
        ' Show both draws the in-travel and on-site layers together.
        Press(Frm.bn_ShowBoth)
        Assert.Equal("24/7 Currently displaying both for results file: " & FirstRun, Frm.Text)
    End Sub

    <Fact>
    Public Sub ClickOnTheMapTellsTheCell()
        ReadDemo()
        Run("Cap1", #3/15/2010#, "12:00")
        Dim Sq As Integer = Frm.pb.Width \ MaxCols
        ' D1 stands at (1000, 1000): column 8 and row 8 of the study area, which starts at (200, 200).
        Raise(Frm.pb, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 8 * Sq + 1, (MaxRows - 9) * Sq + 1, 0))
        Dim Tip As String = Frm.ToolTip1.GetToolTip(Frm.pb)
        ' The tooltip lists the clicked cell's background, dests and origins: here D1 and no
        ' origin.
        Assert.StartsWith("Backgrnd: " & Cells(8, 8).Bckgrnd & vbCrLf & "Dests in cell: D1" & vbCrLf & "Origins in cell: " & vbCrLf, Tip)
        Assert.Contains("Total Pop: " & Cells(8, 8).TotPop, Tip)
    End Sub

    <Fact>
    Public Sub LogListsAndShowRunLogOpenTheChosenLog()
        Dim Opened As String = DataFile("opened.txt")
        Dim OldPath As String = Environment.GetEnvironmentVariable("PATH")
        ' A shell script named xdg-open, placed first on PATH, appends each path it is given to
        ' opened.txt, so every log the form opens can be counted.
        File.WriteAllText(DataFile("xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & Opened & """" & vbLf)
        Process.Start("chmod", "+x """ & DataFile("xdg-open") & """").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", Folder & ":" & OldPath)
        Try
            Frm.tb_DataDirectory.Text = Folder
            Frm.clb_TimeSeriesFileName.SetItemChecked(0, True)
            Press(Frm.bn_ValidateSingleFile)
            ' Going to -1 first makes choosing index 0 a change, since validation has already
            ' selected ts.txt; without it the selection would raise no change.
            Frm.cmbo_ShowValidationLog.SelectedIndex = -1
            Frm.cmbo_ShowValidationLog.SelectedIndex = 0
            ReadDemo()
            Frm.cmbo_ShowDataLog.SelectedIndex = -1
            Frm.cmbo_ShowDataLog.SelectedItem = "demoDataLog.txt"
            Run("Cap1", #3/15/2010#, "12:00")
            Press(Frm.bn_ShowRunLog)
            Dim Expected As String() = {DataFile("ValidationLogs", "ts.txt"), DataFile("DataLogs", "demoDataLog.txt"), DataFile("RunLogs", Frm.tb_RunName.Text & "RunLog.txt")}
            ' The opener runs as its own process, so the file is polled up to 100 times at 100 ms,
            ' about 10 seconds, until it holds all three paths.
            For Wait As Integer = 1 To 100
                If File.Exists(Opened) AndAlso File.ReadAllLines(Opened).Length = Expected.Length Then Exit For
                Thread.Sleep(100)
            Next
            ' The order of launches is not fixed, so both lists are sorted before they are
            ' compared.
            Assert.Equal(Expected.OrderBy(Function(Line) Line), File.ReadAllLines(Opened).OrderBy(Function(Line) Line))
        Finally
            ' PATH is process-wide, so it is put back even when an assertion fails.
            Environment.SetEnvironmentVariable("PATH", OldPath)
        End Try
    End Sub

    <Fact>
    Public Sub BatchRunsEachBandDateAndTimeThenExits()
        ' Runs the built program as a separate process with the data folder, the session and one
        ' band,date,time argument per run.
        Dim Start As New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" demo ""Cap1,03/15/2010,12:00"" ""Cap2,03/16/2010,08:30""", GetType(Form1).Assembly.Location, Folder))
        Start.UseShellExecute = False
        ' A fixed C locale keeps the reading of the month-first dates, and the run names built
        ' from them, independent of the machine's settings.
        Start.EnvironmentVariables("LANG") = "C"
        Start.EnvironmentVariables("LC_ALL") = "C"
        Using Batch As Process = Process.Start(Start)
            ' The program must finish and exit by itself within two minutes.
            Assert.True(Batch.WaitForExit(120000))
        End Using
        Assert.Contains("Warnings:", File.ReadAllText(DataFile("DataLogs", "demoDataLog.txt")))
        ' Run names join session, band, time and date with ~, turning : and / into -. For example,
        ' Cap1 at 12:00 on 03/15/2010 gives demo~Cap1~12-00~03-15-2010.
        For Each RunName As String In {"demo~Cap1~12-00~03-15-2010", "demo~Cap2~08-30~03-16-2010"}
            Assert.Contains("Dest pop to model: ", File.ReadAllText(DataFile("RunLogs", RunName & "RunLog.txt")))
            Assert.True(File.Exists(DataFile("Results", RunName & "Results.txt")))
            Assert.True(File.Exists(DataFile("Results", RunName & "Disp.txt")))
        Next
    End Sub
End Class
