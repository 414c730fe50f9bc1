' Holds stepwise weight schedules by time of day, one for in-travel and one for on-site. A lookup
' returns the weight of the last element whose time does not exceed the query. TimeSeriesChosen
' builds a key from a family name and the model date, picks a series from TimeSeriesDic, and
' caches both weights for a given time. ValidateTxt lists the times at which the two schedules add
' up to more than 100.
Option Explicit On

Public Class TimeSeriesChosen
    Public TSFamilyName As String
    Public TSUsed As String
    Public InTravelWt, OnSiteWt As Integer

    Sub New(ByVal tSFamilyName As String)
        Me.TSFamilyName = tSFamilyName
    End Sub

    Public Sub SetWeightsForChosenDateAndTime(ByVal At As TimeSpan)
        ' This relies on ModelDate and a TimeSeriesDic entry under the key that ChooseTimeSeries
        ' returns.
        TSUsed = ChooseTimeSeries(TSFamilyName & DateCode(ModelDate.Date))
        InTravelWt = TimeSeriesDic(TSUsed).WtAtTimeTransArr(TSType.InTravel, At)
        OnSiteWt = TimeSeriesDic(TSUsed).WtAtTimeTransArr(TSType.OnSite, At)
    End Sub

End Class
Public Class TimeSeriesElement
    Public Tme As TimeSpan
    Public Wt As Integer
    Public Sub New(ByVal tme As TimeSpan, ByVal wt As Integer)
        Me.Tme = tme
        Me.Wt = wt
    End Sub
End Class
Public Class TimeSeries
    Public TransEls(), OnSiteEls() As TimeSeriesElement

    ''' <summary>
    ''' The elements must be in ascending time order. With 06:00→10 and 09:00→40, a query at 08:00
    ''' returns 10, and a query at 05:00 returns 0.
    ''' </summary>
    Private Function WtAtTime(ByVal Els() As TimeSeriesElement, ByVal tme As TimeSpan) As Integer
        Dim T As TimeSeriesElement
        WtAtTime = 0
        For Each T In Els
            If T.Tme > tme Then Exit For
            WtAtTime = T.Wt
        Next
    End Function

    ''' <summary>
    ''' A TSType other than InTravel or OnSite returns the Integer default of 0.
    ''' </summary>
    Public Function WtAtTimeTransArr(ByVal TSType As TSType, ByVal tme As TimeSpan) As Integer
        Select Case TSType
            Case TSType.InTravel
                WtAtTimeTransArr = TransWtAtTime(tme)
            Case TSType.OnSite
                WtAtTimeTransArr = OnSiteAtTime(tme)
        End Select
    End Function

    Public Function TransWtAtTime(ByVal tme As TimeSpan) As Integer
        TransWtAtTime = WtAtTime(TransEls, tme)
    End Function

    Public Function OnSiteAtTime(ByVal tme As TimeSpan) As Integer
        OnSiteAtTime = WtAtTime(OnSiteEls, tme)
    End Function

    Public Function ValidateTxt() As String
        ValidateTxt = ""

        ' Both schedules are stepwise, so checking the sum at every breakpoint of either schedule
        ' covers every change. Each offending time adds a line of the form time|weight|other
        ' weight|sum.
        For Each trans In TransEls
            If trans.Wt + OnSiteAtTime(trans.Tme) > 100 Then ValidateTxt &= vbNewLine & trans.Tme.ToString & "|" & trans.Wt & "|" & OnSiteAtTime(trans.Tme) & "|" & trans.Wt + OnSiteAtTime(trans.Tme)
        Next
        For Each onSite In OnSiteEls
            If onSite.Wt + TransWtAtTime(onSite.Tme) > 100 Then ValidateTxt &= vbNewLine & onSite.Tme.ToString & "|" & onSite.Wt & "|" & TransWtAtTime(onSite.Tme) & "|" & onSite.Wt + TransWtAtTime(onSite.Tme)
        Next

    End Function

End Class
