''' <summary>
''' Shows a progress bar. When UseTimer stays True, each 10 ms tick moves the bar one point toward
''' CurIteration/TotalIterations and closes the form once the two are equal; callers that set
''' UseTimer to False move ProgressBar1 themselves.
''' </summary>
Public Class frmProgress
    Public TotalIterations As Integer
    Public CurIteration As Integer
    Public UseTimer As Boolean = True
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The bar is held at 99 until the work is done; it then fills and the form closes.
        If ProgressBar1.Value + 1 > 99 And CurIteration <> TotalIterations Then
            ProgressBar1.Value = 99
            My.Application.DoEvents()
        Else
            ' For example, with 30 of 60 done the bar stops at 50 until CurIteration grows.
            If CurIteration / TotalIterations < (ProgressBar1.Value + 1) / 100 Then
                ' Do Nothing
            Else
                ProgressBar1.Value = ProgressBar1.Value + 1
            End If
            My.Application.DoEvents()
            If CurIteration = TotalIterations Then
                Close()
            End If
        End If
    End Sub

    Private Sub frmProgress_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Load reads UseTimer, so callers must set it before calling Show, as Form1 does.
        If UseTimer Then
            Timer1.Interval = 10 ' milisaniye
            Timer1.Enabled = True
            My.Application.DoEvents()
        Else
            Timer1.Enabled = False
        End If
    End Sub
End Class
