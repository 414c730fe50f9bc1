' Drives a gridded population model from a Windows form. The chosen data directory's subfolders
' fill the file lists, and a saved session restores the analysis area, buffer and file choices.
' Read Data passes through ValidateFiles, which loads the background grid into Cells, the time
' series workbooks into TimeSeriesDic and the destination and origin files into Dests and Origins,
' writing a log as it goes. bn_ReadData_Click then attaches each destination and origin to its
' cell, and bn_CalcDests_Click runs CalcDest on every destination and DoLocalDispersion on every
' origin before writing a run log and two results files. Changing the session, background, file
' lists, area or buffer calls ResetRun, which blocks runs until the data is read again, and
' SuppressEvent lets code change a combo's selection without its handler opening or reloading a
' file.
Imports System.IO.StreamWriter
Imports System.IO.StreamReader
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms
Imports System.IO
Public Class Form1

    ''' <summary>
    ''' Workbook opened by ReadTimeSeries through GetObject and closed once every series family in
    ''' its first worksheet has been read; ReadBckgrndWtsFromFileNOLONGERUSED also reads from it.
    ''' </summary>
    Private WithEvents xlBook As Microsoft.Office.Interop.Excel.Workbook
    Dim FolderBrowserDialog1 As New FolderBrowserDialog
    ''' <summary>
    ''' Side length in pixels of one grid cell on the displayed bitmap. Display sets it, and
    ''' pb_MouseDown divides click coordinates by it to find the clicked cell, so clicks only map
    ''' correctly after a Display call.
    ''' </summary>
    Dim Sq As Integer
    Dim bmap As Bitmap
    ''' <summary>
    ''' True once ReadBackground has filled Cells without error. ResetRun clears it, and
    ''' ValidateFiles re-reads the background during a full data read only when it is False.
    ''' </summary>
    Dim BackgroundRead As Boolean = False
    ''' <summary>
    ''' One-shot flag: code sets it just before changing a results or log combo's selection, and the
    ''' next SelectedIndexChanged handler to run clears it and returns without opening or reloading
    ''' a file. It is shared by several combos, so whichever handler fires next consumes it.
    ''' </summary>
    Dim SuppressEvent As Boolean = False
    ''' <summary>
    ''' Text of run totals built by DoCheckSumTxt at the end of each run; it is appended to the run
    ''' log and shown by the Checksum button.
    ''' </summary>
    Dim CheckSumTxt As String
    ''' <summary>
    ''' Starts True, is set False only at the very end of a successful bn_ReadData_Click, and is set
    ''' True again by ResetRun; bn_CalcDests_Click refuses to run while it is True.
    ''' </summary>
    Dim ReReadData As Boolean = True
    ''' <summary>
    ''' How many of Origins DoRegionalAdjustment has dealt with.
    ''' </summary>
    Dim OriginsAdjusted As Integer = 0


    ''' <summary>
    ''' Handles command-line use. Argument 0 is the program itself, argument 1 the data directory,
    ''' argument 2 a session name and each later argument a "band,date,HH:MM" triple. For example,
    ''' four arguments after the program path give the directory, the session and two triples, and
    ''' so two runs.
    ''' </summary>
    Private Sub Form1_shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' GetLength(0) counts the program path too, so a value of 2 means only a data directory
        ' was given, which just fills the file lists.
        If Environment.GetCommandLineArgs.GetLength(0) >= 2 Then 'if input arguments
            SetUpDataControls(Environment.GetCommandLineArgs()(1))
            If Environment.GetCommandLineArgs.GetLength(0) >= 3 Then
                ' BatchControl stops bn_CalcDests_Click asking for confirmation about data reading
                ' problems, so batch runs need no user input.
                BatchControl = True
                Dim SelSession As String = Environment.GetCommandLineArgs()(2)
                SelectNamedItemFromCombo(cmbo_DataSessionName, SelSession)
                ' Reads the session's data exactly as the Read Data button does; the handler
                ' ignores its sender and event arguments.
                bn_ReadData_Click(Nothing, Nothing)
                Dim i As Integer
                Dim popband, ModelDate, ModelTime As String
                Try
                    ' Loop index i maps to argument i + 2, so with N arguments the triples sit at
                    ' indexes 3 to N - 1. After the last run the End statement stops the whole
                    ' process, so a batch never returns to the form.
                    For i = 1 To Environment.GetCommandLineArgs.GetLength(0) - 3
                        popband = Environment.GetCommandLineArgs()(i + 2).Split(",")(0)
                        ModelDate = Environment.GetCommandLineArgs()(i + 2).Split(",")(1)
                        ModelTime = Environment.GetCommandLineArgs()(i + 2).Split(",")(2)

                        SelectNamedItemFromCombo(cmbo_PopBand, popband)
                        ' Only the date part of the picker is used later; GetModelDate takes the
                        ' time of day from tb_ModelTime, which must be written as "HH:MM".
                        dte_ModelDate.Value = DateTime.Parse(ModelDate & " 00:00:00")
                        tb_ModelTime.Text = ModelTime
                        bn_CalcDests_Click(Nothing, Nothing)
                    Next
                    End
                Catch ex As Exception
                    ' Any parse or selection failure ends the batch and shows the message twice,
                    ' then the argument being handled; if the failure comes from reading argument
                    ' i + 2 itself, the last call fails too.
                    MessageBox.Show(ex.Message)
                    MsgBoxShow(ex.Message, "Error in batch parameters")
                    MessageBox.Show(Environment.GetCommandLineArgs()(i + 2))
                End Try
            End If
        End If
    End Sub
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ToolTip1.ReshowDelay = 10
        ToolTip1.AutomaticDelay = 1000
        ' Display divides the largest layer value by this intensity, so 1 shows values at their
        ' natural scale.
        tb_intensity.Text = 1
        DiurnalBckgndCell.BackGrndWt = 1

        frm1 = Me
    End Sub

    ''' <summary>
    ''' Selects the first item whose text equals itemtxt exactly, comparing case-sensitively. If
    ''' nothing matches, the combo's current selection is left as it was, so the later steps of a
    ''' batch run use whatever was selected before.
    ''' </summary>
    Private Sub SelectNamedItemFromCombo(ByVal Ctl As ComboBox, ByVal itemtxt As String)
        Dim item As String

        For Each item In Ctl.Items
            If item = itemtxt Then
                Ctl.SelectedItem = item
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Joins the calendar date from the date picker with the time of day from tb_ModelTime. For
    ''' example, a text of "07:30" gives that date at 07:30:00. Seconds are always zero because
    ''' GetRunTime sets them to zero.
    ''' </summary>
    Private Function GetModelDate() As DateTime
        Return New DateTime( _
            dte_ModelDate.Value.Year, _
            dte_ModelDate.Value.Month, _
            dte_ModelDate.Value.Day, _
           GetRunTime.Hours, _
           GetRunTime.Minutes, _
           GetRunTime.Seconds _
        )
    End Function

    ''' <summary>
    ''' Reads hours from characters 0-1 and minutes from characters 3-4 of tb_ModelTime, converting
    ''' each substring to an integer implicitly. "07:30" gives 7 h 30 min; a text shorter than five
    ''' characters, such as "7:30", makes Substring throw.
    ''' </summary>
    Private Function GetRunTime() As TimeSpan
        Return New TimeSpan( _
           tb_ModelTime.Text.Substring(0, 2), _
           tb_ModelTime.Text.Substring(3, 2), _
           0 _
        )
    End Function

    ''' <summary>
    ''' Reads only the five header lines of a background grid file, in the order ncols, nrows, x
    ''' lower-left corner, y lower-left corner and cell size, to fill tb_BackgroundArea as
    ''' "x,y,cols,rows,size". It also fills a blank analysis area and buffer, so a new background
    ''' defaults to analysing the whole grid with no buffer.
    ''' </summary>
    Sub ReadBackgroundHeader(ByVal FileName As String)

        Dim ncols As Integer
        Dim nrows As Integer
        Dim xllcorner As Integer
        Dim yllcorner As Integer

        Dim srTextFile As StreamReader = File.OpenText(FileName)

        Try
            Dim tmpStr As String
            tmpStr = srTextFile.ReadLine()
            ' Parses everything after the first space; Integer.Parse accepts the leading space, so
            ' a line such as "ncols 120" gives 120. A decimal or missing value throws and is
            ' reported by the Catch.
            ncols = Integer.Parse(tmpStr.Substring(tmpStr.IndexOf(" ")))
            tmpStr = srTextFile.ReadLine()
            nrows = Integer.Parse(tmpStr.Substring(tmpStr.IndexOf(" ")))
            tmpStr = srTextFile.ReadLine()
            xllcorner = Integer.Parse(tmpStr.Substring(tmpStr.IndexOf(" ")))
            tmpStr = srTextFile.ReadLine()
            yllcorner = Integer.Parse(tmpStr.Substring(tmpStr.IndexOf(" ")))
            tmpStr = srTextFile.ReadLine()
            ' csize is not declared in this class; it also sets the grid cell size used by
            ' ReadBackground, WriteResultsFile and the coordinate maths elsewhere.
            csize = Integer.Parse(tmpStr.Substring(tmpStr.IndexOf(" ")))
            tb_BackgroundArea.Text = xllcorner.ToString & "," & yllcorner.ToString & "," & _
            ncols.ToString & "," & nrows.ToString & "," & csize

            If IsBlank(tb_AnalysisArea.Text) Then
                tb_AnalysisArea.Text = tb_BackgroundArea.Text
            End If

            If IsBlank(tb_buffer.Text) Then
                tb_buffer.Text = "0"
            End If

        Catch ex As Exception
            MsgBoxShow(ex.Message)
            FailMessage(ex.Message)
        End Try
        ' The reader is closed after the Try, so it is closed on both the success and the failure
        ' path.
        srTextFile.Close()

    End Sub

    ''' <summary>
    ''' Validates the analysis area and buffer against the background header, works out the study
    ''' area as the analysis area grown by the buffer and clipped to the background, builds Cells
    ''' for that study area and loads each cell's background value. It returns False on any failure,
    ''' leaving BackgroundRead unchanged.
    ''' </summary>
    Function ReadBackground(ByVal FileName As String) As Boolean
        'Given filename of a background file read and set the background for the cells

        Dim ncols As Integer
        Dim nrows As Integer
        Dim xllcorner As Integer
        Dim yllcorner As Integer

        Dim srTextFile As StreamReader = File.OpenText(FileName)

        Try
            Dim tmpStr As String
            Dim lineTxt As String
            tmpStr = srTextFile.ReadLine()
            ncols = Integer.Parse(tmpStr.Substring(tmpStr.IndexOf(" ")))
            tmpStr = srTextFile.ReadLine()
            nrows = Integer.Parse(tmpStr.Substring(tmpStr.IndexOf(" ")))
            tmpStr = srTextFile.ReadLine()
            xllcorner = Integer.Parse(tmpStr.Substring(tmpStr.IndexOf(" ")))
            tmpStr = srTextFile.ReadLine()
            yllcorner = Integer.Parse(tmpStr.Substring(tmpStr.IndexOf(" ")))
            tmpStr = srTextFile.ReadLine()
            csize = Integer.Parse(tmpStr.Substring(tmpStr.IndexOf(" ")))

            ' Background extent in map units. For example, 100 columns of 10-unit cells span 1000
            ' units east of xllcorner.
            Dim BkgrndXtotalLength As Integer = ncols * csize
            Dim BkgrndYtotalLength As Integer = nrows * csize

            'Check analysis area in correct format
            If tb_AnalysisArea.Text.Split(",").Length <> 5 Then
                MsgBoxShow("Analysis area must be entered in correct format:" & vbNewLine & "x origin, y origin, x cols, y rows, grid size")
                Return False
            End If

            'Check analysis area cell size matches background cell size
            If CInt(tb_AnalysisArea.Text.Split(",")(4)) <> csize Then
                FailMessage("The background grid and analysis cell size do not match")
                Return False
            End If

            'Check that buffer is specified
            If Trim(tb_buffer.Text) = "" Then
                FailMessage("You must specify an analysis area buffer")
                Return False
            End If

            'Check that buffer is a whole number of cells
            If tb_buffer.Text Mod csize <> 0 Then
                FailMessage("The chosen analysis area buffer must be a whole number of cells")
                Return False
            End If

            Dim AnalAreaOrigin_X As Integer = CInt(tb_AnalysisArea.Text.Split(",")(0))
            Dim AnalAreaOrigin_Y As Integer = CInt(tb_AnalysisArea.Text.Split(",")(1))
            ' The analysis area's third and fourth fields are counts of cells; multiplying by
            ' csize turns them into map-unit extents, so 30 columns of size 10 give 300.
            Dim AnalAreaExtent_X As Integer = CInt(tb_AnalysisArea.Text.Split(",")(2) * csize)
            Dim AnalAreaExtent_Y As Integer = CInt(tb_AnalysisArea.Text.Split(",")(3) * csize)
            Dim NoOfAnalysisBufferCells As Integer = CInt(tb_buffer.Text)

            'Check that analysis area lies within background grid
            If AnalAreaOrigin_X < xllcorner Or
               AnalAreaOrigin_Y < yllcorner Or
               AnalAreaOrigin_X + AnalAreaExtent_X > xllcorner + BkgrndXtotalLength Or
               AnalAreaOrigin_Y + AnalAreaExtent_Y > yllcorner + BkgrndYtotalLength Then
                ' This failure records text in DataReadFailTxt instead of showing a message.
                ' bn_ReadAndDisplayBackground_Click shows that text, and bn_CalcDests_Click
                ' refuses to run while it is non-blank.
                DataReadFailTxt &= "Analysis area and buffer not specified properly"
                Return False
            End If

            'Set studyarea_x1 and studyarea_y1
            StudyArea_x1 = AnalAreaOrigin_X - NoOfAnalysisBufferCells
            ' Worked example with background corner (0,0), 100 x 80 cells of size 10, analysis
            ' area "200,100,30,20,10" and buffer 50: StudyArea_x1 = 150, StudyArea_y1 = 50, x2 =
            ' 550, y2 = 350.
            StudyArea_y1 = AnalAreaOrigin_Y - NoOfAnalysisBufferCells

            'Set x2 and y2
            Dim StudyArea_x2 As Integer = AnalAreaOrigin_X + AnalAreaExtent_X + NoOfAnalysisBufferCells
            Dim StudyArea_y2 As Integer = AnalAreaOrigin_Y + AnalAreaExtent_Y + NoOfAnalysisBufferCells

            ' Clipping keeps the study area inside the background. With the example above and a
            ' buffer of 150, y1 would be -50 and is raised to the background's y corner, 0.
            If StudyArea_x1 < xllcorner Then StudyArea_x1 = xllcorner
            If StudyArea_y1 < yllcorner Then StudyArea_y1 = yllcorner
            If StudyArea_x2 > xllcorner + BkgrndXtotalLength Then StudyArea_x2 = xllcorner + BkgrndXtotalLength
            If StudyArea_y2 > yllcorner + BkgrndYtotalLength Then StudyArea_y2 = yllcorner + BkgrndYtotalLength

            'sets the study boundaries and size of data structure
            MaxCols = (StudyArea_x2 - StudyArea_x1) / csize
            MaxRows = (StudyArea_y2 - StudyArea_y1) / csize

            'Set analysis area bounds
            AnalArea_x1Cells = (AnalAreaOrigin_X - StudyArea_x1) / csize
            AnalArea_y1Cells = (AnalAreaOrigin_Y - StudyArea_y1) / csize
            AnalArea_x2Cells = AnalArea_x1Cells + (AnalAreaExtent_X / csize)
            AnalArea_y2Cells = AnalArea_y1Cells + (AnalAreaExtent_Y / csize)

            ' The sixth header line holds the no-data value; the row data starts on the next line.
            tmpStr = srTextFile.ReadLine()

            'gets the nodatavalue from the file
            Cell.NoDataValue = Integer.Parse(tmpStr.Substring(14))

            'makes an array of the study size
            Cells = New Cell(MaxCols - 1, MaxRows - 1) {}

            ProgressBar1.Visible = True
            ProgressBar1.Minimum = 0
            ProgressBar1.Maximum = MaxRows
            ProgressBar1.SetTxt("Setting up array")
            'set up array
            Dim i As Integer
            For i = MaxRows - 1 To 0 Step -1
                Dim j As Integer
                For j = 0 To MaxCols - 1
                    ' Every study cell gets a DiurnalBckgndCell, so later loops over MaxCols by
                    ' MaxRows never meet an empty slot.
                    Cells(j, i) = New DiurnalBckgndCell(j, i, 0)
                Next
                ProgressBar1.Value = MaxRows - i
            Next
            ProgressBar1.Visible = False

            ' Position of the study area inside the background grid, in cells. In the example,
            ' xoffset = (150 - 0) \ 10 = 15 and yoffset = (50 - 0) \ 10 = 5.
            Dim xoffset As Integer = (StudyArea_x1 - xllcorner) \ csize
            Dim yoffset As Integer = (StudyArea_y1 - yllcorner) \ csize
            ProgressBar1.Visible = True
            ProgressBar1.SetTxt("Read Background")

            ProgressBar1.Minimum = 0
            ProgressBar1.Maximum = nrows
            ' Grid files list the northern row first, so i counts down from nrows - 1 and is the
            ' row index measured from the southern edge, matching the Cells layout.
            For i = nrows - 1 To 0 Step -1

                lineTxt = srTextFile.ReadLine()
                ProgressBar1.Value = nrows - i
                ' Only rows inside the study area are parsed. With yoffset 5 and 30 study rows,
                ' file rows i = 5 to 34 are kept and the rest are read and skipped.
                If i >= yoffset AndAlso i < yoffset + MaxRows Then

                    ' Values must be separated by single spaces, because Split(" ") turns each
                    ' extra space into an empty entry and shifts the later columns.
                    Dim sLine() = lineTxt.Split(" ")

                    For j As Integer = 0 To ncols - 1
                        If j >= xoffset AndAlso j < xoffset + MaxCols Then
                            ' The text value is converted implicitly when assigned to BckgrndBase;
                            ' file column j lands in study column j - xoffset.
                            Cells(j - xoffset, i - yoffset).BckgrndBase = sLine(j)
                        End If
                    Next j
                End If
            Next i
            ProgressBar1.Visible = False
            ' BackgroundRead becomes True only when every row has been read, so a failure part-way
            ' through leaves it False.
            BackgroundRead = True
        Catch ex As Exception
            MsgBoxShow("problem with background: " & ex.Message)
            FailMessage(ex.Message)
            Return False
        Finally
            ' The Finally also runs on the early Return False paths inside the Try, so the reader
            ' is closed on every exit.
            srTextFile.Close()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns its argument unchanged.
    ''' </summary>
    Public Shared Function ReadAsString(ByVal str As String) As String
        Return str
    End Function

    ''' <summary>
    ''' Reads every series family from the first worksheet of one workbook into TimeSeriesDic and
    ''' then builds error text for the series that fail validation. Each family uses two columns,
    ''' starting at column 4: row 1 holds the family name, rows from 3 down hold in-travel times and
    ''' values, and after a gap the on-site block holds more times and values in the same two
    ''' columns.
    ''' </summary>
    Private Sub ReadTimeSeries(ByVal FileName As String, ByVal ValidationOnly As Boolean)
        Dim TransTickTot As Long
        Dim OnSiteTickTot As Long
        Dim startRow As Integer = 1
        Dim startCol As Integer = 4
        'Read the time series from the spreadsheet
        xlBook = GetObject(FileName)
        Dim TSFamilyName, prevTSFamilyName, DestPopBandName As String
        Dim ws As Object
        Dim endRow As Integer

        ws = xlBook.Worksheets(1)
        ' set up the data in the worksheet

        Dim tickvalue As Long
        Dim rw As Integer
        Dim CurrentDemand As Double
        Dim PreviousTickValueTrans As Long
        Dim PreviousTickValueOnSite As Long
        Dim Demand As TimeSeries
        ' The family loop ends at the first column pair whose row-1 cell is empty; names are
        ' upper-cased, so families differing only by case become one dictionary key.
        Do While ws.cells(1, startCol).value <> Nothing
            TSFamilyName = ws.Cells(1, startCol).value.ToUpper
            startRow = 3
            PreviousTickValueTrans = -1
            rw = startRow
            Demand = New TimeSeries()
            Do While ws.Cells(rw, startCol).value <> Nothing
                ' GetTicks returns -1 for a non-numeric, over-a-day or non-increasing time, which
                ' ends the in-travel block early; the reason is reported through FailMessage.
                tickvalue = GetTicks(xlBook.Worksheets(1), rw, startCol, PreviousTickValueTrans, FileName)
                If tickvalue = -1 Then
                    Exit Do
                End If
                ' The array grows by one element per row, keeping the elements from earlier rows;
                ' index rw - startRow is 0 for row 3.
                ReDim Preserve Demand.TransEls(rw - startRow)
                Demand.TransEls(rw - startRow) = New TimeSeriesElement(New TimeSpan(tickvalue), CInt(ws.Cells(rw, startCol + 1).Value))
                PreviousTickValueTrans = tickvalue
                rw += 1
            Loop
            'Now go down and read the OnSiteEls
            PreviousTickValueOnSite = -1
            ' rw stops on the first empty row of the in-travel block, and the on-site block starts
            ' two rows below it. If in-travel data fills rows 3 to 10, row 11 is empty, row 12 is
            ' passed over and on-site data starts at row 13.
            rw += 2
            endRow = rw
            Do While ws.Cells(rw, startCol).value <> Nothing
                tickvalue = GetTicks(xlBook.Worksheets(1), rw, startCol, PreviousTickValueOnSite, FileName)
                If tickvalue = -1 Then
                    Exit Do
                End If
                ReDim Preserve Demand.OnSiteEls(rw - endRow)
                Demand.OnSiteEls(rw - endRow) = New TimeSeriesElement(New TimeSpan(tickvalue), CInt(ws.Cells(rw, startCol + 1).Value))
                PreviousTickValueOnSite = tickvalue
                rw += 1
            Loop


            ' A family name already in the dictionary, from an earlier column pair or an earlier
            ' file, makes Add throw, and the newer series replaces the older one.
            Try
                TimeSeriesDic.Add(TSFamilyName, Demand)
            Catch ex As Exception
                TimeSeriesDic(TSFamilyName) = Demand
            End Try
            ' Moves on to the next two-column family.
            startCol += 2
        Loop
        ws = Nothing
        xlBook.Close()

        'Now validate time series
        Dim ErrorTxt, key As String
        Dim TimeSeriesStr As String = ""

        ' Validates every series in the dictionary, including those read from earlier files in the
        ' same data read, since ValidateFiles clears TimeSeriesDic only once, before the first
        ' file.
        For Each key In TimeSeriesDic.Keys
            ErrorTxt = TimeSeriesDic(key).ValidateTxt
            If ErrorTxt <> "" Then
                TimeSeriesErrorTxt &= vbCrLf & key & ErrorTxt
            End If
            TimeSeriesStr &= key & vbCrLf
        Next
        ' Any non-blank error text adds a summary line and a heading naming this file;
        ' ValidateFiles later writes the whole text to the log under the errors heading.
        If TimeSeriesErrorTxt <> "" Then
            DataReadingSummaryTxt &= "Some of the time series in " & FileName & " have Intravel + Onsite>100.  " & LogLocation(ValidationOnly) & vbCrLf
            TimeSeriesErrorTxt = "Patches in TimeSeries " & FileName & " where Intravel + Onsite>100" & TimeSeriesErrorTxt & vbCrLf
        End If
    End Sub

    ''' <summary>
    ''' Converts one worksheet time into TimeSpan ticks or returns -1 after reporting why. The cell
    ''' must hold a Double, the form in which worksheets store times as fractions of a day; the
    ''' value must be at most 1; and it must be later than the previous row's time.
    ''' </summary>
    Private Function GetTicks(ByVal ws As Object, ByVal row As Integer, ByVal col As Integer, ByVal PreviousTicksValue As Long, ByVal FileName As String) As Long
        If ws.cells(row, col).value.gettype.name <> "Double" Then
            FailMessage("Invalid time in row: " & CStr(row) & ", col: " & CStr(col) & " for " & FileName)
            GetTicks = -1
            Exit Function
        End If
        ' The check is only against values above 1, so exactly 1 (24:00) is accepted.
        If ws.cells(row, col).Value > 1 Then  'a time value cant be bigger than a whole day
            FailMessage("Invalid time in row: " & CStr(row) & ", col: " & CStr(col) & " for " & FileName)
            GetTicks = -1
            Exit Function
        End If
        'otherwise get the time value - as 100's of n secs
        Dim ticks As Long = ws.cells(row, col).Value * TimeSpan.TicksPerDay
        ' Callers start PreviousTicksValue at -1, so a first time of 00:00 (0 ticks) is accepted,
        ' while an equal or earlier time in any later row stops the block.
        If ticks <= PreviousTicksValue Then
            FailMessage("Times must increase for each slot - row: " & CStr(row) & ", col: " & CStr(col) & " for " & FileName)
            GetTicks = -1
            Exit Function
        End If
        GetTicks = ticks
    End Function

    ''' <summary>
    ''' Walks column 1 of xlBook's first worksheet, mapping each time to the integer in column 2
    ''' until a non-numeric time, a time over a day or a time not later than the one before.
    ''' PreviousTicks starts at 0, so here a first time of 00:00 is rejected, unlike in GetTicks.
    ''' </summary>
    Private Sub ReadBckgrndWtsFromFileNOLONGERUSED()
        'read from Background weieghts (rows by quarter hour) what the radial start should be for each quarter of the day
        Dim radStart As New Dictionary(Of TimeSpan, Integer) 'holds the radial start for each 4 hour period
        radStart.Clear()
        Dim rc As Integer = 1
        Dim PreviousTicks As Long = 0
        Dim ws As Object = xlBook.Worksheets(1)
        Do While ws.cells(rc, 1).value IsNot Nothing

            If ws.cells(rc, 1).value.gettype.name <> "Double" Then
                Exit Do
            End If
            If ws.cells(rc, 1).Value > 1 Then  'a time value cant be bigger than a day
                MsgBoxShow("Cannot enter a time >24 hours")
                Exit Do
            End If

            Dim ticks As Long = ws.cells(rc, 1).Value * TimeSpan.TicksPerDay
            If ticks <= PreviousTicks Then
                MsgBoxShow("Times must increase for each slot")
                Exit Do
            End If
            radStart.Add(New TimeSpan(ticks), ws.cells(rc, 2).Value)
            PreviousTicks = ticks
            rc += 1
        Loop

        ws = Nothing

    End Sub

    ''' <summary>
    ''' Builds a new dictionary of four fixed key/weight pairs on each call, the weight falling from
    ''' 1 to 0.1 as the key rises; col and Rows do not change the result.
    ''' </summary>
    Private Function RadWt(ByVal col As Integer, ByVal Rows As Integer) As Dictionary(Of Double, Single)

        Dim radWeight As New Dictionary(Of Double, Single)
        radWeight.Add(100, 1)
        radWeight.Add(250, 0.7)
        radWeight.Add(3000, 0.3)
        radWeight.Add(9000, 0.1)

        RadWt = radWeight
    End Function
    
    ''' <summary>
    ''' Validates exactly one checked file from the three lists and writes its log to
    ''' ValidationLogs, named after the file up to its first dot; for example "Dests2.csv" gives
    ''' "Dests2.txt". It then selects that log in the dropdown, with SuppressEvent set so the
    ''' selection does not open it.
    ''' </summary>
    Private Sub bn_ValidateSingleFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bn_ValidateSingleFile.Click
        If clb_TimeSeriesFileName.CheckedItems.Count + clb_DestFileName.CheckedItems.Count + clb_OriginFileName.CheckedItems.Count <> 1 Then
            MsgBoxShow("You must select just one Time series file, Dest file or Origin file")
            Exit Sub
        End If

        Dim ValidationFileName As String = ""
        ' When a file name contains several dots, only the text before the first one is kept, so
        ' "a.b.csv" gives "a".
        If clb_TimeSeriesFileName.CheckedItems.Count = 1 Then ValidationFileName = clb_TimeSeriesFileName.CheckedItems(0).Split(".")(0)
        If clb_DestFileName.CheckedItems.Count = 1 Then ValidationFileName = clb_DestFileName.CheckedItems(0).Split(".")(0)
        If clb_OriginFileName.CheckedItems.Count = 1 Then ValidationFileName = clb_OriginFileName.CheckedItems(0).Split(".")(0)

        ValidateFiles(True, ValidationFileName)
        PopulateValidationLogDropdown(DataDirectory & "\ValidationLogs", cmbo_ShowValidationLog)

        Dim i As Integer
        For i = 0 To cmbo_ShowValidationLog.Items.Count - 1
            If cmbo_ShowValidationLog.Items(i) = ValidationFileName & ".txt" Then
                SuppressEvent = True
                cmbo_ShowValidationLog.SelectedIndex = i
            End If
        Next

    End Sub

    ''' <summary>
    ''' Opens the chosen validation log with the system's file opener, unless the change came from
    ''' code that set SuppressEvent.
    ''' </summary>
    Private Sub cmbo_ShowValidationLog_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbo_ShowValidationLog.SelectedIndexChanged
        If DataDirectory Is Nothing Then Exit Sub
        If SuppressEvent = True Then
            SuppressEvent = False
            Exit Sub
        End If

        ShowFile(DataDirectory & "\ValidationLogs\" & cmbo_ShowValidationLog.Text)
    End Sub

    Private Sub cmbo_ShowDataLog_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbo_ShowDataLog.SelectedIndexChanged
        If DataDirectory Is Nothing Then Exit Sub
        If SuppressEvent Then
            SuppressEvent = False
            Exit Sub
        End If

        ShowFile(DataDirectory & "\DataLogs\" & cmbo_ShowDataLog.Text)
    End Sub

    ''' <summary>
    ''' Reads the session's data and prepares the grid for a run. It checks that each kind of input
    ''' is chosen, saves the session parameters, reads and validates all files, shows the
    ''' background, refreshes the log and results lists, then rebuilds each cell's lists of
    ''' destinations and origins. ReReadData is cleared only at the very end, so an early exit
    ''' leaves runs blocked.
    ''' </summary>
    Private Sub bn_ReadData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bn_ReadData.Click
        If cmbo_BkGrndFileName.SelectedIndex = -1 Then MsgBoxShow("You must choose a background file") : Exit Sub
        If clb_TimeSeriesFileName.CheckedItems.Count = 0 Then MsgBoxShow("You must choose (at least one) time series file") : Exit Sub
        If clb_DestFileName.CheckedItems.Count = 0 Then MsgBoxShow("You must choose (at least one) dest file") : Exit Sub
        If clb_OriginFileName.CheckedItems.Count = 0 Then MsgBoxShow("You must choose (at least one) origin file") : Exit Sub
        If cmbo_DataSessionName.SelectedIndex = -1 And IsBlank(cmbo_DataSessionName.Text) Then MsgBoxShow("You must enter a Data Session name") : Exit Sub
        ' Saving first means the session file on disk always matches the choices being read, so
        ' reselecting the session later restores them.
        bn_SaveSessionParas_Click(Nothing, Nothing)
        tb_OriginsRead.Text = ""    'added so that the run is cancelled if you attempt to start it when the readdata has Not been run
        tb_DestsRead.Text = ""      'added so that the run is cancelled if you attempt to start it when the readdata has Not been run
        ValidateFiles(False, cmbo_DataSessionName.Text)
        ' ReadBackground may have failed inside ValidateFiles; stopping here keeps the cell loops
        ' below away from an unbuilt grid.
        If Not BackgroundRead Then MsgBoxShow("problem reading background file") : Exit Sub
        bn_ShowBackground_Click(bn_ShowBackground, Nothing)
        PopulateValidationLogDropdown(DataDirectory & "\DataLogs", cmbo_ShowDataLog)
        PopulateResultsAvailableDropdown(DataDirectory & "\Results", "")
        Dim i As Integer
        ' Selects this session's data log silently; the name matches the DataLogs file that
        ' ValidateFiles wrote with the same session text.
        For i = 0 To cmbo_ShowDataLog.Items.Count - 1
            If cmbo_ShowDataLog.Items(i) = cmbo_DataSessionName.Text & "DataLog.txt" Then
                SuppressEvent = True
                cmbo_ShowDataLog.SelectedIndex = i
            End If
        Next

        'Clear origins and dests in each cell
        Dim x As Integer
        Dim y As Integer
        ' Cell lists are cleared before refilling, so reading the data again does not add the same
        ' destination or origin twice.
        For x = 0 To MaxCols - 1
            For y = 0 To MaxRows - 1
                Cells(x, y).DestsInCell.Clear()
                Cells(x, y).OriginsInCell.Clear()
            Next
        Next

        'Add dests to cells
        Dim de As Dest
        For Each de In Dests
            ' Each destination already knows its cell through MyCell; this builds the reverse link
            ' that pb_MouseDown lists in its tooltip.
            de.MyCell.DestsInCell.Add(de)
        Next

        'Add origins to cells
        Dim ori As Origin
        For Each ori In Origins
            ' Each origin gets a new zero-filled working array with one slot per population
            ' column; bn_CalcDests_Click replaces it with a copy of the night-time population
            ' before dispersion.
            ori.Pop = New Double(NoOfPopCols - 1) {}   'clear the population array
            ori.MyCell.OriginsInCell.Add(ori)
        Next

        tb_OriginsRead.Text = Origins.Count
        tb_DestsRead.Text = Dests.Count
        ReReadData = False

    End Sub

    ''' <summary>
    ''' Called by each handler for a session, background, file list, area or buffer change. Clearing
    ''' both counts together with ReReadData means the background must be re-read and no run can
    ''' start until Read Data completes again.
    ''' </summary>
    Public Sub ResetRun()
        BackgroundRead = False
        ReReadData = True
        tb_DestsRead.Text = ""
        tb_OriginsRead.Text = ""
    End Sub

    ''' <summary>
    ''' Scales the night-time populations of the origins that the last origin file added by the
    ''' factor RegionalAdjustment gives each of their regions, and lists each adjustment.
    ''' </summary>
    Public Sub DoRegionalAdjustment(ByVal ValidationOnly As Boolean)
        ' Starting at OriginsAdjusted skips origins scaled by earlier calls; ValidateFiles calls
        ' this after each origin file, so only the file just read is processed.
        For i As Integer = OriginsAdjusted To Origins.Count - 1
            Dim ori As Origin = Origins(i)
            ' An origin in several listed regions is scaled once per region. Factors 1.1 and 0.9
            ' give 0.99 overall, and each adjustment gets its own log line.
            For Each Region As String In ori.K_Region
                If RegionalAdjustment.ContainsKey(Region) Then
                    Dim Factor As Double = CDbl(RegionalAdjustment(Region))
                    ' The band count comes from NightTimeMobilePop, and ImmobilePop is scaled at
                    ' the same indexes, so it must have at least as many bands.
                    For Band As Integer = 0 To ori.NightTimeMobilePop.GetLength(0) - 1
                        ori.NightTimeMobilePop(Band) *= Factor
                        ori.ImmobilePop(Band) *= Factor
                    Next
                    RegionalAdjustmentTxt &= "Origin: " & ori.IdentifyingCode & " region: " & Region & " factor: " & Factor & vbCrLf
                End If
            Next
        Next
        OriginsAdjusted = Origins.Count
    End Sub

    ''' <summary>
    ''' Resets the shared read state, opens a log writer, reads every checked time series,
    ''' destination and origin file, and writes warnings and errors to the log. With ValidationOnly
    ''' False it also reads the background if needed. An Exit Sub or exception inside the Try still
    ''' reaches the Finally, so the log is always written and closed once the writer exists.
    ''' </summary>
    Private Sub ValidateFiles(ByVal ValidationOnly As Boolean, ByVal DataLogName As String)
        If IsBlank(DataDirectory) Then MsgBoxShow("You must enter the data directory") : Exit Sub
        ' These flags and ImputationUsed are set before any file is read; the file readers use
        ' them, and ImputationUsed is reported in the Finally.
        FirstDestFileRead = True
        FirstOriginFileRead = True
        ImputationUsed = False
        Try
            ReadWarningTxt = ""
            ' Warning counters are zeroed so the summary below counts only this read; the summary
            ' loop reads indexes 0 to 20.
            Array.Clear(ReadWarningCount, 0, ReadWarningCount.Length)
            DataLogTxt = ""
            TimeSeriesErrorTxt = ""
            MobilityErrorTxt = ""
            RegionalAdjustmentTxt = ""
            DataReadFailTxt = ""
            DataReadingSummaryTxt = ""

            Cursor.Current = Cursors.WaitCursor

            If ValidationOnly Then
                ' Validation logs go to ValidationLogs\<name>.txt and full read logs to
                ' DataLogs\<name>DataLog.txt; bn_ValidateSingleFile_Click and bn_ReadData_Click
                ' look for exactly these names.
                DataLogFileWriter = New StreamWriter(DataDirectory & "\ValidationLogs\" & DataLogName & ".txt")
            Else
                DataLogFileWriter = New StreamWriter(DataDirectory & "\DataLogs\" & DataLogName & "DataLog.txt")
                If Not BackgroundRead Then
                    ' A failed background read leaves through Exit Sub; the Finally still writes
                    ' and closes the log, but the summary message after the Try is not shown.
                    If Not ReadBackground(DataDirectory & "\BckGrnds\" & cmbo_BkGrndFileName.Text) Then Exit Sub
                    bn_ShowBackground_Click(bn_ShowBackground, Nothing)
                End If
            End If

            RealPop = True
            tb_RunDetails.Text = ""

            ' Cleared once here, so families from all checked workbooks share one dictionary, and
            ' a later duplicate name replaces an earlier one.
            TimeSeriesDic.Clear()
            Dim TimeSeriesFileListItem As String
            For Each TimeSeriesFileListItem In clb_TimeSeriesFileName.CheckedItems
                ReadTimeSeries(DataDirectory & "\TimeSeries\" & TimeSeriesFileListItem, ValidationOnly)
            Next

            Dim OriginFileHeaderTxt As String = ""
            Dests.Clear()
            Dim DestFileListItem As String
            Dim dfRead As StreamReader
            For Each DestFileListItem In clb_DestFileName.CheckedItems
                ' Each destination file is opened twice: once for its header, then again so that
                ' the data read starts from the top of the file.
                Dim DF As New DestFile(DataDirectory & "\Dests\" & DestFileListItem)
                dfRead = File.OpenText(DF.FileName)
                If dfRead Is Nothing Then OriginFileHeaderTxt = "Cannot find origin file: " & DF.FileName & vbCrLf : Exit For
                OriginFileHeaderTxt = DF.ReadFileHeader(dfRead, cmbo_PopBand)
                dfRead.Close()
                DataReadFailTxt &= OriginFileHeaderTxt
                ' Non-blank header text is a fatal read failure, so the remaining destination
                ' files are skipped, and the text in DataReadFailTxt later blocks the run.
                If OriginFileHeaderTxt <> "" Then Exit For
                dfRead = File.OpenText(DF.FileName)
                DF.ReadDestFileData(dfRead, ValidationOnly)

                dfRead.Close()
            Next

            ' Origins and OriginsAdjusted are cleared together, so DoRegionalAdjustment starts
            ' from the first origin of this read.
            Origins.Clear()
            OriginsAdjusted = 0
            Dim OriginFileListItem As String
            For Each OriginFileListItem In clb_OriginFileName.CheckedItems
                'same for the origins

                Dim O As New OriginFile(DataDirectory & "\Origins\" & OriginFileListItem)
                dfRead = File.OpenText(O.FileName)
                OriginFileHeaderTxt = O.ReadFileHeader(dfRead, Me.Text, cmbo_CorrespOriginPopBand)
                dfRead.Close()
                DataReadFailTxt &= OriginFileHeaderTxt
                If OriginFileHeaderTxt <> "" Then Exit For
                dfRead = File.OpenText(O.FileName)
                O.ReadOriginFileData(dfRead, ValidationOnly)
                dfRead.Close()
                ' Scales only the origins this file added, before the next file appends more.
                DoRegionalAdjustment(ValidationOnly)
            Next


            ' Only counters 0 to 3 get a summary line; warnings counted at other indexes still
            ' appear in the full ReadWarningTxt written to the log.
            If ReadWarningTxt <> "" Then
                Dim DataReadSummaryTxt As String = ""
                Dim i As Integer
                For i = 0 To 20
                    If ReadWarningCount(i) > 0 Then
                        Select Case i
                            Case 0
                                DataReadSummaryTxt &= "Dests in a cell with no background (" & CStr(ReadWarningCount(i)) & ")" & vbCrLf
                            Case 1
                                DataReadSummaryTxt &= "Origins in a cell with no background (" & CStr(ReadWarningCount(i)) & ")" & vbCrLf
                            Case 2
                                DataReadSummaryTxt &= "Data chunks replaced by default values (" & CStr(ReadWarningCount(i)) & ")" & vbCrLf
                            Case 3
                                DataReadSummaryTxt &= "Outside study area (" & CStr(ReadWarningCount(i)) & ")" & vbCrLf
                            Case Else
                        End Select
                    End If
                Next
                DataReadingSummaryTxt &= "Summary of warnings generated by the data reading process:" & vbCrLf & DataReadSummaryTxt & vbCrLf & LogLocation(ValidationOnly) & vbCrLf
                DataLogFileWriter.WriteLine("Warnings: " & vbCrLf & vbCrLf & ReadWarningTxt)
            End If

        Catch ex As Exception
            ' Any exception becomes a fatal read message; the log is still written by the Finally.
            FailMessage(ex.Message)
        Finally
            If ImputationUsed Then MsgBoxShow("Imputation has been used for population percentages - check the warnings")

            ' A non-blank RegionalAdjustmentTxt alone is enough to take the second branch, so
            ' adjustments are listed under the adjustments heading, followed by the errors
            ' heading.
            If IsBlank(TimeSeriesErrorTxt & DataLogTxt & DataReadFailTxt & RegionalAdjustmentTxt) Then
                DataLogFileWriter.WriteLine("No errors found")
                DataReadingSummaryTxt &= "No errors have been found when reading the data" & vbCrLf
            Else
                If Trim(RegionalAdjustmentTxt) <> "" Then
                    DataLogFileWriter.WriteLine("Adjustments:" & vbCrLf & vbCrLf & RegionalAdjustmentTxt)
                End If
                DataLogFileWriter.WriteLine("Errors - must be corrected:" & vbCrLf)
                DataLogFileWriter.WriteLine(TimeSeriesErrorTxt)
                DataLogFileWriter.WriteLine(DataLogTxt)
                DataLogFileWriter.WriteLine(DataReadFailTxt)

                DataReadingSummaryTxt &= "Errors found reading the data - you must correct these errors before continuing.  " & LogLocation(ValidationOnly) & vbCrLf
            End If
            DataLogFileWriter.Close()
        End Try
        ' Runs only when the Try completed or threw; DataReadingSummaryTxt always has at least one
        ' line by now, because both Finally branches append to it.
        MsgBoxShow(DataReadingSummaryTxt, "Data reading summary")
        Cursor.Current = Cursors.Default

    End Sub

    ''' <summary>
    ''' Picking a background only reads its header, which fills the area fields; the full grid is
    ''' read later by Read Data or by Read And Display Background.
    ''' </summary>
    Private Sub cmbo_BkGrndFileName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbo_BkGrndFileName.SelectedIndexChanged
        ResetRun()
        If cmbo_BkGrndFileName.Text <> "" Then
            BackgroundRead = False
            ReadBackgroundHeader(DataDirectory & "\BckGrnds\" & cmbo_BkGrndFileName.Text)
        End If

    End Sub

    Private Sub bn_ReadAndDisplayBackground_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bn_ReadAndDisplayBackground.Click
        ' Cleared first so the message shows only this read's failure text; ReadBackground reports
        ' its other failures itself.
        DataReadFailTxt = ""
        If Not ReadBackground(DataDirectory & "\BckGrnds\" & cmbo_BkGrndFileName.Text) Then
            MsgBoxShow(DataReadFailTxt)
        Else
            bn_ShowBackground_Click(bn_ShowBackground, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Builds CheckSumTxt from totals for the selected destination band: origin sums from Origins,
    ''' destination demand from Dests, spread populations summed over every study cell, and run
    ''' totals. Any exception, such as no band selected or no grid, replaces the whole text with "No
    ''' results to display".
    ''' </summary>
    Private Sub DoCheckSumTxt()
        Dim ori As Origin
        Dim Dst As Dest
        Dim DestsPopAllBands As Double
        Dim immobilepop As Double = 0
        Dim nighttimepop As Double = 0
        Dim justpop As Double = 0
        Try
            For Each ori In Origins
                immobilepop += ori.ImmobilePop(cmbo_PopBand.SelectedIndex)
                nighttimepop += ori.NightTimeMobilePop(cmbo_PopBand.SelectedIndex)
                justpop += ori.Pop(cmbo_PopBand.SelectedIndex)
            Next
            DestsPopAllBands = 0
            For Each Dst In Dests
                DestsPopAllBands += Dst.PopAtT(cmbo_PopBand.SelectedIndex)
            Next
            Dim x As Integer
            Dim y As Integer
            Dim CellImmobilePopAllPopBands As Double = 0
            Dim CellNightTimePopAllPopBands As Double = 0
            Dim CellSpreadIntravelToDests As Double = 0
            Dim CellSpreadOnSiteToDests As Double = 0
            For x = 0 To MaxCols - 1
                For y = 0 To MaxRows - 1
                    With Cells(x, y)
                        CellImmobilePopAllPopBands += .CellOriginImmobilePop
                        CellNightTimePopAllPopBands += .CellOriginMobilePopSpreadLD
                        CellSpreadIntravelToDests += .CellDestPopInTravelSpreadWAD
                        CellSpreadOnSiteToDests += .CellDestPopOnSiteSpreadLD
                    End With
                Next
            Next

            CheckSumTxt = "Demand" & vbCrLf
            CheckSumTxt &= "Dest pop to model: " & vbTab & Format(TotDestPopToBeModelled) & vbCrLf
            CheckSumTxt &= "Major Flow demand from inside study area: " & vbTab & Format(TotMajorFlowWithinStudyArea) & vbCrLf
            CheckSumTxt &= "Major Flow demand from outside study area: " & vbTab & Format(TotMajorFlowOutsideStudyArea) & vbCrLf
            ' Normal flow is the remaining destination demand after both major-flow totals. With
            ' 1000 demanded, 200 major flow inside and 50 outside the study area, the line shows
            ' 750.
            CheckSumTxt &= "Normal flow demand: " & vbTab & Format(DestsPopAllBands - TotMajorFlowWithinStudyArea - TotMajorFlowOutsideStudyArea) & vbCrLf

            CheckSumTxt &= "Supply" & vbCrLf
            CheckSumTxt &= "Major flow - unable to transfer: " & vbTab & Format(TotMFDemandNotAvail) & vbCrLf
            CheckSumTxt &= "Normal flow - unable to transfer: " & vbTab & Format(TotWADDemandNotAvail) & vbCrLf

            CheckSumTxt &= "Dest pop in travel: " & vbTab & Format(CellSpreadIntravelToDests) & vbCrLf
            CheckSumTxt &= "Dest pop on site: " & vbTab & Format(CellSpreadOnSiteToDests) & vbCrLf

            CheckSumTxt &= "Origin aggregates" & vbCrLf
            ' Night-time population is mobile plus immobile.
            CheckSumTxt &= "Origins Night Time: " & vbTab & Format(nighttimepop + immobilepop) & vbCrLf
            CheckSumTxt &= "Origins immobile pop: " & vbTab & Format(immobilepop) & vbCrLf
            CheckSumTxt &= "Origins in LD: " & vbTab & Format(justpop) & vbCrLf
            ' Pop is the working copy left after dispersion, so night-time mobile minus Pop is
            ' what dispersion moved. For example, 800 night-time and 600 left gives 200
            ' transferred.
            CheckSumTxt &= "Origins transferred to dests: " & vbTab & Format(nighttimepop - justpop) & vbCrLf

        Catch ex As Exception
            CheckSumTxt = "No results to display"
        End Try
    End Sub


    ''' <summary>
    ''' Shows the text built by the last run's DoCheckSumTxt; it is not recalculated here.
    ''' </summary>
    Private Sub bn_Checksum_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bn_Checksum.Click
        If DataDirectory Is Nothing Then Exit Sub

        If cmbo_PopBand.SelectedIndex = -1 Then MsgBoxShow("You must select a dest pop band") : Exit Sub
        MsgBoxShow(CheckSumTxt)

    End Sub

    ''' <summary>
    ''' Runs the model for the selected destination band at the model date and time, then writes a
    ''' run log and results files. The run is refused while ReReadData is set, with no band
    ''' selected, or when DataReadFailTxt holds fatal read errors. Cell totals and origin working
    ''' arrays are reset first, so repeated runs on the same data start from the night-time
    ''' population.
    ''' </summary>
    Private Sub bn_CalcDests_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bn_CalcDests.Click

        If ReReadData Then MsgBoxShow("Data selection options have been changed.  The data must be re-read before the run") : Exit Sub
        If DataDirectory Is Nothing Then Exit Sub
        'Do model

        If cmbo_PopBand.SelectedIndex = -1 Then MsgBoxShow("You must select a dest pop band") : Exit Sub
        ' The run name joins session, band, time (colon turned to dash) and the first ten
        ' characters of the date text (slashes turned to dashes) with "~". DispDetails and
        ' PopulateResultsAvailableDropdown split result names on "~", which is why session names
        ' may not contain it.
        tb_RunName.Text = cmbo_DataSessionName.Text & "~" & cmbo_PopBand.SelectedItem & "~" & tb_ModelTime.Text.Replace(":", "-") & "~" & dte_ModelDate.Value.ToString.Substring(0, 10).Replace("/", "-")

        ModelDate = GetModelDate()

        ' RunSummary heads every results file. It is always eleven lines: four single lines, three
        ' labelled file lists and a trailing blank line. With the column header that gives the
        ' twelve lines ReadValuesFromResultsFile skips.
        RunSummary = "Run at: " & DateTime.Now.ToLongDateString & " " & DateTime.Now.ToLongTimeString & vbCrLf
        RunSummary &= "For model date: " & ModelDate.ToString & vbCrLf
        RunSummary &= "Background file: " & DataDirectory & "\BckGrnds\" & cmbo_BkGrndFileName.Text & vbCrLf
        RunSummary &= "Analysis area: " & tb_AnalysisArea.Text & vbCrLf

        RunSummary &= "Time series files:" & vbCrLf
        Dim FileListItem As Object
        For Each FileListItem In clb_TimeSeriesFileName.CheckedItems
            RunSummary &= DataDirectory & "\TimeSeries\" & FileListItem.ToString & "; "
        Next

        RunSummary &= vbCrLf & "Origin files:" & vbCrLf
        For Each FileListItem In clb_OriginFileName.CheckedItems
            RunSummary &= DataDirectory & "\Origins\" & FileListItem.ToString & "; "
        Next

        RunSummary &= vbCrLf & "Dest files:" & vbCrLf
        For Each FileListItem In clb_DestFileName.CheckedItems
            RunSummary &= DataDirectory & "\Dests\" & FileListItem.ToString & "; "
        Next
        RunSummary &= vbCrLf

        ' Run totals and warning counters are zeroed before the run; DoCheckSumTxt reports the
        ' totals afterwards.
        TotDestPopToBeModelled = 0
        TotMajorFlowWithinStudyArea = 0
        TotMajorFlowOutsideStudyArea = 0
        TotMFDemandNotAvail = 0
        TotWADDemandNotAvail = 0
        RunWarningTxt = ""
        Array.Clear(RunWarningcount, 0, RunWarningcount.Length)
        If DataReadFailTxt <> "" Then MsgBoxShow("Fatal data probs: " & vbCrLf & DataReadFailTxt) : Exit Sub

        ' ValidateFiles always leaves DataReadingSummaryTxt non-blank, so an interactive run
        ' always asks for confirmation, while BatchControl runs go ahead without asking.
        If DataReadingSummaryTxt <> "" Then
            If Not BatchControl Then
                If MessageBox.Show("Data reading problems reported: " & vbCrLf & DataReadingSummaryTxt & "Do you want to continue the run?", "Confirm OK to run", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
                    Exit Sub
                End If
            End If
        End If

        Try

            ' Named so that bn_ShowRunLog_Click can reopen it from the current run name.
            RunLogFileWriter = New StreamWriter(DataDirectory & "\RunLogs\" & tb_RunName.Text & "RunLog.txt")
            tb_RunDetails.Text = ""

            Cursor.Current = Cursors.WaitCursor
            RunLogFileWriter.WriteLine("Available Physical Memory: " & My.Computer.Info.AvailablePhysicalMemory.ToString & " bytes")
            RunLogFileWriter.WriteLine("Available Virtual Memory: " & My.Computer.Info.AvailableVirtualMemory.ToString & " bytes")
            RunLogFileWriter.WriteLine("Screen resolution is: " & My.Computer.Screen.Bounds.Width.ToString & "x" & My.Computer.Screen.Bounds.Height.ToString & " Pixels")
            RunLogFileWriter.WriteLine("Total Physical Memory: " & My.Computer.Info.TotalPhysicalMemory.ToString & " bytes")
            RunLogFileWriter.WriteLine("Total Virtual Memory: " & My.Computer.Info.TotalVirtualMemory.ToString & " bytes")

            RunLogFileWriter.WriteLine("Area and buffer: " & tb_AnalysisArea.Text & " | " & tb_buffer.Text)
            RunLogFileWriter.WriteLine("Run date: " & dte_ModelDate.Value)
            RunLogFileWriter.WriteLine("Date code: " & DateCode(dte_ModelDate.Value))
            RunLogFileWriter.WriteLine("Dest pop band: " & cmbo_PopBand.Text)

            RunLogFileWriter.WriteLine("Model date: " & ModelDate.ToString & vbCrLf)
            RunLogFileWriter.WriteLine("Files used")
            WriteFilesUsed(RunLogFileWriter)

            RunLogFileWriter.WriteLine(vbCrLf)
            RunLogFileWriter.WriteLine("DestID" + vbTab + "BasePop" + vbTab + "TSFamily/TSUsed" + vbTab + "% Intravel" + vbTab + "% Onsite" + vbTab + "MF in Study area" + vbTab + "MF out Study area" + vbTab + "Origins in WAD" + vbTab + "Origins Used" + vbTab + "MF demand in Area" + vbTab + "MF demand out Area" + vbTab + "WAD demand" + vbTab + "MF excess demand" + vbTab + "WAD excess demand" + vbTab + "Respread Intravel(MF Out)" + vbTab + "Respread Intravel(Origins)" + vbTab + "over cells" + vbTab + "Respread Onsite(MF out)" + vbTab + "Respread Onsite(Origins)" + vbTab + "over cells")

            LoopCount = 0
            Dim StartTime As DateTime = System.DateTime.Now
            'Do any init here
            Dim c As Integer, r As Integer
            ' Per-cell result totals are zeroed so a second run on the same data does not add onto
            ' the first.
            For c = 0 To MaxCols - 1
                For r = 0 To MaxRows - 1
                    With Cells(c, r)
                        .CellDestPopInTravelSpreadWAD = 0
                        .CellDestPopOnSiteSpreadLD = 0
                        .CellOriginImmobilePop = 0
                        .CellOriginMobilePopSpreadLD = 0
                    End With
                Next
            Next

            'Copy From NightTimeArray to PopArray
            For Each ori As Origin In Origins
                'set the working array to the nt basic pop
                ori.Pop = ori.NightTimeMobilePop.Clone
            Next

            'Now do the maximum quantity dispersion for major flows
            ProgressBar1.Visible = True
            ProgressBar1.Minimum = 0
            ProgressBar1.Maximum = Dests.Count
            ProgressBar1.SetTxt("Calc Destinations")
            ' Destinations are calculated in the order set by Dest.CompareSizeOfWADInnerRadius, so
            ' that comparer decides which destinations draw on origins first.
            Dests.Sort(New Dest.CompareSizeOfWADInnerRadius)
            Dim DestsCalculatedCount As Integer = 0
            For Each dst As Dest In Dests
                DestsCalculatedCount += 1
                ProgressBar1.Value = DestsCalculatedCount
                dst.CalcDest(cmbo_PopBand.SelectedIndex)
            Next

            ProgressBar1.Minimum = 0
            ProgressBar1.Maximum = Origins.Count
            ProgressBar1.SetTxt("Calc Origins")
            'Now we can add the popultions together
            For Each orig As Origin In Origins
                ' The progress position is the origin's SourceID rather than a loop count.
                ProgressBar1.Value = orig.SourceID
                orig.DoLocalDispersion(cmbo_PopBand.SelectedIndex)
                orig = Nothing
            Next
            ProgressBar1.Visible = False

            Dim ElapsedTime As TimeSpan = System.DateTime.Now - StartTime
            ' ValidateFiles sets RealPop True, so the loop-count part is normally blank.
            tb_RunDetails.Text = "ElapsedTime: " & CStr(ElapsedTime.TotalSeconds) & vbCrLf & IIf(RealPop, "", "Loopcount: " & CStr(LoopCount)) & vbCrLf
        Catch ex As Exception
            MsgBoxShow(ex.Message)
        Finally
            ' The Finally runs even after a failed run, so warnings, the checksum and both results
            ' files are still written from whatever the cells hold.
            If RunWarningTxt <> "" Then
                Dim RunWarningSummaryTxt As String = ""
                Dim i As Integer
                For i = 0 To 20
                    If RunWarningcount(i) > 0 Then
                        Select Case i
                            Case 0
                                RunWarningSummaryTxt &= "WAD percentages modified (" & CStr(RunWarningcount(i)) & ")" & vbCrLf
                            Case 1
                                RunWarningSummaryTxt &= "Major flow warnings (" & CStr(RunWarningcount(i)) & ")" & vbCrLf
                            Case 2
                                RunWarningSummaryTxt &= "Population percentages modified (" & CStr(RunWarningcount(i)) & ")" & vbCrLf
                            Case 3
                                RunWarningSummaryTxt &= "No origins available (" & CStr(RunWarningcount(i)) & ")" & vbCrLf
                            Case 4
                                RunWarningSummaryTxt &= "WAD blank (" & CStr(RunWarningcount(i)) & ")" & vbCrLf
                            Case 5
                                RunWarningSummaryTxt &= "Population demand exceeds supply (" & CStr(RunWarningcount(i)) & ")" & vbCrLf
                            Case 6
                                RunWarningSummaryTxt &= "Population percentages imputed (" & CStr(RunWarningcount(i)) & ")" & vbCrLf
                            Case Else
                        End Select
                    End If
                Next
                MsgBoxShow("Summary of run warnings: " & vbCrLf & RunWarningSummaryTxt)
                RunLogFileWriter.WriteLine(vbCrLf & "RunWarnings: " & vbCrLf & RunWarningTxt)
            End If
            DoCheckSumTxt()
            RunLogFileWriter.WriteLine(vbCrLf & CheckSumTxt)
            RunLogFileWriter.Close()
            ' Results.txt covers only the analysis area, so the exclusive upper bounds are reduced
            ' by 1; Disp.txt covers the whole study grid with the two extra band columns and is
            ' the file the results dropdown lists and reloads.
            WriteResultsFile(AnalArea_x1Cells, AnalArea_x2Cells - 1, AnalArea_y1Cells, AnalArea_y2Cells - 1, DataDirectory & "\Results\" & tb_RunName.Text & "Results.txt", False)
            WriteResultsFile(0, MaxCols - 1, 0, MaxRows - 1, DataDirectory & "\Results\" & tb_RunName.Text & "Disp.txt", True)
            ' Lists this session's results and selects the new run silently, since its values are
            ' already in the cells.
            PopulateResultsAvailableDropdown(DataDirectory & "\Results", tb_RunName.Text)
        End Try
        gb_DisplayResults.Enabled = True
        bn_Checksum.Enabled = True
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Maps a ratio to a colour: the named channel rises from 127 at 0 to 255 at 1, and the other
    ''' two fall from 255 to 127. At 0.5 all three channels are 191, giving grey. Ratios above 1 are
    ''' capped. Each call sets all three channels.
    ''' </summary>
    Private Sub Pop2Colour(ByVal Pop As Double, ByRef r As Integer, ByRef g As Integer, ByRef b As Integer, ByVal colour As String)

        If Pop > 1 Then
            Pop = 1
        End If
        Select Case colour
            Case "r"
                r = 127 + Pop * 128
            Case "g"
                g = 127 + Pop * 128
            Case "b"
                b = 127 + Pop * 128
        End Select
        If colour <> "r" Then r = 255 - Pop * 128
        If colour <> "g" Then g = 255 - Pop * 128
        If colour <> "b" Then b = 255 - Pop * 128

    End Sub
    Function Display(ByVal Offsets As String, ByVal PopBand As Integer, ByVal Desc As String) As Boolean
        If MaxCols = 0 Then MsgBoxShow("No data to display") : Return False
        If MaxRows = 0 Then MsgBoxShow("No data to display") : Return False
        Cursor.Current = Cursors.WaitCursor
        ' Sq is the largest whole pixel size that fits the grid in 750 pixels. For 40 columns and
        ' 30 rows, min(18, 25) = 18, giving a 720 x 540 bitmap. A grid over 750 cells wide gives
        ' 0, which is raised to 1.
        Sq = CInt(Math.Min(Math.Truncate(750 / MaxCols), Math.Truncate(750 / MaxRows)))
        If Sq = 0 Then Sq = 1
        Dim RowNo As Integer
        Dim ColNo As Integer
        Dim d As Double
        Try
            bmap = New Bitmap(MaxCols * Sq, MaxRows * Sq)
        Catch ex As Exception
            MsgBoxShow("Error in the background parameters")
            Return False
        End Try

        d = 0
        For ColNo = 0 To MaxCols - 1
            For RowNo = 0 To MaxRows - 1
                ' d becomes the largest value of the chosen layers over all cells. Offsets names
                ' each layer by its digit, so "56" chooses layers 5 and 6.
                If Offsets.Contains("1") AndAlso Cells(ColNo, RowNo).Bckgrnd > d Then d = Cells(ColNo, RowNo).Bckgrnd
                If Offsets.Contains("2") AndAlso Cells(ColNo, RowNo).CellOriginImmobilePop > d Then d = Cells(ColNo, RowNo).CellOriginImmobilePop
                If Offsets.Contains("3") AndAlso Cells(ColNo, RowNo).CellOriginMobilePopSpreadLD > d Then d = Cells(ColNo, RowNo).CellOriginMobilePopSpreadLD
                If Offsets.Contains("4") AndAlso Cells(ColNo, RowNo).CellDestPop(PopBand) > d Then d = Cells(ColNo, RowNo).CellDestPop(PopBand)
                If Offsets.Contains("5") AndAlso Cells(ColNo, RowNo).CellDestPopInTravelSpreadWAD > d Then d = Cells(ColNo, RowNo).CellDestPopInTravelSpreadWAD
                If Offsets.Contains("6") AndAlso Cells(ColNo, RowNo).CellDestPopOnSiteSpreadLD > d Then d = Cells(ColNo, RowNo).CellDestPopOnSiteSpreadLD
                If Offsets.Contains("7") AndAlso Cells(ColNo, RowNo).CellNightTimeOriginPop(PopBand) > d Then d = Cells(ColNo, RowNo).CellNightTimeOriginPop(PopBand)
                If Offsets.Contains("8") AndAlso Cells(ColNo, RowNo).TotPop > d Then d = Cells(ColNo, RowNo).TotPop
            Next
        Next
        ' An all-zero selection would mean dividing by zero, so nothing is drawn.
        If d = 0 Then MsgBoxShow("No data to display") : Return False
        ' Dividing the maximum by the intensity brightens the image. With a maximum of 100 and
        ' intensity 2, d becomes 50, so a cell of 30 maps to 0.6 and cells of 50 or more show at
        ' full strength.
        If IsNumeric(tb_intensity.Text) AndAlso CDbl(tb_intensity.Text) > 0 Then
            d = d / CDbl(tb_intensity.Text)
        End If

        Dim r As Integer, g As Integer, b As Integer, sq1 As Integer, sq2 As Integer
        r = 0 : g = 0 : b = 0
        For ColNo = 0 To MaxCols - 1
            For RowNo = 0 To MaxRows - 1
                ' Cells without a background value are drawn solid blue, whatever layers are
                ' chosen.
                If Cells(ColNo, RowNo).HasBackGroundValue Then
                    Try
                        ' Because each Pop2Colour call sets all three channels, when several
                        ' digits are chosen the highest-numbered chosen layer decides the cell's
                        ' colour, while d is still the largest value across all chosen layers.
                        If Offsets.Contains("1") Then Pop2Colour(Cells(ColNo, RowNo).Bckgrnd() / d, r, g, b, "r")
                        If Offsets.Contains("2") Then Pop2Colour(Cells(ColNo, RowNo).CellOriginImmobilePop / d, r, g, b, "g")
                        If Offsets.Contains("3") Then Pop2Colour(Cells(ColNo, RowNo).CellOriginMobilePopSpreadLD / d, r, g, b, "g")
                        If Offsets.Contains("4") Then Pop2Colour(Cells(ColNo, RowNo).CellDestPop(PopBand) / d, r, g, b, "b")
                        If Offsets.Contains("5") Then Pop2Colour(Cells(ColNo, RowNo).CellDestPopInTravelSpreadWAD / d, r, g, b, "b")
                        If Offsets.Contains("6") Then Pop2Colour(Cells(ColNo, RowNo).CellDestPopOnSiteSpreadLD / d, r, g, b, "b")
                        If Offsets.Contains("7") Then Pop2Colour(Cells(ColNo, RowNo).CellNightTimeOriginPop(PopBand) / d, r, g, b, "g")
                        If Offsets.Contains("8") Then Pop2Colour(Cells(ColNo, RowNo).TotPop / d, r, g, b, "g")
                    Catch ex As Exception
                        MsgBoxShow(ex.Message)
                    End Try
                Else
                    r = 0 : g = 0 : b = 255
                End If

                Try
                    For sq1 = 0 To Sq - 1
                        For sq2 = 0 To Sq - 1
                            ' Rows are flipped so row 0 appears at the bottom. With MaxRows 30 and
                            ' Sq 18, row 0 fills pixel rows 522 to 539.
                            bmap.SetPixel(ColNo * Sq + sq1, (MaxRows - 1 - RowNo) * Sq + sq2, Color.FromArgb(r, g, b))
                        Next
                    Next
                Catch ex As Exception
                    MsgBoxShow(ex.Message)
                End Try
            Next
        Next
        ' The window title names the layer shown; DispDetails builds Desc from the clicked
        ' button's text and the results name.
        Me.Text = "24/7 Currently displaying " & Desc

        pb.Size = New Size(MaxCols * Sq, MaxRows * Sq)
        pb.Image = bmap

        Try  ' so draw on the analysis area
            ' Outlines the analysis area in red. With Sq 18, MaxRows 30 and analysis cells x 5-35,
            ' y 5-25, the horizontal edges run from x 91 to 629 at y 449 and y 90, and the
            ' vertical edges at x 90 and x 629.
            For ColNo = AnalArea_x1Cells * Sq + 1 To AnalArea_x2Cells * Sq - 1
                bmap.SetPixel(ColNo, (MaxRows - AnalArea_y1Cells) * Sq - 1, Color.Red)
                bmap.SetPixel(ColNo, (MaxRows - AnalArea_y2Cells) * Sq - 0, Color.Red)
            Next
            For RowNo = AnalArea_y1Cells * Sq + 1 To AnalArea_y2Cells * Sq - 1
                bmap.SetPixel(AnalArea_x1Cells * Sq, (MaxRows * Sq) - RowNo, Color.Red)
                bmap.SetPixel((AnalArea_x2Cells * Sq) - 1, (MaxRows * Sq) - RowNo, Color.Red)
            Next

        Catch ex As Exception
            MessageBox.Show(CStr(ColNo) & "£" & CStr(RowNo) & ex.Message)
        End Try
        Cursor.Current = Cursors.Default

        Return True
    End Function

    ''' <summary>
    ''' Shows one or more result layers for the selected results file. The band index comes from the
    ''' results name's second "~" field, matched against cmbo_PopBand's items; the values shown are
    ''' whatever the cells hold, which selecting a results file loads from its Disp.txt file.
    ''' </summary>
    Sub DispDetails(ByVal Offsets As String, ByVal sender As Object)
        If cmbo_ResultsAvailable.Items.Count = 0 Then MsgBoxShow("No results files available" & vbCrLf & "You must first read a Data Session to load any results files available" & vbCrLf & "Or run a new model") : Exit Sub
        If cmbo_ResultsAvailable.SelectedIndex = -1 Then MsgBoxShow("You must select a results file") : Exit Sub
        If cmbo_PopBand.Items Is Nothing Then MsgBoxShow("No data to display") : Exit Sub
        Dim PopBand As Integer = -1
        Dim i As Integer
        For i = 0 To cmbo_PopBand.Items.Count - 1
            If cmbo_PopBand.Items(i) = cmbo_ResultsAvailable.SelectedItem.split("~")(1) Then PopBand = i
        Next
        If PopBand = -1 Then MsgBoxShow("No data to display") : Exit Sub
        Display(Offsets, PopBand, sender.text.replace("Show ", "") & " for results file: " & cmbo_ResultsAvailable.SelectedItem)
    End Sub


    Private Sub bn_ShowBackground_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bn_ShowBackground.Click
        Cursor.Current = Cursors.WaitCursor
        If Display("1", 0, "Background: " & cmbo_BkGrndFileName.Text) Then
            Cursor.Current = Cursors.Default
        End If

    End Sub

    Private Sub bn_ShowOriginsImmobilePop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bn_ShowOriginsImmobilePop.Click
        DispDetails("2", sender)
    End Sub

    Private Sub bn_ShowOriginsSpread_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bn_ShowOriginsSpread.Click
        DispDetails("3", sender)
    End Sub

    Private Sub bn_ShowDests_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bn_ShowDests.Click
        DispDetails("4", sender)
    End Sub

    Private Sub bn_ShowDestInTravel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bn_ShowDestInTravel.Click
        DispDetails("5", sender)
    End Sub

    Private Sub bn_ShowDestsOnSite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bn_ShowDestsOnSite.Click
        DispDetails("6", sender)

    End Sub

    Private Sub bn_NightTimeOriginPop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bn_NightTimeOriginPop.Click
        DispDetails("7", sender)
    End Sub

    Private Sub bn_ShowAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bn_ShowAll.Click
        ' Digits 1, 2 and 4 choose background, immobile origin population and destination
        ' population; Display colours each cell from layer 4, the highest chosen.
        DispDetails("124", sender)
    End Sub

    Private Sub bn_ShowBoth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bn_ShowBoth.Click
        DispDetails("56", sender)
    End Sub

    Private Sub bn_ShowAllPop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bn_ShowAllPop.Click
        DispDetails("8", sender)
    End Sub

    ''' <summary>
    ''' Points every file list at the fixed subfolders of the chosen directory: backgrounds (.txt),
    ''' time series (.xls), origins and destinations (.csv), saved sessions and both log folders.
    ''' Exceptions are dropped here; PopulateDropdown reports its own folder errors.
    ''' </summary>
    Private Sub SetUpDataControls(ByVal SelectedPath As String)
        Try
            DataDirectory = SelectedPath
            PopulateDropdown(DataDirectory & "\BckGrnds", ".txt", cmbo_BkGrndFileName)
            PopulateDropdown(DataDirectory & "\TimeSeries", ".xls", clb_TimeSeriesFileName)
            PopulateDropdown(DataDirectory & "\Origins", ".csv", clb_OriginFileName)
            PopulateDropdown(DataDirectory & "\Dests", ".csv", clb_DestFileName)
            Populate_cmbo_SessionParas()
            PopulateValidationLogDropdown(DataDirectory & "\ValidationLogs", cmbo_ShowValidationLog)
            PopulateValidationLogDropdown(DataDirectory & "\DataLogs", cmbo_ShowDataLog)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ClearDataControls()
        cmbo_BkGrndFileName.Items.Clear()
        clb_TimeSeriesFileName.Items.Clear()
        clb_OriginFileName.Items.Clear()
        clb_DestFileName.Items.Clear()
        cmbo_DataSessionName.Items.Clear()
        cmbo_ShowValidationLog.Items.Clear()
        cmbo_ShowDataLog.Items.Clear()
    End Sub

    ''' <summary>
    ''' Only sets the directory text; tb_DataDirectory_TextChanged then fills the lists when the
    ''' folder exists.
    ''' </summary>
    Private Sub bn_LocateDirectory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bn_LocateDirectory.Click

        With FolderBrowserDialog1
            .RootFolder = Environment.SpecialFolder.Desktop
            .SelectedPath = tb_DataDirectory.Text
            .Description = "Select the source directory"
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                tb_DataDirectory.Text = .SelectedPath
            End If
        End With
    End Sub

    ''' <summary>
    ''' Lists every file name in the folder without filtering. If the folder cannot be read, the
    ''' message is shown and the control keeps its old items.
    ''' </summary>
    Private Sub PopulateValidationLogDropdown(ByVal DirName As String, ByVal ctl As Object)
        Dim dirInfo As New DirectoryInfo(DirName)
        Dim files() As FileInfo = Nothing
        Dim FileListItem As FileInfo
        Try
            files = dirInfo.GetFiles()
        Catch ex As Exception
            MsgBoxShow(ex.Message)
            Exit Sub
        End Try
        ctl.Items.Clear()
        For Each FileListItem In files
            ctl.Items.Add(FileListItem.Name)
        Next
    End Sub

    ''' <summary>
    ''' Lists this session's whole-grid results, shown without their "Disp.txt" ending of 8
    ''' characters; for example "S1~A~07-30~D1Disp.txt" is shown as "S1~A~07-30~D1". A matching
    ''' ItemToSelect is selected silently through SuppressEvent so its values are not reloaded. With
    ''' a blank session name the list is left as it was.
    ''' </summary>
    Private Sub PopulateResultsAvailableDropdown(ByVal DirName As String, ByVal ItemToSelect As String)
        Dim dirInfo As New DirectoryInfo(DirName)
        Dim files() As FileInfo = Nothing
        Dim FileListItem As FileInfo
        Try
            files = dirInfo.GetFiles()
        Catch ex As Exception
            MsgBoxShow(ex.Message)
            Exit Sub
        End Try
        If IsBlank(cmbo_DataSessionName.Text) Then Exit Sub

        With cmbo_ResultsAvailable
            .Items.Clear()
            Dim n As Integer = 0
            For Each FileListItem In files
                If FileListItem.Name.Split("~")(0) = cmbo_DataSessionName.Text AndAlso FileListItem.Name.Contains("Disp.txt") Then
                    Dim s As String = FileListItem.Name.Substring(0, FileListItem.Name.Length - 8)
                    .Items.Add(s)
                    If s = ItemToSelect Then SuppressEvent = True : .SelectedIndex = n
                    n += 1
                End If
            Next
        End With

    End Sub

    ''' <summary>
    ''' Adds each file whose name ends with EndsWith, ignoring case; ctl is late-bound, so any
    ''' control with an Items collection works.
    ''' </summary>
    Private Sub PopulateDropdown(ByVal DirName As String, ByVal EndsWith As String, ByVal ctl As Object)
        Dim dirInfo As New DirectoryInfo(DirName)
        Dim files() As FileInfo = Nothing
        Dim FileListItem As FileInfo
        Try
            files = dirInfo.GetFiles()
        Catch ex As Exception
            MsgBoxShow(ex.Message)
            Exit Sub
        End Try
        ctl.Items.Clear()
        For Each FileListItem In files
            If FileListItem.Name.EndsWith(EndsWith, StringComparison.CurrentCultureIgnoreCase) Then ctl.Items.Add(FileListItem.Name)
        Next
    End Sub

    ''' <summary>
    ''' Session files are named "&lt;session&gt;Paras.txt"; trimming 9 characters, the length of
    ''' "Paras.txt", turns "S1Paras.txt" into "S1". The suffix match ignores case.
    ''' </summary>
    Private Sub Populate_cmbo_SessionParas()
        PopulateDropdown(DataDirectory & "\SessionParas", "paras.txt", cmbo_DataSessionName)  'populates the names of the saved data sessions
        Dim TrimmedList As New List(Of String)
        Dim ItemFromList As Object
        For Each ItemFromList In cmbo_DataSessionName.Items
            TrimmedList.Add(ItemFromList.ToString.Substring(0, ItemFromList.ToString.Length - 9))
        Next

        cmbo_DataSessionName.Items.Clear()
        For Each ItemFromList In TrimmedList
            cmbo_DataSessionName.Items.Add(ItemFromList)
        Next
    End Sub

    ''' <summary>
    ''' Writes the background name, then the checked time series, origin and destination files as
    ''' comma-joined lines; cmbo_DataSessionName_SelectedIndexChanged reads them back in that order.
    ''' Substring(1) drops the leading comma. The time series line is written even when empty, but
    ''' the origin and destination lines are left out when none is checked.
    ''' </summary>
    Private Sub WriteFilesUsed(ByVal srFileWriter As StreamWriter)
        srFileWriter.WriteLine(cmbo_BkGrndFileName.Text)
        Dim FileListItem As String
        Dim FileNames As String = ""
        For Each FileListItem In clb_TimeSeriesFileName.CheckedItems
            FileNames &= "," & FileListItem
        Next
        srFileWriter.WriteLine(FileNames.Substring(IIf(FileNames = "", 0, 1)))

        FileNames = ""
        For Each FileListItem In clb_OriginFileName.CheckedItems
            FileNames &= "," & FileListItem
        Next
        If FileNames <> "" Then srFileWriter.WriteLine(FileNames.Substring(IIf(FileNames = "", 0, 1)))

        FileNames = ""
        For Each FileListItem In clb_DestFileName.CheckedItems
            FileNames &= "," & FileListItem
        Next
        If FileNames <> "" Then srFileWriter.WriteLine(FileNames.Substring(IIf(FileNames = "", 0, 1)))
    End Sub

    ''' <summary>
    ''' Saves the analysis area, the buffer and the chosen files to
    ''' SessionParas\&lt;session&gt;Paras.txt and refreshes the session list. bn_ReadData_Click
    ''' calls it only after checking that each list has a checked file, so all six lines are
    ''' written.
    ''' </summary>
    Private Sub bn_SaveSessionParas_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If DataDirectory Is Nothing Then Exit Sub
        Try

            If IsBlank(cmbo_DataSessionName.Text) Then MsgBoxShow("You must enter a session name") : Exit Sub
            Dim srFileWriter As StreamWriter
            srFileWriter = New StreamWriter(DataDirectory & "\SessionParas\" & cmbo_DataSessionName.Text & "Paras.txt")

            srFileWriter.WriteLine(tb_AnalysisArea.Text)
            srFileWriter.WriteLine(tb_buffer.Text)
            WriteFilesUsed(srFileWriter)
            srFileWriter.Close()
            Populate_cmbo_SessionParas()
        Catch ex As Exception
            MsgBoxShow(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Turns a click into a grid cell by dividing by Sq and flipping the row: with Sq 18 and
    ''' MaxRows 30, a click at (100, 30) gives column 5, row 28. The tooltip lists the cell's
    ''' background, the codes of its destinations and origins, and its result totals. It relies on
    ''' Sq and Cells from the last Display.
    ''' </summary>
    Private Sub pb_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pb.MouseDown
        Dim ClickedCell As Cell = Cells(e.X \ Sq, MaxRows - 1 - e.Y \ Sq)
        Dim s As String = ""
        For Each dst As Dest In ClickedCell.DestsInCell
            s &= vbCrLf & dst.IdentifyingCode
        Next
        ' Drops the leading two-character line break added before the first code.
        If s <> "" Then s = s.Substring(2)
        Dim s2 As String = ""
        For Each ori As Origin In ClickedCell.OriginsInCell
            s2 &= vbCrLf & ori.IdentifyingCode
        Next
        If s2 <> "" Then s2 = s2.Substring(2)

        ToolTip1.SetToolTip(pb, "Backgrnd: " & ClickedCell.Bckgrnd & vbCrLf & _
                                "Dests in cell: " & s & vbCrLf & _
                                "Origins in cell: " & s2 & vbCrLf & _
                                "Dests InTravel: " & Format(ClickedCell.CellDestPopInTravelSpreadWAD) & vbCrLf & _
                                "Dests OnSite: " & Format(ClickedCell.CellDestPopOnSiteSpreadLD) & vbCrLf & _
                                "Origins Immob: " & Format(ClickedCell.CellOriginImmobilePop) & vbCrLf & _
                                "Origins OnSite" & Format(ClickedCell.CellOriginMobilePopSpreadLD) & vbCrLf & _
                                "Total Pop: " & Format(ClickedCell.TotPop))
    End Sub

    Private Sub bn_ShowRunLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bn_ShowRunLog.Click
        If DataDirectory Is Nothing Then Exit Sub
        ShowFile(DataDirectory & "\RunLogs\" & tb_RunName.Text & "RunLog.txt")
    End Sub
    Private Sub ShowFile(ByVal FullFileName As String)
        ShowFile(FullFileName, FullFileName)
    End Sub
    ''' <summary>
    ''' Opens the file with the platform's default application. Any failure, including a missing
    ''' file, shows the same "File does not exist" message.
    ''' </summary>
    Private Sub ShowFile(ByVal FullFileName As String, ByVal Caption As String)
        Try
            If Environment.OSVersion.Platform = PlatformID.Unix Then
                ' Mono's shell execute never reaches the desktop's opener, so xdg-open is called here.
                If Not File.Exists(FullFileName) Then Throw New FileNotFoundException(FullFileName)
                Process.Start("xdg-open", """" & Path.GetFullPath(FullFileName) & """")
            Else
                Process.Start(FullFileName)
            End If
        Catch ex As Exception
            MsgBoxShow("File does not exist")
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the origin band at the same index as the destination band. An index beyond the origin
    ''' combo's items throws, and the destination band is then cleared. The origin combo is disabled
    ''' while the user is changing the destination band and enabled when the change came from code.
    ''' </summary>
    Private Sub cmbo_PopBand_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbo_PopBand.SelectedIndexChanged
        If cmbo_CorrespOriginPopBand.Items.Count = 0 Then Exit Sub
        Try
            cmbo_CorrespOriginPopBand.SelectedIndex = cmbo_PopBand.SelectedIndex
            cmbo_CorrespOriginPopBand.Enabled = cmbo_PopBand.Focused = False
        Catch ex As Exception
            MsgBoxShow("You have chosen a Dest pop band without a corresponding Origin pop band")
            cmbo_PopBand.SelectedIndex = -1
            cmbo_PopBand.Text = ""
        End Try
    End Sub

    ''' <summary>
    ''' Writes RunSummary, a column header and then one tab-separated line per cell, column by
    ''' column with rows innermost. ReadValuesFromResultsFile reads lines in the same order. The
    ''' file is overwritten, not appended to.
    ''' </summary>
    Private Sub WriteResultsFile(ByVal x1 As Integer, ByVal x2 As Integer, ByVal y1 As Integer, ByVal y2 As Integer, ByVal ResultsFileName As String, ByVal ExtraFields As Boolean)
        ResultsFileWriter = New StreamWriter(ResultsFileName, False)

        ResultsFileWriter.WriteLine(RunSummary)

        ProgressBar1.Visible = True
        ProgressBar1.Minimum = 1
        Try
            ProgressBar1.Maximum = x2 - x1 + 1
        Catch ex As Exception

        End Try

        Dim x As Integer, y As Integer
        ResultsFileWriter.WriteLine("x" & vbTab & "y" & vbTab & "OriginLD" & vbTab & "OriginImmob" & vbTab & "Intravel" & vbTab & "OnSite" & vbTab & "Total")
        ProgressBar1.SetTxt("Column processed")
        For x = x1 To x2
            ProgressBar1.Value = x + 1 - x1
            For y = y1 To y2
                With Cells(x, y)
                    ' Coordinates are each cell's lower-left corner in map units. In the worked
                    ' example, study column 5 gives 150 + 50 = 200, the analysis area's x origin.
                    Dim CellDetailText As String = StudyArea_x1 + (x * csize) & vbTab & StudyArea_y1 + (y * csize) & vbTab & .CellOriginMobilePopSpreadLD & vbTab & .CellOriginImmobilePop & vbTab & .CellDestPopInTravelSpreadWAD & vbTab & .CellDestPopOnSiteSpreadLD & vbTab & .TotPop
                    If ExtraFields Then CellDetailText &= vbTab & .CellDestPop(cmbo_PopBand.SelectedIndex) & vbTab & .CellNightTimeOriginPop(cmbo_PopBand.SelectedIndex)
                    ResultsFileWriter.WriteLine(CellDetailText)
                End With
            Next
        Next
        ProgressBar1.Visible = False

        ResultsFileWriter.Close()

    End Sub

    ''' <summary>
    ''' Restores a saved session: the analysis area, buffer, background name and checked files come
    ''' from the session file in the order WriteFilesUsed wrote them. Both band combos are cleared,
    ''' so a band must be chosen again after the next read. Changing the area and buffer text also
    ''' calls ResetRun through their own handlers.
    ''' </summary>
    Private Sub cmbo_DataSessionName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbo_DataSessionName.SelectedIndexChanged
        ResetRun()
        Cursor.Current = Cursors.WaitCursor
        Dim srSessionReader As StreamReader = Nothing
        Try
            srSessionReader = File.OpenText(DataDirectory & "\SessionParas\" & cmbo_DataSessionName.Text & "Paras.txt")
        Catch ex As Exception
            MsgBoxShow("Cannot open file: " & DataDirectory & "\SessionParas\" & cmbo_DataSessionName.Text & "Paras.txt")
            Exit Sub
        End Try

        If Not (srSessionReader Is Nothing) Then
            Try
                ' Only warns; the loaded data is dropped through ResetRun and the band lists
                ' cleared below.
                If tb_DestsRead.Text <> "" Then MsgBoxShow("This will delete the data that has aleady been loaded")
                tb_AnalysisArea.Text = srSessionReader.ReadLine
                tb_buffer.Text = srSessionReader.ReadLine
                cmbo_BkGrndFileName.Text = ""
                cmbo_BkGrndFileName.SelectedIndex = -1
                cmbo_BkGrndFileName.Text = srSessionReader.ReadLine
                Dim SelectedItemList As New List(Of String)
                Dim Item As String
                Dim i As Integer
                For Each Item In srSessionReader.ReadLine.Split(",")
                    SelectedItemList.Add(Item)
                Next
                For i = 0 To clb_TimeSeriesFileName.Items.Count - 1
                    ' A file is checked only if its exact name appears in the saved list, so
                    ' renamed or missing files come back unchecked.
                    clb_TimeSeriesFileName.SetItemChecked(i, SelectedItemList.Contains(clb_TimeSeriesFileName.Items(i)))
                Next
                SelectedItemList.Clear()
                For Each Item In srSessionReader.ReadLine.Split(",")
                    SelectedItemList.Add(Item)
                Next
                For i = 0 To clb_OriginFileName.Items.Count - 1
                    clb_OriginFileName.SetItemChecked(i, SelectedItemList.Contains(clb_OriginFileName.Items(i)))
                Next
                SelectedItemList.Clear()
                For Each Item In srSessionReader.ReadLine.Split(",")
                    SelectedItemList.Add(Item)
                Next
                For i = 0 To clb_DestFileName.Items.Count - 1
                    clb_DestFileName.SetItemChecked(i, SelectedItemList.Contains(clb_DestFileName.Items(i)))
                Next
                cmbo_PopBand.SelectedIndex = -1
                cmbo_PopBand.Items.Clear()
                cmbo_CorrespOriginPopBand.SelectedIndex = -1
                cmbo_CorrespOriginPopBand.Items.Clear()
                ' Swallows the event fired by clearing the data log selection, so no log file is
                ' opened.
                SuppressEvent = True
                cmbo_ShowDataLog.SelectedIndex = -1
            Catch ex As Exception
                MsgBoxShow(ex.Message)
            End Try
            srSessionReader.Close()
            Cursor.Current = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Changing any checked-file list means the read data no longer matches the selection.
    ''' </summary>
    Private Sub clb_DestFileName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles clb_DestFileName.SelectedIndexChanged
        ResetRun()
    End Sub
    Private Sub clb_OriginFileName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles clb_OriginFileName.SelectedIndexChanged
        ResetRun()
    End Sub
    Private Sub clb_TimeSeriesFileName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles clb_TimeSeriesFileName.SelectedIndexChanged
        ResetRun()
    End Sub
    Private Sub tb_buffer_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tb_buffer.TextChanged
        ResetRun()
    End Sub
    Private Sub tb_AnalysisArea_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tb_AnalysisArea.TextChanged
        ResetRun()
    End Sub

    ''' <summary>
    ''' Reloads the whole-grid values of the chosen run from its Disp.txt file; the cells must have
    ''' the same size as the grid that wrote it.
    ''' </summary>
    Private Sub cmbo_ResultsAvailable_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbo_ResultsAvailable.SelectedIndexChanged
        If SuppressEvent Then SuppressEvent = False : Exit Sub
        ReadValuesFromResultsFile(0, MaxCols - 1, 0, MaxRows - 1, DataDirectory & "\Results\" & sender.selecteditem & "Disp.txt")
    End Sub
    ''' <summary>
    ''' Fills the four result fields of each cell from a results file written by WriteResultsFile,
    ''' reading lines column by column with rows innermost. Columns 2 to 5 are origin-spread,
    ''' immobile origin, in-travel and on-site population; the coordinate, total and extra columns
    ''' are not read back.
    ''' </summary>
    Private Sub ReadValuesFromResultsFile(ByVal x1 As Integer, ByVal x2 As Integer, ByVal y1 As Integer, ByVal y2 As Integer, ByVal ResultsFileName As String)

        Try
            Cursor.Current = Cursors.WaitCursor
            Dim srResultsReader As StreamReader = File.OpenText(ResultsFileName)
            Dim tmpStrAry(6) As String

            Dim i As Integer = 0
            Dim f_LDPop As Single = 0
            Dim f_LongtermImmobilePop As Single = 0
            Dim f_DestPopInTravel As Single = 0
            Dim f_DestPopOnSite As Single = 0
            Dim f_Total As Single = 0

            'Consume the header lines
            For i = 1 To 12
                srResultsReader.ReadLine()
            Next
            ProgressBar1.Minimum = 1
            ProgressBar1.Maximum = x2 - x1 + 1

            Dim x As Integer, y As Integer

            ProgressBar1.SetTxt("Column processed")
            Dim NoOfCellsRead As Integer = 0
            Dim LDPopTot As Single = 0
            For x = x1 To x2
                ProgressBar1.Value = x + 1 - x1
                For y = y1 To y2
                    NoOfCellsRead += 1
                    With Cells(x, y)
                        Dim strLine As String
                        strLine = srResultsReader.ReadLine
                        ' The text fields are converted implicitly to Single; a short or
                        ' non-numeric line throws and is reported by the Catch.
                        LDPopTot += strLine.Split(vbTab)(2)
                        .CellOriginMobilePopSpreadLD = strLine.Split(vbTab)(2)
                        .CellOriginImmobilePop = strLine.Split(vbTab)(3)
                        .CellDestPopInTravelSpreadWAD = strLine.Split(vbTab)(4)
                        .CellDestPopOnSiteSpreadLD = strLine.Split(vbTab)(5)

                        f_LDPop += .CellOriginMobilePopSpreadLD
                        f_LongtermImmobilePop += .CellOriginImmobilePop
                        f_DestPopInTravel += .CellDestPopInTravelSpreadWAD
                        f_DestPopOnSite += .CellDestPopOnSiteSpreadLD
                    End With
                Next
            Next

            ProgressBar1.Visible = False
            srResultsReader.Close()
            ' The totals go only to the console; i is 13 here, left from the header loop, and
            ' f_Total stays 0.
            Console.WriteLine(CStr(i) & "|" & CStr(f_LDPop) & "|" & CStr(f_LongtermImmobilePop) & "|" & CStr(f_DestPopInTravel) & "|" & CStr(f_DestPopOnSite) & "|" & CStr(f_Total))
            srResultsReader.Close()

            Return
        Catch ex As Exception
            MsgBoxShow(ex.Message)
        Finally
            Cursor.Current = Cursors.Default
        End Try


    End Sub

    ''' <summary>
    ''' "~" separates the fields of run and results file names, so a session name containing it
    ''' would break the splitting in DispDetails and PopulateResultsAvailableDropdown.
    ''' </summary>
    Private Sub cmbo_DataSessionName_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles cmbo_DataSessionName.Validating
        If sender.text.contains("~") Then
            e.Cancel = True
            MsgBoxShow("Data session names cannot contain the character: '~'")
        End If
    End Sub

    ''' <summary>
    ''' Runs on every keystroke: whenever the text names an existing folder the lists are refilled
    ''' from it; otherwise they are emptied.
    ''' </summary>
    Private Sub tb_DataDirectory_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tb_DataDirectory.TextChanged
        If IO.Directory.Exists(tb_DataDirectory.Text) Then
            SetUpDataControls(tb_DataDirectory.Text)
        Else
            ClearDataControls()
        End If
    End Sub
End Class
