' Holds the shared state of a grid-based model run: log and warning text, warning counters,
' study-area geometry, the time-series dictionary and the cell grid. FailMessage,
' ReadWarningMessage and RunWarningMessage append lines to module-level text fields, which other
' code reads after a run. DateCode builds a time-series key from a date, and ChooseTimeSeries
' looks that key up in TimeSeriesDic, falling back to shorter keys. Four row-parsing subs share
' the ProcessRow signature and fill ret from 1-based column numbers into a split data row.
' Geometry helpers turn cell counts into coordinates using StudyArea_x1/y1 and csize, and clamp
' index windows to MaxCols and MaxRows.
Imports System.IO

Public Module Module1
    Public ModelDate As Date
    '----------------------------------------------------------------------------------------------------
    Public ImputationUsed As Boolean
    Public RunSummary As String

    ''' <summary>
    ''' Read and run warnings accumulate here one line at a time, each ending in vbCrLf, through
    ''' ReadWarningMessage and RunWarningMessage.
    ''' </summary>
    Public ReadWarningTxt As String
    Public RunWarningTxt As String

    ''' <summary>
    ''' PercentageCalc appends a line here each time it gives up on a row's percentages, rather than
    ''' raising a failure.
    ''' </summary>
    Public DataLogTxt As String
    Public TimeSeriesErrorTxt As String
    Public MobilityErrorTxt As String

    Public RegionalAdjustmentTxt As String
    ''' <summary>
    ''' FailMessage appends to this text, so every failure message of a run is kept in arrival
    ''' order.
    ''' </summary>
    Public DataReadFailTxt As String
    Public DataReadingSummaryTxt As String


    Public Granularity As Integer = 10


    ''' <summary>
    ''' When True, MsgBoxShow returns without showing anything, so no dialog can block an unattended
    ''' run.
    ''' </summary>
    Public BatchControl As Boolean = False
    ''' <summary>
    ''' Both arrays have 21 slots, indexes 0 to 20, and the SummaryCount passed to the warning subs
    ''' must fall in that range.
    ''' </summary>
    Public ReadWarningCount(20) As Integer
    Public RunWarningcount(20) As Integer

    Public RunLogFileWriter As StreamWriter
    Public DataLogFileWriter As StreamWriter
    Public ResultsFileWriter As StreamWriter

    Public TotDestPopToBeModelled As Double
    Public TotMajorFlowWithinStudyArea As Double
    Public TotMajorFlowOutsideStudyArea As Double
    Public TotMFDemandNotAvail As Double = 0
    Public TotWADDemandNotAvail As Double = 0


    Public DataDirectory As String = ""

    Public NoOfPopCols As Integer = 0

    Public Sources As ArrayList = New ArrayList
    Public Dests As ArrayList = New ArrayList
    Public Origins As ArrayList = New ArrayList

    ''' <summary>
    ''' Number of decimal places kept by PercentageCalc: a value of 2 gives base 100, so "12.34" is
    ''' stored as the integer 1234.
    ''' </summary>
    Public factorPrecision As Integer = 2
    ''' <summary>
    ''' PercentageCalc only corrects a percentage total silently when it is off by no more than 10 ^
    ''' this value in scaled units, which is 10 for the default of 1.
    ''' </summary>
    Public factorAdjustThresh As Double = 1

    Public Enum TSType
        InTravel
        OnSite
    End Enum

    Public Alpha As Double = 1
    ''' <summary>
    ''' ChooseTimeSeries and CheckDefaultTimeSeriesExists look keys up upper-cased, while
    ''' ReadTimeSeriesFileOLD adds them exactly as given.
    ''' </summary>
    Public TimeSeriesDic As Dictionary(Of String, TimeSeries) = New Dictionary(Of String, TimeSeries)
    Public RealPop As Boolean

    Public FirstDestFileRead As Boolean
    Public FirstOriginFileRead As Boolean
    Public RegionalAdjustment As Dictionary(Of String, Object)

    Friend OriginsWithMajorFlowsRemoved As New List(Of Origin)

    '------------------------------------------------------------------------------------------------------------------------------------

    Public frm1 As Form1

    ''' <summary>
    ''' Origin of the study area in coordinate units; the analysis-area cell offsets below are
    ''' counted from this point.
    ''' </summary>
    Public StudyArea_x1 As Double
    Public StudyArea_y1 As Double

    ''' <summary>
    ''' Analysis-area bounds as cell offsets from the study-area origin; WithinAnalysisArea treats
    ''' x1/y1 as inclusive and x2/y2 as exclusive.
    ''' </summary>
    Public AnalArea_x1Cells As Integer
    Public AnalArea_y1Cells As Integer

    Public AnalArea_x2Cells As Integer
    Public AnalArea_y2Cells As Integer

    ''' <summary>
    ''' Grid dimensions used by the window functions to clamp indexes to 0..MaxCols-1 and
    ''' 0..MaxRows-1.
    ''' </summary>
    Public MaxCols As Integer
    Public MaxRows As Integer

    ''' <summary>
    ''' Cell size in coordinate units; WithinAnalysisArea multiplies the cell offsets by it to get
    ''' coordinates.
    ''' </summary>
    Public csize As Integer

    Public Cells(,) As Cell

    ''' <summary>
    ''' A fixed seed gives the same random sequence on every run, so results can be repeated.
    ''' </summary>
    Public random As New Random(0)
    Public LoopCount As Integer

    ''' <summary>
    ''' DirectSubstitutionBlankAllowed, DirectSubstitutionBlankNOTAllowed, NoSubstitution and
    ''' PercentageCalc all match this signature: Cols holds 1-based column numbers into DataCols,
    ''' ret receives NoOfVals values, and DefaultCount grows by the number of defaults used.
    ''' </summary>
    Public Delegate Sub ProcessRow(ByVal IdentifyingTxt As String, _
    ByVal DefaultValues As Object(), ByVal Cols As Integer(), ByVal DataCols As String(), _
    ByVal NoOfVals As Integer, _
    ByRef ret As Object(), ByRef DefaultCount As Integer)

    ''' <summary>
    ''' Every message box in this module goes through here, so BatchControl suppresses them all in
    ''' one place.
    ''' </summary>
    Public Sub MsgBoxShow(ByVal Txt As String, ByVal Caption As String)
        If BatchControl Then Return
        MessageBox.Show(Txt, Caption)
    End Sub

    Public Sub MsgBoxShow(ByVal Txt As String)
        MsgBoxShow(Txt, "")
    End Sub


    Public Function LogLocation(ByVal ValidationOnly As Boolean) As String
        If ValidationOnly Then
            Return "Check the validation log"
        Else
            Return "Check the data log"
        End If
    End Function


    ''' <summary>
    ''' Returns the text after the last backslash; a string with no backslash is returned whole.
    ''' </summary>
    Public Function ShortFileName(ByVal PathAndFileName As String) As String
        Dim Temp As String() = PathAndFileName.Split("\")
        Return Temp(Temp.GetLength(0) - 1)
    End Function

    ''' <summary>
    ''' Both arguments are late-bound, so frm must expose a CallingForm property and CallingForm
    ''' must be a form that can own it.
    ''' </summary>
    Public Sub LoadForm(ByVal CallingForm As Object, ByVal frm As Object)
        Windows.Forms.Cursor.Current = Cursors.WaitCursor
        frm.CallingForm = CallingForm
        frm.ShowInTaskbar = False
        CallingForm.AddOwnedForm(frm)
        ' ShowDialog blocks until the dialog closes, so BringToFront and the cursor reset run only
        ' after the user is done.
        frm.Showdialog()
        frm.bringtofront()
        Windows.Forms.Cursor.Current = Cursors.Default
    End Sub


    Public Function Format(ByVal Pop As Double) As String
        Return Pop
    End Function

    ''' <summary>
    ''' Tests a half-open box: with origin 0, csize 100 and x cells 2 to 5, x is inside for 200
    ''' &lt;= x &lt; 500, so 500 itself is outside.
    ''' </summary>
    Public Function WithinAnalysisArea(ByVal x As Double, ByVal y As Double) As Boolean
        Select Case x
            Case Is < StudyArea_x1 + AnalArea_x1Cells * csize
                Return False
            Case Is >= StudyArea_x1 + AnalArea_x2Cells * csize
                Return False
        End Select
        Select Case y
            Case Is < StudyArea_y1 + AnalArea_y1Cells * csize
                Return False
            Case Is >= StudyArea_y1 + AnalArea_y2Cells * csize
                Return False
            Case Else
                Return True
        End Select
    End Function


    Public Sub FailMessage(ByVal msgtxt As String)
        'Failure in the sense that the whole model run has to be stopped - possibly due to missing data availability
        DataReadFailTxt = DataReadFailTxt & msgtxt & vbCrLf
    End Sub


    ''' <summary>
    ''' Unlike FailMessage, this also counts the warning in ReadWarningCount(SummaryCount), grouping
    ''' warnings by category for a summary.
    ''' </summary>
    Public Sub ReadWarningMessage(ByVal msgtxt As String, ByVal SummaryCount As Integer)
        'InputWarning  - no stopping
        ReadWarningTxt = ReadWarningTxt & msgtxt & vbCrLf
        ReadWarningCount(SummaryCount) += 1
    End Sub

    Public Sub RunWarningMessage(ByVal msgtxt As String, ByVal SummaryCount As Integer)
        'Runtime Warning  - no stopping
        RunWarningTxt = RunWarningTxt & msgtxt & vbCrLf
        RunWarningcount(SummaryCount) += 1
    End Sub

    ''' <summary>
    ''' Looks up the upper-cased family name and, if it is found, returns a TimeSeriesChosen built
    ''' from the name as passed; otherwise it records a failure and returns Nothing.
    ''' </summary>
    Public Function CheckDefaultTimeSeriesExists(ByVal TSFamilyName As String)
        'eg CheckDefaultTimeSeriesExists("|sp|wd|hr")
        Try
            If TimeSeriesDic.ContainsKey(TSFamilyName.ToUpper) Then
                Return New TimeSeriesChosen(TSFamilyName)
            End If
        Catch excp As Exception
            FailMessage("Suitable time series not found for:  " & TSFamilyName)
        End Try
        FailMessage("Suitable time series not found for:  " & TSFamilyName)
        Return Nothing
    End Function


    ''' <summary>
    ''' Tries keys from most to least specific and returns the first one present in TimeSeriesDic,
    ''' or Nothing if none is found.
    ''' </summary>
    Public Function ChooseTimeSeries(ByVal TSName As String) As String
        '|au|we|sa#20090829|hr|7|3$ï

        ' TimeSeriesDic keys are upper case, so every lookup below uses the upper-cased name.
        TSName = TSName.ToUpper
        ' The first key is the text before the first bar, then "#", then the text after the first
        ' "#", so site-factor fields between them are skipped. This line is outside any Try, so a
        ' name with no "#" throws here to the caller.
        Dim startstr As String = TSName.Split("|")(0) & "#" & TSName.Split("#")(1).ToUpper 'ignores site factor

        Try
            If TimeSeriesDic.ContainsKey(startstr) Then
                Return startstr
            End If
        Catch e As Exception

        End Try

        Try
            ' Dropping two characters from a yyyymmdd date code in the key falls back from the
            ' exact day to the month, and the next block falls back to the year; for example
            ' "A#20091231" becomes "A#200912" and then "A#2009".
            startstr = startstr.Substring(0, startstr.Length - 2)
            If TimeSeriesDic.ContainsKey(startstr) Then
                Return startstr
            End If
        Catch e As Exception

        End Try

        Try
            startstr = startstr.Substring(0, startstr.Length - 2)
            If TimeSeriesDic.ContainsKey(startstr) Then
                Return startstr
            End If
        Catch e As Exception

        End Try

        Try
            ' The date part is dropped and the whole text before "#" is tried, keeping every
            ' bar-separated field.
            startstr = TSName.Split("#")(0)
            If TimeSeriesDic.ContainsKey(startstr) Then
                Return startstr
            End If
        Catch e As Exception

        End Try

        Try
            ' The bar-separated prefix is then shortened one field at a time: for "A|B|C#..." this
            ' tries "A|B|C", then "A|B", then "A".
            startstr = TSName.Split("|")(0) & "|" & TSName.Split("|")(1) & "|" & TSName.Split("|")(2)
            If TimeSeriesDic.ContainsKey(startstr) Then
                Return startstr
            End If
        Catch e As Exception

        End Try

        Try
            startstr = TSName.Split("|")(0) & "|" & TSName.Split("|")(1)
            If TimeSeriesDic.ContainsKey(startstr) Then
                Return startstr
            End If
        Catch e As Exception

        End Try

        Try
            startstr = TSName.Split("|")(0)
            If TimeSeriesDic.ContainsKey(startstr) Then
                Return startstr
            End If
        Catch e As Exception
            ' Only an exception in this last attempt shows a message; a key that is simply absent
            ' falls through to return Nothing with no message.
            MsgBoxShow("Fatal error - Suitable time series not found for:  " & TSName)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike WithinAnalysisArea, both ends are inclusive here, so a point exactly on x2 or y2
    ''' counts as inside.
    ''' </summary>
    Public Function Within(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal x As Integer, ByVal y As Integer) As Boolean
        If (x < x1) Or (x > x2) Then Return False
        If (y < y1) Or (y > y2) Then Return False
        Return True
    End Function


    ''' <summary>
    ''' Reads Data\&lt;TSName&gt;.csv under the startup folder. It skips the first line, then reads
    ''' a line whose second field is the count of travel elements, then that many "h:m:s,value"
    ''' lines, then a second count line and that many on-site lines.
    ''' </summary>
    Public Sub ReadTimeSeriesFileOLD(ByVal TSName As String)
        Dim Input As StreamReader
        Try
            Input = File.OpenText(Application.StartupPath & "\Data\" & TSName & ".csv")
        Catch ex As Exception
            MsgBoxShow(ex.Message)
            Exit Sub
        End Try
        Dim s As String
        ' The first line is discarded, and the second is kept for its element count.
        s = Input.ReadLine
        s = Input.ReadLine
        Dim Result As TimeSeries = New TimeSeries
        Dim NoOfElements As Integer
        NoOfElements = s.Split(",")(1)
        ReDim Result.TransEls(NoOfElements - 1)
        For i As Integer = 0 To NoOfElements - 1
            s = Input.ReadLine
            Dim TimeStr As String = s.Split(",")(0)
            ' Each time string is split on ":" into hours, minutes and seconds to build the
            ' TimeSpan, and the second CSV field becomes the integer value.
            Result.TransEls(i) = New TimeSeriesElement(New TimeSpan( _
                                                       CType(TimeStr.Split(":")(0), Integer), _
                                                       CType(TimeStr.Split(":")(1), Integer), _
                                                       CType(TimeStr.Split(":")(2), Integer) _
                                                       ), CType(s.Split(",")(1), Integer))
        Next
        s = Input.ReadLine
        NoOfElements = s.Split(",")(1)
        ReDim Result.OnSiteEls(NoOfElements - 1)
        For i As Integer = 0 To NoOfElements - 1
            s = Input.ReadLine
            Dim TimeStr As String = s.Split(",")(0)
            Result.OnSiteEls(i) = New TimeSeriesElement(New TimeSpan( _
                                                       CType(TimeStr.Split(":")(0), Integer), _
                                                       CType(TimeStr.Split(":")(1), Integer), _
                                                       CType(TimeStr.Split(":")(2), Integer) _
                                                       ), CType(s.Split(",")(1), Integer))
        Next
        Input.Close()
        ' The name is stored as passed, not upper-cased, and a second call with the same name
        ' raises an exception from Dictionary.Add.
        TimeSeriesDic.Add(TSName, Result)
    End Sub

    ''' <summary>
    ''' Builds a key of the form "|season|term|daytype#yyyymmdd", the format that ChooseTimeSeries
    ''' trims step by step when no exact match exists.
    ''' </summary>
    Public Function DateCode(ByVal d As Date) As String
        Dim s As String = ""

        ' Season comes only from the day of the year, so day 250 gives "au" and days from 330
        ' onward wrap back to "wi".
        Select Case d.DayOfYear
            Case 0 To 59
                s = "wi"
            Case 60 To 149
                s = "sp"
            Case 150 To 239
                s = "su"
            Case 240 To 329
                s = "au"
            Case Is >= 330
                s = "wi"
        End Select

        Dim t As String = ""
        ' Dates inside any listed range get "sd" and all other dates get "sh"; both ends of each
        ' range are inclusive.
        Select Case d
            Case Date.Parse("4 jan 2010") To Date.Parse("14 feb 2010")
                t = "sd"
            Case Date.Parse("22 feb 2010") To Date.Parse("31 mar 2010")
                t = "sd"
            Case Date.Parse("19 apr 2010") To Date.Parse("30 may 2010")
                t = "sd"
            Case Date.Parse("7 jun 2010") To Date.Parse("25 july 2010")
                t = "sd"
            Case Date.Parse("6 sep 2010") To Date.Parse("22 oct 2010")
                t = "sd"
            Case Date.Parse("1 nov 2010") To Date.Parse("17 dec 2010")
                t = "sd"
            Case Else
                t = "sh"
        End Select

        Dim u As String = ""
        ' The listed dates take "bh" ahead of the weekday test. Otherwise DayOfWeek values 1 to 5
        ' (Monday to Friday) give "wd", and Sunday (0) and Saturday (6) give "we".
        Select Case d
            Case Date.Parse("January 1 2009"), Date.Parse("April 10 2009"), Date.Parse("April 13 2009"), Date.Parse("May 4 2009"), _
                  Date.Parse("May 25 2009"), Date.Parse("August 31 2009"), Date.Parse("December 25 2009"), Date.Parse("December 28 2009"), _
                  Date.Parse("January 1 2010"), Date.Parse("April 2 2010"), Date.Parse("April 5 2010"), Date.Parse("May 3 2010"), _
                  Date.Parse("May 31 2010"), Date.Parse("August 30 2010"), Date.Parse("December 27 2010"), Date.Parse("December 28 2010"), _
                  Date.Parse("January 3 2011"), Date.Parse("April 22 2011"), Date.Parse("April 25 2011"), Date.Parse("May 2 2011"), _
                  Date.Parse("May 30 2011"), Date.Parse("August 29 2011"), Date.Parse("December 27 2011"), Date.Parse("December 26 2011"), _
                  Date.Parse("January 2 2012"), Date.Parse("April 6 2012"), Date.Parse("April 9 2012"), Date.Parse("May 7 2012"), _
                  Date.Parse("June 4 2012"), Date.Parse("June 5 2012"), Date.Parse("August 27 2012"), Date.Parse("December 25 2012"), _
                  Date.Parse("December 26 2012"), Date.Parse("January 1 2013"), Date.Parse("March 29 2013"), Date.Parse("April 1 2013"), _
                  Date.Parse("May 6 2013"), Date.Parse("May 27 2013"), Date.Parse("August 26 2013"), Date.Parse("December 25 2013"), _
                  Date.Parse("December 26 2013"), Date.Parse("January 1 2014"), Date.Parse("April 18 2014"), Date.Parse("April 21 2014"), _
                  Date.Parse("May 5 2014"), Date.Parse("May 26 2014"), Date.Parse("August 25 2014"), Date.Parse("December 25 2014"), _
                  Date.Parse("December 26 2014")
                u = "bh"
            Case Else
                Select Case d.DayOfWeek
                    Case 1 To 5 'monday to friday
                        u = "wd"
                    Case Else
                        u = "we"
                End Select
        End Select

        'this function returns the root of the time series family name "|wi|wd|hr"
        Return "|" & s & "|" & t & "|" & u & "#" & d.Year & Right("0" & d.Month, 2) & Right("0" & d.Day, 2)

    End Function


    ''' <summary>
    ''' The four window functions clamp i ± range to the grid: with MaxCols 100 and range 5, i = 3
    ''' gives columns 0 to 8 and i = 97 gives columns 92 to 99.
    ''' </summary>
    Public Function iWindowFrom(ByVal i As Integer, ByVal range As Integer) As Integer
        If i - range < 0 Then Return 0 Else Return i - range
    End Function

    Public Function iWindowTo(ByVal i As Integer, ByVal range As Integer) As Integer
        If i + range > MaxCols - 1 Then Return MaxCols - 1 Else Return i + range
    End Function

    Public Function jWindowFrom(ByVal j As Integer, ByVal range As Integer) As Integer
        If j - range < 0 Then Return 0 Else Return j - range
    End Function

    Public Function jWindowTo(ByVal j As Integer, ByVal range As Integer) As Integer
        If j + range > MaxRows - 1 Then Return MaxRows - 1 Else Return j + range
    End Function

    ''' <summary>
    ''' Squared Euclidean distance, useful for comparing distances without a square root; the points
    ''' (0,0) and (3,4) give 25, and Pythag then gives 5.
    ''' </summary>
    Public Function PythagSq(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
        Return Math.Pow(x1 - x2, 2) + Math.Pow(y1 - y2, 2)
    End Function

    Public Function Pythag(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
        Return Math.Sqrt(PythagSq(x1, y1, x2, y2))
    End Function




    Public Function IsBlank(ByVal str As String) As Boolean
        Return (Trim(str) = "")
    End Function

    ''' <summary>
    ''' Copies each requested column into ret and stores Nothing for blank cells; DefaultValues and
    ''' DefaultCount are not used.
    ''' </summary>
    Public Sub DirectSubstitutionBlankAllowed(ByVal IdentifyingTxt As String, _
ByVal DefaultValues As Object(), ByVal Cols As Integer(), ByVal DataCols As String(), _
ByVal NoOfVals As Integer, _
ByRef ret As Object(), ByRef DefaultCount As Integer)
        Dim i As Integer
        Try
            For i = 0 To NoOfVals - 1
                ' Cols holds 1-based column numbers, so Cols(i) = 3 reads DataCols(2).
                If IsBlank(DataCols(Cols(i) - 1)) Then
                    ret(i) = Nothing
                Else
                    ret(i) = DataCols(Cols(i) - 1)
                End If
            Next
        Catch e As Exception
            FailMessage("Error in reading data for " & IdentifyingTxt & " col: " & Cols(i))
        End Try

    End Sub

    ''' <summary>
    ''' Copies requested columns into ret and replaces blanks with the matching default, counting
    ''' each default used. If Cols is Nothing, the whole row comes from defaults.
    ''' </summary>
    Public Sub DirectSubstitutionBlankNOTAllowed(ByVal IdentifyingTxt As String, _
    ByVal DefaultValues As Object(), ByVal Cols As Integer(), ByVal DataCols As String(), _
    ByVal NoOfVals As Integer, _
    ByRef ret As Object(), ByRef DefaultCount As Integer)
        ' With no columns configured, ret is replaced by DefaultValues, and every entry counts as
        ' a default.
        If Cols Is Nothing Then
            DefaultCount = DefaultCount + DefaultValues.GetLength(0)
            ret = DefaultValues
            Exit Sub
        End If

        Dim i As Integer
        Try
            For i = 0 To NoOfVals - 1
                If IsBlank(DataCols(Cols(i) - 1)) Then
                    ' A blank cell with no defaults records a failure, leaves ret(i) unchanged and
                    ' moves on to the next column.
                    If DefaultValues Is Nothing Then
                        FailMessage("No data available for: " & IdentifyingTxt & " offset: " & i)
                    Else
                        DefaultCount = DefaultCount + 1
                        ret(i) = DefaultValues(i)
                    End If
                Else
                    ret(i) = DataCols(Cols(i) - 1)
                End If
            Next
        Catch e As Exception
            FailMessage("Error in reading data for " & IdentifyingTxt & " col: " & Cols(i))
        End Try
    End Sub


    ''' <summary>
    ''' Copies columns into ret with no blank checks, defaults or error handling, so a bad column
    ''' number throws to the caller.
    ''' </summary>
    Public Sub NoSubstitution(ByVal IdentifyingTxt As String, _
ByVal DefaultValues As Object(), ByVal Cols As Integer(), ByVal DataCols As String(), _
ByVal NoOfVals As Integer, _
ByRef ret As Object(), ByRef DefaultCount As Integer)
        Dim i As Integer
        For i = 0 To NoOfVals - 1
            ret(i) = DataCols(Cols(i) - 1)
        Next
    End Sub




    ''' <summary>
    ''' Reads percentage columns scaled by 10 ^ factorPrecision. It nudges totals that are slightly
    ''' off back to 100%, imputes blanks in proportion to defaults, and logs to DataLogTxt instead
    ''' of failing when it cannot.
    ''' </summary>
    Public Sub PercentageCalc(ByVal IdentifyingTxt As String, _
      ByVal DefaultValues As Object(), ByVal Cols As Integer(), ByVal DataCols As String(), _
      ByVal NoOfVals As Integer, _
      ByRef ret As Object(), ByRef DefaultCount As Integer)

        'prepared for missing data
        'data values from surface file are multiplied by base (10 ^ factorPrecision)
        'default values from .ini file are multiplied by base (10 ^ factorPrecision)
        Dim maxVal As Integer = 0
        Dim maxPos As Integer = -1

        ' With factorPrecision 2, base is 100 and target is 10000, which stands for 100.00%.
        Dim base As Integer = CType(Math.Pow(10, factorPrecision), Integer)
        Dim target As Integer = 100 * base
        Dim i As Integer

        If Cols Is Nothing Then
            DefaultCount = DefaultCount + DefaultValues.GetLength(0)
            For i = 0 To NoOfVals - 1
                ret(i) = CInt(base * DefaultValues(i))
            Next
            Exit Sub

        Else

            Dim total As Integer = 0
            Dim MissingList As New List(Of Integer)
            Try
                For i = 0 To NoOfVals - 1
                    If IsBlank(DataCols(Cols(i) - 1)) Then
                        'missing value
                        MissingList.Add(i)
                    Else
                        ret(i) = CInt(CDbl(DataCols(Cols(i) - 1)) * base)
                        ' The strict > comparison means the first of several equal largest values
                        ' becomes maxPos.
                        If ret(i) > maxVal Then
                            maxVal = ret(i)
                            maxPos = i
                        End If
                        total = total + ret(i)
                    End If
                Next

                Dim NoOfMissingVals As Integer = MissingList.Count
                If NoOfMissingVals = 0 Then
                    'No missing values
                    Dim diff As Integer = Math.Abs(total - target)
                    ' Worked case: "33.33" three times scales to 3333 each, for a total of 9999
                    ' and a diff of 1. That is within the threshold of 10, so the largest value at
                    ' position 0 becomes 3333 - (9999 - 10000) = 3334.
                    If diff = 0 Then
                    ElseIf diff <= CInt(Math.Pow(10, factorAdjustThresh)) Then
                        ' Only the single largest value absorbs the whole correction, which keeps
                        ' the other percentages exactly as read.
                        ret(maxPos) = ret(maxPos) - (total - target)
                        Dim str As String = ""
                        For i = 0 To NoOfVals - 1
                            str = str & "," & ret(i) / base         'DO NOT CHANGE
                        Next
                        RunWarningMessage("Population percentages changed to " & str.Substring(1) & " to sum to 100% (to " & factorPrecision & "dp) in " & IdentifyingTxt, 2)
                    Else
                        ' A gap above the threshold is logged, and ret keeps the scaled values
                        ' that were read, still not summing to target.
                        DataLogTxt = DataLogTxt & "Population percentages add up to " & total / base & " in " & IdentifyingTxt & vbCrLf
                        Exit Sub
                    End If

                ElseIf NoOfMissingVals = NoOfVals Then
                    'all missing
                    DefaultCount = DefaultCount + DefaultValues.GetLength(0)
                    ' When every value is blank, the whole row takes the defaults, scaled by base
                    ' just as in the Cols Is Nothing case.
                    For i = 0 To NoOfVals - 1
                        ret(i) = CInt(base * DefaultValues(i))
                    Next
                    Exit Sub

                Else
                    'some missing

                    Select Case total
                        ' Blanks cannot be filled with anything positive if the values present
                        ' already exceed 100%, so the row is logged and left as read.
                        Case Is > target
                            DataLogTxt = DataLogTxt & "Cannot impute missing values when population percentages add up to " & total / base & " in " & IdentifyingTxt & vbCrLf
                            Exit Sub

                        ' The values present already sum to exactly 100%, so blanks become 0; this
                        ' path counts no defaults and does not set ImputationUsed.
                        Case target

                            For Each m As Integer In MissingList
                                ret(m) = 0
                            Next

                        Case Is < target
                            ' The raw defaults of the missing entries are summed and used only as
                            ' ratios, so their own scale cancels out.
                            Dim MissingDefaultTotal As Integer = 0
                            For Each m As Integer In MissingList
                                MissingDefaultTotal = MissingDefaultTotal + DefaultValues(m)
                            Next
                            If MissingDefaultTotal = 0 Then
                                DataLogTxt = DataLogTxt & "Cannot impute missing values of population percentages for " & IdentifyingTxt & vbCrLf
                                Exit Sub
                            Else
                                Dim impTot As Integer = 0
                                ' Every missing entry but the last gets its share rounded with
                                ' CInt, and the last takes whatever remains, so the total hits
                                ' target exactly. For example, with 5000 present and defaults 30
                                ' and 10, the shares are 3750 and 1250.
                                For i = 0 To MissingList.Count - 2
                                    Dim m As Integer = MissingList(i)
                                    ret(m) = CInt(DefaultValues(m) * (target - total) / MissingDefaultTotal)
                                    impTot = impTot + ret(m)
                                Next
                                ' Rounding of the earlier shares can overshoot the remainder; the
                                ' last entry would then go negative, so the row is logged instead.
                                If ((target - total - impTot) < 0) Then
                                    DataLogTxt = DataLogTxt & "Cannot impute missing values of population percentages for " & IdentifyingTxt & vbCrLf
                                    Exit Sub
                                End If
                                ret(MissingList(MissingList.Count - 1)) = target - total - impTot
                                ' Imputation counts one default for each blank filled, and warning
                                ' category 6 records the imputed values.
                                DefaultCount = DefaultCount + MissingList.Count
                                Dim str As String = ""
                                For i = 0 To NoOfVals - 1
                                    str = str & "," & ret(i) / base
                                Next
                                ImputationUsed = True
                                RunWarningMessage("Blank percentages imputed " & str.Substring(1) & " for " & IdentifyingTxt, 6)
                            End If

                    End Select
                End If


            Catch e As Exception
                ' Cols(i) shows the column being processed when the conversion failed, and ret may
                ' already hold some converted values at that point.
                DataLogTxt = DataLogTxt & "Error in converting population percentages for " & IdentifyingTxt & " col: " & Cols(i) & vbCrLf
            End Try


        End If


    End Sub
End Module
