' Reads a comma-separated Dest file in two steps. ReadFileHeader parses the metadata rows that
' give, for each field, a column number and often a default, and keeps them in fields of this
' class and its base. ReadDestFileData then skips to the data block and builds one Dest per
' in-range row from those columns and defaults, so the header must be read first. The first Dest
' file read fixes the number of population columns and fills the caps combo box, and every later
' file must declare the same count. Problems come back as returned text, DataReadFailTxt or
' warning calls rather than exceptions.
Option Explicit On
Imports System.IO

Public Class DestFile
    Inherits FileStuff

    ''' <summary>
    ''' Default population factors, one per population column, kept as the text read from the
    ''' PopCapFactor row and used when a data row leaves a population value blank.
    ''' </summary>
    Dim PopCapFactorDefault() As Object = Nothing
    ''' <summary>
    ''' 1-based column numbers of the population cap fields in data rows, which is why the header
    ''' line is indexed with -1 below.
    ''' </summary>
    Dim PopCapFactorCols() As Integer = Nothing
    Dim TimeSeriesFamilyDefault As String
    Dim TimeSeriesFamilyCol As Integer = Nothing
    Dim R_SpatialRangeProfileDefault As String
    Dim R_SpatialRangeProfileCol As Integer = Nothing
    ''' <summary>
    ''' One column number per population column for major flows; entries stay 0 when the header row
    ''' gives fewer than NoOfPopCols numbers.
    ''' </summary>
    Dim F_MajorFlowsCols() As Integer = Nothing

    Public Sub New(ByVal filename As String)
        MyBase.New(filename)
    End Sub

    ''' <summary>
    ''' Returns "" when the header is acceptable, otherwise the accumulated message text; a
    ''' malformed metadata row is reported through FailMessage and control still falls through to
    ''' the header-row search.
    ''' </summary>
    Public Function ReadFileHeader(ByVal srFileReader As StreamReader, ByVal cmbo_DestCaps As ComboBox) As String
        Dim retStr As String
        Dim sErrMessage As String = ""

        RowCount = 0
        Try
            'line 1 - FileDescriptor row
            sInputLine = srFileReader.ReadLine
            RowCount += 1
            ' The second comma field of row 1 names the file type; if that field is missing, Split
            ' indexing throws and the catch below reports the row.
            If Not Trim(sInputLine.Split(","c)(1)).StartsWith("Dest") Then
                retStr = "File: " & FileName & " is not a Dest type"
                GoTo CleanUpAndExit
            End If

            'line 2 - MultiBlockTable
            sInputLine = srFileReader.ReadLine
            RowCount += 1
            sInputLine = srFileReader.ReadLine     'skip row 3
            RowCount += 1

            'ActualDataBlock row 1 - DestDataBlock
            sInputLine = srFileReader.ReadLine
            RowCount += 1
            RowTitle = sInputLine.Split(","c)(0)
            ' HeaderRow is the 1-based line holding field names, DataBlockStartRow the first data
            ' line, and DataBlockRowCount the number of data lines ReadDestFileData will expect.
            HeaderRow = CInt(sInputLine.Split(","c)(1))
            DataBlockStartRow = CInt(sInputLine.Split(","c)(2))
            DataBlockRowCount = CInt(sInputLine.Split(","c)(3))

            'Routine metadata - DestDataBlock
            'metadata datablock: fldrow, firstdatarow, rowcount
            'IdentifyingCodeCol
            sInputLine = srFileReader.ReadLine
            RowCount += 1
            RowTitle = sInputLine.Split(","c)(0)
            IdentifyingCodeCol = sInputLine.Split(","c)(1)
            'X-Coord
            sInputLine = srFileReader.ReadLine
            RowCount += 1
            RowTitle = sInputLine.Split(","c)(0)
            XCol = CInt(sInputLine.Split(","c)(1))
            'Y-Coord
            sInputLine = srFileReader.ReadLine
            RowCount += 1
            RowTitle = sInputLine.Split(","c)(0)
            YCol = CInt(sInputLine.Split(","c)(1))
            'BasePop
            sInputLine = srFileReader.ReadLine
            RowCount += 1
            RowTitle = sInputLine.Split(","c)(0)
            PopCol = CInt(sInputLine.Split(","c)(1))
            'No of data columns data
            sInputLine = srFileReader.ReadLine
            RowCount += 1
            RowTitle = sInputLine.Split(","c)(0)
            Dim colcount As Integer = CInt(sInputLine.Split(","c)(1))

            ' The first Dest file sets the required count; every later file is compared against
            ' it.
            If FirstDestFileRead Then
                NoOfPopCols = colcount
            End If

            ' A mismatch closes the reader and jumps straight to the return, skipping the header
            ' search and the combo box update.
            Select Case colcount - NoOfPopCols
                Case Is > 0
                    srFileReader.Close()
                    retStr = "Number of population columns specified in dest file: " & FileName & " is greater than the required value of: " & NoOfPopCols
                    GoTo CleanUpAndExit
                Case Is < 0
                    srFileReader.Close()
                    retStr = "Number of population columns specified in dest file: " & FileName & " is less than the required value of: " & NoOfPopCols
                    GoTo CleanUpAndExit
                    'Case 0 - we're cool
            End Select

            'PopCapFactor
            sInputLine = srFileReader.ReadLine
            RowCount += 1
            RowTitle = sInputLine.Split(","c)(0)
            ReDim PopCapFactorDefault(NoOfPopCols - 1)
            ReDim PopCapFactorCols(NoOfPopCols - 1)
            Dim testsum As Integer = 0
            Dim testsumstr As String = ""
            ' Sums are kept in scaled integers: with factorPrecision 2 and factors 60.5 and 39.5,
            ' the sum is 6050 + 3950 = 10000, which equals 100 * 10^2, so no message is added.
            For i = 0 To NoOfPopCols - 1
                PopCapFactorDefault(i) = sInputLine.Split(","c)(i + 1) 'small offset for each adjoining col
                testsum += Math.Round(PopCapFactorDefault(i) * 10 ^ factorPrecision)
                testsumstr &= "," & Math.Round(PopCapFactorDefault(i) * 10 ^ factorPrecision) / (10 ^ factorPrecision)
            Next
            If testsum <> 100 * ((10 ^ factorPrecision)) Then
                sErrMessage &= "Sum of default population factors (" & testsumstr.Substring(1) & ") <> 100% (to " & factorPrecision & "dp) in dest file: " & FileName & vbCrLf
            End If
            ' Cap column numbers follow the factor values in the same row; with colcount 2 the row
            ' reads title, f1, f2, col1, col2, so cap i is field i + colcount + 1.
            For i = 0 To NoOfPopCols - 1
                'each cap col
                PopCapFactorCols(i) = CInt(sInputLine.Split(","c)(i + colcount + 1))
            Next
            'next datablocks have factor cols rather than single values

            'TimeSeriesName
            sInputLine = srFileReader.ReadLine
            RowCount += 1
            RowTitle = sInputLine.Split(","c)(0)
            TimeSeriesFamilyDefault = sInputLine.Split(","c)(1)
            TimeSeriesFamilyCol = CInt(sInputLine.Split(","c)(2))
            'CentroidType
            sInputLine = srFileReader.ReadLine
            RowCount += 1
            RowTitle = sInputLine.Split(","c)(0)
            CentroidTypeDefault = sInputLine.Split(","c)(1)
            'optional Col
            Try
                CentroidTypeCol = CInt(sInputLine.Split(","c)(2))
            Catch ex As Exception
                'not supplied in file
            End Try
            'Alternative_E_SpatialExtent
            sInputLine = srFileReader.ReadLine
            RowCount += 1
            RowTitle = sInputLine.Split(","c)(0)
            E_SpatialExtentDefault = CInt(sInputLine.Split(","c)(1))
            'optional Col
            Try
                E_SpatialExtentCol = CInt(sInputLine.Split(","c)(2))
            Catch ex As Exception
                'not supplied in file
            End Try
            'R_SpatialRangeProfile
            sInputLine = srFileReader.ReadLine
            RowCount += 1
            RowTitle = sInputLine.Split(","c)(0)
            R_SpatialRangeProfileDefault = sInputLine.Split(","c)(1)
            'Col
            Try
                R_SpatialRangeProfileCol = CInt(sInputLine.Split(","c)(2))
            Catch ex As Exception
                'not supplied in file
            End Try
            'F_MajorFlows
            sInputLine = srFileReader.ReadLine
            RowCount += 1
            RowTitle = sInputLine.Split(","c)(0)
            ReDim F_MajorFlowsCols(NoOfPopCols - 1)
            ' On a short row the loop stops at the first missing or non-numeric field, and the
            ' remaining entries stay 0.
            Try
                For i = 0 To NoOfPopCols - 1
                    F_MajorFlowsCols(i) = CInt(sInputLine.Split(","c)(i + 1))
                Next
            Catch ex As Exception
                'not supplied in file
            End Try

            'TimeSeriesApplicabilityDate
            sInputLine = srFileReader.ReadLine
            RowCount += 1
            RowTitle = sInputLine.Split(","c)(0)
            DateofApplicDefault = sInputLine.Split(","c)(1)
            'optional Col
            Try
                DateofApplicCol = CInt(sInputLine.Split(","c)(2))
            Catch ex As Exception
                'not supplied in file
            End Try

            'field names row
            'primary_origin data
            sInputLine = srFileReader.ReadLine
            RowCount += 1
            RowTitle = sInputLine.Split(","c)(0)
            ' These three rows must be empty in a Dest file; data found only adds a message and
            ' reading continues.
            If HasData(sInputLine) Then sErrMessage &= "Mobility data should not be present in Dest file: " & FileName & vbCrLf
            'regions data
            sInputLine = srFileReader.ReadLine
            RowCount += 1
            RowTitle = sInputLine.Split(","c)(0)
            If HasData(sInputLine) Then sErrMessage &= "Regional identifier data should not be present in Dest file: " & FileName & vbCrLf
            'Regional Adjust data
            sInputLine = srFileReader.ReadLine
            RowCount += 1
            RowTitle = sInputLine.Split(","c)(0)
            If HasData(sInputLine) Then sErrMessage &= "Regional Adj data should not be present in Dest file: " & FileName & vbCrLf
        Catch ex As Exception
            FailMessage(FileName & " - format problem in header row: " & RowTitle & "(" & RowCount & ")")
        End Try

        'Find headerline
        Do
            sInputLine = srFileReader.ReadLine
            RowCount += 1
        Loop Until RowCount = HeaderRow
        ' DataColumns is later used to pad short data rows to full width.
        DataColumns = sInputLine.Split(","c).GetLength(0)
        ' Only the first file fills the combo with the cap column names and clears its selection;
        ' clearing the flag makes later files validate against NoOfPopCols instead.
        If FirstDestFileRead Then
            cmbo_DestCaps.Items.Clear()
            For i = 0 To NoOfPopCols - 1
                'remember - fldrow value is (column number -1) 
                cmbo_DestCaps.Items.Add(sInputLine.Split(","c)(PopCapFactorCols(i) - 1))
            Next
            cmbo_DestCaps.SelectedIndex = -1
            cmbo_DestCaps.Text = ""
            FirstDestFileRead = False
        End If
        If IsBlank(sErrMessage) Then
            retStr = ""
        Else
            retStr = sErrMessage
        End If
CleanUpAndExit:
        Return retStr
    End Function

    ''' <summary>
    ''' Builds Dest objects from the data block; the reader must sit at the start of the file
    ''' because RowCount restarts at 0 and counts lines up to DataBlockStartRow. With ValidationOnly
    ''' every row is parsed, the study-area check is skipped, no time series is looked up and
    ''' nothing is added to Dests.
    ''' </summary>
    Public Sub ReadDestFileData(ByVal srFileReader As StreamReader, ByVal ValidationOnly As Boolean)
        Dim MiscDefaultCount As Integer = 0
        Dim PopDefaultCount As Integer = 0
        Dim TimeSeriesDefaultCount As Integer = 0
        Dim WideAreaDispDefaultCount As Integer = 0
        Dim LocalDispParDefaultCount As Integer = 0
        Dim DateOfApplicDefaultCount As Integer = 0

        Cursor.Current = Cursors.WaitCursor
        RowCount = 0
        ' Leaves sInputLine holding the first data row; the loop below processes the current line
        ' before reading the next.
        Do
            sInputLine = srFileReader.ReadLine
            RowCount += 1
        Loop Until RowCount = DataBlockStartRow
        Dim OutOfRangeCount As Integer = 0
        OutOfAreaTxt = ""
        Dim RowsReadCount As Integer = 0
        Dim DestCount As Integer = 0
        ' From here RowCount counts data rows only, for the progress bar and messages.
        RowCount = 0
        Dim shortFN As String = ShortFileName(FileName)
        frm1.ProgressBar1.Visible = True
        frm1.ProgressBar1.Minimum = 0
        frm1.ProgressBar1.Maximum = DataBlockRowCount
        frm1.ProgressBar1.SetTxt("Read Destinations: " & shortFN)
        While RowsReadCount <> DataBlockRowCount   'for each data row
            RowCount += 1
            frm1.ProgressBar1.Value = RowCount

            ' The file ended before DataBlockRowCount rows were read, so reading stops and the
            ' problem is recorded in DataReadFailTxt.
            If sInputLine Is Nothing Then
                DataReadFailTxt &= "No data at row: " & RowCount & vbCrLf
                Exit Sub
            End If
            Dim lineparts() As String
            'get rid of unwanted commas inside description string
            If sInputLine.StartsWith(Chr(34)) Then
                Dim pos As Integer = sInputLine.IndexOf(Chr(34) & ",", 1)
                If pos = -1 Then
                    'no end "
                    DataReadFailTxt &= "Columns 1 invalid at row " & RowCount & vbCrLf
                    Exit Sub
                Else
                    lineparts = ("DummyFirstCol," & sInputLine.Substring(pos + 2)).Split(","c)
                    lineparts(0) = sInputLine.Substring(1, pos - 1)
                End If
            Else
                lineparts = sInputLine.Split(","c)
            End If

            'pad out line length if needed
            If lineparts.GetLength(0) < DataColumns Then ReDim Preserve lineparts(DataColumns - 1)

            'location (has prevalence in testing)
            Dim x As Double = GetSingleData("x value at row: " & RowCount, Nothing, XCol, lineparts, AddressOf ConvertStringToSingle, MiscDefaultCount) - StudyArea_x1
            Dim y As Double = GetSingleData("y value at row: " & RowCount, Nothing, YCol, lineparts, AddressOf ConvertStringToSingle, MiscDefaultCount) - StudyArea_y1
            ' Coordinates are made relative to the study area origin and turned into cell indices;
            ' with csize 100, x 250 gives column 2, which must lie in 0 to MaxCols-1, and y
            ' likewise for rows.
            If ValidationOnly OrElse (Math.Floor(x / csize) >= 0 AndAlso Math.Floor(x / csize) <= MaxCols - 1 AndAlso Math.Floor(y / csize) >= 0 AndAlso Math.Floor(y / csize) <= MaxRows - 1) Then
                ' DestCount counts accepted rows only and becomes the new Dest's sequence number.
                DestCount += 1
                Dim Ident As String = GetSingleStringData(shortFN & " - IdentifyingCode at row: " & RowCount, Nothing, IdentifyingCodeCol, lineparts, AddressOf ConvertStringToObject, MiscDefaultCount)
                ' Blank population values are taken from PopCapFactorDefault, with PopDefaultCount
                ' handed in alongside and reported after the loop.
                Dim popcaparray() As Integer = GetIntArrayData(shortFN & " - Population for : " & Ident, PopCapFactorDefault, PopCapFactorCols, lineparts, PopDefaultCount, AddressOf PercentageCalc)
                Dim ts As TimeSeriesChosen = Nothing
                If Not ValidationOnly Then
                    ' The time series is only resolved outside validation, so ts stays Nothing
                    ' when ValidationOnly is set.
                    ts = CType(CheckDefaultTimeSeriesExists(GetSingleStringData(shortFN & " - TimeSeries at row: " & Ident, TimeSeriesFamilyDefault, TimeSeriesFamilyCol, lineparts, AddressOf ConvertStringToObject, TimeSeriesDefaultCount)), TimeSeriesChosen)  'replace empty value by default value (e.g., Tiber_1)
                End If
                Dim R_SpatialRangeProfile As String = GetSingleStringData(shortFN & " - SpatialRange for: " & Ident, R_SpatialRangeProfileDefault, R_SpatialRangeProfileCol, lineparts, AddressOf ConvertStringToObject, WideAreaDispDefaultCount)
                Dim F_MajorFlows() As String = GetStringArrayData(shortFN & " - Major flows for: " & Ident, Nothing, F_MajorFlowsCols, lineparts, MiscDefaultCount, AddressOf DirectSubstitutionBlankAllowed)
                Dim E_SpatialExtent As Integer = GetSingleIntData(shortFN & " - SpatialExtent for: " & Ident, E_SpatialExtentDefault, E_SpatialExtentCol, lineparts, AddressOf ConvertStringToInt, LocalDispParDefaultCount)
                Dim DateofApplic As String = GetSingleStringData(shortFN & " - DateOfApplicability for: " & Ident, DateofApplicDefault, DateofApplicCol, lineparts, AddressOf ConvertStringToObject, DateOfApplicDefaultCount)
                Dim oNewDest As Dest
                ' RealPop selects both the Dest subclass and the converter applied to the base
                ' population field.
                If RealPop Then
                    oNewDest = New DestRealPop(DestCount, Ident, x, y, CDbl(GetSingleData(shortFN & " - BasePop for: " & Ident, Nothing, PopCol, lineparts, AddressOf ConvertStringToSingle, MiscDefaultCount)), popcaparray, ts, R_SpatialRangeProfile, F_MajorFlows, E_SpatialExtent, DateofApplic)
                Else
                    oNewDest = New DestIntPop(DestCount, Ident, x, y, CDbl(GetSingleData(shortFN & " - BasePop for: " & Ident, Nothing, PopCol, lineparts, AddressOf ConvertStringxGranularityToInt, MiscDefaultCount)), popcaparray, ts, R_SpatialRangeProfile, F_MajorFlows, E_SpatialExtent, DateofApplic)
                End If
                If Not ValidationOnly Then
                    'perform Cell background value checks
                    With oNewDest
                        ' A Dest in a cell without background data is still added to Dests; only a
                        ' warning is raised.
                        If Not .MyCell.HasBackGroundValue Then
                            'no background value - not a habitat cell
                            ReadWarningMessage("Dest: " & .IdentifyingCode & " is located in cell with centroid " & .MyCell.cx & "/" & .MyCell.cy & " with no background data - this dest will not be used in the calculation", 0)
                        End If
                    End With

                    Dests.Add(oNewDest)
                End If
            Else
                OutOfRangeCount += 1
                ' IdentifyingCodeCol is 1-based, hence the -1; the collected codes are listed in
                ' the out-of-area warning.
                OutOfAreaTxt &= lineparts(IdentifyingCodeCol - 1) & vbCrLf
            End If
            RowsReadCount += 1
            ' The next line is read at the end of each pass, so after the last data row one line
            ' beyond the block has been read.
            sInputLine = srFileReader.ReadLine
        End While
        frm1.ProgressBar1.Visible = False
        ' Each default counter produces one summary warning; MiscDefaultCount is shared by several
        ' fields and is not reported.
        If PopDefaultCount > 0 Then ReadWarningMessage(PopDefaultCount & " blank Pop values have been replaced by default values", 2)
        If TimeSeriesDefaultCount > 0 Then ReadWarningMessage(TimeSeriesDefaultCount & " blank TimeSeries values have been replaced by default values", 2)
        If WideAreaDispDefaultCount > 0 Then ReadWarningMessage(WideAreaDispDefaultCount & " blank WideAreaDispersion values have been replaced by default values", 2)
        If LocalDispParDefaultCount > 0 Then ReadWarningMessage(LocalDispParDefaultCount & " blank LocalDispersionParameter values have been replaced by default values", 2)
        If DateOfApplicDefaultCount > 0 Then ReadWarningMessage(DateOfApplicDefaultCount & " blank DateOfApplic values have been replaced by default values", 2)
        If OutOfRangeCount > 0 Then ReadWarningMessage(OutOfRangeCount & " rows of " & FileName & " are out of study area:" & vbCrLf & OutOfAreaTxt, 3)
        Cursor.Current = Cursors.Default
    End Sub

End Class
