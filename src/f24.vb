' A Windows form that collects an output folder and a payment date, turns the date into three text
' formats and then calls genera_f24_files. It also prints the n_righe rows as a paged listing. The
' print button needs n_righe to exist, so files must be generated before printing. BeginPrint
' resets two counters, g_righe_stampate and g_pagine, and each PrintPage call reads and advances
' them. That shared state is how each page knows which row to start from.
Imports System.Drawing.Printing
Imports System.IO

Public Class F24

    ''' <summary>
    ''' Index of the last row drawn. It persists between PrintPage calls so the next page resumes at
    ''' g_righe_stampate + 1.
    ''' </summary>
    Public g_righe_stampate As Int32 ' numero di righe generate 
    ''' <summary>
    ''' Page counter, incremented at the start of each PrintPage and shown in the header as "Pag.
    ''' n".
    ''' </summary>
    Public g_pagine As Int32 ' numero pagine stampate   


    Private WithEvents f24_printdocument As Printing.PrintDocument ' gestore di stampa del documento 


    Private Sub Seleziona_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Seleziona_Button.Click
        Dim DirScelta As New FolderBrowserDialog
        ' Concessione del permesso per la creazione di cartelle
        DirScelta.ShowNewFolderButton = True
        ' Impostazione della cartella principale
        DirScelta.RootFolder = Environment.SpecialFolder.UserProfile
        ' Impostazione della cartella selezionata per prima
        If Me.f24directory.Text <> "" Then
            ' Opens the dialog on the folder already shown, so the user starts from the current
            ' choice.
            DirScelta.SelectedPath = f24directory.Text
        End If


        ' Visualizzazione della finestra di dialogo e controllo
        ' che sia stata premuta il pulsante contrassegnato com OK
        If DirScelta.ShowDialog() = DialogResult.OK Then
            ' Visualizzazione della Directory selezionata
            f24directory.Text = DirScelta.SelectedPath

        End If


    End Sub

    Private Sub F24StatusLabel1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles F24StatusLabel1.Click

    End Sub


    Private Sub F24_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate

    End Sub

    Private Sub F24_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed

    End Sub

    Private Sub F24_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Leave

    End Sub

    Private Sub F24_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Element 0 of GetCommandLineArgs is the executable path, so the counter i, starting at 1,
        ' picks the first user argument when i = 2.
        Dim arguments As String() = Environment.GetCommandLineArgs()
        Dim i As Integer = 1


        For Each arg As String In arguments
            If i = 2 Then
                ' Val yields 0 for a non-numeric argument, so a bad argument shows "Stampa id : 0"
                ' instead of failing.
                n_progressivo = Val(arg)
                F24StatusLabel1.Text = "Stampa id : " & n_progressivo
            End If
            i += 1
        Next

        ' Sets the default output folder under the user profile, overriding whatever the designer
        ' set, then creates it if missing. A creation failure only shows a message, and the path
        ' stays in the text box.
        f24directory.Text = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) + "\Documenti\F24"
        Me.f24datapagamento.Text = Now.ToString("dd/MM/yyyy")
        If Not Directory.Exists(f24directory.Text) Then
            Try
                Directory.CreateDirectory(f24directory.Text)
            Catch
                MsgBox("Si è verificato un errore nella creazione della directory verificare i permessi!")
            End Try
        End If
    End Sub

    Public Sub New()

        ' Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

    End Sub

    Private Sub CBI_radio_btn_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub AgenziaEntrate_radio_btn_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub AgenziaEntrate_radio_btn_Click(sender As System.Object, e As System.EventArgs)
        ' Unchecking the other button keeps the CBI and Agenzia Entrate choices mutually
        ' exclusive. PrintPage reads only CBI_radio_btn.Checked to name the format.
        Me.CBI_radio_btn.Checked = False
    End Sub

    Private Sub CBI_radio_btn_Click(sender As System.Object, e As System.EventArgs)
        Me.AgenziaEntrate_radio_btn.Checked = False
    End Sub

    Private Sub Genera_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Genera_Button.Click
        Dim valore1 As Date
        ' The implicit conversion to Date throws if the text is not a valid date. That stops the
        ' click before any formatting or file generation.
        valore1 = f24datapagamento.Text
        ' The same date is formatted three ways (yyyyMMdd, ddMMyyyy and dd-MM-yyyy) and stored in
        ' separate variables for genera_f24_files to use.
        f24_datapagamento = Format(CDate("#" & f24datapagamento.Text & "#"), "yyyyMMdd")
        f24_ade_datapagamento = Format(CDate("#" & f24datapagamento.Text & "#"), "ddMMyyyy")
        f24_ade_datapagamento10 = Format(CDate("#" & f24datapagamento.Text & "#"), "dd-MM-yyyy")
        genera_f24_files(f24directory.Text)

    End Sub

    Private Sub f24datapagamento_TextChanged(sender As System.Object, e As System.EventArgs) Handles f24datapagamento.TextChanged

    End Sub

    Private Sub MonthCalendar1_DateChanged(sender As System.Object, e As System.Windows.Forms.DateRangeEventArgs) Handles MonthCalendar1.DateChanged

    End Sub

    Private Sub MonthCalendar1_DateSelected(sender As System.Object, e As System.Windows.Forms.DateRangeEventArgs) Handles MonthCalendar1.DateSelected
        ' The calendar writes its selected start date into the text box, which is the only source
        ' Genera_Button_Click reads.
        f24datapagamento.Text = Convert.ToString(MonthCalendar1.SelectionRange.Start)
    End Sub

    ' gestore del pulsante di stampa 
    Private Sub Stampa_Button_Click(sender As System.Object, e As System.EventArgs) Handles Stampa_Button.Click

        PrintDialog1.Document = PrintDocument1 ' imposta il documento relativo alla finestra di dialogo 

        ' n_righe stays Nothing until rows exist, so printing is refused until files have been
        ' generated.
        If IsNothing(n_righe) = True Then
            MsgBox("Bisogna prima generare i files ..")
            Return
        End If

        ' Controllo se lancio il gestore standard di windows 
        If PrintDialog1.ShowDialog() = DialogResult.OK Then
            PrintDocument1.PrinterSettings = PrintDialog1.PrinterSettings

            PrintDocument1.PrinterSettings.PrinterName = PrintDialog1.PrinterSettings.PrinterName

            ' Pages are rendered through the preview dialog, not printed directly from this
            ' handler.
            PrintPreviewDialog1.ShowDialog()

        End If

    End Sub


    ' codice che gestisce la stampa 
    Private Sub PrintDocument1_BeginPrint(sender As Object, e As System.Drawing.Printing.PrintEventArgs) Handles PrintDocument1.BeginPrint
        ' Both counters are reset at the start of each print job, so a second preview or print
        ' starts again from row 1 and page 1.
        g_righe_stampate = 0
        g_pagine = 0
    End Sub

    ''' <summary>
    ''' Draws 88 rows per page, starting after g_righe_stampate. The header goes before row 1, 89,
    ''' 177 and so on. Each row's own index mod 22 decides where the next row goes, so the positions
    ''' repeat every 22 rows, four times per page.
    ''' </summary>
    Private Sub PrintDocument1_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage

        Dim LunOffset As Int32
        Dim LunColonna As Int32
        Dim LunTotale As Int32
        Dim yPos As Int32
        Dim xOffest As Int32
        Dim RectPrint As System.Drawing.RectangleF

        Dim MyRiga As righeinfo
        Dim MyFont3 As System.Drawing.Font
        Dim FineFoglio As Boolean
        Dim RigaStart As Int32
        Dim RigaStampata As Boolean

        yPos = e.MarginBounds.Top
        xOffest = e.MarginBounds.Left
        ' n_righe is read from index 1 up to Count, so row numbers here are 1-based.
        RigaStart = g_righe_stampate + 1
        FineFoglio = False
        g_pagine = g_pagine + 1
        ' ciclo esterno di stampa 

        Dim formato As String
        ' RigaStampata stops the page-break test from firing on a page's first pass, when
        ' g_righe_stampate is still the multiple of 88 that ended the previous page.
        RigaStampata = False

        While RigaStart <= n_righe.Count And Not FineFoglio

            ' Example: after rows 1 to 88 have been drawn, g_righe_stampate = 88 with RigaStampata
            ' true. The page ends and HasMorePages asks for another. The next call starts at row
            ' 89, skips this test once, and 89 mod 88 = 1 draws the header.
            If g_righe_stampate Mod 88 = 0 And g_righe_stampate > 0 And RigaStampata Then
                e.HasMorePages = True
                FineFoglio = True ' il foglio e' terminato 
                RigaStampata = False
            Else
                RigaStampata = True

                If RigaStart Mod 88 = 1 Then ' se e' la prima riga stampo intestazione 
                    ' Header block: a fixed title line in 8 pt bold italic Arial, with the page
                    ' number 600 units to the right on the same baseline.
                    RectPrint = New System.Drawing.RectangleF(xOffest, yPos, e.MarginBounds.Width, e.MarginBounds.Bottom - yPos)
                    ' seleziona il font da stampare 
                    MyRiga.font_s = New System.Drawing.Font("Arial", 8, FontStyle.Regular)
                    MyRiga.text = "E2000 by Example srl - 000 0000000 - Città (XX)"
                    Using MyFont = New System.Drawing.Font(MyRiga.font_s, FontStyle.Bold Or FontStyle.Italic)
                        ' LunOffset is taken from the height of "M" and serves as the line step.
                        ' Two steps leave a blank line below each header line.
                        LunOffset = e.Graphics.MeasureString("M", MyFont).Height
                        ' stampa del testo 
                        e.Graphics.DrawString(MyRiga.text, MyFont, System.Drawing.Brushes.Black, RectPrint)
                        MyRiga.text = "Pag. " & g_pagine
                        RectPrint = New System.Drawing.RectangleF(xOffest + 600, yPos, e.MarginBounds.Width, e.MarginBounds.Bottom - yPos)
                        e.Graphics.DrawString(MyRiga.text, MyFont, System.Drawing.Brushes.Black, RectPrint)
                    End Using
                    ' The plain 8 pt font was only a base for the bold italic one, so it is
                    ' disposed once that is done.
                    MyRiga.font_s.Dispose()

                    'FOrmato 
                    If CBI_radio_btn.Checked Then
                        formato = "CBI"
                    Else
                        formato = "Ag. delle entrate"
                    End If



                    MyRiga.font_s = New System.Drawing.Font("Arial", 10, FontStyle.Regular)


                    ' The second header line states today's date, the chosen format and the
                    ' payment date as typed in the text box.
                    MyRiga.text = "Emissione File F24 del " & Format(Today, "dd/MM/yyyy") & _
                        " Formato " & formato & " Data Pagamento: " & f24datapagamento.Text
                    yPos = yPos + LunOffset + LunOffset
                    RectPrint = New System.Drawing.RectangleF(xOffest, yPos, e.MarginBounds.Width, e.MarginBounds.Bottom - yPos)

                    Using MyFont2 = New System.Drawing.Font(MyRiga.font_s, FontStyle.Bold Or FontStyle.Italic)
                        LunOffset = e.Graphics.MeasureString("M", MyFont2).Height
                        e.Graphics.DrawString(MyRiga.text, MyFont2, System.Drawing.Brushes.Black, RectPrint)
                    End Using
                    MyRiga.font_s.Dispose()
                    yPos = yPos + LunOffset + LunOffset
                    RectPrint = New System.Drawing.RectangleF(xOffest, yPos, e.MarginBounds.Width, e.MarginBounds.Bottom - yPos)
                    ' seleziona il font da stampare 
                    MyRiga = n_righe(RigaStart) ' recupera la riga corrente 
                    MyFont3 = New System.Drawing.Font(MyRiga.font_s, FontStyle.Bold Or FontStyle.Italic)

                    Using MyFont3
                        LunOffset = e.Graphics.MeasureString("M", MyFont3).Height
                        ' LunColonna is the width of a 13-letter sample. LunTotale adds a 5-letter
                        ' sample, so the second column starts at left + LunColonna and the third
                        ' at left + LunColonna + LunTotale. Both are measured in the current row's
                        ' font.
                        LunColonna = e.Graphics.MeasureString("ABCDEFGHJKLMN", MyFont3).Width
                        LunTotale = LunColonna + CInt(e.Graphics.MeasureString("ABCDE", MyFont3).Width)
                        e.Graphics.DrawString(MyRiga.text, MyFont3, System.Drawing.Brushes.Black, RectPrint)


                    End Using

                Else
                    ' Any other row is drawn at the xOffest/yPos left by the previous row's
                    ' positioning step.
                    RectPrint = New System.Drawing.RectangleF(xOffest, yPos, e.MarginBounds.Width, e.MarginBounds.Bottom - yPos)
                    ' seleziona il font da stampare 
                    MyRiga = n_righe(RigaStart) ' recupera la riga corrente 


                    MyFont3 = New System.Drawing.Font(MyRiga.font_s, FontStyle.Bold Or FontStyle.Italic)

                    Using MyFont3
                        LunOffset = e.Graphics.MeasureString("M", MyFont3).Height
                        LunColonna = e.Graphics.MeasureString("ABCDEFGHJKLMN", MyFont3).Width
                        LunTotale = LunColonna + CInt(e.Graphics.MeasureString("ABCDE", MyFont3).Width)
                        e.Graphics.DrawString(MyRiga.text, MyFont3, System.Drawing.Brushes.Black, RectPrint)


                    End Using



                End If
                ' scrive le varie righe dei file 
                Select Case RigaStart Mod 22
                    Case 0
                        xOffest = e.MarginBounds.Left
                        yPos += LunOffset + LunOffset
                    Case 1
                        xOffest = e.MarginBounds.Left
                        yPos += LunOffset + LunOffset
                    Case 2, 5, 8, 11, 14, 17
                        xOffest = e.MarginBounds.Left + LunColonna
                    Case 20
                        xOffest = e.MarginBounds.Left + LunColonna + LunTotale

                    Case 21
                        xOffest = e.MarginBounds.Left
                        yPos += LunOffset


                    Case 3, 6, 9, 12, 15, 18
                        xOffest = e.MarginBounds.Left + LunColonna + LunTotale

                    Case 4, 7, 10, 13, 16
                        xOffest = e.MarginBounds.Left
                        yPos += LunOffset

                    ' Row 19 closes the last triplet and adds a blank line before the pair formed
                    ' by rows 20 and 21.
                    Case 19
                        xOffest = e.MarginBounds.Left
                        yPos += LunOffset + LunOffset

                End Select


                ' Recorded before incrementing, so after a page ends g_righe_stampate is the last
                ' row actually drawn.
                g_righe_stampate = RigaStart
                RigaStart = RigaStart + 1 ' incrementa la riga 
            End If
        End While

    End Sub

    Private Sub GroupBox3_Enter(sender As System.Object, e As System.EventArgs) Handles GroupBox3.Enter

    End Sub
End Class
