' Reads an origin-type CSV file in two passes: ReadFileHeader walks a fixed sequence of header
' lines and stores row numbers, column numbers and default values in fields, and
' ReadOriginFileData then uses those fields to turn each data row into an OriginRealPop. The
' header pass returns validation text rather than stopping for most problems, and sends format
' errors to FailMessage. It must run first, because the data pass depends on DataBlockStartRow,
' DataBlockRowCount, DataColumns and the column and default arrays it fills. The data pass reopens
' the file by name, counts defaults applied and out-of-area rows, and reports them as warnings at
' the end.
Imports System.IO
Imports System.Math

Public Class OriginFile
    Inherits FileStuff
    ''' <summary>
    ''' One default factor per population column, taken from the pop-factor header row;
    ''' GetIntArrayData uses it when a row leaves that population blank.
    ''' </summary>
    Private PopFactorDefault As Object() = Nothing
    ''' <summary>
    ''' Column numbers for each population value, counted from 1 as in PopNameCols.
    ''' </summary>
    Private PopFactorCols As Integer() = Nothing
    ''' <summary>
    ''' Default mobility per population column, read from the mobility header row in the same layout
    ''' as the pop factors.
    ''' </summary>
    Private MobDefault As Object() = Nothing
    Private MobCols As Integer() = Nothing

    Public Sub New(ByVal filename As String)
        MyBase.New(filename)
    End Sub
    ''' <summary>
    ''' Reads header lines in a fixed order and returns "" when all checks pass, otherwise the
    ''' joined messages; text is set to the description from the second line, prefixed with "24/7 ".
    ''' </summary>
    Public Function ReadFileHeader(ByVal srFileReader As StreamReader, ByRef text As String, ByVal cmbo_OriginPops As ComboBox) As String
        Dim NoOfPops As Integer
        Dim PopNameCols() As Integer = Nothing
        Dim ValidationErrorTxt As String = ""
        RowCount = 0

        Try
            sInputLine = srFileReader.ReadLine : RowCount += 1
            ' The second field of the first line must begin with "Orig", otherwise the file is
            ' rejected at once.
            If Not Trim(sInputLine.Split(",")(1)).StartsWith("Orig") Then Return "File: " & FileName & " is not a Origin type"
            sInputLine = srFileReader.ReadLine : RowCount += 1
            text = "24/7 " & sInputLine.Split(",")(1)
            ' The third header line is read but not used.
            sInputLine = srFileReader.ReadLine : RowCount += 1
            sInputLine = srFileReader.ReadLine : RowCount += 1
            RowTitle = sInputLine.Split(",")(0)
            ' The fourth line gives the header row number, the first data row and the number of
            ' data rows, which drive the skip loops here and in ReadOriginFileData.
            HeaderRow = CInt(sInputLine.Split(",")(1))
            DataBlockStartRow = CInt(sInputLine.Split(",")(2))
            DataBlockRowCount = CInt(sInputLine.Split(",")(3))
            sInputLine = srFileReader.ReadLine : RowCount += 1 'Name
            RowTitle = sInputLine.Split(",")(0)
            IdentifyingCodeCol = sInputLine.Split(",")(1)
            sInputLine = srFileReader.ReadLine : RowCount += 1 'X
            RowTitle = sInputLine.Split(",")(0)
            XCol = CInt(sInputLine.Split(",")(1))
            sInputLine = srFileReader.ReadLine : RowCount += 1 'Y
            RowTitle = sInputLine.Split(",")(0)
            YCol = CInt(sInputLine.Split(",")(1))
            sInputLine = srFileReader.ReadLine : RowCount += 1 'Pop
            RowTitle = sInputLine.Split(",")(0)
            PopCol = CInt(sInputLine.Split(",")(1))
            sInputLine = srFileReader.ReadLine : RowCount += 1 'NoOfPops
            RowTitle = sInputLine.Split(",")(0)
            NoOfPops = sInputLine.Split(",")(1)
            ' When FirstDestFileRead is set, this file fixes the required count; otherwise its
            ' count must equal NoOfPopCols.
            If FirstDestFileRead Then NoOfPopCols = NoOfPops
            ' A mismatch in either direction closes the reader and returns before the remaining
            ' header lines are read.
            Select Case NoOfPops - NoOfPopCols
                Case Is > 0
                    srFileReader.Close()
                    Return "Number of population columns specified in origin file: " & FileName & " is greater than the required value of: " & NoOfPopCols & vbNewLine
                Case Is < 0
                    srFileReader.Close()
                    Return "Number of population columns specified in origin file: " & FileName & " is less than the required value of: " & NoOfPopCols & vbNewLine
                Case Else
                    ' This row holds N defaults in fields 1..N and then N column numbers in fields
                    ' N+1..2N; with N = 3, defaults sit in fields 1-3 and column numbers in fields
                    ' 4-6.
                    sInputLine = srFileReader.ReadLine : RowCount += 1 'PopFactors & PopFactorsCol
                    RowTitle = sInputLine.Split(",")(0)
                    ReDim PopFactorDefault(NoOfPopCols - 1)
                    ReDim PopFactorCols(NoOfPopCols - 1)
                    ReDim PopNameCols(NoOfPops - 1)

                    Dim sum As Integer = 0
                    Dim newtext As String = ""
                    For i = 0 To NoOfPopCols - 1
                        PopFactorDefault(i) = sInputLine.Split(",")(i + 1)
                        ' The sum is checked on scaled integers so rounding cannot upset it: with
                        ' factorPrecision 1, factors 33.3, 33.3 and 33.4 give 333 + 333 + 334 =
                        ' 1000, which equals 100 × 10.
                        sum += CInt(PopFactorDefault(i) * 10 ^ factorPrecision)
                        newtext += "," & CInt(PopFactorDefault(i) * 10 ^ factorPrecision) / 10 ^ factorPrecision
                    Next
                    ' A bad sum is only recorded; reading goes on so the other checks can add
                    ' their messages too.
                    If sum <> 100.0# * 10 ^ factorPrecision Then ValidationErrorTxt += "Sum of default population factors (" & newtext.Substring(1) & ") <> 100% (to " & factorPrecision & "dp) in origin file: " & FileName & vbNewLine

                    For i = 0 To NoOfPopCols - 1
                        PopFactorCols(i) = sInputLine.Split(",")(i + NoOfPops + 1)
                    Next
                    ' PopNameCols takes the same column numbers as PopFactorCols. It is used later
                    ' to pick population names from the header row.
                    For i = 0 To NoOfPops - 1
                        PopNameCols(i) = sInputLine.Split(",")(i + NoOfPops + 1)
                    Next
            End Select
            sInputLine = srFileReader.ReadLine : RowCount += 1 'TimeProfile
            RowTitle = sInputLine.Split(",")(0)
            ' Time profile, wide area dispersal and major flow rows must be empty in an origin
            ' file; data in any of them adds a message.
            If HasData(sInputLine) Then ValidationErrorTxt += "Time profile data should not be present in origin file: " & FileName & vbNewLine
            sInputLine = srFileReader.ReadLine : RowCount += 1 'CentroidType
            RowTitle = sInputLine.Split(",")(0)
            CentroidTypeDefault = sInputLine.Split(",")(1)
            ' The column number is optional: a missing or non-numeric third field leaves
            ' CentroidTypeCol unchanged.
            Try
                CentroidTypeCol = CInt(sInputLine.Split(",")(2))
            Catch ex As Exception
                'anything goes as this entry is not checked
            End Try
            sInputLine = srFileReader.ReadLine : RowCount += 1 'SpatialExtent
            RowTitle = sInputLine.Split(",")(0)
            E_SpatialExtentDefault = CInt(sInputLine.Split(",")(1))
            Try
                E_SpatialExtentCol = CInt(sInputLine.Split(",")(2))
            Catch ex As Exception
                'anything goes as this entry is not checked
            End Try
            sInputLine = srFileReader.ReadLine : RowCount += 1 'WideAreaDispersal
            RowTitle = sInputLine.Split(",")(0)
            If HasData(sInputLine) Then ValidationErrorTxt += "Wide area dispersal data should not be present in origin file: " & FileName & vbNewLine
            sInputLine = srFileReader.ReadLine : RowCount += 1 'MajorFlow
            RowTitle = sInputLine.Split(",")(0)
            If HasData(sInputLine) Then ValidationErrorTxt += "Major flow data should not be present in origin file: " & FileName & vbNewLine
            sInputLine = srFileReader.ReadLine : RowCount += 1 'DateOfApplic
            RowTitle = sInputLine.Split(",")(0)
            DateofApplicDefault = sInputLine.Split(",")(1)
            Try
                DateofApplicCol = CInt(sInputLine.Split(",")(2))
            Catch ex As Exception
                'anything goes as this entry is not checked
            End Try
            sInputLine = srFileReader.ReadLine : RowCount += 1 'Mobility
            RowTitle = sInputLine.Split(",")(0)
            ' Mobility uses the same layout as the pop-factor row: defaults first, then column
            ' numbers starting at field N+1.
            ReDim MobDefault(NoOfPopCols - 1)
            For i = 0 To NoOfPopCols - 1
                MobDefault(i) = sInputLine.Split(",")(i + 1)
            Next
            ReDim MobCols(NoOfPopCols - 1)
            For i = 0 To NoOfPopCols - 1
                MobCols(i) = sInputLine.Split(",")(i + NoOfPops + 1)
            Next
            sInputLine = srFileReader.ReadLine : RowCount += 1 'K_RegionPiped
            RowTitle = sInputLine.Split(",")(0)
            K_RegionPipedDefault = sInputLine.Split(",")(1)
            Try
                K_RegionPipedCol = CInt(sInputLine.Split(",")(2))
            Catch ex As Exception
                'anything goes as this entry is not checked
            End Try
            sInputLine = srFileReader.ReadLine : RowCount += 1 'RegionalAdjustment
            RowTitle = sInputLine.Split(",")(0)
            RegionalAdjustment = New Dictionary(Of String, Object)
            Dim Checktxt As String = sInputLine.Split(",")(1)
            Dim InvalidChars As String = "+-"
            ' A "+" or "-" in the regional adjustment text is reported through FailMessage.
            If Checktxt.LastIndexOfAny(InvalidChars) > 0 Then FailMessage("Invalid character of (" & InvalidChars & ") in header row: " & RowCount & " of " & FileName)
            ' The text is a list of key>value pairs separated by "|", so "A>1.1|B>0.9" gives two
            ' entries; a single pair with no "|" adds nothing, and a repeated key makes Add throw,
            ' which the outer Catch reports.
            If Checktxt.Split("|").GetLength(0) > 1 Then
                For i = 0 To Checktxt.Split("|").GetLength(0) - 1
                    RegionalAdjustment.Add(Checktxt.Split("|")(i).Split(">")(0), Checktxt.Split("|")(i).Split(">")(1))
                Next
            End If
        Catch ex As Exception
            ' Any failure in the block, such as a short line or a bad CInt, is reported with the
            ' last row title and row count read.
            FailMessage(FileName & " - format problem in header row: " & RowTitle & "(" & RowCount & ")")
        End Try

        ' Reads forward until RowCount equals HeaderRow, leaving sInputLine on the header row that
        ' the combo box and DataColumns use.
        Do
            sInputLine = srFileReader.ReadLine : RowCount += 1 'rows until HeaderRow is reached
        Loop Until RowCount = HeaderRow

        ' The field count of the header row; ReadOriginFileData pads shorter data rows to this
        ' length.
        DataColumns = sInputLine.Split(",").GetLength(0) 'to identify column references for PopulationFactor and Mobility
        ' Only the first origin file fills the combo box. The column numbers in PopNameCols count
        ' from 1, hence the -1.
        If FirstOriginFileRead Then
            cmbo_OriginPops.Items.Clear()
            For i = 0 To NoOfPops - 1
                cmbo_OriginPops.Items.Add(sInputLine.Split(",")(PopNameCols(i) - 1)) 'add populations to combo box
            Next i
            cmbo_OriginPops.SelectedIndex = -1 : cmbo_OriginPops.Text = ""
            FirstOriginFileRead = False
        End If
        ' Returns the accumulated validation text, or "" when it is blank.
        If IsBlank(ValidationErrorTxt) Then Return "" Else Return ValidationErrorTxt
    End Function
    ''' <summary>
    ''' The reader passed in is replaced by a new one opened on FileName, so counting starts again
    ''' from the file's first line; ValidationOnly takes every row as in area and stores nothing in
    ''' Origins.
    ''' </summary>
    Public Sub ReadOriginFileData(ByVal srFileReader As StreamReader, ByVal ValidationOnly As Boolean)
        Dim UncountedDefaultsApplied As Integer = 0
        Dim PopDefaultsApplied As Integer = 0
        Dim SpatialDefaultsApplied As Integer = 0
        Dim RegionDefaultsApplied As Integer = 0
        Dim DOADefaultsApplied As Integer = 0
        Dim MobDefaultsApplied As Integer = 0
        ' VB array bounds give NoOfPopCols + 1 totals, one more than there are population columns.
        Dim TotalPop(NoOfPopCols) As Double
        Dim OriginRowData As String()
        Dim x_Centroid As Double
        Dim y_Centroid As Double
        Dim PopCode As String
        Dim Pop() As Integer
        Dim SpatialExtent As Integer
        Dim Region As String
        Dim DOA As String
        Dim Mob() As Integer
        Cursor.Current = Cursors.WaitCursor
        srFileReader = File.OpenText(FileName)

        If Not srFileReader Is Nothing Then
            RowCount = 0
            ' Stops with sInputLine holding the first data row, which the main loop handles before
            ' it reads the next one.
            Do
                sInputLine = srFileReader.ReadLine : RowCount += 1
            Loop Until RowCount = DataBlockStartRow
            OutOfAreaTxt = ""
            Dim OutOfAreaRows As Integer = 0 : Dim TotalDataRows As Integer = 0 : Dim InAreaDataRows As Integer = 0
            ' RowCount is reset so that messages number data rows from 1.
            RowCount = 0 'row count here will show as the text #free format message with the first element of the 'OriginRowData() line

            Dim shortName As String = ShortFileName(FileName)
            frm1.ProgressBar1.Visible = True
            frm1.ProgressBar1.Minimum = 0
            frm1.ProgressBar1.Maximum = DataBlockRowCount
            frm1.ProgressBar1.SetTxt("Read Origins")

            ' Runs exactly DataBlockRowCount times, counting in-area and out-of-area rows alike.
            Do Until TotalDataRows = DataBlockRowCount
                RowCount += 1
                'updating progress bar (includes duplicates and out of area)
                frm1.ProgressBar1.Value = RowCount
                ' Only a quoted first field may contain commas: for "A, B",10,20 the quote-comma
                ' is found at index 5, the rest "10,20" is split behind a dummy first field, and
                ' field 0 becomes A, B.
                If sInputLine.StartsWith(Chr(34)) Then 'text in first column contains comma
                    Dim WhereTextCodeEnds As Integer = sInputLine.IndexOf(Chr(34) & ",", 1)
                    ' With no closing quote followed by a comma, the row is logged, the progress
                    ' bar is hidden, the reader is closed and reading stops.
                    If WhereTextCodeEnds = -1 Then
                        DataReadFailTxt += "Columns 1 invalid at row " & RowCount & vbNewLine
                        frm1.ProgressBar1.Visible = False
                        srFileReader.Close()
                        Exit Sub
                    End If
                    OriginRowData = ("DummyFirstCol," & sInputLine.Substring(WhereTextCodeEnds + 2)).Split(",")
                    OriginRowData(0) = sInputLine.Substring(1, WhereTextCodeEnds - 1)
                Else
                    OriginRowData = sInputLine.Split(",")
                End If
                If OriginRowData.GetLength(0) < DataColumns Then
                    ' Padding with Nothing lets blank trailing fields be looked up by column
                    ' number and fall back to defaults.
                    ReDim Preserve OriginRowData(DataColumns - 1)
                End If 'extends array for when data has been deliberately left blank at end of line

                ' Coordinates are made relative to the study area origin, so the cell index is
                ' Floor(offset / csize); for example, csize 100 and an offset of 250 give column
                ' 2.
                x_Centroid = GetSingleData("x value at row: " & RowCount, Nothing, XCol, OriginRowData, AddressOf ConvertStringToSingle, UncountedDefaultsApplied) - StudyArea_x1
                'x_Centroid is the number of meters the centroid is from the left side of the study area
                y_Centroid = GetSingleData("y value at row: " & RowCount, Nothing, YCol, OriginRowData, AddressOf ConvertStringToSingle, UncountedDefaultsApplied) - StudyArea_y1
                'y_Centroid is the number of meters the centroid is below the top of the study area

                If ValidationOnly OrElse Floor(x_Centroid / csize) >= 0 AndAlso Floor(x_Centroid / csize) <= MaxCols - 1 AndAlso Floor(y_Centroid / csize) >= 0 AndAlso Floor(y_Centroid / csize) <= MaxRows - 1 Then
                    'Cells in study area only
                    InAreaDataRows += 1
                    ' Rows reach here when ValidationOnly is set or when both cell indexes fall
                    ' within 0..MaxCols-1 and 0..MaxRows-1.
                    PopCode = GetSingleStringData(shortName & " - OACode for: " & RowCount, Nothing, IdentifyingCodeCol, OriginRowData, AddressOf ConvertStringToObject, UncountedDefaultsApplied)
                    ' Blank population cells take PopFactorDefault through PercentageCalc, and
                    ' each one used increments PopDefaultsApplied.
                    Pop = GetIntArrayData(shortName & " - Population for: " & PopCode, PopFactorDefault, PopFactorCols, OriginRowData, PopDefaultsApplied, AddressOf PercentageCalc)
                    SpatialExtent = GetSingleIntData(shortName & " - SpatialExtent for: " & PopCode, E_SpatialExtentDefault, E_SpatialExtentCol, OriginRowData, AddressOf ConvertStringToInt, SpatialDefaultsApplied)
                    Region = GetSingleStringData(shortName & " - Region for: " & PopCode, K_RegionPipedDefault, K_RegionPipedCol, OriginRowData, AddressOf ConvertStringToObject, RegionDefaultsApplied)
                    DOA = GetSingleStringData(shortName & " - DateOfApplicability for: " & PopCode, DateofApplicDefault, DateofApplicCol, OriginRowData, AddressOf ConvertStringToObject, DOADefaultsApplied)
                    ' Mobility values are converted with DirectSubstitutionBlankNOTAllowed, with
                    ' MobDefault supplied as the defaults.
                    Mob = GetIntArrayData(shortName & " - Mobility for: " & PopCode, MobDefault, MobCols, OriginRowData, MobDefaultsApplied, AddressOf DirectSubstitutionBlankNOTAllowed)

                    Dim thisOrigin As OriginRealPop = Nothing
                    ' An origin object is built only when RealPop is set; its base population
                    ' comes from PopCol.
                    If RealPop Then
                        thisOrigin = New OriginRealPop(InAreaDataRows, PopCode, x_Centroid, y_Centroid, GetSingleData(shortName & " - Base pop for: " & PopCode, Nothing, PopCol, OriginRowData, AddressOf ConvertStringToSingle, UncountedDefaultsApplied), Pop, SpatialExtent, Region, DOA, Mob)
                        With thisOrigin
                            If .WithinAnalysisArea Then
                                ' Per population, adds the night-time mobile and immobile counts
                                ' of origins inside the analysis area to the running totals.
                                For i As Integer = 0 To .NightTimeMobilePop.GetLength(0) - 1
                                    TotalPop(i) += .NightTimeMobilePop(i) + .ImmobilePop(i)
                                Next
                            End If
                        End With
                    End If

                    If Not ValidationOnly Then
                        With thisOrigin
                            ' An origin in a cell with no background value gets a warning but is
                            ' still added to Origins.
                            If Not .MyCell.HasBackGroundValue Then ReadWarningMessage("Origin: " & .IdentifyingCode & " is located in cell with centroid " & .MyCell.cx & "/" & .MyCell.cy & " with no background data - this origin will not be used in the calculation", 1)
                        End With
                        Origins.Add(thisOrigin) 'item added to Origins array
                    End If
                Else
                    OutOfAreaRows += 1
                    ' The out-of-area code is taken from IdentifyingCodeCol - 1 because column
                    ' numbers count from 1.
                    OutOfAreaTxt += OriginRowData(IdentifyingCodeCol - 1) & vbNewLine
                End If
                TotalDataRows += 1
                sInputLine = srFileReader.ReadLine()
            Loop 'until all data read in
            ' Summary warnings are issued only for counts above zero, at level 2 for defaults and
            ' level 3 for out-of-area rows.
            If PopDefaultsApplied > 0 Then ReadWarningMessage(PopDefaultsApplied & " blank Pop values have been replaced by default values", 2)
            If SpatialDefaultsApplied > 0 Then ReadWarningMessage(SpatialDefaultsApplied & " blank SpatialExtent values have been replaced by default values", 2)
            If RegionDefaultsApplied > 0 Then ReadWarningMessage(RegionDefaultsApplied & " blank Region values have been replaced by default values", 2)
            If DOADefaultsApplied > 0 Then ReadWarningMessage(DOADefaultsApplied & " blank DateOfApplic values have been replaced by default values", 2)
            If MobDefaultsApplied > 0 Then ReadWarningMessage(MobDefaultsApplied & " blank Mobility values have been replaced by default values", 2)
            If OutOfAreaRows > 0 Then ReadWarningMessage(OutOfAreaRows & " rows of " & FileName & " are out of study area: " & vbNewLine & OutOfAreaTxt, 3)
            If MobilityErrorTxt <> "" Then
                ' A non-empty MobilityErrorTxt adds a summary line naming the file and appends its
                ' details to DataLogTxt.
                DataReadingSummaryTxt += "Some Mobility data in " & FileName & " are outside the range 0 to 100.  " & LogLocation(ValidationOnly) & vbNewLine
                DataLogTxt += "Mobility outside range of 0 to 100:" & vbNewLine & MobilityErrorTxt
            End If
            frm1.ProgressBar1.Visible = False
            srFileReader.Close()

            Cursor.Current = Cursors.Default
        End If
    End Sub
End Class
