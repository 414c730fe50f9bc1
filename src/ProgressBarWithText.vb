' A progress bar that paints a text label over itself after each value change or step, and pumps
' pending window messages so the bar can repaint during long-running work.
Imports System.Drawing

Friend Class ProgressBarWithText

    Inherits System.Windows.Forms.ProgressBar
    Private Txt As String

    Public Sub SetTxt(ByVal txt As String)
        ' Maximum is read now, so call this after Maximum is set.
        Me.Txt = txt & " (" & Me.Maximum.ToString & ")"
    End Sub
    Public Shadows Property Value() As Integer
        Get
            Return MyBase.Value
        End Get
        Set(ByVal Value As Integer)
            MyBase.Value = Value
            ' Pumps messages about every hundredth of the range: a Maximum of 500 does so on every
            ' 5th value. The guard keeps the Mod divisor above zero.
            If Me.Maximum >= 100 Then
                If Value Mod (Maximum \ 100) = 0 Then
                    My.Application.DoEvents()
                End If
            End If
            UpdateLabel()
        End Set
    End Property
    Public Overloads Sub PerformStep()
        MyBase.PerformStep()
        UpdateLabel()
    End Sub

    Private Sub UpdateLabel()
        ' The text is drawn straight onto the control and is not kept, so any repaint erases it;
        ' each update draws it again.
        Dim g As Graphics = Me.CreateGraphics()
        Using f As New Font("Verdana", 8, FontStyle.Regular)
            g.DrawString(Txt, f, Brushes.Black, 50, 4)
        End Using
        g.Dispose()
    End Sub
End Class
