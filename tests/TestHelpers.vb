<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The stand-ins on 127.0.0.1:8765, started once in this process, and the files the tests write.
''' </summary>
Module TestHelpers
  Public Const StandInsUrl As String = "http://127.0.0.1:8765/"
  Private _Started As Boolean

  Public Sub StartStandIns()
    If _Started Then Exit Sub
    _Started = True
    Dim lo_Thread As New Threading.Thread(Sub() StandIns.StandIns.Main(New String() {"8765"}))
    lo_Thread.IsBackground = True
    lo_Thread.Start()
    For ln_I As Integer = 1 To 100
      Try
        Using lo_Client As New Net.Sockets.TcpClient("127.0.0.1", 8765)
          Exit Sub
        End Using
      Catch
        Threading.Thread.Sleep(100)
      End Try
    Next ln_I
  End Sub

  ''' <summary>
  ''' Writes the lines into a new file in a new temporary folder and returns its path.
  ''' </summary>
  Public Function TempFile(ByVal fc_Name As String, ParamArray ft_Lines() As String) As String
    Dim lc_Path As String = Path.Combine(TempFolder(), fc_Name)
    File.WriteAllLines(lc_Path, ft_Lines)
    Return lc_Path
  End Function

  Public Function TempFolder() As String
    Dim lc_Folder As String = Path.Combine(Path.GetTempPath(), "gp2r-" & Guid.NewGuid().ToString("N"))
    Directory.CreateDirectory(lc_Folder)
    Return lc_Folder
  End Function

  ''' <summary>
  ''' Two maps: prio 1 over X 10..14, Y 40..42 with 4x2 pixels of one degree (top row 1, FF, 0, FE;
  ''' bottom row 2, 1, 1, 1), and prio 2 over X 10..20, Y 40..50 with one pixel 2. 1 is CZ, 2 AT.
  ''' </summary>
  Public Function MapFolder() As String
    Dim lc_Folder As String = TempFolder()
    File.WriteAllLines(Path.Combine(lc_Folder, "Countries^1.csv"), {"1;CZ", "2;AT"})
    Dim lo_Fine As New CPng(4, 2)
    lo_Fine.PixelYX(0) = New Byte() {1, &HFF, 0, &HFE}
    lo_Fine.PixelYX(1) = New Byte() {2, 1, 1, 1}
    lo_Fine.Save(Path.Combine(lc_Folder, "Countries^1^1^10^40^14^42.bin"))
    Dim lo_Coarse As New CPng(1, 1)
    lo_Coarse.PixelYX(0)(0) = 2
    lo_Coarse.Save(Path.Combine(lc_Folder, "Countries^1^2^10^40^20^50.bin"))
    Return lc_Folder
  End Function
End Module
