Imports System.Reflection

''' <summary>
''' Drives the main form's folder dialog and calendar as a user would. Seleziona sets a starting
''' path and clicks the button, and ConRisposte passes the dialog it opens to a callback, which
''' answers it. The text box is then read back on the windows thread. The calendar test clicks a day
''' and checks that it reaches both file layouts.
''' </summary>
Public Class SceltaTests
    ''' <summary>Clicks "Seleziona Percorso" and answers the folder dialog with rispondi.</summary>
    Private Shared Function Seleziona(partenza As String, rispondi As Action(Of Form)) As String
        Dim testo As String = Nothing
        ConRisposte(Sub()
                        Maschera().f24directory.Text = partenza
                        Maschera().Seleziona_Button.PerformClick()
                    End Sub, rispondi)
        ' The read runs only after ConRisposte has returned, so the dialog's answer is already in
        ' the box.
        SuUi(Sub() testo = Maschera().f24directory.Text)
        Return testo
    End Function

    <Fact>
    Public Sub Seleziona_Percorso_mette_nella_casella_la_cartella_scelta_e_Annulla_la_lascia()
        Dim scelta = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Documenti")
        Directory.CreateDirectory(scelta)
        Dim testo = Seleziona("/tmp", Sub(f)
                                          Dim albero = f.Controls.OfType(Of TreeView)().Single()
                                          albero.Nodes(0).Expand()
                                          ' The root node is expanded first so that its child
                                          ' nodes, including the Documenti folder created above,
                                          ' exist before one is selected.
                                          albero.SelectedNode = albero.Nodes(0).Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = "Documenti")
                                          Pulsante(f, "OK").PerformClick()
                                      End Sub)
        Assert.Equal(scelta, testo)

        testo = Seleziona("/tmp", Sub(f)
                                      Dim albero = f.Controls.OfType(Of TreeView)().Single()
                                      ' A node is selected before Cancel, so the assert shows that
                                      ' a selection without OK leaves the box unchanged.
                                      albero.SelectedNode = albero.Nodes(0)
                                      Pulsante(f, "Cancel").PerformClick()
                                  End Sub)
        Assert.Equal("/tmp", testo)
    End Sub

    <Fact>
    Public Sub Il_giorno_scelto_sul_calendario_va_nei_file_generati()
        ' The day is in the current month but differs from today: the 20th, or the 21st when today
        ' is the 20th.
        Dim giorno = New Date(Today.Year, Today.Month, If(Today.Day = 20, 21, 20))
        Try
            SuUi(Sub()
                     ' A click on the day: the calendar's own mouse handling, as a user's click gives it.
                     Dim cal = Maschera().MonthCalendar1
                     ' Every point of the calendar is tested until HitTest finds the date cell for
                     ' that day.
                     Dim punto = (From x In Enumerable.Range(0, cal.Width) From y In Enumerable.Range(0, cal.Height)
                                  Let h = cal.HitTest(x, y)
                                  Where h.HitArea = MonthCalendar.HitArea.Date AndAlso h.Time.Date = giorno
                                  Select New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)).First()
                     ' OnMouseDown and OnMouseUp are protected, so reflection calls them with the
                     ' point that was found.
                     GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(cal, {punto})
                     GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(cal, {punto})
                     Assert.StartsWith(giorno.ToString("dd/MM/yyyy"), Maschera().f24datapagamento.Text)
                 End Sub)
            Condominio("DT1", "80012345678", IBAN)
            Stampa(9301, New Object() {"DT1", "1040", 10D})
            Dim cbi = File.ReadAllText(Directory.GetFiles(Genera(9301, True)).Single())
            ' The third line of the CBI file, the 20 record, holds the payment date at offset 72.
            Assert.Equal(giorno.ToString("yyyyMMdd"), cbi.Split(CChar(vbLf))(2).Substring(72, 8))
            Dim ade = File.ReadAllText(Directory.GetFiles(Genera(9301, False)).Single())
            ' The second record starts at 1900 and the third at 3800.
            Assert.Equal(giorno.ToString("ddMMyyyy"), ade.Substring(1900 + 167, 8))
            Assert.Equal(giorno.ToString("dd-MM-yyyy"), ade.Substring(3800 + 82, 10))
        Finally
            ' Today's date is restored so that later tests generate with it.
            SuUi(Sub() Maschera().f24datapagamento.Text = Now.ToString("dd/MM/yyyy"))
        End Try
    End Sub
End Class
