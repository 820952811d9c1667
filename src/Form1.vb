''' <summary>
''' The game's window. Once it is shown, it sets everything up in the order the setup routines
''' need and then runs the game loop, which never returns.
''' </summary>
Public Class Form1

    Private Sub Form1_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        SetStart()
        SetScreen(1024, 768, Me.Handle)
        SetChrs()
        SetDevice()
        SetKeyboard()
        SetMouse()
        SetJoysticks()

        ' The first run has no dati/opzioni.dat yet; the defaults stand.
        Try
            LoadOptions()
        Catch ex As IO.IOException
        End Try

        StartGame()
    End Sub

    Private Sub CPUShoot_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles CPUShoot.DoWork
        TiroCPU()
    End Sub

    Private Sub CPUShoot_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles CPUShoot.RunWorkerCompleted
        IsCpuThinking = False
    End Sub

End Class
