Imports System.Diagnostics

''' <summary>
''' Starts the built program under mono as a separate process with the argument 7 and a new empty
''' HOME, checks that it creates Documenti/F24 under that home, and checks that it is still running
''' a second later; the Finally kills the process if it has not exited.
''' </summary>
Public Class AvvioTests
    <Fact>
    Public Sub Avviato_con_un_id_apre_la_maschera_e_crea_la_cartella_dei_file()
        Dim home = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(home)
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppContext.BaseDirectory, "F24.exe") & """ 7") With {.UseShellExecute = False}
        psi.EnvironmentVariables("HOME") = home
        Dim cartella = Path.Combine(home, "Documenti", "F24")
        Using p = Process.Start(psi)
            Try
                Dim limite = Now.AddSeconds(60)
                ' The wait stops when the folder appears, when the process exits or after sixty
                ' seconds, so a crash or a hang fails the assert below.
                While Not Directory.Exists(cartella) AndAlso Not p.HasExited AndAlso Now < limite
                    Threading.Thread.Sleep(200)
                End While
                Assert.True(Directory.Exists(cartella))
                Threading.Thread.Sleep(1000)
                Assert.False(p.HasExited)
            Finally
                If Not p.HasExited Then p.Kill()
            End Try
        End Using
    End Sub
End Class
