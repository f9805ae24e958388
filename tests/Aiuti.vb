<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a data folder made for each test, the jobs window opened as the start
''' opens it, its toolbar, keys and grids, and a user who answers the dialogs that a step opens.
''' </summary>
Public Module Aiuti

  Private ReadOnly collAzioni As New Queue(Of Action(Of Form))
  Private ReadOnly collViste As New HashSet(Of Form)
  Private tmrUtente As Timer
  Private intAttesa As Integer

  ''' <summary>
  ''' A data folder with three employees (one gone), three schedules, recorded hours and, unless
  ''' asked otherwise, two jobs: 1 (Ponte, March to December 2026, schedules 1 and 2, employee 1) and
  ''' 2 (Strada, open).
  ''' </summary>
  Public Function NuovaCartella(Optional ByVal ConCommesse As Boolean = True) As String
    Dim strCartella As String = IO.Path.Combine(IO.Path.GetTempPath, "commesse-" & Guid.NewGuid.ToString("N"))
    Dim cs As New ConfigurazioniSoftware(strCartella)
    cs.SalvaArchivio(Tabella("Codice Int32,Cognome,Nome,Squadra,DataAssunzione DateTime,DataLicenziamento DateTime",
      {1, "Rossi", "Mario", "Alfa", #1/1/2020#, DBNull.Value}, {2, "Bianchi", "Luca", "Beta", #3/1/2021#, DBNull.Value}, {3, "Verdi", "Anna", "Alfa", #1/1/2019#, #1/1/2022#}), "Dipendenti.xml")
    cs.SalvaArchivio(Tabella("Codice Int32,Descrizione,HasGiorniDefinition Boolean,HasDefault Boolean,ColoreTesto,ColoreSfondo",
      {1, "Ordinario", False, True, "-1", "-16776961"}, {2, "Ferie", True, False, "-16777216", "-256"}, {3, "Straordinario", False, True, "-16777216", "-65536"}), "OrariConfigurazione.xml")
    cs.SalvaArchivio(Tabella("Data DateTime,DipendenteCodice Int32,CommessaCodice Int32,CodiceOrario Int32,Giorni Double,Ore Int32,Minuti Int32",
      {#3/2/2026#, 1, 1, 1, 0, 7, 45}, {#3/3/2026#, 2, 1, 1, 0, 0, 90}, {#3/4/2026#, 1, 1, 2, 1, 0, 0}, {#3/5/2026#, 1, 2, 1, 0, 4, 0}), "Ore.xml")
    If ConCommesse Then
      cs.SalvaArchivio(Tabella("Codice Int32,Descrizione,Cliente,OrariValidi,DataInizio DateTime,DataFine DateTime,Note,DipendentiValidi",
        {1, "Ponte", "Comune", "1,2,", #3/1/2026#, #12/31/2026#, "", "1,"}, {2, "Strada", "Anas", "", #1/1/2026#, #1/1/2026#, "Nota", ""}), "Commesse.xml")
    End If
    Return strCartella
  End Function

  ''' <summary>
  ''' An archive file of the folder as the program stores it.
  ''' </summary>
  Public Function Archivio(ByVal Cartella As String, ByVal NomeFile As String) As DataTable
    Return New ConfigurazioniSoftware(Cartella).LeggiArchivio(NomeFile)
  End Function

  Private Function Tabella(ByVal Colonne As String, ByVal ParamArray Righe As Object()()) As DataTable
    Dim dt As New DataTable
    For Each strColonna As String In Colonne.Split(","c)
      Dim strParti As String() = (strColonna & " String").Split(" "c)
      dt.Columns.Add(strParti(0), Type.GetType("System." & strParti(1)))
    Next
    For Each objRiga As Object() In Righe
      dt.Rows.Add(objRiga)
    Next
    Return dt
  End Function

  ''' <summary>
  ''' The jobs window on the folder, as Avvio.Main sets it up; the user's dialogs are answered
  ''' by what the test queued with Poi.
  ''' </summary>
  Public Function Apri(ByVal Cartella As String, Optional ByVal Ricerca As Boolean = False) As Commesse.Anagrafica
    If tmrUtente Is Nothing Then
      tmrUtente = New Timer With {.Interval = 100}
      AddHandler tmrUtente.Tick, AddressOf Utente
      tmrUtente.Start()
    End If
    Dim frm As New Commesse.Anagrafica With {.ConfigurazioniSoftware = New ConfigurazioniSoftware(Cartella), .RicercaDaMenu = Ricerca}
    collViste.Add(frm)
    frm.Show()
    Application.DoEvents()
    Return frm
  End Function

  ''' <summary>
  ''' Queues what the user does in the next dialog that opens.
  ''' </summary>
  Public Sub Poi(ByVal Azione As Action(Of Form))
    collAzioni.Enqueue(Azione)
  End Sub

  ''' <summary>
  ''' Queues the answer to the next message box, and keeps its text.
  ''' </summary>
  Public Sub Rispondi(ByVal Risposta As DialogResult, Optional ByVal Testo As Text.StringBuilder = Nothing)
    Poi(Sub(frm)
          If Testo IsNot Nothing Then Testo.Append(frm.Text & ":" & String.Join("|", frm.GetType.GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) f.GetValue(frm))))
          frm.Controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = Risposta.ToString).PerformClick()
        End Sub)
  End Sub

  ''' <summary>
  ''' Hands the next new dialog to the queued action; one that nothing waits for is closed after
  ''' a few seconds, so that a failing test doesn't hang.
  ''' </summary>
  Private Sub Utente(ByVal sender As Object, ByVal e As EventArgs)
    For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList
      If frm.Visible AndAlso Not collViste.Contains(frm) Then
        If collAzioni.Count = 0 Then
          intAttesa += 1
          If intAttesa > 50 Then frm.Close()
          Return
        End If
        collViste.Add(frm)
        Dim objAzione As Action(Of Form) = collAzioni.Dequeue()
        frm.BeginInvoke(Sub() objAzione(frm))
        Exit For
      End If
    Next
    intAttesa = 0
  End Sub

  ''' <summary>
  ''' Lets the queued dialogs run until none is left.
  ''' </summary>
  Public Sub Attendi()
    Dim datFine As Date = Now.AddSeconds(20)
    Do While collAzioni.Count > 0 AndAlso Now < datFine
      Application.DoEvents()
      Threading.Thread.Sleep(20)
    Loop
    For i As Integer = 1 To 5
      Application.DoEvents()
    Next
  End Sub

  Public Function Campo(Of T)(ByVal Oggetto As Object, ByVal Nome As String) As T
    Return CType(Oggetto.GetType.GetField(Nome, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Oggetto), T)
  End Function

  ''' <summary>
  ''' Calls a protected or private method, such as an On... that a user's action raises.
  ''' </summary>
  Public Function Chiama(ByVal Oggetto As Object, ByVal Tipo As Type, ByVal Nome As String, ByVal ParamArray Argomenti As Object()) As Object
    Return Tipo.GetMethod(Nome, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).Invoke(Oggetto, Argomenti)
  End Function

  ''' <summary>
  ''' A click on the toolbar button with that Tag.
  ''' </summary>
  Public Sub Premi(ByVal frm As Form, ByVal Funzione As String)
    Dim tlb As ToolBar = frm.Controls.OfType(Of ToolBar).First
    Chiama(tlb, GetType(ToolBar), "OnButtonClick", New ToolBarButtonClickEventArgs(tlb.Buttons.Cast(Of ToolBarButton).First(Function(b) Funzione.Equals(b.Tag))))
    Attendi()
  End Sub

  ''' <summary>
  ''' A click on a button of a dialog, by its field name.
  ''' </summary>
  Public Sub Bottone(ByVal frm As Form, ByVal Nome As String)
    Campo(Of Button)(frm, Nome).PerformClick()
  End Sub

  Public Sub Tasto(ByVal frm As Form, ByVal Tasto As Keys)
    Chiama(frm, GetType(Control), "OnKeyDown", New KeyEventArgs(Tasto))
    Attendi()
  End Sub

  ''' <summary>
  ''' A click on a cell of a grid of the maker's, by row and data field.
  ''' </summary>
  Public Sub Clic(ByVal Griglia As MyDataGrid, ByVal Riga As Integer, ByVal DataField As String)
    Dim colVista As DataGridViewColumn = Griglia.Vista.Columns.Cast(Of DataGridViewColumn).First(Function(c) c.DataPropertyName = DataField)
    Griglia.Vista.CurrentCell = Griglia.Vista(colVista.Index, Riga)
    Dim e As New DataGridViewCellEventArgs(colVista.Index, Riga)
    Chiama(Griglia.Vista, GetType(DataGridView), "OnCellClick", e)
    Chiama(Griglia.Vista, GetType(DataGridView), "OnCellContentClick", e)
    Attendi()
  End Sub

  ''' <summary>
  ''' Closes every window of the test without questions.
  ''' </summary>
  Public Sub Chiudi()
    For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList
      frm.Dispose()
    Next
    collViste.Clear()
    collAzioni.Clear()
  End Sub

End Module
