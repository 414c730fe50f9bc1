''' <summary>
''' What the dest and origin file readers share: the header settings and the reading of single
''' fields and column sets from a data row. Column numbers count from 1; 0 means no column.
''' </summary>
Public Class FileStuff
    Public FileName As String

    Protected sInputLine As String
    Protected RowCount As Integer
    Protected RowTitle As String
    Protected HeaderRow As Integer
    Protected DataBlockStartRow As Integer
    Protected DataBlockRowCount As Integer
    Protected DataColumns As Integer
    Protected OutOfAreaTxt As String

    Protected IdentifyingCodeCol As Integer
    Protected XCol As Integer
    Protected YCol As Integer
    Protected PopCol As Integer
    Protected CentroidTypeDefault As String
    Protected CentroidTypeCol As Integer
    Protected E_SpatialExtentDefault As Integer
    Protected E_SpatialExtentCol As Integer
    Protected DateofApplicDefault As String
    Protected DateofApplicCol As Integer
    Protected K_RegionPipedDefault As String
    Protected K_RegionPipedCol As Integer

    Public Delegate Function ConvertString(ByVal Value As String) As Object

    Public Sub New(ByVal filename As String)
        Me.FileName = filename
    End Sub

    ''' <summary>
    ''' True when any field after the row title is not blank.
    ''' </summary>
    Protected Function HasData(ByVal Line As String) As Boolean
        Dim Fields() As String = Line.Split(","c)
        For i As Integer = 1 To Fields.GetLength(0) - 1
            If Not IsBlank(Fields(i)) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The field in column Col, converted; a blank field or no column gives DefaultValue and counts
    ''' it. With no default, or a value the converter cannot take, the failure is logged.
    ''' </summary>
    Protected Function GetSingleData(ByVal IdentifyingTxt As String, ByVal DefaultValue As Object, ByVal Col As Integer, ByVal DataCols As String(), ByVal Converter As ConvertString, ByRef DefaultCount As Integer) As Object
        If Col < 1 OrElse Col > DataCols.GetLength(0) OrElse IsBlank(DataCols(Col - 1)) Then
            If DefaultValue Is Nothing Then
                FailMessage("No data available for: " & IdentifyingTxt)
                Return Nothing
            End If
            DefaultCount += 1
            Return DefaultValue
        End If
        Try
            Return Converter(DataCols(Col - 1))
        Catch ex As Exception
            FailMessage("Invalid data (" & DataCols(Col - 1) & ") for: " & IdentifyingTxt)
            Return Nothing
        End Try
    End Function

    Protected Function GetSingleStringData(ByVal IdentifyingTxt As String, ByVal DefaultValue As Object, ByVal Col As Integer, ByVal DataCols As String(), ByVal Converter As ConvertString, ByRef DefaultCount As Integer) As String
        Return GetSingleData(IdentifyingTxt, DefaultValue, Col, DataCols, Converter, DefaultCount)
    End Function

    Protected Function GetSingleIntData(ByVal IdentifyingTxt As String, ByVal DefaultValue As Object, ByVal Col As Integer, ByVal DataCols As String(), ByVal Converter As ConvertString, ByRef DefaultCount As Integer) As Integer
        Return GetSingleData(IdentifyingTxt, DefaultValue, Col, DataCols, Converter, DefaultCount)
    End Function

    ''' <summary>
    ''' Runs Process over the columns, or over the defaults when there are no columns, and gives
    ''' back its values.
    ''' </summary>
    Private Function GetArrayData(ByVal IdentifyingTxt As String, ByVal DefaultValues As Object(), ByVal Cols As Integer(), ByVal DataCols As String(), ByRef DefaultCount As Integer, ByVal Process As ProcessRow) As Object()
        Dim NoOfVals As Integer = If(Cols Is Nothing, DefaultValues, Cols).GetLength(0)
        Dim ret(NoOfVals - 1) As Object
        Process(IdentifyingTxt, DefaultValues, Cols, DataCols, NoOfVals, ret, DefaultCount)
        Return ret
    End Function

    Protected Function GetIntArrayData(ByVal IdentifyingTxt As String, ByVal DefaultValues As Object(), ByVal Cols As Integer(), ByVal DataCols As String(), ByRef DefaultCount As Integer, ByVal Process As ProcessRow) As Integer()
        Return Array.ConvertAll(GetArrayData(IdentifyingTxt, DefaultValues, Cols, DataCols, DefaultCount, Process), Function(v) CInt(v))
    End Function

    Protected Function GetStringArrayData(ByVal IdentifyingTxt As String, ByVal DefaultValues As Object(), ByVal Cols As Integer(), ByVal DataCols As String(), ByRef DefaultCount As Integer, ByVal Process As ProcessRow) As String()
        Return Array.ConvertAll(GetArrayData(IdentifyingTxt, DefaultValues, Cols, DataCols, DefaultCount, Process), Function(v) CStr(v))
    End Function

    Protected Function ConvertStringToSingle(ByVal Value As String) As Object
        Return CSng(Value)
    End Function

    Protected Function ConvertStringToObject(ByVal Value As String) As Object
        Return Value
    End Function

    Protected Function ConvertStringToInt(ByVal Value As String) As Object
        Return CInt(Value)
    End Function

    ''' <summary>
    ''' The value times Granularity, as a whole number.
    ''' </summary>
    Protected Function ConvertStringxGranularityToInt(ByVal Value As String) As Object
        Return CInt(CDbl(Value) * Granularity)
    End Function
End Class
