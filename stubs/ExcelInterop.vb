' Stand-in for the part of Excel's automation interface that Form1 uses to read time-series
' workbooks (.xls): Excel is a host program that is not on this machine, and there is no COM.
' It opens the workbook with the ExcelDataReader package and serves the stored cell values.
Imports System.IO
Imports ExcelDataReader

Namespace Global.Microsoft.Office.Interop.Excel

    Public Module ExcelInteraction
        ''' <summary>
        ''' Opens the workbook at PathName, as GetObject does with Excel.
        ''' </summary>
        Public Function GetObject(ByVal PathName As String) As Workbook
            Return New Workbook(PathName)
        End Function
    End Module

    Public Class Workbook
        Private ReadOnly Sheets As New List(Of Worksheet)

        Public Sub New(ByVal PathName As String)
            Using Stream As FileStream = File.OpenRead(PathName), Reader As IExcelDataReader = ExcelReaderFactory.CreateReader(Stream)
                Do
                    Dim Rows As New List(Of Object())
                    While Reader.Read()
                        Dim Row(Reader.FieldCount - 1) As Object
                        For Col As Integer = 0 To Reader.FieldCount - 1
                            Row(Col) = Reader.GetValue(Col)
                            ' The reader turns date and time cells into dates; Excel stores the
                            ' day count, which the reader shifts by one day before 1 March 1900.
                            If TypeOf Row(Col) Is Date Then
                                Dim Days As Double = CDate(Row(Col)).ToOADate()
                                Row(Col) = If(Days >= 1 AndAlso Days < 61, Days - 1, Days)
                            End If
                        Next
                        Rows.Add(Row)
                    End While
                    Sheets.Add(New Worksheet(Rows))
                Loop While Reader.NextResult()
            End Using
        End Sub

        ''' <summary>
        ''' The sheet at Index, counting from 1.
        ''' </summary>
        Public Function Worksheets(ByVal Index As Integer) As Worksheet
            Return Sheets(Index - 1)
        End Function

        Public Sub Close()
            Sheets.Clear()
        End Sub
    End Class

    Public Class Worksheet
        Private ReadOnly Rows As List(Of Object())

        Public Sub New(ByVal Rows As List(Of Object()))
            Me.Rows = Rows
        End Sub

        ''' <summary>
        ''' The cell at Row and Col, counting from 1; outside the used area it is empty.
        ''' </summary>
        Public Function Cells(ByVal Row As Integer, ByVal Col As Integer) As Range
            If Row > Rows.Count OrElse Col > Rows(Row - 1).GetLength(0) Then Return New Range(Nothing)
            Return New Range(Rows(Row - 1)(Col - 1))
        End Function
    End Class

    Public Class Range
        Public ReadOnly Value As Object

        Public Sub New(ByVal Value As Object)
            Me.Value = Value
        End Sub
    End Class

End Namespace
