''' <summary>
''' Checks the Revenue Agency layout for two condominiums, reading each generated file back as
''' 1900-byte records and comparing fields at fixed offsets; it also checks the helpers for tax code
''' and amounts. Rows are prepared with Aiuto's database helpers, and the form is driven on the
''' windows thread.
''' </summary>
Public Class GenerazioneAdeTests
    ''' <summary>The records of a Revenue Agency file: 1900 bytes each, ending CR LF.</summary>
    Private Shared Function Records(file As String) As String()
        Dim testo = IO.File.ReadAllText(file)
        ' A length that is not a multiple of 1900 fails here, before slicing; for example, 7600
        ' bytes gives four records.
        Assert.Equal(0, testo.Length Mod 1900)
        Dim r = Enumerable.Range(0, testo.Length \ 1900).Select(Function(k) testo.Substring(k * 1900, 1900)).ToArray()
        Assert.All(r, Sub(x) Assert.EndsWith(vbCrLf, x))
        Return r
    End Function

    <Fact>
    Public Sub Genera_Files_Agenzia_Entrate_scrive_i_record_A_M_V_Z_per_condominio()
        Condominio("AD1", "80012345678", IBAN)
        Condominio("AD2", "80087654321", "IT02L1234512345123456789012")
        Stampa(9201, New Object() {"AD1", "1040", 1234.5D, "1038", 10.25D}, New Object() {"AD2", "1040", 200D}, New Object() {"AD2", "1038", 50D})
        Dim messaggi As New List(Of String)
        Dim cartella = Genera(9201, False, messaggi)
        Assert.Empty(messaggi)
        Dim oggi = Today.ToString("ddMMyyyy")

        Dim r = Records(Path.Combine(cartella, "AD1" & oggi & "0001.txt"))
        ' The first character of each record is its type; AD1 has one row, so one M/V pair lies
        ' between A and Z.
        Assert.Equal("AMVZ", String.Concat(r.Select(Function(x) x(0))))
        Assert.Equal("14RSSMRA80A52F205XRossi", r(0).Substring(15, 23))
        Assert.Equal("F12011980Milano", r(0).Substring(77, 15))
        Assert.Equal("80012345678     ", r(1).Substring(1, 16))
        Assert.Equal(oggi, r(1).Substring(167, 8))
        ' Three 42-character tributo slots: a 4-character code, "0003" for Marzo, the year, the
        ' amount in cents padded to 15, and a zero column; 1234.5 becomes 123450, and the empty
        ' slot is blanks with a zero period.
        Assert.Equal("1040" & "0003" & "2026" & "000000000123450" & "000000000000000" &
                     "1038" & "0003" & "2026" & "000000000001025" & "000000000000000" &
                     "    " & "    " & "0000" & "000000000000000" & "000000000000000", r(1).Substring(175, 126))
        ' The payment total is 1234.50 + 10.25 = 1244.75, written as 124475 cents.
        Assert.Equal("000000000124475", r(1).Substring(427, 15))
        Assert.Equal(IBAN & "000000000124475", r(2).Substring(25, 42))
        Assert.Equal(Today.ToString("dd-MM-yyyy"), r(2).Substring(82, 10))

        ' Two rows: two M/V payments, each with its own number and total; Z counts both.
        r = Records(Path.Combine(cartella, "AD2" & oggi & "0002.txt"))
        ' Each of AD2's two rows becomes its own M/V payment.
        Assert.Equal("AMVMVZ", String.Concat(r.Select(Function(x) x(0))))
        Assert.Equal("1040" & "0003" & "2026" & "000000000020000" & "000000000000000" & "    " & "    " & "0000", r(1).Substring(175, 54))
        Assert.Equal("000000000020000", r(1).Substring(427, 15))
        Assert.Equal("IT02L1234512345123456789012000000000020000", r(2).Substring(25, 42))
        Assert.Equal("00000002", r(3).Substring(17, 8))
        Assert.Equal("1038" & "0003" & "2026" & "000000000005000", r(3).Substring(175, 27))
        Assert.Equal("000000000005000", r(3).Substring(427, 15))
        Assert.Equal("00000002" & "IT02L1234512345123456789012000000000005000", r(4).Substring(17, 50))
        ' Z counts AD2's two payments.
        Assert.Equal("000000002", r(5).Substring(15, 9))
    End Sub

    <Fact>
    Public Sub Regole_del_codice_fiscale_e_degli_importi()
        ' Day 01 and day 40 both give M, while day 41 gives F.
        Assert.Equal("M", Global.F24.estrai_sesso("RSSMRA80A01F205X"))
        Assert.Equal("M", Global.F24.estrai_sesso("RSSMRA80A40F205X"))
        Assert.Equal("F", Global.F24.estrai_sesso("RSSMRA80A41F205X"))
        ' Day 41 minus 40 is 01, and A is January.
        Assert.Equal("01011980", Global.F24.estrai_datanascita("RSSMRA80A41F205X"))
        Dim lettere = "ABCDEHLMPRST"
        For k = 0 To 11
            ' The letters, in this order, give months 01 to 12; day 55 minus 40 gives 15.
            Assert.Equal("15" & (k + 1).ToString("00") & "1975", Global.F24.estrai_datanascita("RSSMRA75" & lettere(k) & "55F205X"))
        Next
        ' A letter outside the list gives month 00.
        Assert.Equal("15001975", Global.F24.estrai_datanascita("RSSMRA75Z15F205X"))
        Assert.Equal("000000000123450", Global.F24.converti_n_str_ade(1234.5D))
        Assert.Equal("000000000000001", Global.F24.converti_n_str_ade(0.01D))
    End Sub
End Class
