Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds the main window on a fresh copy of the sample data folder and loads it, as the program
''' does, without showing it: a shown Form1 would take the test runner's arguments as a batch.
''' Controls are driven by raising their events, so each handler runs as a user's action runs it.
''' </summary>
Public MustInherit Class ProgramTest
    Implements IDisposable

    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "STSurfaceBuilderTests", Guid.NewGuid().ToString())
    Protected ReadOnly Frm As New Form1

    Protected Sub New()
        Dim Source As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
        For Each FileName As String In Directory.GetFiles(Source, "*", SearchOption.AllDirectories)
            Dim Target As String = Folder & FileName.Substring(Source.Length)
            Directory.CreateDirectory(Path.GetDirectoryName(Target))
            File.Copy(FileName, Target)
        Next
        For Each Name As String In {"ValidationLogs", "DataLogs", "Results", "RunLogs"}
            Directory.CreateDirectory(Path.Combine(Folder, Name))
        Next
        BatchControl = True
        Raise(Frm, "OnLoad", EventArgs.Empty)
    End Sub

    Protected Shared Sub Raise(ByVal Target As Control, ByVal OnEvent As String, ByVal Args As EventArgs)
        Target.GetType().GetMethod(OnEvent, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Target, {Args})
    End Sub

    Protected Shared Sub Press(ByVal Button As Button)
        Raise(Button, "OnClick", EventArgs.Empty)
    End Sub

    Protected Function DataFile(ByVal ParamArray Parts As String()) As String
        Return Path.Combine(Folder, Path.Combine(Parts))
    End Function

    ''' <summary>
    ''' Types the data folder, chooses the demo session and reads its data.
    ''' </summary>
    Protected Sub ReadDemo()
        Frm.tb_DataDirectory.Text = Folder
        Frm.cmbo_DataSessionName.SelectedItem = "demo"
        Press(Frm.bn_ReadData)
    End Sub

    Protected Sub Run(ByVal Band As String, ByVal ModelDate As Date, ByVal ModelTime As String)
        Frm.cmbo_PopBand.SelectedItem = Band
        Frm.dte_ModelDate.Value = ModelDate
        Frm.tb_ModelTime.Text = ModelTime
        Press(Frm.bn_CalcDests)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Frm.Dispose()
        Directory.Delete(Folder, True)
    End Sub
End Class
