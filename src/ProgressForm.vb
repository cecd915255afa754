''' <summary>
''' Small window that uses the command-line parameters CONFIG, SOURCE, RESULT and MSG to choose
''' between a batch conversion and the interactive main window. The constructor reads the
''' parameters. Once the form is shown, it creates a MainForm and loads whichever config and source
''' files were given. Only when all three paths are present does it save the result, with this
''' form's progress bar and label wired in; otherwise it hides itself and shows MainForm modally. A
''' failure turns the form red and can open MainForm with the exception, and closing the form ends
''' the process.
''' </summary>
Public Class ProgressForm
    Dim Config As Boolean
    Dim ConfigFilePath As String
    Dim Source As Boolean
    Dim SourceFilePath As String
    Dim Result As Boolean
    Dim ResultFilePath As String
    Dim MF As MainForm

    Public Sub New()
        ' Toto volání je vyžadováno návrhářem.
        InitializeComponent()

        ' Přidejte jakýkoli kód inicializace za InitializeComponent().
        Me.Text = "GpsPositions2Rides v1.501 (2015-11-03)"
        Config = MCmdLine.CmdLineParam("CONFIG", ConfigFilePath)
        Source = MCmdLine.CmdLineParam("SOURCE", SourceFilePath)
        Result = MCmdLine.CmdLineParam("RESULT", ResultFilePath)

        Try
            Dim MessageText As String = ""
            MCmdLine.CmdLineParam("MSG", MessageText)
            ' One surrounding double quote is stripped from each end; any failure while reading
            ' the parameter leaves the label empty.
            If MessageText.StartsWith("""") Then MessageText = MessageText.Substring(1)
            If MessageText.EndsWith("""") Then MessageText = MessageText.Substring(0, MessageText.Length - 1)
            lblFile.Text = MessageText
        Catch
            lblFile.Text = ""
        End Try
    End Sub

    Private Sub ProgressForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The form is painted before the long conversion, which runs on this thread and blocks
        ' painting until it ends.
        Me.Refresh()
        MF = New MainForm
        Try
            If Config Then MF.LoadConfigFile(ConfigFilePath)
            If Source Then MF.LoadSourceFile(SourceFilePath)
            If Config AndAlso Source AndAlso Result Then
                Try
                    GpsPos2Rides.CacheSizeDetails = False
                    Me.Cursor = Cursors.WaitCursor
                    MF.ProgressPgb = pgbProgress
                    MF.ProgressLbl = lblProgress
                    MF.SaveResultFile(ResultFilePath)
                    lblPhase.Text = "Successfully completed."
                    Me.BackColor = Color.LightGreen
                    Me.Refresh()
                    ' About 25 × 10 ms of sleeping while processing messages lets the green
                    ' success state show before the form closes.
                    Dim ln_Loop As Integer = 1
                    Do While ln_Loop <= 25
                        System.Threading.Thread.Sleep(10)
                        My.Application.DoEvents()
                        ln_Loop += 1
                    Loop
                Finally
                    ' This restores the cursor even when SaveResultFile throws; the exception
                    ' still reaches the outer Catch.
                    Me.Cursor = Cursors.Default
                End Try
            Else
                Me.Hide()
                MF.ShowDialog()
            End If
        Catch ex As Exception
            Me.BackColor = Color.Red
            Me.Refresh()
            Dim ls_Text As String = "Data conversion failed." & vbCrLf & _
                                    "Do you want to view log?"
            If MessageBox.Show(ls_Text, Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Error, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                Me.Hide()
                MF.ExceptionToHandle = ex
                MF.ShowDialog()
            End If
        End Try
        Me.Close()
    End Sub


    Private Sub LinkLabel4_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel4.LinkClicked
        Tools.OpenWebSite("http://www.openstreetmap.org/")
    End Sub
    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        Tools.OpenWebSite("http://creativecommons.org/licenses/by-sa/2.0/")
    End Sub

    Private Sub lblProgress_TextChanged(sender As Object, e As EventArgs) Handles lblProgress.TextChanged
        ' Setting Text raises this event again, but the new text starts with a bracket, so the
        ' second pass changes nothing.
        If Not lblProgress.Text.StartsWith("[") Then lblProgress.Text = "[" & lblProgress.Text & "]"
    End Sub

    Private Sub ProgressForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Exit code 1 is returned on every path, since each one ends in Me.Close.
            Environment.Exit(1)
        Catch
        End Try
    End Sub
End Class
