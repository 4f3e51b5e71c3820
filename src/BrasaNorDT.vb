Public Class BrasaNorDT

    ' At start the databases in SHDATI are made or completed from the definition file beside the
    ' program; an export file named on the command line is pushed to TaltaVio.
    Private Sub BrasaNorDT_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        CreazioneDatabase1(Application.StartupPath & "\BrasaNor")
        If My.Application.CommandLineArgs.Count > 0 Then ModifyInventory(My.Application.CommandLineArgs(0))
    End Sub

End Class
