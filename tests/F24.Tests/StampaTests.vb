Imports System.Drawing
Imports System.Drawing.Printing

''' <summary>
''' Checks the printed summary: the windows that Stampa distinta opens, the line and page counters
''' kept on the form, the three-column layout of each tributo on the page image, the warning shown
''' before any generation, and the page break after 88 lines. Anteprima renders the pages as bitmaps
''' through a preview controller.
''' </summary>
Public Class StampaTests
    ''' <summary>Clicks "Stampa distinta": OK on the print dialog, the preview closed; returns the windows seen.</summary>
    Private Shared Function StampaDistinta(messaggi As List(Of String)) As List(Of String)
        Dim finestre As New List(Of String)
        messaggi.AddRange(ConRisposte(Sub() Maschera().Stampa_Button.PerformClick(),
                                      Sub(f)
                                          finestre.Add(f.GetType().Name)
                                          ' The print dialog is answered with OK, and any other
                                          ' window, such as the preview, is closed.
                                          If f.GetType().Name = "DialogForm" Then
                                              Pulsante(f, "OK").PerformClick()
                                          Else
                                              f.Close()
                                          End If
                                      End Sub))
        Return finestre
    End Function

    ''' <summary>Prints the summary through a preview controller and returns its pages as images.</summary>
    Private Shared Function Anteprima() As Bitmap()
        Dim doc = Maschera().PrintDocument1
        Dim prima = doc.PrintController
        Dim controllo As New PreviewPrintController
        Try
            doc.PrintController = controllo
            doc.Print()
        Finally
            ' The earlier controller is put back even if printing fails, so later prints are
            ' unaffected.
            doc.PrintController = prima
        End Try
        ' Each page image is copied into a new Bitmap.
        Return controllo.GetPreviewPageInfo().Select(Function(p) New Bitmap(p.Image)).ToArray()
    End Function

    <Fact>
    Public Sub Stampa_distinta_stampa_tutte_le_righe_generate()
        Dim pdf = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        ' The files already in PDF are counted so that the wait below can detect the new one from
        ' this print.
        Dim primi = If(Directory.Exists(pdf), Directory.GetFiles(pdf).Length, 0)
        Condominio("ST1", "80012345678", IBAN)
        Stampa(9401, New Object() {"ST1", "1040", 10D})
        Genera(9401, True)
        Dim messaggi As New List(Of String)
        Assert.Equal({"DialogForm", "PrintPreviewDialog"}, StampaDistinta(messaggi))
        Assert.Empty(messaggi)
        SuUi(Sub()
                 ' One condominium with one tributo produces 22 summary lines on a single page.
                 Assert.Equal(22, Global.F24.n_righe.Count)
                 Assert.Equal(22, Maschera().g_righe_stampate)
                 Assert.Equal(1, Maschera().g_pagine)
             End Sub)
        Dim limite = Now.AddSeconds(30)
        ' The loop polls every half second, for at most 30 seconds, until PDF holds more files
        ' than before.
        While Not (Directory.Exists(pdf) AndAlso Directory.GetFiles(pdf).Length > primi) AndAlso Now < limite
            Threading.Thread.Sleep(500)
        End While
        Assert.True(Directory.GetFiles(pdf).Length > primi)
    End Sub

    <Fact>
    Public Sub Ogni_tributo_ha_nome_codice_e_importo_in_tre_colonne_sulla_sua_riga()
        Condominio("ST1", "80012345678", IBAN)
        Stampa(9403, New Object() {"ST1", "1040", 10D, "1040", 10D, "1040", 10D, "1040", 10D, "1040", 10D, "1040", 10D})
        Genera(9403, True)
        SuUi(Sub()
                 Dim b = Anteprima()(0)
                 ' A pixel counts as ink when its brightness is below 0.5.
                 Dim tinta = (From y In Enumerable.Range(0, b.Height) Select (From x In Enumerable.Range(0, b.Width) Select b.GetPixel(x, y).GetBrightness() < 0.5).ToArray()).ToArray()
                 ' For each line of text, the blocks of ink that gaps wider than a space part.
                 Dim blocchi As New List(Of Integer)
                 Dim riga = 0
                 While riga < b.Height
                     Dim colonne(b.Width - 1) As Boolean
                     ' Consecutive rows with ink are merged into one text line, and a blank row
                     ' ends it.
                     While riga < b.Height AndAlso tinta(riga).Contains(True)
                         For x = 0 To b.Width - 1
                             colonne(x) = colonne(x) Or tinta(riga)(x)
                         Next
                         riga += 1
                     End While
                     ' Runs of 15 blank columns split the merged line into blocks, and the blocks
                     ' that contain ink are counted.
                     If colonne.Contains(True) Then blocchi.Add(String.Concat(colonne.Select(Function(c) If(c, "#", " "))).Split({Space(15)}, StringSplitOptions.RemoveEmptyEntries).Count(Function(t) t.Trim() <> ""))
                     riga += 1
                 End While
                 ' Six tributo lines, each with name, code and amount, give six lines of exactly
                 ' three blocks.
                 Assert.Equal(6, blocchi.Where(Function(n) n = 3).Count())
             End Sub)
    End Sub

    <Fact>
    Public Sub Stampa_distinta_prima_di_generare_avvisa_e_non_apre_la_stampa()
        ' Clearing n_righe makes the form behave as if no generation has run.
        SuUi(Sub() Global.F24.n_righe = Nothing)
        Dim messaggi As New List(Of String)
        ' No window opens; only the message box appears.
        Assert.Empty(StampaDistinta(messaggi))
        Assert.Equal({"Bisogna prima generare i files .."}, messaggi)
    End Sub

    <Fact>
    Public Sub Oltre_88_righe_la_seconda_pagina_riparte_dall_intestazione_e_ogni_stampa_dalla_prima_riga()
        Condominio("ST1", "80012345678", IBAN)
        Stampa(9402, New Object() {"ST1", "1040", 10D}, New Object() {"ST1", "1040", 11D}, New Object() {"ST1", "1040", 12D}, New Object() {"ST1", "1040", 13D}, New Object() {"ST1", "1040", 14D})
        Genera(9402, True)
        SuUi(Sub()
                 ' Five rows give 102 lines, more than 88, so the summary needs a second page.
                 Assert.Equal(102, Global.F24.n_righe.Count)
                 ' Printing twice shows that the counters restart with each print instead of
                 ' adding up.
                 For volta = 1 To 2
                     Dim pagine = Anteprima()
                     Assert.Equal(102, Maschera().g_righe_stampate)
                     Assert.Equal(2, Maschera().g_pagine)
                     Assert.Equal(2, pagine.Length)
                     ' The header's two lines, left of the page number, at the top margin (100 dpi): the same on both pages.
                     Dim intestazione = Function(b As Bitmap) String.Concat(From y In Enumerable.Range(100, 50) From x In Enumerable.Range(100, 550) Select If(b.GetPixel(x, y).GetBrightness() < 0.5, "#", "."))
                     Assert.Contains("#", intestazione(pagine(0)))
                     Assert.Equal(intestazione(pagine(0)), intestazione(pagine(1)))
                 Next
             End Sub)
    End Sub
End Class
