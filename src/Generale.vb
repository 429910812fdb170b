' Builds F24 payment files, one text file per condominium, from the withholding rows of one print
' batch in st_ElRitF24, in either the CBI or the ADE layout chosen by F24.CBI_radio_btn.
' genera_f24_files drives the run: it loads the layout's record templates, walks the batch rows
' grouped by Azienda, looks up condominium, administrator and mav bank data, and appends one
' rendered record per template. crea_record splits each template line into a byte range plus
' either literal text or an @placeholder. sostituisci_variabile fills each placeholder from module
' fields and from the current rows of the open readers, so that state must be set before a record
' is rendered. All state lives in public module fields shared by these routines and the form, and
' n_righe collects a printable summary of what was written.
Imports System.Data.Odbc
Module Generale
    'Struttura per la stampa su file:
    Public Structure righeinfo
        ''' <summary>
        ''' One printable line of the summary kept in n_righe: the font to draw it with and its
        ''' text. genera_f24_files adds lines per condominium, per tax slot, per total and per
        ''' written file path.
        ''' </summary>
        Public font_s As System.Drawing.Font
        Public text As String
        Public Sub New(ByVal fonts As System.Drawing.Font, ByVal txt As String)
            font_s = fonts
            text = txt
        End Sub
    End Structure

    ''' <summary>
    ''' Print batch number whose rows are exported; it is concatenated into both SELECT statements
    ''' as a number, so only rows with that numerostampa are read.
    ''' </summary>
    Public n_progressivo As Long

    ''' <summary>
    ''' Raw CBI template texts, one per record type, rendered by crea_record. The header and trailer
    ''' are rendered once per condominium, records 2, 3, 5, 6 and 7 once per row, and record 4 once
    ''' per filled tax slot.
    ''' </summary>
    Public f24cbitesta As String
    Public f24cbirecord2 As String
    Public f24cbirecord3 As String
    Public f24cbirecord4 As String
    Public f24cbirecord5 As String
    Public f24cbirecord6 As String
    Public f24cbirecord7 As String
    Public f24cbicoda As String

    Public f24_file As String
    Public F24filename As String

    Public f24_cin As String
    Public f24_cab As String
    Public f24_abi As String
    Public f24_contocorrente As String

    Public f24_progressivo As Integer
    Public f24_datapagamento As String
    Public f24_ade_datapagamento As String
    Public f24_ade_datapagamento10 As String
    Public f24_codice_tributo As String
    Public f24_prog_tributo As Integer
    Public f24_riferimenti_tributo As String
    Public f24_importo_tributo As String
    ''' <summary>
    ''' f24_totale is the current row's sum in euros and f24_totale_flusso the condominium's sum.
    ''' The total placeholders multiply them by 100 and print 15 digits.
    ''' </summary>
    Public f24_totale As Double
    Public f24_totale_flusso As Double
    Public f24_totaledebitoerario As String
    Public f24_n_records As Integer
    Public f24_codicefiscale As String

    ''' <summary>
    ''' Raw ADE templates: A is rendered once as the file header, M and V once per row, and Z once
    ''' as the trailer.
    ''' </summary>
    Public f24ade_A As String
    Public f24ade_M As String
    Public f24ade_V As String
    Public f24ade_Z As String
    Public f24ade_codicetributo1 As String
    Public f24ade_rat_reg_provincia1 As String
    Public f24ade_anno_rif1 As String
    Public f24ade_imp_deb1 As String
    Public f24ade_codicetributo2 As String
    Public f24ade_rat_reg_provincia2 As String
    Public f24ade_anno_rif2 As String
    Public f24ade_imp_deb2 As String
    Public f24ade_codicetributo3 As String
    Public f24ade_rat_reg_provincia3 As String
    Public f24ade_anno_rif3 As String
    Public f24ade_imp_deb3 As String
    Public f24ade_codicetributo4 As String
    Public f24ade_rat_reg_provincia4 As String
    Public f24ade_anno_rif4 As String
    Public f24ade_imp_deb4 As String
    Public f24ade_codicetributo5 As String
    Public f24ade_rat_reg_provincia5 As String
    Public f24ade_anno_rif5 As String
    Public f24ade_imp_deb5 As String
    Public f24ade_codicetributo6 As String
    Public f24ade_rat_reg_provincia6 As String
    Public f24ade_anno_rif6 As String
    Public f24ade_imp_deb6 As String

    ''' <summary>
    ''' One connection is shared by every command, and each table has its own command, adapter and
    ''' reader. The condominio, amministratore and mav readers stay open on their current row for a
    ''' whole condominium, because sostituisci_variabile reads their columns while records are
    ''' rendered.
    ''' </summary>
    Public dbConnection As New OdbcConnection
    Public st_ElRitF24_odbcommand As New OdbcCommand
    Public st_ElRitF24_adapter As New OdbcDataAdapter
    Public st_ElRitF24_reader As OdbcDataReader
    Public condominio_reader As OdbcDataReader
    Public condominio_odbcommand As New OdbcCommand
    Public condominio_adapter As New OdbcDataAdapter
    Public amministratore_reader As OdbcDataReader
    Public amministratore_odbcommand As New OdbcCommand
    Public amministratore_adapter As New OdbcDataAdapter
    Public mav_reader As OdbcDataReader
    Public mav_odbcommand As New OdbcCommand
    Public mav_adapter As New OdbcDataAdapter

    ''' <summary>
    ''' Summary lines for printing, recreated at the start of each genera_f24_files run.
    ''' </summary>
    Public n_righe As Collection

    '******** FUNZIONI EVASIONE MODULO f24 ****************************

    Public Function open_db() As Boolean

        ' Opens the shared dbConnection through the ODBC data source named in the connection
        ' string. A failure shows the exception in a message box and returns False instead of
        ' throwing.
        Try
            dbConnection.ConnectionString = "Dsn=E2000;uid=;pwd="
            dbConnection.Open()
            open_db = True
        Catch ex As Exception
            MsgBox("Non è stato possibile aprire il database E2000,verificare la raggiungibiltà o l'integrità del database sulla rete!" & ex.Message & " " & ex.Source & " " & ex.StackTrace)
            open_db = False
        End Try
        Return open_db
    End Function

    ''' <summary>
    ''' Closes the shared connection, after genera_f24_files has closed the readers opened on it at
    ''' its fine label. A failure shows a message box, and the function returns False on both paths.
    ''' </summary>
    Public Function close_db() As Boolean
        Try
            dbConnection.Close()
            close_db = False
        Catch ex As Exception
            MsgBox("Non è stato possibile chiudere il database E2000,verificare la raggiungibiltà o l'integrità del database sulla rete!" & ex.Message & " " & ex.Source & " " & ex.StackTrace)
            close_db = False
            close_db = close_db()
        End Try

    End Function

    ''' <summary>
    ''' Writes one file per condominium into filedirectory for batch n_progressivo. Each new Azienda
    ''' in the ordered rows finishes the previous file with its trailer and writes it, resets the
    ''' counters, loads the next condominium's data and starts a header. Each row then adds its
    ''' payment records and tax slots. A failed lookup jumps to fine, which keeps the files already
    ''' written and drops the one in progress.
    ''' </summary>
    Public Sub genera_f24_files(ByVal filedirectory As String)

        Dim riga_sql As String
        Dim f24_file_directory As String

        Dim font As New System.Drawing.Font("Arial", 10, FontStyle.Regular) 'Definizione font da utilizzare per tratteggiare le informazione stampate su video


        ' The layout choice decides which templates are loaded. The same radio button is read
        ' again throughout the loop, and inside crea_record, to pick the record sequence, the
        ' column layout and the line breaks.
        If F24.CBI_radio_btn.Checked = True Then

            ' Templates are read from the folder of the executable, so a missing file throws here,
            ' before the database is opened.
            f24cbitesta = My.Computer.FileSystem.ReadAllText(Application.StartupPath & "\F24.CBI.TESTA.txt")
            f24cbirecord2 = My.Computer.FileSystem.ReadAllText(Application.StartupPath & "\F24.CBI.RECORD2.txt")

            f24cbirecord3 = My.Computer.FileSystem.ReadAllText(Application.StartupPath & "\F24.CBI.RECORD3.txt")
            f24cbirecord4 = My.Computer.FileSystem.ReadAllText(Application.StartupPath & "\F24.CBI.RECORD4.txt")
            f24cbirecord5 = My.Computer.FileSystem.ReadAllText(Application.StartupPath & "\F24.CBI.RECORD5.txt")
            f24cbirecord6 = My.Computer.FileSystem.ReadAllText(Application.StartupPath & "\F24.CBI.RECORD6.txt")
            f24cbirecord7 = My.Computer.FileSystem.ReadAllText(Application.StartupPath & "\F24.CBI.RECORD7.txt")
            f24cbicoda = My.Computer.FileSystem.ReadAllText(Application.StartupPath & "\F24.CBI.CODA.txt")
        Else
            f24ade_A = My.Computer.FileSystem.ReadAllText(Application.StartupPath & "\F24.ADE.A.txt")
            f24ade_M = My.Computer.FileSystem.ReadAllText(Application.StartupPath & "\F24.ADE.M.txt")
            f24ade_V = My.Computer.FileSystem.ReadAllText(Application.StartupPath & "\F24.ADE.V.txt")
            f24ade_Z = My.Computer.FileSystem.ReadAllText(Application.StartupPath & "\F24.ADE.Z.txt")
        End If

        'Inizializzazione della collection di stampa:
        n_righe = New Collection

        ' The result is not checked here: if opening failed, ExecuteReader on the closed
        ' connection throws inside the Try below and the run goes to fine.
        open_db()  'Apre DB 
        st_ElRitF24_odbcommand.Connection = dbConnection

        ' Counts the batch rows only to size the progress bar.
        st_ElRitF24_odbcommand.CommandText = "select count(*) as quanti from st_ElRitF24 where numerostampa = " & n_progressivo
        st_ElRitF24_adapter.SelectCommand = st_ElRitF24_odbcommand


        Try
            ' If this fails, a message points the user to the on-screen print, and the run goes to
            ' fine with nothing written.
            st_ElRitF24_reader = st_ElRitF24_odbcommand.ExecuteReader
        Catch ex As Exception
            MsgBox("Si è verificato un errore accedendo ai dati dell'F24 (st_ElRitF24) assicurasi di aver effettuato la stampa dell'F24 a video prima di generare il file ! : F24 errore: " & ex.Message)
            GoTo fine

        End Try
        F24.F24ProgressBar1.Step = 1
        ' The progress bar gets one step per row in the loop; with no rows it stays at zero.
        If st_ElRitF24_reader.HasRows = True Then
            F24.F24ProgressBar1.Maximum = st_ElRitF24_reader.Item("quanti")
            F24.F24ProgressBar1.Minimum = 0
        Else
            F24.F24ProgressBar1.Maximum = 0
            F24.F24ProgressBar1.Minimum = 0

        End If
        st_ElRitF24_reader.Close()


        ' Ordering by Azienda keeps each condominium's rows together. The change test in the loop
        ' relies on this to produce exactly one file per condominium.
        st_ElRitF24_odbcommand.CommandText = "select * from st_ElRitF24 where numerostampa = " & n_progressivo & " order by st_ElRitF24.`Azienda` ASC"
        st_ElRitF24_adapter.SelectCommand = st_ElRitF24_odbcommand
        st_ElRitF24_reader = st_ElRitF24_odbcommand.ExecuteReader

        ' n_progressivo1 numbers the condominia in this run for the file name suffix. condominio
        ' holds the Azienda of the file being built and stays empty until the first row.
        Dim n_progressivo1 As Integer = 0
        Dim condominio As String = ""

        f24_progressivo = 0
        f24_n_records = 0

        '******************** LECTURA CONDOMINI *******************************
        While st_ElRitF24_reader.Read

            F24.F24ProgressBar1.PerformStep()

            ' A change of Azienda closes the current file and opens a new one.
            If condominio <> st_ElRitF24_reader.Item("Azienda") Then
                F24.F24StatusLabel1.Text = "In elaborazione condominio : "

                ' Skipped on the first row, when no file is open yet. The trailer is rendered
                ' before the readers are closed and before the counters are reset, because its
                ' placeholders read the finished condominium's reader columns, record count and
                ' flow total.
                If condominio <> "" Then
                    ' Counts the trailer itself, so @numerorecords includes it. For CBI with one
                    ' row and one tax code: the header gives 1, records 2 and 3 make 3, record 4
                    ' makes 4, records 5 to 7 make 7, and the trailer makes 8, printed as 0000008.
                    f24_n_records = f24_n_records + 1
                    If F24.CBI_radio_btn.Checked = True Then
                        f24_file = f24_file & crea_record(f24cbicoda) & Chr(13)
                    Else
                        f24_file = f24_file & crea_record(f24ade_Z)
                    End If
                    mav_reader.Close()
                    condominio_reader.Close()
                    amministratore_reader.Close()
                    ' F24filename still holds the previous condominium's name here; it is
                    ' reassigned only after the new lookups below.
                    f24_file_directory = filedirectory & "\" & F24filename & ".txt"

                    ' Overwrites any file with the same name. ASCII encoding turns characters
                    ' outside ASCII, such as accented letters in names or addresses, into question
                    ' marks.
                    My.Computer.FileSystem.WriteAllText(f24_file_directory, f24_file, False, System.Text.Encoding.ASCII)

                    n_righe.Add(New righeinfo(font, "Directory F24: " & f24_file_directory))


                End If

                ' Per-condominium counters. f24_progressivo feeds @progressivo, f24_totale_flusso
                ' sums the file's payments for its trailer, and f24_n_records starts at 1 to count
                ' the header about to be written.
                f24_progressivo = 1
                f24_totale = 0
                f24_totale_flusso = 0
                f24_n_records = 1

                ' Both lookups leave their readers open on success, and a failure ends the whole
                ' run through fine.
                If leggi_dati_condominio(st_ElRitF24_reader("Azienda")) = False Then
                    GoTo fine
                End If
                F24.F24StatusLabel1.Text = "In elaborazione condominio : " & st_ElRitF24_reader("Azienda") & " - " & condominio_reader("indirizzo")
                n_righe.Add(New righeinfo(font, "Condominio : " & st_ElRitF24_reader("Azienda") & " " & condominio_reader("indirizzo")))

                ' Fills f24_cin, f24_abi, f24_cab and f24_contocorrente, and leaves mav_reader
                ' open for the header's placeholders.
                If leggi_dati_mav(st_ElRitF24_reader("Azienda")) = False Then
                    GoTo fine
                End If

                ' The new file starts empty only now, after the previous one was written above.
                f24_file = ""

                n_progressivo1 = n_progressivo1 + 1
                ' pulisci_sigla replaces characters not allowed in file names. For example, an
                ' Azienda of A/B as the second condominium of the run gives A-B, then today's date
                ' as ddMMyyyy, then 0002.
                F24filename = pulisci_sigla(st_ElRitF24_reader("Azienda")) & Format(Today, "ddMMyyyy") & Format(n_progressivo1, "0000")
                If F24.CBI_radio_btn.Checked = True Then
                    ' CBI records end with CR LF. The ADE templates get no separator here, so any
                    ' line breaks in them come from @esa_cr and @esa_lf.
                    f24_file = f24_file & crea_record(f24cbitesta) & Chr(13) & Chr(10)
                Else
                    f24_file = f24_file & crea_record(f24ade_A)
                End If
                condominio = st_ElRitF24_reader("Azienda")

            End If
            'contro il fornitoreee se false allora (ADE)
            '--------RECORD 2
            If F24.CBI_radio_btn.Checked = True Then
                ' Records 2 and 3 open each payment in the CBI file, one payment per row; each of
                ' them adds to the record count.
                f24_file = f24_file & crea_record(f24cbirecord2) & Chr(13) & Chr(10)
                f24_n_records = f24_n_records + 1
                f24_file = f24_file & crea_record(f24cbirecord3) & Chr(13) & Chr(10)
                f24_n_records = f24_n_records + 1
            End If
            riga_sql = ""
            ' Each row is its own payment, so its total starts from zero.
            f24_totale = 0

            'contro il fornitoreee se false allora (ADE)

            '--------RECORD 4

            If Val(st_ElRitF24_reader("CodiceTributo1")) = 0 Then
                ' Val returns 0 for an empty or non-numeric code, so slot 1 is then treated as
                ' missing. The row still goes on to slots 2 to 6 and to its closing records, with
                ' f24_totale lacking this amount.
                MsgBox("Codice tributo/tipo tributo mancante nel fornitore, condominio " & st_ElRitF24_reader("Azienda") & " effettuare la stampa elenco ritenute a video per evindenziare il dato mancante ")
            Else

                ' The slot number and code are set before crea_record, so that record 4 prints
                ' them through @progrtributo and @codicetributo.
                f24_prog_tributo = 1
                f24_codice_tributo = st_ElRitF24_reader("CodiceTributo1")
                ' Amounts are printed in cents as 15 digits: a RitEuro1 of 123.45 becomes 12345
                ' and then 000000000012345.
                f24_importo_tributo = Format(st_ElRitF24_reader("RitEuro1") * 100, "000000000000000")
                f24_totale = f24_totale + st_ElRitF24_reader("RitEuro1")

                If F24.CBI_radio_btn.Checked = True Then
                    f24_file = f24_file & crea_record(f24cbirecord4) & Chr(13) & Chr(10)
                End If
                ' Counted in both layouts, although only the CBI layout writes a record 4 here.
                f24_n_records = f24_n_records + 1

                riga_sql = f24_codice_tributo & " " & st_ElRitF24_reader("RitEuro1")

                f24ade_codicetributo1 = st_ElRitF24_reader("CodiceTributo1")
                ' get_riferimenti_tributo returns a four-character month code followed by the
                ' year, so characters 1 to 4 are the month part and 5 to 8 the year. For Marzo,
                ' rat_reg_provincia1 becomes 0003 and anno_rif1 the year. An unknown month name
                ' returns only the year, which then lands in the first field.
                f24ade_rat_reg_provincia1 = Mid(get_riferimenti_tributo(st_ElRitF24_reader("MeseStampa"), st_ElRitF24_reader("AnnoStampa")), 1, 4)
                f24ade_anno_rif1 = Mid(get_riferimenti_tributo(st_ElRitF24_reader("MeseStampa"), st_ElRitF24_reader("AnnoStampa")), 5, 4)
                f24ade_imp_deb1 = converti_n_str_ade(st_ElRitF24_reader("RitEuro1"))


                ' Each slot adds three summary lines: a label, the code and the amount as
                ' ######.00. This format prints 0.5 as .50, because # drops the leading zero.
                n_righe.Add(New righeinfo(font, "Tributo 1"))
                n_righe.Add(New righeinfo(font, f24_codice_tributo))
                n_righe.Add(New righeinfo(font, Format(st_ElRitF24_reader("RitEuro1"), "######.00")))
            End If


            ' A missing code with a positive amount only raises a message, and slots 3 to 6 sit
            ' inside the Else, so they are skipped for this row. A slot with neither code nor
            ' amount takes the Else and gets blank values.
            If IsDBNull(st_ElRitF24_reader("CodiceTributo2")) And st_ElRitF24_reader("RitEuro2") > 0 Then
                MsgBox("Codice tributo/tipo tributo mancante nel fornitore, condominio " & st_ElRitF24_reader("Azienda") & " effettuare la stampa elenco ritenute a video per evindenziare il dato mancante ")
            Else

                ' Cleared so that an empty slot prints a blank code in the summary and no earlier
                ' slot's value carries over.
                f24_codice_tributo = ""
                f24_importo_tributo = ""

                ' Defaults for an unused ADE slot: four spaces for the code and the month code,
                ' 0000 for the year and 15 zeros for the amount. The @ade_ placeholders copy these
                ' without padding, so their lengths must match the M and V template fields.
                f24ade_codicetributo2 = "    "
                f24ade_rat_reg_provincia2 = "    "
                f24ade_anno_rif2 = "0000"
                f24ade_imp_deb2 = "000000000000000"

                If Not IsDBNull(st_ElRitF24_reader("CodiceTributo2")) Then

                    f24_prog_tributo = 2
                    f24_codice_tributo = st_ElRitF24_reader("CodiceTributo2")
                    f24_importo_tributo = Format(st_ElRitF24_reader("RitEuro2") * 100, "000000000000000")
                    f24_totale = f24_totale + st_ElRitF24_reader("RitEuro2")

                    If F24.CBI_radio_btn.Checked = True Then
                        f24_file = f24_file & crea_record(f24cbirecord4) & Chr(13) & Chr(10)
                    End If

                    f24_n_records = f24_n_records + 1

                    riga_sql = riga_sql & " " & f24_codice_tributo & " " & st_ElRitF24_reader("RitEuro2")

                    f24ade_codicetributo2 = st_ElRitF24_reader("CodiceTributo2")
                    ' Slots 2 to 6 copy the period held in the slot 1 fields rather than
                    ' recomputing it from MeseStampa and AnnoStampa.
                    f24ade_rat_reg_provincia2 = f24ade_rat_reg_provincia1
                    f24ade_anno_rif2 = f24ade_anno_rif1
                    f24ade_imp_deb2 = converti_n_str_ade(st_ElRitF24_reader("RitEuro2"))


                    n_righe.Add(New righeinfo(font, "Tributo 2"))
                    n_righe.Add(New righeinfo(font, f24_codice_tributo))
                    n_righe.Add(New righeinfo(font, Format(st_ElRitF24_reader("RitEuro2"), "######.00")))
                Else
                    n_righe.Add(New righeinfo(font, "Tributo 2"))
                    n_righe.Add(New righeinfo(font, f24_codice_tributo))
                    n_righe.Add(New righeinfo(font, ""))
                End If


                ' Same rule as slot 2: a missing code with a positive amount stops processing at
                ' this slot and leaves the following slots untouched.
                If IsDBNull(st_ElRitF24_reader("CodiceTributo3")) And st_ElRitF24_reader("RitEuro3") > 0 Then
                    MsgBox("Codice tributo/tipo tributo mancante nel fornitore, condominio " & st_ElRitF24_reader("Azienda") & " effettuare la stampa elenco ritenute a video per evindenziare il dato mancante ")
                Else
                    f24_codice_tributo = ""
                    f24_importo_tributo = ""

                    f24ade_codicetributo3 = "    "
                    f24ade_rat_reg_provincia3 = "    "
                    f24ade_anno_rif3 = "0000"
                    f24ade_imp_deb3 = "000000000000000"

                    If Not IsDBNull(st_ElRitF24_reader("CodiceTributo3")) Then


                        f24_prog_tributo = 3
                        f24_codice_tributo = st_ElRitF24_reader("CodiceTributo3")
                        f24_importo_tributo = Format(st_ElRitF24_reader("RitEuro3") * 100, "000000000000000")
                        f24_totale = f24_totale + st_ElRitF24_reader("RitEuro3")

                        If F24.CBI_radio_btn.Checked = True Then
                            f24_file = f24_file & crea_record(f24cbirecord4) & Chr(13) & Chr(10)
                        End If

                        f24_n_records = f24_n_records + 1

                        riga_sql = riga_sql & " " & f24_codice_tributo & " " & st_ElRitF24_reader("RitEuro3")

                        f24ade_codicetributo3 = st_ElRitF24_reader("CodiceTributo3")
                        f24ade_rat_reg_provincia3 = f24ade_rat_reg_provincia1
                        f24ade_anno_rif3 = f24ade_anno_rif1
                        f24ade_imp_deb3 = converti_n_str_ade(st_ElRitF24_reader("RitEuro3"))


                        n_righe.Add(New righeinfo(font, "Tributo 3"))
                        n_righe.Add(New righeinfo(font, f24_codice_tributo))
                        n_righe.Add(New righeinfo(font, Format(st_ElRitF24_reader("RitEuro3"), "######.00")))

                    Else
                        n_righe.Add(New righeinfo(font, "Tributo 3"))
                        n_righe.Add(New righeinfo(font, f24_codice_tributo))
                        n_righe.Add(New righeinfo(font, f24_importo_tributo))
                    End If

                    If IsDBNull(st_ElRitF24_reader("CodiceTributo4")) And st_ElRitF24_reader("RitEuro4") > 0 Then
                        MsgBox("Codice tributo/tipo tributo mancante nel fornitore, condominio " & st_ElRitF24_reader("Azienda") & " effettuare la stampa elenco ritenute a video per evindenziare il dato mancante ")
                    Else
                        f24_codice_tributo = ""
                        f24_importo_tributo = ""

                        f24ade_codicetributo4 = "    "
                        f24ade_rat_reg_provincia4 = "    "
                        f24ade_anno_rif4 = "0000"
                        f24ade_imp_deb4 = "000000000000000"

                        If Not IsDBNull(st_ElRitF24_reader("CodiceTributo4")) Then

                            f24_prog_tributo = 4
                            f24_codice_tributo = st_ElRitF24_reader("CodiceTributo4")
                            f24_importo_tributo = Format(st_ElRitF24_reader("RitEuro4") * 100, "000000000000000")
                            f24_totale = f24_totale + st_ElRitF24_reader("RitEuro4")

                            f24ade_codicetributo4 = st_ElRitF24_reader("CodiceTributo4")
                            f24ade_rat_reg_provincia4 = f24ade_rat_reg_provincia1
                            f24ade_anno_rif4 = f24ade_anno_rif1
                            f24ade_imp_deb4 = converti_n_str_ade(st_ElRitF24_reader("RitEuro4"))


                            If F24.CBI_radio_btn.Checked = True Then
                                f24_file = f24_file & crea_record(f24cbirecord4) & Chr(13) & Chr(10)
                            End If

                            f24_n_records = f24_n_records + 1

                            riga_sql = riga_sql & " " & f24_codice_tributo & " " & st_ElRitF24_reader("RitEuro4")

                            n_righe.Add(New righeinfo(font, "Tributo 4"))
                            n_righe.Add(New righeinfo(font, f24_codice_tributo))
                            n_righe.Add(New righeinfo(font, Format(st_ElRitF24_reader("RitEuro4"), "######.00")))
                        Else
                            n_righe.Add(New righeinfo(font, "Tributo 4"))
                            n_righe.Add(New righeinfo(font, f24_codice_tributo))
                            n_righe.Add(New righeinfo(font, f24_importo_tributo))
                        End If

                        If IsDBNull(st_ElRitF24_reader("CodiceTributo5")) And st_ElRitF24_reader("RitEuro5") > 0 Then
                            MsgBox("Codice tributo/tipo tributo mancante nel fornitore, condominio " & st_ElRitF24_reader("Azienda") & " effettuare la stampa elenco ritenute a video per evindenziare il dato mancante ")
                        Else

                            f24_codice_tributo = ""
                            f24_importo_tributo = ""

                            f24ade_codicetributo5 = "    "
                            f24ade_rat_reg_provincia5 = "    "
                            f24ade_anno_rif5 = "0000"
                            f24ade_imp_deb5 = "000000000000000"

                            If Not IsDBNull(st_ElRitF24_reader("CodiceTributo5")) Then

                                f24_prog_tributo = 5
                                f24_codice_tributo = st_ElRitF24_reader("CodiceTributo5")
                                f24_importo_tributo = Format(st_ElRitF24_reader("RitEuro5") * 100, "000000000000000")
                                f24_totale = f24_totale + st_ElRitF24_reader("RitEuro5")

                                If F24.CBI_radio_btn.Checked = True Then
                                    f24_file = f24_file & crea_record(f24cbirecord4) & Chr(13) & Chr(10)
                                End If

                                f24_n_records = f24_n_records + 1

                                riga_sql = riga_sql & " " & f24_codice_tributo & " " & st_ElRitF24_reader("RitEuro5")

                                f24ade_codicetributo5 = st_ElRitF24_reader("CodiceTributo5")
                                f24ade_rat_reg_provincia5 = f24ade_rat_reg_provincia1
                                f24ade_anno_rif5 = f24ade_anno_rif1
                                f24ade_imp_deb5 = converti_n_str_ade(st_ElRitF24_reader("RitEuro5"))

                                n_righe.Add(New righeinfo(font, "Tributo 5"))
                                n_righe.Add(New righeinfo(font, f24_codice_tributo))
                                n_righe.Add(New righeinfo(font, Format(st_ElRitF24_reader("RitEuro5"), "######.00")))
                            Else
                                n_righe.Add(New righeinfo(font, "Tributo 5"))
                                n_righe.Add(New righeinfo(font, f24_codice_tributo))
                                n_righe.Add(New righeinfo(font, f24_importo_tributo))
                            End If

                            ' Slot 6 is the last one, so a row carries at most six tax codes.
                            If IsDBNull(st_ElRitF24_reader("CodiceTributo6")) And st_ElRitF24_reader("RitEuro6") > 0 Then
                                MsgBox("Codice tributo/tipo tributo mancante nel fornitore, condominio " & st_ElRitF24_reader("Azienda") & " effettuare la stampa elenco ritenute a video per evindenziare il dato mancante ")
                            Else

                                f24_codice_tributo = ""
                                f24_importo_tributo = ""

                                f24ade_codicetributo6 = "    "
                                f24ade_rat_reg_provincia6 = "    "
                                f24ade_anno_rif6 = "0000"
                                f24ade_imp_deb6 = "000000000000000"

                                If Not IsDBNull(st_ElRitF24_reader("CodiceTributo6")) Then

                                    f24_prog_tributo = 6
                                    f24_codice_tributo = st_ElRitF24_reader("CodiceTributo6")
                                    f24_importo_tributo = Format(st_ElRitF24_reader("RitEuro6") * 100, "000000000000000")
                                    f24_totale = f24_totale + st_ElRitF24_reader("RitEuro6")

                                    If F24.CBI_radio_btn.Checked = True Then
                                        f24_file = f24_file & crea_record(f24cbirecord4) & Chr(13) & Chr(10)
                                    End If
                                    f24_n_records = f24_n_records + 1

                                    riga_sql = riga_sql & " " & f24_codice_tributo & " " & st_ElRitF24_reader("RitEuro6")

                                    f24ade_codicetributo6 = st_ElRitF24_reader("CodiceTributo6")
                                    f24ade_rat_reg_provincia6 = f24ade_rat_reg_provincia1
                                    f24ade_anno_rif6 = f24ade_anno_rif1
                                    f24ade_imp_deb6 = converti_n_str_ade(st_ElRitF24_reader("RitEuro6"))

                                    n_righe.Add(New righeinfo(font, "Tributo 6"))
                                    n_righe.Add(New righeinfo(font, f24_codice_tributo))
                                    n_righe.Add(New righeinfo(font, Format(st_ElRitF24_reader("RitEuro6"), "######.00")))
                                Else
                                    n_righe.Add(New righeinfo(font, "Tributo 6"))
                                    n_righe.Add(New righeinfo(font, f24_codice_tributo))
                                    n_righe.Add(New righeinfo(font, f24_importo_tributo))
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            riga_sql = riga_sql & " Totale F24  euro " & f24_totale

            'RECORDS 5,6,7

            n_righe.Add(New righeinfo(font, "Totale F24"))
            n_righe.Add(New righeinfo(font, Format(f24_totale, "######.00")))
            If F24.CBI_radio_btn.Checked = True Then
                ' Records 5 to 7 close the payment and read f24_totale, so @totaledebitoerario,
                ' @saldoerario and @saldof24 print this row's sum. For a RitEuro1 of 100 and a
                ' RitEuro2 of 20.50 that is 000000000012050.
                f24_file = f24_file & crea_record(f24cbirecord5) & Chr(13) & Chr(10)
                f24_n_records = f24_n_records + 1
                f24_file = f24_file & crea_record(f24cbirecord6) & Chr(13) & Chr(10)
                f24_n_records = f24_n_records + 1
                f24_file = f24_file & crea_record(f24cbirecord7) & Chr(13) & Chr(10)
                f24_n_records = f24_n_records + 1
            Else
                ' In ADE mode each row yields an M record and then a V record. They read the six
                ' slot fields and f24_totale through the @ade_ placeholders.
                f24_file = f24_file & crea_record(f24ade_M)
                f24_file = f24_file & crea_record(f24ade_V)

            End If

            ' Incremented after the row's records are rendered, so @progressivo and
            ' @ade_progressivo show the row's 1-based position in its condominium. The second
            ' payment prints 0000002 in CBI.
            f24_progressivo = f24_progressivo + 1
            f24_totale_flusso = f24_totale_flusso + f24_totale


        End While

        ' Finishes the last condominium the same way as a change of Azienda inside the loop. With
        ' no rows, condominio is still empty and no file is written.
        If condominio <> "" Then
            f24_n_records = f24_n_records + 1
            If F24.CBI_radio_btn.Checked = True Then
                f24_file = f24_file & crea_record(f24cbicoda) & Chr(13)
            Else
                f24_file = f24_file & crea_record(f24ade_Z)
            End If
            f24_file_directory = filedirectory & "\" & F24filename & ".txt"

            My.Computer.FileSystem.WriteAllText(f24_file_directory, f24_file, False, System.Text.Encoding.ASCII)

            F24.F24StatusLabel1.Text = "Elaborazione terminata f24 in " & filedirectory
            n_righe.Add(New righeinfo(font, "Directory F24: " & f24_file_directory))
        End If

fine:
        ' After a normal end, the last condominium's readers are still open and are closed here.
        ' mav_reader may be Nothing or already closed when a lookup failed, hence the empty Catch.
        ' When the first query failed, st_ElRitF24_reader is Nothing or an earlier run's closed
        ' reader.
        If st_ElRitF24_reader IsNot Nothing AndAlso Not st_ElRitF24_reader.IsClosed AndAlso st_ElRitF24_reader.HasRows = True Then
            ' If leggi_dati_condominio failed, it already closed condominio_reader and this step
            ' is skipped; otherwise the condominium and administrator readers are closed together.
            If Not condominio_reader.IsClosed Then

                condominio_reader.Close()
                amministratore_reader.Close()

            End If
            Try
                mav_reader.Close()
            Catch

            End Try

        End If
        If st_ElRitF24_reader IsNot Nothing Then st_ElRitF24_reader.Close()
        st_ElRitF24_odbcommand.Dispose()
        st_ElRitF24_adapter.Dispose()

        ' The connection is closed last, after every reader opened on it.
        close_db()

    End Sub

    Function crea_record(ByVal str_record As Object) As String
        Dim Pos As Integer
        Dim i As Integer
        Dim da_byte As Integer
        Dim a_byte As Integer
        Dim riga As String = ""
        Dim riga2 As String
        Dim str_rigaintera As String
        Dim len_record As Integer

        ' i always equals the length of riga when a line end is checked, because both grow by one
        ' character per pass and are reset together.
        i = 1
        len_record = Len(str_record)
        crea_record = ""

        For Pos = 1 To len_record

            riga = riga & Mid(str_record, Pos, 1)

            ' A line ends at a CR or at the last character of the template, which covers a final
            ' line without a line break.
            If Mid(str_record, Pos, 1) = Chr(13) Or Pos = len_record Then
                If F24.CBI_radio_btn.Checked = True Then
                    da_byte = Val(Mid(riga, 1, 3))
                    a_byte = Val(Mid(riga, 5, 3))
                    If Mid(riga, 8, 1) = "@" Then
                        ' Taking i - 8 characters from column 8 drops the trailing CR; on the last
                        ' line, which has no CR, i - 7 keeps the final character.
                        riga2 = Mid(riga, 8, i - 8)
                        str_rigaintera = riga & Mid(str_record, Pos, 1)
                        If Pos = len_record Then
                            riga2 = Mid(riga, 8, i - 7)
                        End If
                    Else
                        str_rigaintera = Mid(riga, 8, i - 8)
                        If Pos = len_record Then
                            str_rigaintera = Mid(riga, 8, i - 7)
                        End If
                        riga2 = ""
                    End If
                    If riga2 <> "" Then
                        crea_record = crea_record & sostituisci_variabile(riga2, da_byte, a_byte)
                    Else
                        ' Literal text runs from column 8 up to, but not including, the last
                        ' character of riga, which is the CR.
                        crea_record = crea_record & Mid(riga, 8, Len(riga) - 8)
                    End If

                    riga = ""
                    i = 0
                    ' Skips the LF after the CR: the For loop adds one more, so the next line
                    ' starts two characters after the CR. Template lines must therefore end in CR
                    ' LF.
                    Pos = Pos + 1
                Else
                    ' ADE layout: the same parsing shifted by two columns, with four-digit byte
                    ' positions.
                    da_byte = Val(Mid(riga, 1, 4))
                    a_byte = Val(Mid(riga, 6, 4))
                    If Mid(riga, 10, 1) = "@" Then
                        riga2 = Mid(riga, 10, i - 10)
                        str_rigaintera = ""
                        If Pos = len_record Then
                            riga2 = Mid(riga, 10, i - 8)
                        End If
                    Else
                        str_rigaintera = Mid(riga, 10, i - 10)
                        If Pos = len_record Then
                            str_rigaintera = Mid(riga, 10, i - 8)
                        End If
                        riga2 = ""
                    End If
                    If riga2 <> "" Then
                        crea_record = crea_record & sostituisci_variabile(riga2, da_byte, a_byte)
                    Else
                        crea_record = crea_record & Mid(riga, 10, Len(riga) - 10)
                    End If

                    riga = ""
                    i = 0
                    Pos = Pos + 1
                End If


            End If

            i = i + 1
        Next

        Return crea_record

    End Function

    Public Function sostituisci_variabile(ByVal variabile As String, _
                                           ByVal da_byte As Integer, _
                                           ByVal a_byte As Integer)

        Dim str_appoggio As String

        ' A long run of spaces used as padding; its length limits how wide a padded field can be.
        str_appoggio = "                                                                                                                                                                                              "
        str_appoggio = str_appoggio & "                                                                                                                                                                                              "
        str_appoggio = str_appoggio & "                                                                                                                                                                                              "
        str_appoggio = str_appoggio & "                                                                                                                                                                                              "
        str_appoggio = str_appoggio & "                                                                                                                                                                                              "
        str_appoggio = str_appoggio & "                                                                                                                                                                                              "
        str_appoggio = str_appoggio & "                                                                                                                                                                                              "
        str_appoggio = str_appoggio & "                                                                                                                                                                                              "
        str_appoggio = str_appoggio & "                                                                                                                                                                                              "
        str_appoggio = str_appoggio & "                                                                                                                                                                                              "

        ' The placeholder text taken from the template must be written exactly as one of these
        ' case names.
        Select Case variabile

            Case "@filler"

            Case "@mittente"
                'codice studio mittente
                str_appoggio = mav_reader("codice_mittente") & str_appoggio

            Case "@ricevente"
                ' qui dovrebbe andare l'abi del condominio quello che prelevi su mav
                str_appoggio = f24_abi & str_appoggio
            Case "@dataflusso"
                str_appoggio = Format(Today, "ddMMyy") & str_appoggio
            Case "@nomefile"
                str_appoggio = F24filename & str_appoggio
            Case "@rifmittente"
                ' Six characters, F24 plus three spaces, with no padding run.
                str_appoggio = "F24" & "   "
            Case "@qualificatoreflusso"
                'codice studio mittente
                str_appoggio = "2$" & mav_reader("codice_mittente") & str_appoggio

            Case "@centroapplicativo"
                ' qui dovrebbe andare l'abi del condominio quello che prelevi su mav
                str_appoggio = f24_abi & str_appoggio
            Case "@progressivo"
                str_appoggio = Format(f24_progressivo, "0000000") & str_appoggio
            Case "@codicefiscale"
                str_appoggio = f24_codicefiscale & str_appoggio
            Case "@nomeragionesociale"

            Case "@cognomeragionesociale"
                str_appoggio = mav_reader("beneficiario_1") & str_appoggio

            Case "@sesso"

            Case "@comunenascita"

            Case "@provincianascita"

            Case "@datanascita"

            Case "@comune"
                str_appoggio = condominio_reader("citta") & str_appoggio
            Case "@provincia"
                str_appoggio = condominio_reader("provincia") & str_appoggio
            Case "@indirizzo"
                str_appoggio = condominio_reader("indirizzo") & str_appoggio
            Case "@datapagamento"
                str_appoggio = f24_datapagamento & str_appoggio

            Case "@flaganno"
                str_appoggio = "0"

            Case "@progrtributo"
                str_appoggio = Format(f24_prog_tributo, "00") & str_appoggio
            Case "@codicetributo"
                str_appoggio = f24_codice_tributo & str_appoggio

            Case "@riferimentitributo"
                ' Reads the batch row the loop is on, so record 4 must be rendered while that row
                ' is current.
                str_appoggio = get_riferimenti_tributo(st_ElRitF24_reader("MeseStampa"), st_ElRitF24_reader("AnnoStampa")) & str_appoggio
            Case "@importodebversato"
                str_appoggio = f24_importo_tributo & str_appoggio
            Case "@importocredcompensato"
                str_appoggio = "000000000000000"

            Case "@codiceufficio"

            Case "@codiceatto"

            Case "@totaledebitoerario"
                ' Totals use the current row's f24_totale, in cents, as 15 digits.
                str_appoggio = Format(f24_totale * 100, "000000000000000") & str_appoggio

            Case "@totalecreditoerario"
                str_appoggio = "000000000000000"

            Case "@segnoerario"
                str_appoggio = "P"

            Case "@saldoerario"
                str_appoggio = Format(f24_totale * 100, "000000000000000") & str_appoggio

            Case "@cabricevente"
                str_appoggio = f24_cab & str_appoggio

            Case "@contoaddebito"
                str_appoggio = f24_contocorrente & str_appoggio

            Case "@cin"
                str_appoggio = f24_cin & str_appoggio

            Case "@saldof24"

                str_appoggio = Format(f24_totale * 100, "000000000000000") & str_appoggio

            Case "@flagfirmatario"
                str_appoggio = "0"
            Case "@codicefiscaleconto"
                str_appoggio = condominio_reader("codice_fiscale") & str_appoggio

            Case "@titolarecc"
                str_appoggio = "2"

            Case "@totalecompensato"
                str_appoggio = "000000000000000"

            Case "@tipocodice"
                str_appoggio = "3"

            Case "@abi"
                str_appoggio = f24_abi & str_appoggio
            Case "@cab"
                str_appoggio = f24_cab & str_appoggio
            Case "@codiceclientebanca"

            Case "@destinatariostampa"
                str_appoggio = "1"
            Case "@denomincazionemittentefisico"

            Case "@numerodisposizioni"
                ' Read while the trailer is built, when f24_progressivo is one past the last payment.
                str_appoggio = Format(f24_progressivo - 1, "0000000")

            Case "@totalef24positivo"

                ' Uses the sum of all payments of the condominium, which is complete when the
                ' trailer is rendered. Two rows of 120.50 and 30 give 000000000015050.
                str_appoggio = Format(f24_totale_flusso * 100, "000000000000000") & str_appoggio
            Case "@numerorecords"
                ' At trailer time f24_n_records counts the header, all payment records and the
                ' trailer.
                str_appoggio = Format(f24_n_records, "0000000") & str_appoggio
            Case "@ade_cap"
                str_appoggio = condominio_reader("cap") & str_appoggio
                ' A null cap in the condominium row is replaced by 00000, without padding.
                If IsDBNull(condominio_reader("cap")) Then
                    str_appoggio = "00000"
                End If
            Case "@fisica"
                str_appoggio = "14"
            Case "@ade_ragionesociale"
                ' The ADE name joins beneficiario_1 and beneficiario_2 with one space before
                ' padding.
                str_appoggio = mav_reader("beneficiario_1") & " " & mav_reader("beneficiario_2") & str_appoggio

            Case "@email"
            Case "@ade_saldo"
                ' Printed in euros, not cents, with the grouping and decimal separators of the
                ' current culture.
                str_appoggio = Format(f24_totale, "###,###,###.00") & str_appoggio
            Case "@ade_dataversamento10"
                str_appoggio = f24_ade_datapagamento10

            Case "@ade_codfiscale_f"
                str_appoggio = amministratore_reader("codice_fiscale") & str_appoggio
            Case "@ade_cognome_f"
                str_appoggio = amministratore_reader("f24_cognome") & str_appoggio
            Case "@ade_nome_f"
                str_appoggio = amministratore_reader("f24_nome") & str_appoggio
            Case "@ade_sesso_f"
                ' Sex and birth date are derived from the administrator's fiscal code by
                ' estrai_sesso and estrai_datanascita.
                str_appoggio = estrai_sesso(amministratore_reader("codice_fiscale")) & str_appoggio
            Case "@ade_data_nascita_f"
                str_appoggio = estrai_datanascita(amministratore_reader("codice_fiscale")) & str_appoggio
            Case "@ade_comune_f"
                str_appoggio = amministratore_reader("comune_nascita") & str_appoggio
            Case "@ade_sigla_f"
                str_appoggio = amministratore_reader("provincia_nascita") & str_appoggio
            Case "@ade_residenza_f"
                str_appoggio = amministratore_reader("citta") & str_appoggio
            Case "@ade_residenza_sigla_f"
                str_appoggio = amministratore_reader("provincia") & str_appoggio
            Case "@ade_residenza_cap_f"
                str_appoggio = amministratore_reader("cap") & str_appoggio
            Case "@ade_residenza_ind_f"
                str_appoggio = amministratore_reader("indirizzo") & str_appoggio
            Case "@iban"
                str_appoggio = mav_reader("iban") & str_appoggio
            Case "@esa_cr"
                ' @esa_cr and @esa_lf emit a single CR or LF whatever the field width, which lets
                ' ADE templates place their own line breaks.
                str_appoggio = Chr(13)
            Case "@esa_lf"
                str_appoggio = Chr(10)
            Case "@ade_dataversamento"
                str_appoggio = f24_ade_datapagamento
            Case "@ade_progressivo"
                ' Eight digits of f24_progressivo, the row's position within its condominium.
                str_appoggio = Format(f24_progressivo, "00000000")
            Case "@ade_codicetributo1"
                str_appoggio = f24ade_codicetributo1
            Case "@ade_rat_reg_provincia1"
                str_appoggio = f24ade_rat_reg_provincia1
            Case "@ade_anno_rif1"
                str_appoggio = f24ade_anno_rif1
            Case "@ade_imp_deb1"
                str_appoggio = f24ade_imp_deb1
            Case "@ade_imp_cred1"
                str_appoggio = "000000000000000"
            Case "@ade_codicetributo2"
                str_appoggio = f24ade_codicetributo2
            Case "@ade_rat_reg_provincia2"
                str_appoggio = f24ade_rat_reg_provincia2
            Case "@ade_anno_rif2"
                str_appoggio = f24ade_anno_rif2
            Case "@ade_imp_deb2"
                str_appoggio = f24ade_imp_deb2
            Case "@ade_imp_cred2"
                str_appoggio = "000000000000000"
            Case "@ade_codicetributo3"
                str_appoggio = f24ade_codicetributo3
            Case "@ade_rat_reg_provincia3"
                str_appoggio = f24ade_rat_reg_provincia3
            Case "@ade_anno_rif3"
                str_appoggio = f24ade_anno_rif3
            Case "@ade_imp_deb3"
                str_appoggio = f24ade_imp_deb3
            Case "@ade_imp_cred3"
                str_appoggio = "000000000000000"
            Case "@ade_codicetributo4"
                str_appoggio = f24ade_codicetributo4
            Case "@ade_rat_reg_provincia4"
                str_appoggio = f24ade_rat_reg_provincia4
            Case "@ade_anno_rif4"
                str_appoggio = f24ade_anno_rif4
            Case "@ade_imp_deb4"
                str_appoggio = f24ade_imp_deb4
            Case "@ade_imp_cred4"
                str_appoggio = "000000000000000"
            Case "@ade_codicetributo5"
                str_appoggio = f24ade_codicetributo5
            Case "@ade_rat_reg_provincia5"
                str_appoggio = f24ade_rat_reg_provincia5
            Case "@ade_anno_rif5"
                str_appoggio = f24ade_anno_rif5
            Case "@ade_imp_deb5"
                str_appoggio = f24ade_imp_deb5
            Case "@ade_imp_cred5"
                str_appoggio = "000000000000000"
            Case "@ade_codicetributo6"
                str_appoggio = f24ade_codicetributo6
            Case "@ade_rat_reg_provincia6"
                str_appoggio = f24ade_rat_reg_provincia6
            Case "@ade_anno_rif6"
                str_appoggio = f24ade_anno_rif6
            Case "@ade_imp_deb6"
                str_appoggio = f24ade_imp_deb6
            Case "@ade_imp_cred6"
                str_appoggio = "000000000000000"
            Case "@ade_totale_deb_erario"
                str_appoggio = converti_n_str_ade(f24_totale) & str_appoggio
            Case "@ade_totale_cred_erario"
                str_appoggio = "000000000000000"
            Case "@ade_segno"
                str_appoggio = "P"
            Case "@ade_totale_erario", "@ade_saldo_tot_v"
                ' ADE totals use the current row's f24_totale in 15-digit cents through
                ' converti_n_str_ade.
                str_appoggio = converti_n_str_ade(f24_totale) & str_appoggio
            Case "@ade_progressivo"
                str_appoggio = "0000001"
            ' These sections are always written as zero totals.
            Case "@ade_inps_tot_deb", "@ade_inps_tot_cred", "@ade_regioni_tot_deb", "@ade_regioni_tot_cred", "@ade_imu_tot_deb", "@ade_imu_tot_cred", "@ade_inail_tot_deb", "@ade_inail_tot_cred", "@ade_enti_tot_deb", "@ade_enti_tot_cred"
                str_appoggio = "000000000000000"
            Case "@n_records_v"
                ' Like @numerodisposizioni, reads f24_progressivo minus 1, here as nine digits.
                str_appoggio = Format(f24_progressivo - 1, "000000000")

        End Select

        ' Example: @codicetributo in a field from byte 4 to 7 has width 4. A code of 1040 fills it
        ' exactly, while a three-character code ends with one space.
        Return Mid(str_appoggio, 1, a_byte - da_byte + 1)

    End Function

    ''' <summary>
    ''' Loads the condominium row for v_sigla and the administrator row for its codice_studio. It
    ''' returns True only when both rows exist and both have a fiscal code. In that case
    ''' f24_codicefiscale is set and both readers stay open for the placeholders until
    ''' genera_f24_files closes them.
    ''' </summary>
    Function leggi_dati_condominio(ByVal v_sigla As String) As Boolean
        leggi_dati_condominio = False
        condominio_odbcommand.Connection = dbConnection

        condominio_odbcommand.CommandText = "select * from condominio where azienda = ?"
        condominio_odbcommand.Parameters.Clear()
        ' ODBC binds ? by position, so the parameter name is only a label. Clearing first keeps
        ' repeated calls on this shared command from piling up parameters.
        condominio_odbcommand.Parameters.AddWithValue("@azienda", v_sigla)
        condominio_adapter.SelectCommand = condominio_odbcommand
        condominio_reader = condominio_odbcommand.ExecuteReader
        If condominio_reader.HasRows = True Then

            ' The condominium fiscal code is required; it becomes f24_codicefiscale for
            ' @codicefiscale.
            If IsDBNull(condominio_reader("codice_fiscale")) Then
                MsgBox("Attenzione condominio : " & v_sigla & " codice fiscale mancante !")
                condominio_reader.Close()
            Else

                f24_codicefiscale = condominio_reader("codice_fiscale")

                amministratore_odbcommand.Connection = dbConnection
                amministratore_odbcommand.CommandText = "select * from amministrazione where codice_studio = ?"
                amministratore_odbcommand.Parameters.Clear()
                amministratore_odbcommand.Parameters.AddWithValue("@codice_studio", condominio_reader("codice_studio"))
                amministratore_adapter.SelectCommand = condominio_odbcommand
                amministratore_reader = amministratore_odbcommand.ExecuteReader
                ' The administrator's fiscal code is required as well; it feeds the administrator
                ' placeholders, including sex and birth date.
                If amministratore_reader.HasRows = True Then
                    If IsDBNull(amministratore_reader("codice_fiscale")) Then
                        MsgBox("Attenzione per il condominio " & v_sigla & " : codice fiscale mancante nei dati amministratore !")
                        amministratore_reader.Close()
                        condominio_reader.Close()
                    Else
                        leggi_dati_condominio = True
                    End If


                End If

            End If
        Else
            MsgBox("Sigla condominio " & v_sigla & " non presente nella tabella condominio !")
            condominio_reader.Close()
        End If

    End Function

    ''' <summary>
    ''' Turns the birth part of an Italian fiscal code into ddMMyyyy: characters 7 and 8 are the
    ''' year, 9 is a month letter, and 10 and 11 are the day, with 40 added for women. Example:
    ''' 85M45 at those positions gives day 5, month 8 from M and year 1985, so 05081985. The year is
    ''' always placed in the 1900s, and a letter outside the table leaves the month as 00.
    ''' </summary>
    Public Function estrai_datanascita(ByVal s) As String

        Dim Anno As String
        Dim mese As String
        Dim giorno As Integer

        Dim annocod As Integer
        Dim giocod As Integer


        Anno = Mid(s, 7, 5)

        giorno = CInt(Mid(s, 10, 2))
        If giorno > 40 Then
            giorno = giorno - 40
        End If
        annocod = 1900 + CInt(Mid(s, 7, 2))


        mese = Mid(s, 9, 1)

        Select Case mese
            Case "A"
                giocod = 1
            Case "B"
                giocod = 2
            Case "C"
                giocod = 3
            Case "D"
                giocod = 4
            Case "E"
                giocod = 5
            Case "H"
                giocod = 6
            Case "L"
                giocod = 7
            Case "M"
                giocod = 8
            Case "P"
                giocod = 9
            Case "R"
                giocod = 10
            Case "S"
                giocod = 11
            Case "T"
                giocod = 12
        End Select

        estrai_datanascita = Format(giorno, "00") & Format(giocod, "00") & Format(annocod, "####")

    End Function

    ''' <summary>
    ''' Reads the day digits at positions 10 and 11 of a fiscal code and returns F when they exceed
    ''' 40, since the code adds 40 to the day for women; otherwise it returns M. 45 gives F, 05
    ''' gives M.
    ''' </summary>
    Public Function estrai_sesso(ByVal s) As String

        Dim giorni As String
        Dim giorno As Integer

        giorni = Mid(s, 10, 2)

        giorno = giorni
        If giorno > 40 Then
            estrai_sesso = "F"
        Else
            estrai_sesso = "M"
        End If


    End Function

    ''' <summary>
    ''' Loads the mav row for v_sigla whose esercizio is null and takes the bank coordinates from
    ''' its IBAN. It returns True only for an IBAN of exactly 27 characters, and then leaves
    ''' mav_reader open for the placeholders. Otherwise it shows a message, closes the reader and
    ''' returns False.
    ''' </summary>
    Public Function leggi_dati_mav(ByVal v_sigla As String) As Boolean

        mav_odbcommand.Connection = dbConnection

        mav_odbcommand.CommandText = "select * from mav where azienda = ? and esercizio is null"
        mav_odbcommand.Parameters.Clear()
        mav_odbcommand.Parameters.AddWithValue("@azienda", v_sigla)

        mav_adapter.SelectCommand = mav_odbcommand
        mav_reader = mav_odbcommand.ExecuteReader
        leggi_dati_mav = False
        If mav_reader.HasRows = False Then
            MsgBox("Nella tabella mav del condominio " & v_sigla & " manca l'esercizio vuoto con i dati per l'emissione telematica dell'F24, inserili e riprovare !")
            mav_reader.Close()
        Else
            If IsDBNull(mav_reader("Iban")) Then
                MsgBox("Nella tabella mav del condominio " & v_sigla & " e esercizio vuoto l'iban manca !")
                mav_reader.Close()
            Else
                ' 27 is the length of an Italian IBAN, which the fixed positions below depend on:
                ' CIN at 5, ABI at 6 to 10, CAB at 11 to 15 and the account at 16 to 27.
                If Len(mav_reader("Iban")) <> 27 Then
                    MsgBox("Nella tabella mav del condominio " & v_sigla & "  l'iban non è di 27 caratteri !")
                    mav_reader.Close()
                Else
                    'Estrazione cin,abi,cab,contocorrente dall'iban:
                    'Iban CIN 	ABI 	CAB 	Conto corrente 
                    f24_cin = Mid(mav_reader("Iban"), 5, 1)
                    f24_abi = Mid(mav_reader("Iban"), 6, 5)
                    f24_cab = Mid(mav_reader("Iban"), 11, 5)
                    f24_contocorrente = Mid(mav_reader("Iban"), 16, 12)

                    leggi_dati_mav = True
                End If
            End If
        End If


    End Function

    ''' <summary>
    ''' Builds the tax period reference: an Italian month name becomes a four-character code from
    ''' 0001 to 0012, and the year text is appended. Gennaio gives 0001 followed by the year, while
    ''' a name not in the list gives the year alone.
    ''' </summary>
    Public Function get_riferimenti_tributo(ByVal mese As String, ByVal anno As String) As String

        get_riferimenti_tributo = ""

        Select Case mese
            Case "Gennaio"
                get_riferimenti_tributo = "0001"
            Case "Febbraio"
                get_riferimenti_tributo = "0002"
            Case "Marzo"
                get_riferimenti_tributo = "0003"
            Case "Aprile"
                get_riferimenti_tributo = "0004"
            Case "Maggio"
                get_riferimenti_tributo = "0005"
            Case "Giugno"
                get_riferimenti_tributo = "0006"
            Case "Luglio"
                get_riferimenti_tributo = "0007"
            Case "Agosto"
                get_riferimenti_tributo = "0008"
            Case "Settembre"
                get_riferimenti_tributo = "0009"
            Case "Ottobre"
                get_riferimenti_tributo = "0010"
            Case "Novembre"
                get_riferimenti_tributo = "0011"
            Case "Dicembre"
                get_riferimenti_tributo = "0012"

        End Select

        get_riferimenti_tributo = get_riferimenti_tributo & anno

    End Function

    ''' <summary>
    ''' Makes Azienda usable in a file name by replacing \ : / * &lt; &gt; | ? and double quotes
    ''' with a hyphen and keeping every other character, so A/B becomes A-B.
    ''' </summary>
    Public Function pulisci_sigla(ByVal s As Object) As String
        Dim i As Integer
        Dim str As String

        pulisci_sigla = ""
        For i = 1 To Len(s)
            str = Mid(s, i, 1)
            Select Case str
                Case "\", ":", "/", "*", "<", ">", "|", "?"
                    str = "-"
            End Select
            ' Character code 34 is the double quote, which is also replaced.
            If Asc(str) = 34 Then
                str = "-"
            End If
            pulisci_sigla = pulisci_sigla & str

        Next
    End Function

    ''' <summary>
    ''' Formats an amount in euros as 15 digits of cents, rounded to the cent: 12.3 gives
    ''' 000000000001230.
    ''' </summary>
    Public Function converti_n_str_ade(ByVal n As Object) As String

        converti_n_str_ade = Format(n * 100, "000000000000000")

    End Function

End Module
