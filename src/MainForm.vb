''' <summary>
''' The main window: loads a config and a source file and saves the result file, writing a line to
''' its log for each step. Shown with ExceptionToHandle set, the log shows that exception.
''' </summary>
Public Class MainForm
  ''' <summary>
  ''' The conversion's progress; this window's own bar and label until a caller sets others.
  ''' </summary>
  Public ProgressPgb As ProgressBar
  Public ProgressLbl As Label
  Public ExceptionToHandle As Exception
  Private _Config As GpsPos2Rides.Config
  Private _Positions As List(Of GpsPos2Rides.Position)

  Public Sub New()
    InitializeComponent()
    ProgressPgb = pgbProgress
    ProgressLbl = lblProgress
  End Sub

  Public Sub LoadConfigFile(ByVal fc_Path As String)
    _Config = GpsPos2Rides.ReadConfig(fc_Path)
    Log(String.Format("{0}: config loaded (Geocoding={1}).", fc_Path, _Config.Geocoding))
  End Sub

  Public Sub LoadSourceFile(ByVal fc_Path As String)
    _Positions = GpsPos2Rides.ReadSource(fc_Path)
    Log(String.Format("{0}: {1} positions loaded.", fc_Path, _Positions.Count))
  End Sub

  Public Sub SaveResultFile(ByVal fc_Path As String)
    If _Config Is Nothing Then Throw New InvalidOperationException("No config file is loaded.")
    If _Positions Is Nothing Then Throw New InvalidOperationException("No source file is loaded.")
    Dim lo_Rides As List(Of GpsPos2Rides.Ride) = GpsPos2Rides.MakeRides(_Config, _Positions, ProgressPgb, ProgressLbl)
    GpsPos2Rides.WriteResult(fc_Path, lo_Rides)
    Log(String.Format("{0}: {1} rides saved.", fc_Path, lo_Rides.Count))
  End Sub

  Private Sub Log(ByVal fc_Text As String)
    txtLog.AppendText(fc_Text & vbCrLf)
  End Sub

  Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
    If ExceptionToHandle IsNot Nothing Then Log(Tools.ExceptionToText(ExceptionToHandle))
  End Sub

  ''' <summary>
  ''' Runs a button's work once its file dialog is confirmed; an exception goes into the log and the
  ''' window stays open.
  ''' </summary>
  Private Sub RunWithDialog(ByVal fo_Dialog As FileDialog, ByVal fo_Work As Action(Of String))
    If fo_Dialog.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then Exit Sub
    Try
      Me.Cursor = Cursors.WaitCursor
      fo_Work(fo_Dialog.FileName)
    Catch ex As Exception
      Log(Tools.ExceptionToText(ex))
    Finally
      Me.Cursor = Cursors.Default
    End Try
  End Sub

  Private Sub btnLoadConfig_Click(sender As Object, e As EventArgs) Handles btnLoadConfig.Click
    RunWithDialog(New OpenFileDialog, AddressOf LoadConfigFile)
  End Sub

  Private Sub btnLoadSource_Click(sender As Object, e As EventArgs) Handles btnLoadSource.Click
    RunWithDialog(New OpenFileDialog, AddressOf LoadSourceFile)
  End Sub

  Private Sub btnSaveResult_Click(sender As Object, e As EventArgs) Handles btnSaveResult.Click
    RunWithDialog(New SaveFileDialog, AddressOf SaveResultFile)
  End Sub
End Class
