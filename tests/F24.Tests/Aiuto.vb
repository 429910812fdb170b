Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
<Assembly: AssemblyFixture(GetType(Chiusura))>

''' <summary>Disposes the main form on its own thread once the tests are over.</summary>
Public Class Chiusura
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        SuUi(Sub() Global.F24.My.MyProject.Forms.F24.Dispose())
    End Sub
End Class

''' <summary>
''' What the tests share: one thread for the windows, as the program has, the form's default
''' instance, answers to the windows the code opens, and rows in the E2000 database.
''' </summary>
Module Aiuto
    Private ReadOnly coda As New BlockingCollection(Of Action)
    Private filo As Thread

    ''' <summary>Runs azione on the windows thread and waits for it.</summary>
    Public Sub SuUi(azione As Action)
        SyncLock coda
            If filo Is Nothing Then
                filo = New Thread(Sub()
                                      For Each a In coda.GetConsumingEnumerable()
                                          a()
                                      Next
                                  End Sub)
                filo.SetApartmentState(ApartmentState.STA)
                filo.IsBackground = True
                filo.Start()
            End If
        End SyncLock
        Dim errore As Exception = Nothing
        Using fatto As New ManualResetEventSlim
            coda.Add(Sub()
                         Try
                             azione()
                         Catch ex As Exception
                             errore = ex
                         End Try
                         fatto.Set()
                     End Sub)
            fatto.Wait()
        End Using
        If errore IsNot Nothing Then Throw New Exception(errore.ToString(), errore)
    End Sub

    ''' <summary>The main form as the program joins it: the default instance, shown.</summary>
    Public Function Maschera() As Global.F24.F24
        Dim f = Global.F24.My.MyProject.Forms.F24
        If Not f.Visible Then f.Show()
        Return f
    End Function

    ''' <summary>
    ''' Runs azione on the windows thread; every window that opens meanwhile is handed to
    ''' rispondi, which answers it. Message boxes are closed and their texts returned.
    ''' </summary>
    Public Function ConRisposte(azione As Action, Optional rispondi As Action(Of Form) = Nothing) As List(Of String)
        Dim messaggi As New List(Of String)
        SuUi(Sub()
                 Dim visti As New HashSet(Of Form)
                 Dim timer As New System.Windows.Forms.Timer With {.Interval = 200}
                 AddHandler timer.Tick,
                     Sub()
                         For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                             If f Is Global.F24.My.MyProject.Forms.F24 OrElse Not f.Visible OrElse visti.Contains(f) Then Continue For
                             visti.Add(f)
                             If f.GetType().Name = "MessageBoxForm" Then
                                 messaggi.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                                 f.Close()
                             ElseIf rispondi IsNot Nothing Then
                                 rispondi(f)
                             End If
                         Next
                     End Sub
                 timer.Start()
                 Try
                     azione()
                 Finally
                     timer.Dispose()
                 End Try
             End Sub)
        Return messaggi
    End Function

    ''' <summary>The button of a dialog's window with the given text.</summary>
    Public Function Pulsante(f As Form, testo As String) As Button
        Return f.Controls.OfType(Of Button)().Single(Function(b) b.Text = testo)
    End Function

    ''' <summary>Runs sql on the E2000 database with its values bound to the ? placeholders.</summary>
    Public Sub Sql(testo As String, ParamArray valori As Object())
        Using cn As New OdbcConnection("Dsn=E2000;uid=;pwd=")
            cn.Open()
            Using cmd As New OdbcCommand(testo, cn)
                For Each v In valori
                    cmd.Parameters.AddWithValue("?", If(v, DBNull.Value))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Empties print run id, then adds one row per tributi: (Azienda, codes and amounts...).</summary>
    Public Sub Stampa(id As Integer, ParamArray righe As Object()())
        Sql("delete from st_ElRitF24 where NumeroStampa = ?", id)
        For Each r In righe
            Dim valori As New List(Of Object) From {id, r(0), "Marzo", "2026"}
            For k = 1 To 12
                valori.Add(If(k < r.Length, r(k), If(k Mod 2 = 0, CObj(0), Nothing)))
            Next
            Sql("insert into st_ElRitF24 (NumeroStampa, Azienda, MeseStampa, AnnoStampa, CodiceTributo1, RitEuro1, CodiceTributo2, RitEuro2, CodiceTributo3, RitEuro3, CodiceTributo4, RitEuro4, CodiceTributo5, RitEuro5, CodiceTributo6, RitEuro6) values (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)", valori.ToArray())
        Next
    End Sub

    ''' <summary>A condominium with its administrator and its mav row with a null esercizio.</summary>
    Public Sub Condominio(azienda As String, codiceFiscale As String, iban As String, Optional esercizio As String = Nothing)
        Sql("delete from condominio where Azienda = ?", azienda)
        Sql("delete from mav where Azienda = ?", azienda)
        Sql("insert into condominio values (?, ?, 'ST1', ?, 'Milano', 'MI', '20100')", azienda, codiceFiscale, "Via Roma 1 " & azienda)
        Sql("insert into mav values (?, ?, ?, '12345', ?, 'Amministrazione')", azienda, esercizio, iban, "Condominio " & azienda)
        Sql("delete from amministrazione where Codice_Studio = 'ST1'")
        Sql("insert into amministrazione values ('ST1', 'RSSMRA80A52F205X', 'Rossi', 'Maria', 'Milano', 'MI', 'Via Verdi 2', 'Torino', 'TO', '10100')")
    End Sub

    Public Const IBAN As String = "IT60X0542811101000000123456"

    ''' <summary>Generates print run id into a new temporary folder, in the layout chosen.</summary>
    Public Function Genera(id As Integer, cbi As Boolean, Optional messaggi As List(Of String) = Nothing) As String
        Dim cartella = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(cartella)
        Dim m = ConRisposte(Sub()
                                Dim f = Maschera()
                                If cbi Then f.CBI_radio_btn.Checked = True Else f.AgenziaEntrate_radio_btn.Checked = True
                                f.f24directory.Text = cartella
                                Global.F24.n_progressivo = id
                                f.Genera_Button.PerformClick()
                            End Sub)
        If messaggi IsNot Nothing Then messaggi.AddRange(m)
        Return cartella
    End Function
End Module
