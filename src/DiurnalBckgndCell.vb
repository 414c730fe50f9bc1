''' <summary>
''' A cell whose background value is scaled by BackGrndWt, one shared weight applied to every
''' instance at once.
''' </summary>
Public Class DiurnalBckgndCell
    Inherits Cell
    Public Shared BackGrndWt As Double
    Public Sub New(ByVal i As Integer, ByVal j As Integer, ByVal bckgrndBase As Double)
        MyBase.New(i, j, bckgrndBase)
    End Sub
    Public Overrides Function Bckgrnd() As Double
        Return BckgrndBase * BackGrndWt
    End Function
End Class
