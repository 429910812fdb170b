''' <summary>
''' Checks the CBI layout: the file names, the record sequence and its fields at fixed offsets, the
''' message that stops a run at a condominium with missing or wrong data, the warning when
''' st_ElRitF24 cannot be read, the truncation of a row at a missing tributo code, and the helpers
''' for dates, names and template records.
''' </summary>
Public Class GenerazioneCbiTests
    ''' <summary>The records of a CBI file: each one 120 bytes, all ending CR LF but the trailer, which ends CR.</summary>
    Private Shared Function Records(file As String) As String()
        Dim testo = IO.File.ReadAllText(file)
        Assert.EndsWith(vbCr, testo)
        Assert.False(testo.EndsWith(vbCrLf))
        ' The last CR is dropped before splitting on CR LF, so the trailer is split like every
        ' other record.
        Dim r = testo.Substring(0, testo.Length - 1).Split(New String() {vbCrLf}, StringSplitOptions.None)
        Assert.All(r, Sub(x) Assert.Equal(120, x.Length))
        Return r
    End Function

    <Fact>
    Public Sub Genera_Files_CBI_scrive_un_file_per_condominio()
        Condominio("CB/1", "80012345678", IBAN)
        Condominio("CB2", "80087654321", "IT02L1234512345123456789012")
        Stampa(9101, New Object() {"CB/1", "1040", 1234.5D, "1038", 10.25D}, New Object() {"CB2", "1040", 200D}, New Object() {"CB2", "1038", 50D})
        Dim messaggi As New List(Of String)
        Dim cartella = Genera(9101, True, messaggi)

        Assert.Empty(messaggi)
        Dim oggi = Today.ToString("ddMMyyyy")
        ' The slash in CB/1 becomes a dash in the file name; the counter after the date goes 0001,
        ' 0002 in condominium order.
        Assert.Equal({"CB-1" & oggi & "0001.txt", "CB2" & oggi & "0002.txt"}, Directory.GetFiles(cartella).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())

        Dim r = Records(Path.Combine(cartella, "CB-1" & oggi & "0001.txt"))
        ' One payment: header F4, then 10 and 20, one 40 per tributo, then 50, 60 and 70, and
        ' trailer EF.
        Assert.Equal({" F4", " 10", " 20", " 40", " 40", " 50", " 60", " 70", " EF"}, r.Select(Function(x) x.Substring(0, 3)).ToArray())
        ' The header holds 12345 from the mav row, 05428 (the IBAN's ABI code), the date as ddMMyy
        ' and the file name without extension, padded to 20 characters.
        Assert.Equal("12345" & "05428" & Today.ToString("ddMMyy") & ("CB-1" & oggi & "0001").PadRight(20), r(0).Substring(3, 36))
        Assert.Equal("80012345678     Condominio CB/1", r(1).Substring(10, 31))
        Assert.Equal(Today.ToString("yyyyMMdd"), r(2).Substring(72, 8))
        ' Each 40 record holds a two-digit sequence number, the code, the period 0003 2026 and the
        ' amount in cents.
        Assert.Equal("011040" & "00032026" & "000000000123450", r(3).Substring(10, 29))
        Assert.Equal("021038" & "00032026" & "000000000001025", r(4).Substring(10, 29))
        Assert.Equal("000000000124475", r(5).Substring(10, 15))
        ' The 60 record holds the IBAN split into ABI, CAB, account and CIN (X), followed by the
        ' payment total.
        Assert.Equal("05428" & "11101" & "000000123456" & "X" & "000000000124475", r(6).Substring(10, 38))
        Assert.Equal("80012345678     ", r(6).Substring(49, 16))
        ' The trailer holds the total and the record count, 9, which includes the header and the
        ' trailer.
        Assert.Equal("000000000124475" & "0000009", r(8).Substring(67, 22))

        ' Two rows: two payments, each with its own number and total; the trailer counts and sums both.
        r = Records(Path.Combine(cartella, "CB2" & oggi & "0002.txt"))
        ' 1 header + 2 payments × 6 records (10, 20, 40, 50, 60, 70) + 1 trailer = 14.
        Assert.Equal(14, r.Length)
        Assert.Equal("12345" & "12345" & "123456789012" & "L" & "000000000020000", r(5).Substring(10, 38))
        ' r(10) is the 50 record of the second payment: its number is 2 and its total is 50.00.
        Assert.Equal("0000002" & "000000000005000", r(10).Substring(3, 22))
        Assert.Equal("000000000005000", r(11).Substring(33, 15))
        ' The trailer gives 2 payments, a total of 200 + 50 = 250.00 and 14 records.
        Assert.Equal("0000002" & Space(15) & "000000000025000" & "0000014", r(13).Substring(45, 44))
        SuUi(Sub() Assert.Equal("Elaborazione terminata f24 in " & cartella, Maschera().F24StatusLabel1.Text))
    End Sub

    <Fact>
    Public Sub Dati_mancanti_fermano_la_generazione_al_condominio_che_ne_manca()
        ' Each run: a good condominium first, then one with a fault; the message shown and the files written.
        Condominio("CBAA", "80012345678", IBAN)
        ' Each run places the faulty sigla between CBAA and CBZZ; only the first four characters
        ' of each file name are kept, so a lone CBAA shows that the run stopped at the fault.
        Dim prova = Function(id As Integer, sigla As String) As Tuple(Of List(Of String), String())
                        Stampa(id, New Object() {"CBAA", "1040", 10D}, New Object() {sigla, "1040", 20D}, New Object() {"CBZZ", "1040", 30D})
                        Dim messaggi As New List(Of String)
                        Dim cartella = Genera(id, True, messaggi)
                        Return Tuple.Create(messaggi, Directory.GetFiles(cartella).Select(Function(f) Path.GetFileName(f).Substring(0, 4)).OrderBy(Function(f) f).ToArray())
                    End Function
        Condominio("CBZZ", "80099999999", IBAN)
        ' The sigla must be absent from condominio for the "non presente" message to appear.
        Sql("delete from condominio where Azienda = 'CBNO'")
        Dim esito = prova(9111, "CBNO")
        Assert.Equal({"Sigla condominio CBNO non presente nella tabella condominio !"}, esito.Item1)
        Assert.Equal({"CBAA"}, esito.Item2)

        Condominio("CBCF", Nothing, IBAN)
        esito = prova(9112, "CBCF")
        Assert.Equal({"Attenzione condominio : CBCF codice fiscale mancante !"}, esito.Item1)
        Assert.Equal({"CBAA"}, esito.Item2)

        ' The mav row has esercizio 2025 rather than null, so the empty-esercizio row that the
        ' program requires is missing.
        Condominio("CBMV", "80011111111", IBAN, "2025")
        esito = prova(9113, "CBMV")
        Assert.Equal({"Nella tabella mav del condominio CBMV manca l'esercizio vuoto con i dati per l'emissione telematica dell'F24, inserili e riprovare !"}, esito.Item1)
        Assert.Equal({"CBAA"}, esito.Item2)

        ' The IBAN has a 28th character appended.
        Condominio("CBIB", "80022222222", IBAN & "0")
        esito = prova(9114, "CBIB")
        Assert.Equal({"Nella tabella mav del condominio CBIB  l'iban non è di 27 caratteri !"}, esito.Item1)
        Assert.Equal({"CBAA"}, esito.Item2)
    End Sub

    <Fact>
    Public Sub Se_st_ElRitF24_non_si_legge_avvisa_e_non_scrive_file()
        ' The first run of the program, and a run after one that read the table.
        Global.F24.st_ElRitF24_reader = Nothing
        For volta = 1 To 2
            Dim messaggi As New List(Of String)
            ' The rename makes the table unreadable; the Finally restores it, so later generations
            ' find it again.
            Sql("rename table st_ElRitF24 to st_ElRitF24_altrove")
            Try
                Assert.Empty(Directory.GetFiles(Genera(9131, True, messaggi)))
            Finally
                Sql("rename table st_ElRitF24_altrove to st_ElRitF24")
            End Try
            Assert.StartsWith("Si è verificato un errore accedendo ai dati dell'F24 (st_ElRitF24)", Assert.Single(messaggi))
            ' With the table back but no rows for 9131, no files are written.
            Stampa(9131)
            Assert.Empty(Directory.GetFiles(Genera(9131, True)))
        Next
    End Sub

    <Fact>
    Public Sub Importo_senza_codice_tributo_salta_il_tributo_e_i_successivi()
        Condominio("CBT2", "80012345678", IBAN)
        ' The second slot has an amount of 5 but no code, so that slot and the 1038 slot after it
        ' are both dropped.
        Stampa(9121, New Object() {"CBT2", "1040", 10D, Nothing, 5D, "1038", 7D})
        Dim messaggi As New List(Of String)
        Dim cartella = Genera(9121, True, messaggi)
        Assert.Equal({"Codice tributo/tipo tributo mancante nel fornitore, condominio CBT2 effettuare la stampa elenco ritenute a video per evindenziare il dato mancante "}, messaggi)
        Dim r = Records(Directory.GetFiles(cartella).Single())
        Assert.Equal({" F4", " 10", " 20", " 40", " 50", " 60", " 70", " EF"}, r.Select(Function(x) x.Substring(0, 3)).ToArray())
        ' The 50 record's total is only 10.00 (1000 cents), and the trailer counts 8 records.
        Assert.Equal("000000000001000", r(4).Substring(10, 15))
        Assert.Equal("0000008", r(7).Substring(82, 7))
    End Sub

    <Fact>
    Public Sub Regole_dei_campi()
        ' Only "Marzo" with a capital letter gives a month; "marzo" returns the year alone.
        Assert.Equal("00032026", Global.F24.get_riferimenti_tributo("Marzo", "2026"))
        Assert.Equal("2026", Global.F24.get_riferimenti_tributo("marzo", "2026"))
        ' Each of the characters \ : / * < > | ? " becomes a dash, and Nothing gives an empty
        ' string.
        Assert.Equal("A-B-C-D-E-F-G-H-I-J", Global.F24.pulisci_sigla("A\B:C/D*E<F>G|H?I""J"))
        Assert.Equal("", Global.F24.pulisci_sigla(Nothing))
        SuUi(Sub()
                 Maschera().CBI_radio_btn.Checked = True
                 Global.F24.f24_codice_tributo = "104099"
                 ' Each template line holds a start column, an end column, and literal text or an
                 ' @field; codicetributo keeps the first 4 characters of 104099, and
                 ' codicetributo_altro is blanks here.
                 Assert.Equal("1040" & "F4" & "     ", Global.F24.crea_record("001 004@codicetributo" & vbCrLf & "005 006F4" & vbCrLf & "007 011@codicetributo_altro" & vbCrLf))
                 Global.F24.f24_codice_tributo = "AB"
                 ' A code shorter than its field, such as "AB", is padded with spaces to the
                 ' field's width of 4.
                 Assert.Equal("AB  ", Global.F24.crea_record("001 004@codicetributo" & vbCrLf))
             End Sub)
    End Sub
End Class
