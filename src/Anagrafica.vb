Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Data
Imports Configurazioni
Imports C1.Win.C1TrueDBGrid
Imports Configurazioni.MyObjDefinition
Imports FunzioniComuni
Imports DevComponents.DotNetBar.Controls
Imports System.Globalization.CultureInfo


Public Class Anagrafica

  '--- Variabili di configurazione software.
  Private _ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware
  ''' <summary>
  ''' File helper used only for existence tests. The job archive file decides whether the navigation
  ''' list, the client list and preview or print are available, and the background image file
  ''' decides whether ConfiguraOggetti loads it.
  ''' </summary>
  Private ReadOnly FunzioniFiles As New GestioneFiles
  ''' <summary>
  ''' Read once by Anagrafica_Load: when True and jobs exist, the form opens on the search dialog
  ''' instead of the first job.
  ''' </summary>
  Private _RicercaDaMenu As Boolean = False

  '--- Classi per la gestione degli archivi.
  Private ReadOnly GestioneDipendenti As New Configurazioni.Dipendenti
  ''' <summary>
  ''' Owns dtArchivio, the in-memory job table that navigation, save and delete work on; SaveTable
  ''' writes it back to disk and Anagrafica_Disposed releases it.
  ''' </summary>
  Private ReadOnly GestioneCommesse As New Configurazioni.Commesse
  Private ReadOnly GestioneOrariConfigurazione As New Configurazioni.OrariConfigurazione

  ''' <summary>
  ''' Backing table of the employee grid, one row per employee active today, rebuilt by ShowData;
  ''' its HasChanged column tells SALVA whose standard hours must be rewritten.
  ''' </summary>
  Private ReadOnly dtDipendenti As New DataTable
  ''' <summary>
  ''' Single-row table of the current job's totals, with a Giorni_, Ore_ and Minuti_ column for each
  ''' schedule code, created in DefinizioneGrid and filled in ShowData.
  ''' </summary>
  Private ReadOnly dtTotali As New DataTable

  ''' <summary>
  ''' Attachments of the shown job: loaded by ShowData, replaced by the Allegati dialog and written
  ''' by SALVA under the job code.
  ''' </summary>
  Private AllegatiList As New List(Of AllegatoCommessaClass)

  ''' <summary>
  ''' View bound to gridDipendenti; cmbSquadra filters it by team, and the standard-hours button
  ''' briefly filters it by employee id.
  ''' </summary>
  Private dvDipendenti As DataView
  ''' <summary>
  ''' Archive row of the job on screen. ABBANDONA and preview refill the form from it, SALVA updates
  ''' it in place when the code box is locked, and ELIMINA removes it.
  ''' </summary>
  Private RowCommessa As DataRow
  ''' <summary>
  ''' Dirty flag set by typing, grid edits, standard hours and attachments, and cleared after any
  ''' save or reload; while True, closing, navigating, new, search and preview first ask a Yes/No
  ''' question that defaults to No.
  ''' </summary>
  Private bModifica As Boolean

  ''' <summary>
  ''' Builds the designer-declared components; every visible control is created, positioned and
  ''' added later in Anagrafica_Load.
  ''' </summary>
  Public Sub New()
    Me.InitializeComponent()
  End Sub

  ''' <summary>
  ''' Must be assigned before the form loads, because Load and every handler read texts, keys,
  ''' images and form helpers through it.
  ''' </summary>
  Public Property ConfigurazioniSoftware() As Configurazioni.ConfigurazioniSoftware
    Get
      Return _ConfigurazioniSoftware
    End Get
    Set(ByVal value As Configurazioni.ConfigurazioniSoftware)
      _ConfigurazioniSoftware = value
    End Set
  End Property

  ''' <summary>
  ''' Builds the whole screen in code, then picks what to show: the first job, a search result, or a
  ''' blank new job when the archive is empty.
  ''' </summary>
  Private Sub Anagrafica_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
    AddHandler tlbStandard.ButtonClick, AddressOf tlbStandard_ButtonClick
    AddHandler txtDataFine.ValueChanged, AddressOf txtDate_Selecting
    AddHandler gridTotali.FetchCellStyle, AddressOf gridTotali_FetchCellStyle
    AddHandler cmbSquadra.SelectedIndexChanged, AddressOf cmbSquadra_SelectedIndexChanged
    AddHandler gridDipendenti.BeforeColUpdate, AddressOf gridDipendenti_BeforeColUpdate
    AddHandler gridDipendenti.ButtonClick, AddressOf gridDipendenti_ButtonClick
    AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

    ' Kept hidden while controls are added and resized; the branches at the end make it visible
    ' again, or RicercaCommessa does after a choice.
    Visible = False

    '--- Definizione dell'oggetto Container standard e dei tratti comuni.
    ConfigurazioniSoftware.DefinizioneObjStd(Me, "")

    ' Title combines two language texts with the application version.
    Text = ConfigurazioniSoftware.DescrizioniInLingua(777) & " (" & ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Versione) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"

    '--- Assegnazione della classe di gestione dell'archivio.
    GestioneDipendenti.ConfigurazioniSoftware = ConfigurazioniSoftware
    ' Each archive helper needs the configuration before its first Load call below.
    GestioneCommesse.ConfigurazioniSoftware = ConfigurazioniSoftware
    GestioneOrariConfigurazione.ConfigurazioniSoftware = ConfigurazioniSoftware

    '-- Carimento tabelle collegate.
    GestioneDipendenti.Load("")

    '--- Definizione della testata della form ed inserimento oggetti.
    With tlbStandard
      ' Buttons are matched later by their Tag text in tlbStandard_ButtonClick, so the order here
      ' only sets their position on the bar.
      .Buttons.Add(tlbBtnHelp)              'HELP
      .Buttons.Add(tlbBtnNuovo)             'NUOVO
      .Buttons.Add(tlbBtnSalva)             'SALVA
      .Buttons.Add(tlbBtnAbbandona)         'ABBANDONA
      .Buttons.Add(tlbBtnElimina)           'ELIMINA
      .Buttons.Add(tlbSep1)
      .Buttons.Add(tlbBtnPrimo)             'PRIMO
      .Buttons.Add(tlbBtnPrecedente)        'PRECEDENTE
      .Buttons.Add(tlbBtnSuccessivo)        'SUCCESSIVO
      .Buttons.Add(tlbBtnUltimo)            'ULTIMO
      .Buttons.Add(tlbBtnTrova)             'TROVA
      .Buttons.Add(tlbBtnVideo)             'VIDEO
      .Buttons.Add(tlbBtnStampa)            'STAMPA
      .Buttons.Add(tlbBtnAllegati)          'ALLEGATI
      .ImageList = ConfigurazioniSoftware.imlStandard
      With tlbBtnHelp
        .ImageKey = "HELP"
        .IndiceDescrizione = 3
        .Tag = "HELP"
      End With
      With tlbBtnNuovo
        .ImageKey = "NUOVO"
        .IndiceDescrizione = 39
        .Tag = "NUOVO"
      End With
      With tlbBtnSalva
        .ImageKey = "SALVA"
        .IndiceDescrizione = 40
        .Tag = "SALVA"
      End With
      With tlbBtnAbbandona
        .ImageKey = "ABBANDONA"
        .IndiceDescrizione = 41
        .Tag = "ABBANDONA"
      End With
      With tlbBtnElimina
        .ImageKey = "ELIMINA"
        .IndiceDescrizione = 42
        .Tag = "ELIMINA"
      End With

      '-- Separatore
      tlbSep1.Style = ToolBarButtonStyle.Separator

      '-- Pulzanti primo, precedente, --
      With tlbBtnPrimo
        .ImageKey = "PRIMO"
        .IndiceDescrizione = 43
        .Tag = "PRIMO"
      End With
      With tlbBtnPrecedente
        .ImageKey = "PRECEDENTE"
        .IndiceDescrizione = 44
        .Tag = "PRECEDENTE"
      End With
      With tlbBtnSuccessivo
        .ImageKey = "SUCCESSIVO"
        .IndiceDescrizione = 45
        .Tag = "SUCCESSIVO"
      End With
      With tlbBtnUltimo
        .ImageKey = "ULTIMO"
        .IndiceDescrizione = 46
        .Tag = "ULTIMO"
      End With

      With tlbBtnTrova
        .ImageKey = "TROVA"
        .IndiceDescrizione = 47
        .Tag = "TROVA"
      End With
      With tlbBtnVideo
        .ImageKey = "VIDEO"
        .IndiceDescrizione = 48
        .Tag = "VIDEO"
      End With
      With tlbBtnStampa
        .ImageKey = "STAMPA"
        .IndiceDescrizione = 49
        .Tag = "STAMPA"
      End With

      With tlbBtnAllegati
        .ImageKey = "ATTACH"
        .IndiceDescrizione = 811
        .Tag = "ALLEGATI"
      End With

    End With
    Controls.Add(tlbStandard)

    With lblCodice
      .IndiceDescrizione = 778
      .PosizioneRiga = 1
      .PosizioneColonna = 1
    End With
    Controls.Add(lblCodice)
    With txtCodice
      .PosizioneRiga = lblCodice.PosizioneRiga
      .PosizioneColonna = 2
      .DataField = "Codice"
      .Definisci_Limiti(9999999, 0, 0)
      ' The code box starts locked. NUOVO unlocks it so a code may be typed, SALVA and ABBANDONA
      ' lock it again, and SALVA treats an unlocked box as a request to create a job with the
      ' typed code.
      .Enabled = False
    End With
    Controls.Add(txtCodice)

    With lblDescrizione
      .IndiceDescrizione = 779
      .PosizioneRiga = lblCodice.PosizioneRiga + 1
      .PosizioneColonna = lblCodice.PosizioneColonna
    End With
    Controls.Add(lblDescrizione)
    With txtDescrizione
      .PosizioneRiga = lblDescrizione.PosizioneRiga
      .PosizioneColonna = txtCodice.PosizioneColonna
      .DataField = "Descrizione"
      .Definisci_MaxLenght(200)
    End With
    Controls.Add(txtDescrizione)

    With lblCliente
      .IndiceDescrizione = 780
      .PosizioneRiga = lblDescrizione.PosizioneRiga + 1
      .PosizioneColonna = lblCodice.PosizioneColonna
    End With
    Controls.Add(lblCliente)
    With cmbCliente
      .PosizioneRiga = lblCliente.PosizioneRiga
      .PosizioneColonna = txtCodice.PosizioneColonna
      .DataField = "Cliente"
      .Definisci_MaxLenght(200)
      .AutoCompleteSource = AutoCompleteSource.ListItems
      .AutoCompleteMode = AutoCompleteMode.SuggestAppend
      .Sorted = True
    End With
    Controls.Add(cmbCliente)

    ' Rows are layout rows for the standard layout helper. panelOrari and panelDipendenti share
    ' one row, and ConfiguraOggetti places the employee panel to the right of the schedules panel.
    panelOrari.PosizioneRiga = lblCliente.PosizioneRiga + 1
    Controls.Add(panelOrari)
    With lblOrariValidi
      .IndiceDescrizione = 781
      .PosizioneRiga = 1
      .PosizioneColonna = 1
    End With
    panelOrari.Controls.Add(lblOrariValidi)
    With tvwOrariValidi
      .PosizioneRiga = lblOrariValidi.PosizioneRiga
      .PosizioneColonna = lblOrariValidi.PosizioneColonna + 1
      .ImageList = ConfigurazioniSoftware.imlCheck
      .DataField = "OrariValidi"
      .MaxVisibleNodes = 10
    End With
    panelOrari.Controls.Add(tvwOrariValidi)

    '--- Riempimento albero ---
    For Each objOrario As OrarioConfigurazioneClass In GestioneOrariConfigurazione.Load("", False, False, False, False)
      Dim nodoElemento As New MyTreeViewNodeCheck
      nodoElemento.Tag = objOrario.Codice
      nodoElemento.Text = objOrario.Descrizione
      tvwOrariValidi.Nodes.Add(nodoElemento)
    Next

    With panelDipendenti
      .PosizioneRiga = panelOrari.PosizioneRiga
      .Style.Border = DevComponents.DotNetBar.eStyleBorderType.None
      .Tag = "NOBORDER-SPACEMIN"
    End With
    Controls.Add(panelDipendenti)
    With lblSquadra
      .IndiceDescrizione = 900
      .PosizioneRiga = 1
      .PosizioneColonna = 1
    End With
    panelDipendenti.Controls.Add(lblSquadra)
    With cmbSquadra
      .PosizioneRiga = lblSquadra.PosizioneRiga
      .PosizioneColonna = lblSquadra.PosizioneColonna + 1
      .DropDownStyle = ComboBoxStyle.DropDownList
      .Width = My.Computer.Screen.Bounds.Width * 0.2
    End With
    panelDipendenti.Controls.Add(cmbSquadra)
    With cmbSquadra
      .ValueMember = "Squadra"
      .DisplayMember = "Squadra"
      ' Index 0 of this team list clears the filter in cmbSquadra_SelectedIndexChanged, so the
      ' list's first entry acts as all teams.
      .DataSource = GestioneDipendenti.GetSquadre(True)
    End With

    '--- Definizione della griglia.
    DefinizioneGrid()

    With lblDataInizio
      .IndiceDescrizione = 782
      .PosizioneRiga = panelOrari.PosizioneRiga + 1
      .PosizioneColonna = lblCodice.PosizioneColonna
    End With
    Controls.Add(lblDataInizio)
    With txtDataInizio
      .PosizioneRiga = lblDataInizio.PosizioneRiga
      .PosizioneColonna = txtCodice.PosizioneColonna
      .DataField = "DataInizio"
    End With
    Controls.Add(txtDataInizio)

    ' The end date label and box get no column; ConfiguraOggetti places them by pixel to the right
    ' of the start date.
    With lblDataFine
      .IndiceDescrizione = 783
      .PosizioneRiga = lblDataInizio.PosizioneRiga
    End With
    Controls.Add(lblDataFine)
    With txtDataFine
      .PosizioneRiga = lblDataFine.PosizioneRiga
      .DataField = "DataFine"
    End With
    Controls.Add(txtDataFine)

    With lnkNoDataFine
      .PosizioneRiga = txtDataFine.PosizioneRiga
      ' The link is tied to the end-date box. A blank end date is shown through the box's
      ' NoDataValue custom format, which SALVA and ShowData test.
      .txtControlData = txtDataFine
    End With
    Controls.Add(lnkNoDataFine)

    ' The totals grid takes its own row between the dates and the notes; DefinizioneGrid has
    ' already added it to Controls.
    gridTotali.PosizioneRiga = txtDataFine.PosizioneRiga + 1

    With lblNote
      .IndiceDescrizione = 784
      .PosizioneRiga = gridTotali.PosizioneRiga + 1
      .PosizioneColonna = lblCodice.PosizioneColonna
    End With
    Controls.Add(lblNote)
    With txtNote
      .PosizioneRiga = lblNote.PosizioneRiga
      .PosizioneColonna = txtCodice.PosizioneColonna
      .DataField = "Note"
      .Multiline = True
      .Definisci_MaxLenght(250)
      .Height = .Height * 5
    End With
    Controls.Add(txtNote)

    ' Hidden combo used only as an ordered cursor over job codes. PRIMO, PRECEDENTE, SUCCESSIVO
    ' and ULTIMO move its SelectedIndex and fetch the row through its SelectedValue.
    cmbCommesseMuovi.Visible = False
    Controls.Add(cmbCommesseMuovi)

    With btnAnnulla
      .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
      .PosizioneRiga = txtNote.PosizioneRiga + 1
    End With
    Controls.Add(btnAnnulla)

    '--- Parametrizzazione degli oggetti.
    ConfiguraOggetti()

    '--- Visualizza pulsante trova in base al file di archivio commesse.
    If FunzioniFiles.File.TestaEsistenza(GestioneCommesse.FileArchivio) Then
      ' Without the archive file the navigation combo stays unbound and the client list stays
      ' empty; SALVA binds the combo after the first save.
      With cmbCommesseMuovi
        .DisplayMember = "Codice"
        .ValueMember = "Codice"
        .DataSource = GestioneCommesse.Load("", False, False, Date.MinValue, False)
      End With
      For Each strCliente As String In GestioneCommesse.GetClienti(False)
        cmbCliente.Items.Add(strCliente)
      Next
    End If

    '-- Visualizzazione del primo record se ricerca non da mneu
    If GestioneCommesse.dtArchivio.Rows.Count > 0 Then
      '--- Visualizza la prima riga al caricamento.
      If RicercaDaMenu Then
        ' RicercaCommessa makes the form visible after a choice, or closes it if the search is
        ' cancelled.
        RicercaCommessa()
      Else
        FunzioniToolbar("PRIMO")
        Visible = True
      End If
    Else
      ' With no jobs stored, the form opens as a blank new job.
      FunzioniToolbar("NUOVO")
      Visible = True
    End If

    '-- Setta in tab order su dipendenti
    cmbSquadra.SelectedIndex = 0
  End Sub

  ''' <summary>
  ''' Enter acts as Tab everywhere except the multiline notes, where it has to insert a new line.
  ''' </summary>
  Private Sub Anagrafica_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles MyBase.KeyPress
    If ActiveControl IsNot txtNote AndAlso e.KeyChar = ChrW(Keys.Enter) Then
      SendKeys.Send(vbTab)
    Else
      ' Any other key marks the job dirty when the active control's text differs from its stored
      ' OldValue, ignoring case and outer spaces. Grids are skipped because
      ' gridDipendenti_BeforeColUpdate handles their edits.
      If Not bModifica AndAlso Not TypeOf (ActiveControl) Is MyDataGrid AndAlso objActiveControl.Oggetto.Text.Trim.ToUpper <> objActiveControl.OldValue.Trim.ToUpper Then
        bModifica = True
      End If
    End If
  End Sub

  Private Sub Anagrafica_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown
    ' Function keys mirror the toolbar actions; the help topic name depends on the user language.
    If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
      If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
        ConfigurazioniSoftware.Help_Avvia("Anagrafica Commesse")
      Else
        ConfigurazioniSoftware.Help_Avvia("Jobs File")
      End If
    ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Nuovo Then
      FunzioniToolbar("NUOVO")
    ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Salva Then
      FunzioniToolbar("SALVA")
    ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Abbandona Then
      FunzioniToolbar("ABBANDONA")
    ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Elimina Then
      FunzioniToolbar("ELIMINA")
    ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Ricerca Then
      FunzioniToolbar("TROVA")
    End If
  End Sub

  Private Sub Anagrafica_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
    ' Answering No cancels the close and keeps the edits. Yes, or a form with no edits, disposes
    ' the form without saving anything.
    If bModifica Then
      If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(107) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(108), ConfigurazioniSoftware.DescrizioniInLingua(109), MessageBoxButtons.YesNo, MessageBoxIcon.Question _
                      , MessageBoxDefaultButton.Button2) = DialogResult.No Then
        e.Cancel = True
      Else
        Dispose()
      End If
    Else
      Dispose()
    End If
  End Sub

  ''' <summary>
  ''' Releases the job table held in memory once the form is gone.
  ''' </summary>
  Private Sub Anagrafica_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Disposed
    '--- Chiusura della classe di gestione dell'archivio.
    GestioneCommesse.dtArchivio.Dispose()
    If BackgroundImage IsNot Nothing Then BackgroundImage.Dispose()
  End Sub

  Private Sub btnAnnulla_Click(ByVal sender As Object, ByVal e As EventArgs)
    Close()
  End Sub

  ''' <summary>
  ''' Runs after every control exists, because it sizes and places the form from their final
  ''' positions.
  ''' </summary>
  Private Sub ConfiguraOggetti()
    ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

    '--- Aggiunta al tooltip su tasto help dei tasti funzione legati alla form.
    tlbBtnHelp.ToolTipText &= " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
    ' Each tooltip gets the name of its function key appended, so the shortcuts handled by
    ' Anagrafica_KeyDown can be seen on the bar.
    tlbBtnNuovo.ToolTipText &= " (" & ConfigurazioniSoftware.Constants.Key.Nuovo.ToString & ")"
    tlbBtnSalva.ToolTipText &= " (" & ConfigurazioniSoftware.Constants.Key.Salva.ToString & ")"
    tlbBtnAbbandona.ToolTipText &= " (" & ConfigurazioniSoftware.Constants.Key.Abbandona.ToString & ")"
    tlbBtnElimina.ToolTipText &= " (" & ConfigurazioniSoftware.Constants.Key.Elimina.ToString & ")"
    tlbBtnTrova.ToolTipText &= " (" & ConfigurazioniSoftware.Constants.Key.Ricerca.ToString & ")"

    ' Gaps scale with the screen width factor; for example, a factor of 1.5 makes the gap between
    ' the start date box and the end label 30 pixels.
    lblDataFine.Left = txtDataInizio.Left + txtDataInizio.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
    txtDataFine.Left = lblDataFine.Left + lblDataFine.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
    lnkNoDataFine.Left = txtDataFine.Left + txtDataFine.Width + 5 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
    gridTotali.Left = txtCodice.Left
    panelOrari.Left = lblCodice.Left
    panelDipendenti.Left = panelOrari.Left + panelOrari.Width + 10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

    ' Form width follows the rightmost edge among the description box, end date, both panels and
    ' the totals grid; the close button is right-aligned to that edge.
    Dim intLarghezzaMax As Integer = txtDescrizione.Left + txtDescrizione.Width
    intLarghezzaMax = Math.Max(intLarghezzaMax, txtDataFine.Left + txtDataFine.Width)
    intLarghezzaMax = Math.Max(intLarghezzaMax, panelOrari.Left + panelOrari.Width)
    intLarghezzaMax = Math.Max(intLarghezzaMax, gridTotali.Left + gridTotali.Width)
    intLarghezzaMax = Math.Max(intLarghezzaMax, panelDipendenti.Left + panelDipendenti.Width)

    btnAnnulla.Left = intLarghezzaMax - btnAnnulla.Width
    Width = btnAnnulla.Left + btnAnnulla.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
    Height = btnAnnulla.Top + btnAnnulla.Height + 45 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo

    ' The background image is loaded only when the option holds a path and that file exists.
    If ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 Then
      If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.CurrentOptions.FileSfondo) Then
        BackgroundImage = Image.FromFile(ConfigurazioniSoftware.CurrentOptions.FileSfondo)
      End If
    End If

    ' Keeps the toolbar's tooltip area flush with the right edge of the resized form.
    tlbStandard.ToolTip.Left = Width - tlbStandard.ToolTip.Width
    tlbStandard.ToolTip.Height = tlbStandard.Height

    CenterToScreen()
  End Sub

  ''' <summary>
  ''' Defines both grids once at load. The column names created here are the keys that ShowData,
  ''' SALVA and gridTotali_FetchCellStyle rely on.
  ''' </summary>
  Private Sub DefinizioneGrid()
    With dtDipendenti.Columns
      .Add("HasChanged", GetType(Boolean))          'Serve a sapere se l'utente ha modificato i dati
      .Add("DipendenteID", GetType(Integer))
      .Add("DipendenteDescrizione", GetType(String))
      .Add("Squadra", GetType(String))
      .Add("DipendenteIsAbilitato", GetType(Boolean))
      .Add("OrariDescrizione", GetType(String))
      ' Holds the list object itself, which is handed to the OrariStandard dialog and taken back
      ' from it.
      .Add("OrariStandard", GetType(List(Of OrarioStandardClass)))
      .Add("HasOrariStandard", GetType(Boolean))    'Serve solo per l'ordinamento
    End With

    '--- COLONNA: Codice dipendente ---
    With gridDipendenti_colDipendenteID
      .DataField = "DipendenteID"
      .Visibile = False
    End With

    '--- COLONNA: Descrizione dipendente ---
    With gridDipendenti_colDipendenteDescrizione
      .IndiceDescrizione = 816      'Dipendente
      .DataField = "DipendenteDescrizione"
      .Locked = True
      .Width = My.Computer.Screen.Bounds.Width * 0.15
    End With

    '--- COLONNA: Dipendente abilitato ----
    Dim vimIsAbilitatoON As New ValueItem
    Dim vimIsAbilitatoOFF As New ValueItem
    '--- Definizione del campo check (on) ---
    vimIsAbilitatoON.Value = True.ToString
    vimIsAbilitatoON.DisplayValue = ConfigurazioniSoftware.imlCheck.Images("ON")
    '--- Definizione del campo check (Off) ---
    vimIsAbilitatoOFF.Value = False.ToString
    vimIsAbilitatoOFF.DisplayValue = ConfigurazioniSoftware.imlCheck.Images("OFF")

    With gridDipendenti_colIsAbilitato
      .IndiceDescrizione = 859      'Validita'
      .DataField = "DipendenteIsAbilitato"
      .Width = My.Computer.Screen.Bounds.Width * 0.04
      .ValueItems.Values.Add(vimIsAbilitatoON)
      .ValueItems.Values.Add(vimIsAbilitatoOFF)
    End With

    '--- COLONNA: Descrizione orari standard ---
    With gridDipendenti_colOrariDescrizione
      .IndiceDescrizione = 894
      .DataField = "OrariDescrizione"
      .Width = My.Computer.Screen.Bounds.Width * 0.4
      .Locked = True
    End With

    '--- COLONNA: Apri/Nuovo ---
    Dim vimApri As New ValueItem
    Dim vimNuovo As New ValueItem
    '--- Definizione dell'icona apri (True) e Nuovo (False)---
    vimApri.Value = True.ToString
    vimApri.DisplayValue = ConfigurazioniSoftware.imlStandard.Images("APRI")
    '--- Dsifiniizone dell'icona aggiungi (nuovo) ---
    vimNuovo.Value = False.ToString
    vimNuovo.DisplayValue = ConfigurazioniSoftware.imlStandard.Images("NUOVO")

    With gridDipendenti_colOpen
      .Allineamento = MyDataGridTextColumn.valAllineamento.AlCentro
      .ButtonStyle = True
      .Locked = True
      .Width = My.Computer.Screen.Bounds.Width * 0.03
      .DataField = "HasOrariStandard"
      .ValueItems.Values.Add(vimApri)
      .ValueItems.Values.Add(vimNuovo)
      .ValueItems.Translate = True
    End With

    '-----------------------------------------------
    '--- CREAZIONE E DEFINIZILONE DELLA GRIGLIA  ---
    '-----------------------------------------------
    With gridDipendenti
      .PosizioneRiga = lblSquadra.PosizioneRiga + 1
      .PosizioneColonna = 1
      ' Grid height is capped at eight rows; with fewer employees it fits their number, counted on
      ' the whole employee archive rather than on active employees only.
      If GestioneDipendenti.dtArchivio.Rows.Count > 8 Then
        .MaxRow = 8
      Else
        .MaxRow = GestioneDipendenti.dtArchivio.Rows.Count
      End If
      .AllowDelete = False
      .AllowAddNew = False
      .AllowColSelect = False
      .AllowSort = False
      .Columns.Add(gridDipendenti_colDipendenteID)
      .Columns.Add(gridDipendenti_colIsAbilitato)
      .Columns.Add(gridDipendenti_colDipendenteDescrizione)
      .Columns.Add(gridDipendenti_colOrariDescrizione)
      .Columns.Add(gridDipendenti_colOpen)
    End With
    panelDipendenti.Controls.Add(gridDipendenti)

    '-----------------------------------------------
    '--- Colonne della tabella totali di commessa
    '-----------------------------------------------

    '--- Caricamento di tutti gli orari ---
    Dim collOrariConfigurazione As List(Of OrarioConfigurazioneClass) = GestioneOrariConfigurazione.Load("", False, False, False, False)

    '--- Calcolo della larghezza della colonna
    Dim intLarghezzaColonna As Integer = 60
    ' Column width shrinks as schedules grow: five or fewer keep 60, six to eight get 40, nine or
    ' ten get 35, more than ten get 20. For example, nine schedules give 35 for hours and minutes
    ' and 70 for the days column.
    If collOrariConfigurazione.Count > 10 Then
      intLarghezzaColonna = 20
    ElseIf collOrariConfigurazione.Count > 8 Then
      intLarghezzaColonna = 35
    ElseIf collOrariConfigurazione.Count > 5 Then
      intLarghezzaColonna = 40
    End If

    '--- Caricamento delle singole colonne Giorni, Ore e Minuti in funzione dell'orario di configurazione ---
    Dim IntNrSplit As Integer = 0

    '--- Creazione delle colonne ---
    gridTotali.Splits(0).CaptionStyle.HorizontalAlignment = AlignHorzEnum.Center
    ' The first split's caption stays blank unless the loop finds at least one schedule, which
    ' sets it to a fixed text.
    gridTotali.Splits(0).Caption = " "
    Dim collGiorni As New List(Of MyDataGridNumericColumn)
    Dim collOre As New List(Of MyDataGridNumericColumn)
    Dim collMinuti As New List(Of MyDataGridNumericColumn)
    For Each objOrarioConfigurazione As OrarioConfigurazioneClass In collOrariConfigurazione
      ' The trimmed code is the suffix that ties a schedule to its three totals columns; code 3
      ' gives Giorni_3, Ore_3 and Minuti_3.
      Dim STRcodiceOrario As String = objOrarioConfigurazione.Codice.ToString.TrimEnd

      '--- COLONNA: Giorni ---
      With dtTotali.Columns
        .Add("Giorni_" & STRcodiceOrario, GetType(Double))
        .Add("Ore_" & STRcodiceOrario, GetType(Integer))
        .Add("Minuti_" & STRcodiceOrario, GetType(Integer))
      End With

      ' Schedules with a days definition show only days; the others show only hours and minutes.
      ' Hidden columns are still created, so the three lists stay aligned by index.
      Dim colGiorni As New MyDataGridNumericColumn
      With colGiorni
        If objOrarioConfigurazione.HasGiorniDefinition Then
          .IndiceDescrizione = 724
          .DataField = "Giorni_" & STRcodiceOrario
          .Definisci_Limiti(1, 0, 2)
          .Width = intLarghezzaColonna * 2 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
          ' A column's split is the schedule's position plus one, matching the split inserted for
          ' that schedule just below; split 0 keeps the fixed caption.
          .Split = IntNrSplit + 1
          .Locked = True
        Else
          .Visibile = False
        End If
      End With
      collGiorni.Add(colGiorni)

      '--- COLONNA : Ore ---
      Dim colOre As New MyDataGridNumericColumn
      With colOre
        If Not objOrarioConfigurazione.HasGiorniDefinition Then
          .IndiceDescrizione = 701      'Ore
          .DataField = "Ore_" & STRcodiceOrario
          .Definisci_Limiti(24, 0, 0)
          .Width = intLarghezzaColonna * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
          .Split = IntNrSplit + 1
          .Locked = True
        Else
          .Visibile = False
        End If
      End With
      collOre.Add(colOre)

      '--- COLONNA: Minuti ---
      Dim colMin As New MyDataGridNumericColumn
      With colMin
        If Not objOrarioConfigurazione.HasGiorniDefinition Then
          .IndiceDescrizione = 702      'Minuti
          .DataField = "Minuti_" & STRcodiceOrario
          .Definisci_Limiti(59, 0, 0)
          .Width = intLarghezzaColonna * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
          .Split = IntNrSplit + 1
          .Locked = True
        Else
          .Visibile = False
        End If
      End With
      collMinuti.Add(colMin)

      IntNrSplit += 1
      ' One horizontal split per schedule, captioned with the schedule's description.
      gridTotali.InsertHorizontalSplit(IntNrSplit)
      gridTotali.Splits(IntNrSplit).CaptionStyle.HorizontalAlignment = AlignHorzEnum.Center
      gridTotali.Splits(IntNrSplit).Caption = objOrarioConfigurazione.Descrizione
      gridTotali.Splits(0).Caption = ConfigurazioniSoftware.DescrizioniInLingua(98)
    Next

    '------------------------------------------
    '--- Separazione della griglia a split  ---
    '------------------------------------------
    With gridTotali
      .AllowAddNew = False
      .AllowColMove = False
      .AllowColSelect = False
      .MaxRow = 2
      .Splits(0).MarqueeStyle = MarqueeEnum.HighlightRow
      '------ Assegnazione della colonna allo split giusto ---
      For i As Integer = 0 To collGiorni.Count - 1
        Dim colGiorni As MyDataGridNumericColumn = collGiorni(i)
        .Columns.Add(colGiorni)
        .Splits(colGiorni.Split).DisplayColumns(colGiorni).FetchStyle = True
        .Splits(colGiorni.Split).HScrollBar.Style = ScrollBarStyleEnum.None
        Dim colOre As MyDataGridNumericColumn = collOre(i)
        .Columns.Add(colOre)
        .Splits(colOre.Split).DisplayColumns(colOre).FetchStyle = True
        .Splits(colOre.Split).HScrollBar.Style = ScrollBarStyleEnum.None
        Dim colMinuti As MyDataGridNumericColumn = collMinuti(i)
        .Columns.Add(colMinuti)
        .Splits(colMinuti.Split).DisplayColumns(colMinuti).FetchStyle = True
        .Splits(colMinuti.Split).HScrollBar.Style = ScrollBarStyleEnum.None
      Next
    End With

    Controls.Add(gridTotali)
  End Sub

  ''' <summary>
  ''' Any cell edit in the employee grid marks the job dirty.
  ''' </summary>
  Private Sub gridDipendenti_BeforeColUpdate(ByVal sender As Object, ByVal e As BeforeColUpdateEventArgs)
    '--- Salvataggio del fatto che bisogna salvare ...
    bModifica = True
  End Sub

  ''' <summary>
  ''' Only the open/new column opens the standard-hours dialog, and the grid is hidden while the
  ''' dialog is up.
  ''' </summary>
  Private Sub gridDipendenti_ButtonClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs)
    If e.Column.DataColumn Is gridDipendenti_colOpen Then
      gridDipendenti.Visible = False

      ' The dialog is limited to the schedules currently checked in the tree, including check
      ' changes not yet saved.
      Dim collOrariValidi As New List(Of Integer)
      For Each objNodo As MyTreeViewNodeCheck In tvwOrariValidi.Nodes
        If objNodo.ImageKey = "ON" Then
          collOrariValidi.Add(DirectCast(objNodo.Tag, Integer))
        End If
      Next

      Dim frmRiga As New OrariStandard
      frmRiga.ConfigurazioniSoftware = ConfigurazioniSoftware
      frmRiga.OrariValidi = collOrariValidi
      frmRiga.Descrizione = gridDipendenti_colDipendenteDescrizione.Text & " - " & txtDescrizione.Text

      ' The grid's view is filtered to the current employee's id so that item 0 is that employee's
      ' row. The team filter in force is put back afterwards on the same view.
      Dim dvView As DataView = gridDipendenti.DataSource
      Dim strFiltroSquadra As String = dvView.RowFilter
      dvView.RowFilter = "DipendenteID = " & gridDipendenti_colDipendenteID.Text
      frmRiga.StandardScheduleEntries = dvView.Item(0).Item("OrariStandard")

      frmRiga.ShowDialog()

      ' On save the returned list replaces the old one and the description is rebuilt; an employee
      ' with entries is also enabled.
      If frmRiga.HasSaved Then
        '--- Salvataggio dela lista sulla tabella ---
        dvView.Item(0).Item("OrariStandard") = frmRiga.StandardScheduleEntries

        '--- Creazione della stringa degli orari
        Dim strOrariDescrizione As String = String.Empty
        If frmRiga.StandardScheduleEntries.Count > 0 Then
          '--- Se ho inserito gli orari standard, attivo il dipendente utilizzando la trascrizione
          '--- nell'apposito campo precedentemente attivato dalla funzione di controllo.
          dvView.Item(0).Item("DipendenteIsAbilitato") = True

          For Each objOrariStandard As OrarioStandardClass In frmRiga.StandardScheduleEntries
            If strOrariDescrizione.Length > 0 Then
              strOrariDescrizione &= ", "
            End If
            ' Each entry adds its day text from collGiorni, keyed "K" plus the day number, then
            ' hours and minutes when above zero. For example, day 2 with 8 hours and 0 minutes
            ' appends collGiorni("K2") & ": 8 " & the hours text.
            strOrariDescrizione &= ConfigurazioniSoftware.collGiorni("K" & objOrariStandard.Giorno) & ": "
            If objOrariStandard.Ore > 0 Then
              strOrariDescrizione &= objOrariStandard.Ore.ToString.Trim & " " & ConfigurazioniSoftware.DescrizioniInLingua(304)
            End If
            If objOrariStandard.Minuti > 0 Then
              strOrariDescrizione &= objOrariStandard.Minuti.ToString.Trim & " " & ConfigurazioniSoftware.DescrizioniInLingua(895)
            End If
          Next
        End If
        ' An empty list leaves a blank description and switches the button back to new. HasChanged
        ' makes SALVA rewrite this employee's standard hours.
        dvView.Item(0).Item("OrariDescrizione") = strOrariDescrizione
        dvView.Item(0).Item("HasOrariStandard") = frmRiga.StandardScheduleEntries.Count > 0
        dvView.Item(0).Item("HasChanged") = True
        bModifica = True
      End If
      dvView.RowFilter = strFiltroSquadra

      frmRiga.Dispose()
      frmRiga = Nothing

      gridDipendenti.Visible = True
    End If
  End Sub

  ''' <summary>
  ''' Picking an end date switches the box from the blank custom format back to the short date
  ''' format.
  ''' </summary>
  Private Sub txtDate_Selecting(ByVal sender As Object, ByVal e As EventArgs)
    CType(sender, MyDateBox).Format = DateTimePickerFormat.Short
  End Sub

  ''' <summary>
  ''' Reloads both grids and the attachments for the code in txtCodice. With no code, the employee
  ''' grid is built for a new job and totals and attachments stay empty.
  ''' </summary>
  Private Sub ShowData()
    ' A stored job is shown with its code locked; NUOVO unlocks it afterwards.
    txtCodice.Enabled = False
    '-------------------------------------------------------------------
    '--- Aggiornamento del DataStrid contenente ordinati alfabeticamente, i dipendenti
    '--- con orari standard presenti in prima posizione.
    '-------------------------------------------------------------------
    dtDipendenti.BeginLoadData()
    dtDipendenti.Rows.Clear()
    ' Rows are first collected in a clone so they can be sorted, then copied into dtDipendenti in
    ' that order.
    Dim dtModel As DataTable = dtDipendenti.Clone

    Dim objCommessa As New CommessaClass
    ' With no code an empty CommessaClass is used, so its DipendentiValidi list is empty and every
    ' employee starts enabled.
    If txtCodice.Text.Length > 0 Then
      objCommessa = GestioneCommesse.GetCommessa_ByCodice(Integer.Parse(txtCodice.Text))
    End If

    Dim row As DataRow
    For Each objDipendente As DipendenteClass In GestioneDipendenti.Load("")
      With objDipendente
        ' Only employees active on today's date are listed.
        If .IsAttivo(Now.Date) Then
          row = dtModel.Rows.Add()
          With row
            .Item("DipendenteID") = objDipendente.Codice
            .Item("DipendenteDescrizione") = objDipendente.NomeCompleto
            .Item("Squadra") = objDipendente.Squadra

            '--- Se non ho dipendenti impostati sulla commessa, di default le inserisco tutti,
            '--- altrimenti controllo se sono impostate o meno nella commessa.
            If objCommessa.DipendentiValidi.Count = 0 Then
              ' An empty list of enabled employees on the job means everyone is enabled; otherwise
              ' membership in that list decides.
              .Item("DipendenteIsAbilitato") = True
            Else
              .Item("DipendenteIsAbilitato") = objCommessa.DipendentiValidi.Contains(objDipendente.Codice)
            End If

            '--- Scrittura regole standard memorizzate in database. ---
            Dim collRegoleStandard As List(Of OrarioStandardClass) = GestioneDipendenti.LoadOreStandard(objDipendente.Codice, objCommessa.Codice)
            ' Standard hours are shown only for an existing job; a new job starts every employee
            ' with an empty list.
            If txtCodice.Text.Length > 0 AndAlso collRegoleStandard.Count > 0 Then
              '--- Visualizzazione della descrizione
              Dim strDescrizione As String = String.Empty
              For Each objOreStandardText As OrarioStandardClass In collRegoleStandard
                If strDescrizione.Length > 0 Then
                  strDescrizione &= ", "
                End If
                strDescrizione &= ConfigurazioniSoftware.collGiorni("K" & objOreStandardText.Giorno) & ": "
                If objOreStandardText.Ore > 0 Then
                  strDescrizione &= objOreStandardText.Ore.ToString.Trim & " " & ConfigurazioniSoftware.DescrizioniInLingua(304)
                End If
                If objOreStandardText.Minuti > 0 Then
                  strDescrizione &= objOreStandardText.Minuti.ToString.Trim & " " & ConfigurazioniSoftware.DescrizioniInLingua(895)
                End If
                ' The description is written inside the loop, so the last pass leaves the full
                ' text.
                .Item("OrariDescrizione") = strDescrizione
              Next

              '--- Caricamento della collezione delle regole standard.
              .Item("OrariStandard") = collRegoleStandard
              .Item("HasOrariStandard") = True
            Else
              '--- Impostazione di avere regole standard impostate
              .Item("OrariStandard") = New List(Of OrarioStandardClass)
              .Item("HasOrariStandard") = False
            End If
          End With
        End If
      End With
    Next

    ' Sort order: enabled employees first, then those with standard hours, then by name. AllowSort
    ' is off, so this order stays in the grid.
    dvDipendenti = New DataView(dtModel, String.Empty, "DipendenteIsAbilitato DESC, HasOrariStandard DESC, DipendenteDescrizione", DataViewRowState.CurrentRows)
    For Each row2 As DataRowView In dvDipendenti
      '--- Inserimento del valore alla tabella. ---
      With row2
        row = dtDipendenti.Rows.Add()
        row.Item("DipendenteID") = .Item("DipendenteID")
        row.Item("DipendenteDescrizione") = .Item("DipendenteDescrizione")
        row.Item("Squadra") = .Item("Squadra")
        row.Item("DipendenteIsAbilitato") = .Item("DipendenteIsAbilitato")
        row.Item("OrariDescrizione") = .Item("OrariDescrizione")
        row.Item("OrariStandard") = .Item("OrariStandard")
        row.Item("HasOrariStandard") = .Item("HasOrariStandard")
        ' Freshly loaded rows count as unchanged, so SALVA leaves their standard hours alone.
        row.Item("HasChanged") = False
      End With
    Next
    dtDipendenti.EndLoadData()
    dvDipendenti = New DataView(dtDipendenti, String.Empty, String.Empty, DataViewRowState.CurrentRows)
    gridDipendenti.SetDataBinding(dvDipendenti, String.Empty, True)
    ' Resets the team selection to all teams on every reload.
    cmbSquadra.SelectedIndex = 0

    '-------------------------------------------------------------------
    '--- Aggiornamento del DataStrid contenente totali di commessa
    '-------------------------------------------------------------------
    dtTotali.BeginLoadData()
    dtTotali.Rows.Clear()
    AllegatiList.Clear()

    ' A new job has no totals or attachments to load.
    If txtCodice.Text.Length = 0 Then Exit Sub

    '--- Caricamento del DataGrid dal progetto precedente ---
    Dim objOre As New Ore
    objOre.ConfigurazioniSoftware = ConfigurazioniSoftware
    Dim collOre As List(Of OraClass)
    ' Equal start and end dates mean the job has no end date. In that case hours are loaded from
    ' January 1 of the current year, or from the start date if it is earlier, up to today, and the
    ' end box is shown blank. Different dates load exactly that range.
    If txtDataFine.Value <> txtDataInizio.Value Then
      collOre = objOre.Load(txtDataInizio.Value, txtDataFine.Value, True, 0, 0)
      txtDataFine.Format = DateTimePickerFormat.Short
    Else
      Dim datMeseInizio As Date = New Date(Now.Year, 1, 1, New System.Globalization.GregorianCalendar)
      If txtDataInizio.Value < datMeseInizio Then
        datMeseInizio = txtDataInizio.Value
      End If
      collOre = objOre.Load(datMeseInizio, Now.Date, True, 0, 0)
      With txtDataFine
        .Text = String.Empty
        .Format = DateTimePickerFormat.Custom
        .CustomFormat = .NoDataValue
      End With
    End If

    ' Totals are grouped by schedule for this job code over the hours loaded above.
    Dim objTotali As Dictionary(Of String, OrariTotaliClass) = objOre.GetTotaliForDipendenteCommessa(collOre, 0, txtCodice.Text, Date.MinValue, Date.MinValue, 0, False)

    '--- Scrittura su tabella dei totali mensili ---
    row = dtTotali.Rows.Add()
    For Each objOrarioTotali As OrariTotaliClass In objTotali.Values
      Dim STRcodiceOrario As String = objOrarioTotali.CodiceOrario.ToString.TrimEnd
      ' Totals for a schedule that has no columns in the grid are skipped.
      If dtTotali.Columns.Contains("Giorni_" & STRcodiceOrario) Then
        row("Giorni_" & STRcodiceOrario) = objOrarioTotali.Giorni
        ' Minutes above 59 carry into hours. For 7 hours and 135 minutes, 135/60 = 2.25 truncates
        ' to 2, giving 9 hours and 135 - 120 = 15 minutes.
        row("Ore_" & STRcodiceOrario) = objOrarioTotali.Ore + Decimal.Truncate((objOrarioTotali.Minuti / 60))
        row("Minuti_" & STRcodiceOrario) = objOrarioTotali.Minuti - (Decimal.Truncate((objOrarioTotali.Minuti / 60)) * 60)
      End If
    Next

    dtTotali.EndLoadData()
    gridTotali.SetDataBinding(dtTotali, String.Empty, True)

    '--- Caricamento della lista degli allegati ---
    AllegatiList = GestioneCommesse.LoadAllegati(Integer.Parse(txtCodice.Text))
  End Sub

  ''' <summary>
  ''' Colors each non-zero totals cell with the colors of its own schedule.
  ''' </summary>
  Private Sub gridTotali_FetchCellStyle(ByVal sender As Object, ByVal e As FetchCellStyleEventArgs)

    '-- Colore di background e testo sulla griglia totali ---
    Dim STRcampo As String = gridTotali.Columns(e.Col).DataField

    If STRcampo.ToUpper.StartsWith("ORE") OrElse STRcampo.ToUpper.StartsWith("GIORNI") OrElse STRcampo.ToUpper.StartsWith("MINUTI") Then
      ' The schedule code is the text after the last underscore. For Ore_3, InStrRev returns the
      ' 1-based position 4, and Substring(4) on the 0-based string gives "3".
      Dim objOrarioStandard As OrarioConfigurazioneClass = GestioneOrariConfigurazione.OrariConfigura_List(Integer.Parse(STRcampo.Substring(InStrRev(STRcampo, "_"))))
      Dim stilCella As Style = e.CellStyle
      ' Empty, null and zero cells keep the default style. The schedule colors are stored as
      ' integer ARGB text.
      If gridTotali(e.Row, e.Col) IsNot System.DBNull.Value AndAlso gridTotali(e.Row, e.Col).ToString.Length > 0 AndAlso CDbl(gridTotali(e.Row, e.Col)) > 0 Then
        stilCella.ForeColor = Color.FromArgb(Integer.Parse(objOrarioStandard.ColoreTesto))
        stilCella.BackColor = Color.FromArgb(Integer.Parse(objOrarioStandard.ColoreSfondo))
      End If
    End If
  End Sub

  ''' <summary>
  ''' Ignored until ShowData has created the view.
  ''' </summary>
  Private Sub cmbSquadra_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
    If dvDipendenti IsNot Nothing Then
      If cmbSquadra.SelectedIndex = 0 Then
        dvDipendenti.RowFilter = String.Empty
        Exit Sub
      End If
      ' Single quotes are doubled for the filter expression, so a team named A'B becomes 'A''B'.
      dvDipendenti.RowFilter = "Squadra = '" & cmbSquadra.Text.Replace("'", "''") & "'"
    End If
  End Sub

  ''' <summary>
  ''' Dispatches by the button's Tag. Most actions go to FunzioniToolbar, which the function keys
  ''' also call.
  ''' </summary>
  Private Sub tlbStandard_ButtonClick(ByVal sender As Object, ByVal e As ToolBarButtonClickEventArgs)
    Select Case e.Button.Tag.ToString

      Case "NUOVO"
        FunzioniToolbar("NUOVO")

      Case "SALVA"
        FunzioniToolbar("SALVA")

      Case "ABBANDONA"
        FunzioniToolbar("ABBANDONA")

      Case "ELIMINA"
        FunzioniToolbar("ELIMINA")

      Case "PRIMO"
        FunzioniToolbar("PRIMO")

      Case "PRECEDENTE"
        FunzioniToolbar("PRECEDENTE")

      Case "SUCCESSIVO"
        FunzioniToolbar("SUCCESSIVO")

      Case "ULTIMO"
        FunzioniToolbar("ULTIMO")

      Case "TROVA"
        FunzioniToolbar("TROVA")

      Case "ALLEGATI"
        FunzioniToolbar("ALLEGATI")

      Case "VIDEO", "STAMPA"
        ' Preview and print require the archive file to exist; otherwise the click does nothing.
        If FunzioniFiles.File.TestaEsistenza(GestioneCommesse.FileArchivio) Then
          Cursor = Cursors.WaitCursor

          '--- Se in stato di modifica:
          '--- 1) Chiedoe se voglio salvare le modifiche.
          '--- 2) Memorizzo definitivamente su disco i dati.
          '--- 3) Cancello i dati inseriti sulla mschera e rileggo i dati memorizzati su disco.
          '--- 4) Rimetto la form inn modalità visualizzazione.
          If bModifica Then
            ' Yes discards unsaved edits by refilling the form from RowCommessa, or clearing it
            ' for a new job, before the reports run; No cancels the report.
            If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(107) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(108), ConfigurazioniSoftware.DescrizioniInLingua(109), MessageBoxButtons.YesNo, MessageBoxIcon.Question _
                      , MessageBoxDefaultButton.Button2) = DialogResult.No Then
              Cursor = Cursors.Default
              Exit Sub
            Else

              If txtCodice.Text.Length > 0 Then
                ConfigurazioniSoftware.AzzeraForm(Me)
                ConfigurazioniSoftware.RiempiForm(Me, RowCommessa)
              Else
                ConfigurazioniSoftware.AzzeraForm(Me)
                txtCodice.Text = String.Empty
              End If
              ShowData()
              bModifica = False
            End If
          End If

          '--- Stampa dei dati riferiti alla commessa --'
          Dim objStampe As New Stampe
          objStampe.ConfigurazioniSoftware = ConfigurazioniSoftware
          objStampe.GestioneCommesse = GestioneCommesse
          ' The same report dialog serves both buttons; only the output target changes.
          If e.Button.Tag.ToString = "VIDEO" Then
            objStampe.OutputStampa = Reports.ReportConfig_New.valTipoDiStampa.Viewer
          Else
            objStampe.OutputStampa = Reports.ReportConfig_New.valTipoDiStampa.Stampante
          End If
          objStampe.ShowDialog()
          objStampe.Dispose()
          objStampe = Nothing

          Cursor = Cursors.Default
        End If

      Case "HELP" 'Visualizzazione della guida in linea.
        If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
          ConfigurazioniSoftware.Help_Avvia("Anagrafica Commesse")
        Else
          ConfigurazioniSoftware.Help_Avvia("Jobs File")
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Central action handler shared by the toolbar and the keys. Actions that leave the current job
  ''' first ask while bModifica is set, and most end by reloading the grids through ShowData.
  ''' </summary>
  Private Sub FunzioniToolbar(ByVal CodiceFunzione As String)
    Select Case CodiceFunzione
      Case "NUOVO"
        '--- Se in stato di modifica:
        '--- 1) Chiedoe se voglio salvare le modifiche.
        '--- 2) Memorizzo definitivamente su disco i dati.
        '--- 3) Cancello i dati inseriti sulla mschera e rileggo i dati memorizzati su disco.
        '--- 4) Rimetto la form inn modalità visualizzazione.
        If bModifica Then
          If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(107) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(108), ConfigurazioniSoftware.DescrizioniInLingua(109), MessageBoxButtons.YesNo, MessageBoxIcon.Question _
                  , MessageBoxDefaultButton.Button2) = DialogResult.No Then
            Exit Sub
          End If
        End If
        Cursor = Cursors.WaitCursor
        ' The form is cleared first so that ShowData sees an empty code and lists every active
        ' employee as enabled, with no totals.
        ConfigurazioniSoftware.AzzeraForm(Me)
        ShowData()
        With txtDataFine
          .Text = String.Empty
          .Format = DateTimePickerFormat.Custom
          .CustomFormat = .NoDataValue
        End With
        txtCodice.Text = String.Empty
        txtCodice.Enabled = True
        txtDescrizione.Focus()
        bModifica = False
        Cursor = Cursors.Default

      Case "SALVA"
        Cursor = Cursors.WaitCursor

        '--- Se sono in input da tastiera della chiave definisco se è una commessa già
        '--- esistente e mi posiziono sul record, oppure se dunque è una commessa nuova.
        Dim rowDaSalvare As DataRow
        ' Three cases. No code gets the next free number and a new row. A typed code in an
        ' unlocked box gets a new row unless a job already has that code. A locked code updates
        ' RowCommessa.
        If txtCodice.Text.Trim.Length = 0 Then
          ' When the archive is empty, its table is first created from the form's fields.
          If GestioneCommesse.dtArchivio.Rows.Count = 0 Then
            '--- Creazione della tabella degli archivi bse per lo scambio dei dati, se non esiste.
            '--- Successivamente salvo il file.
            GestioneCommesse.dtArchivio = ConfigurazioniSoftware.CreateTable(Me)
          End If
          txtCodice.Text = GestioneCommesse.GetFreeNumber.ToString
          '--- Creazione della nuova riga
          rowDaSalvare = GestioneCommesse.dtArchivio.Rows.Add()
        ElseIf txtCodice.Enabled Then
          '--- Creazione della nuova riga
          If GestioneCommesse.dtArchivio.Rows.Count > 0 Then
            Dim objCommessa As CommessaClass = GestioneCommesse.GetCommessa_ByCodice(Integer.Parse(txtCodice.Text.TrimEnd))
            ' A typed code that already belongs to a job shows that job's description as a
            ' warning, and nothing is saved.
            If objCommessa.Codice > 0 Then
              MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(176) & Environment.NewLine & objCommessa.Descrizione & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(177) _
                            , ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
              Cursor = Cursors.Default
              Exit Sub
            End If
          End If
          rowDaSalvare = GestioneCommesse.dtArchivio.Rows.Add()
        Else
          rowDaSalvare = RowCommessa
        End If

        ' A blank end date is stored as the start date; equal dates are how an open job is kept,
        ' and ShowData reads them that way.
        If txtDataFine.Text = txtDataFine.NoDataValue Then
          txtDataFine.Value = txtDataInizio.Value
        End If
        ' SalvataggioDati copies the form's fields into the row; attachments, standard hours and
        ' enabled employees are written only when it succeeds.
        If ConfigurazioniSoftware.SalvataggioDati(Me, rowDaSalvare) Then
          RowCommessa = rowDaSalvare
          txtCodice.Enabled = False
          '--- Salvataggio delle note allegato ---
          GestioneCommesse.SaveAllegati(Integer.Parse(txtCodice.Text), AllegatiList)

          '--- Salvataggio degli utenti ed i propri orari ---
          Dim STRdipendentiValidi As String = String.Empty
          For Each row2 As DataRow In dtDipendenti.Rows
            With row2
              ' For each changed employee, the old standard hours for this job are deleted and the
              ' list is saved again, stamped with the employee and job codes; unchanged rows are
              ' not touched.
              If .Item("HasChanged") IsNot System.DBNull.Value Then
                '--- Salvataggio degli orari standard ---
                If .Item("HasChanged") Then
                  '--- Salvataggio degli orari standard ---
                  GestioneDipendenti.OreStandard_DeleteByParameter(.Item("DipendenteID"), Integer.Parse(txtCodice.Text))

                  Dim collOreStandard As New List(Of OrarioStandardClass)
                  For Each objOreStandard As OrarioStandardClass In DirectCast(.Item("OrariStandard"), List(Of OrarioStandardClass))
                    objOreStandard.DipendenteCodice = row2.Item("DipendenteID")
                    objOreStandard.CommessaCodice = Integer.Parse(txtCodice.Text)
                    collOreStandard.Add(objOreStandard)
                  Next
                  GestioneDipendenti.SaveOreStandard(collOreStandard)
                End If
              End If

              '--- Composizione dell'elenco dei dipendenti validi nella ocmmessa. ---
              If .Item("DipendenteIsAbilitato") Then
                ' Enabled employees become a comma list with a trailing comma; employees 3 and 7
                ' give "3,7,". ShowData reads it back through DipendentiValidi.
                STRdipendentiValidi &= row2.Item("DipendenteID").ToString.Trim & ","
              End If
            End With
          Next

          '--- Inserimento valori dipendenti validi. ---
          If Not rowDaSalvare.Table.Columns.Contains("DipendentiValidi") Then
            ' The column is added on first use when the table lacks it.
            rowDaSalvare.Table.Columns.Add("DipendentiValidi", GetType(String))
          End If
          rowDaSalvare("DipendentiValidi") = STRdipendentiValidi
          bModifica = False

          '--- Caricamento delle Descrizioni. ---
          With cmbCliente
            ' A client not yet in the list is added, so it autocompletes next time.
            If .FindStringExact(.Text.Trim) = ListBox.NoMatches Then
              .Items.Add(.Text.Trim)
              .AutoCompleteSource = AutoCompleteSource.ListItems
            End If
          End With

          If cmbCommesseMuovi.DataSource Is Nothing Then
            With cmbCommesseMuovi
              .DisplayMember = "Codice"
              .ValueMember = "Codice"
            End With
          End If

          ' The navigation list is reloaded so it includes a new job, then positioned on the saved
          ' code so PRECEDENTE and SUCCESSIVO continue from there.
          cmbCommesseMuovi.DataSource = GestioneCommesse.Load("", False, False, Date.MinValue, False)
          cmbCommesseMuovi.Text = txtCodice.Text

          '--- Salvataggio definitivo delle modifiche.
        ElseIf rowDaSalvare IsNot RowCommessa Then
          ' A new row that SalvataggioDati could not fill is dropped before the table is written,
          ' and the code box stays open.
          GestioneCommesse.dtArchivio.Rows.Remove(rowDaSalvare)
        End If
        GestioneCommesse.SaveTable()

        ' Restores the blank end-date display for an open job after the substitution made before
        ' saving.
        If txtDataFine.Value = txtDataInizio.Value Then
          With txtDataFine
            .Text = String.Empty
            .Format = DateTimePickerFormat.Custom
            .CustomFormat = .NoDataValue
          End With
        End If
        '-------------------------------------------------------------------
        Cursor = Cursors.Default

      Case "ABBANDONA"
        '--- Rileggo i dati registrati, resettando tutto.
        Cursor = Cursors.WaitCursor
        ' An existing job is refilled from RowCommessa and a new one is simply cleared; ShowData
        ' then reloads the grids from stored data.
        If txtCodice.Text.Length > 0 Then
          ConfigurazioniSoftware.AzzeraForm(Me)
          ConfigurazioniSoftware.RiempiForm(Me, RowCommessa)
        Else
          ConfigurazioniSoftware.AzzeraForm(Me)
          txtCodice.Text = String.Empty
        End If
        ShowData()
        txtCodice.Enabled = False
        bModifica = False
        Cursor = Cursors.Default

      Case "ELIMINA"
        '--- Cancellazione del file di commessa.
        If txtCodice.Text.Trim.Length > 0 AndAlso Not txtCodice.Enabled AndAlso MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(174) & Environment.NewLine & txtDescrizione.Text.Trim & " ?" _
                , ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.No Then
          Cursor = Cursors.WaitCursor
          ' The archive row is removed and the table saved before the attachments are deleted by
          ' code; the form is then left blank rather than moved to another job.
          GestioneCommesse.dtArchivio.Rows.Remove(RowCommessa)
          GestioneCommesse.SaveTable()
          cmbCommesseMuovi.DataSource = GestioneCommesse.Load("", False, False, Date.MinValue, False)

          '--- Cancellazione degli allegati associati a questa mascehra di commessa. ---
          GestioneCommesse.DeleteAllegati(Integer.Parse(txtCodice.Text))

          '--- Visualizzazione del primo record presente.
          ConfigurazioniSoftware.AzzeraForm(Me)
          txtCodice.Text = String.Empty
          ShowData()
          bModifica = False
          Cursor = Cursors.Default
        End If

      Case "PRIMO"
        ' Does nothing when the archive is empty or the user answers No to dropping the edits.
        If GestioneCommesse.dtArchivio.Rows.Count = 0 OrElse (bModifica AndAlso MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(107) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(108), ConfigurazioniSoftware.DescrizioniInLingua(109), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No) Then Exit Sub
        Cursor = Cursors.WaitCursor
        ConfigurazioniSoftware.AzzeraForm(Me)
        ' Moves the navigation combo to its first code and fetches that job's row.
        cmbCommesseMuovi.SelectedIndex = 0
        RowCommessa = GestioneCommesse.GetCommessaRow(cmbCommesseMuovi.SelectedValue)
        ConfigurazioniSoftware.RiempiForm(Me, RowCommessa)

        '--- Visualizzazione dei totali.
        ShowData()
        bModifica = False
        Cursor = Cursors.Default

      Case "PRECEDENTE"
        ' Stops at the first entry, or when the combo shows no code.
        If GestioneCommesse.dtArchivio.Rows.Count = 0 _
                OrElse cmbCommesseMuovi.SelectedIndex = 0 _
                OrElse cmbCommesseMuovi.Text.Trim.Length = 0 _
                OrElse (bModifica AndAlso MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(107) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(108), ConfigurazioniSoftware.DescrizioniInLingua(109), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No) Then Exit Sub
        Cursor = Cursors.WaitCursor
        ' The position is read before the form is cleared and the combo reset; the move to one
        ' index back is taken from it.
        Dim intProssimaCommessa As Integer = cmbCommesseMuovi.SelectedIndex
        ConfigurazioniSoftware.AzzeraForm(Me)
        cmbCommesseMuovi.SelectedIndex = 0
        cmbCommesseMuovi.SelectedIndex = intProssimaCommessa - 1
        RowCommessa = GestioneCommesse.GetCommessaRow(cmbCommesseMuovi.SelectedValue)
        ConfigurazioniSoftware.RiempiForm(Me, RowCommessa)

        '--- Visualizzazione dei totali.
        ShowData()
        bModifica = False
        Cursor = Cursors.Default

      Case "SUCCESSIVO"
        ' Stops at the last entry, or when the combo shows no code.
        If GestioneCommesse.dtArchivio.Rows.Count = 0 _
                OrElse cmbCommesseMuovi.SelectedIndex = cmbCommesseMuovi.Items.Count - 1 _
                OrElse cmbCommesseMuovi.Text.Trim.Length = 0 _
                OrElse (bModifica AndAlso MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(107) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(108), ConfigurazioniSoftware.DescrizioniInLingua(109), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No) Then Exit Sub
        Cursor = Cursors.WaitCursor
        Dim intProssimaCommessa As Integer = cmbCommesseMuovi.SelectedIndex
        ConfigurazioniSoftware.AzzeraForm(Me)
        cmbCommesseMuovi.SelectedIndex = 0
        cmbCommesseMuovi.SelectedIndex = intProssimaCommessa + 1
        RowCommessa = GestioneCommesse.GetCommessaRow(cmbCommesseMuovi.SelectedValue)
        ConfigurazioniSoftware.RiempiForm(Me, RowCommessa)

        '--- Visualizzazione dei totali.
        ShowData()
        bModifica = False
        Cursor = Cursors.Default

      Case "ULTIMO"
        If GestioneCommesse.dtArchivio.Rows.Count = 0 OrElse (bModifica AndAlso MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(107) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(108), ConfigurazioniSoftware.DescrizioniInLingua(109), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No) Then Exit Sub
        Cursor = Cursors.WaitCursor
        ConfigurazioniSoftware.AzzeraForm(Me)
        ' Moves to the last code in the navigation combo.
        cmbCommesseMuovi.SelectedIndex = cmbCommesseMuovi.Items.Count - 1
        RowCommessa = GestioneCommesse.GetCommessaRow(cmbCommesseMuovi.SelectedValue)
        ConfigurazioniSoftware.RiempiForm(Me, RowCommessa)

        '--- Visualizzazione dei totali.
        ShowData()
        bModifica = False
        Cursor = Cursors.Default

      Case "TROVA"
        '--- Se in stato di modifica:
        '--- 1) Chiedoe se voglio salvare le modifiche.
        '--- 2) Memorizzo definitivamente su disco i dati.
        If bModifica AndAlso MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(107) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(108), ConfigurazioniSoftware.DescrizioniInLingua(109), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
          Exit Sub
        End If

        '--- Esecuzione della ricerca.
        RicercaCommessa()
        ' bModifica is cleared after the search, including when a cancelled search has closed the
        ' form.
        bModifica = False

      Case "ALLEGATI"
        ' The dialog works on the current list; on confirm the returned list is adopted and the
        ' job marked dirty, so SALVA writes it.
        Dim frmAllegati As New Allegati
        frmAllegati.ConfigurazioniSoftware = ConfigurazioniSoftware
        frmAllegati.txtCommessa.Text = txtDescrizione.Text
        frmAllegati.AllegatiList = AllegatiList
        frmAllegati.ShowDialog()

        If frmAllegati.bSeleziona Then
          AllegatiList = frmAllegati.AllegatiList
          bModifica = True
        End If

        frmAllegati.Dispose()
        frmAllegati = Nothing

    End Select
  End Sub

  ''' <summary>
  ''' Opens the job search over the archive table while this form is hidden.
  ''' </summary>
  Private Sub RicercaCommessa()
    If GestioneCommesse.dtArchivio.Rows.Count = 0 Then Exit Sub
    Dim frmRicerca As New Ricerca.Commesse

    Visible = False

    With frmRicerca
      .ConfigurazioniSoftware = ConfigurazioniSoftware
      .dtRicerca = GestioneCommesse.dtArchivio
      .ShowDialog()

      If .bSeleziona Then
        RowCommessa = .RowCommessa
        ConfigurazioniSoftware.AzzeraForm(Me)
        txtCodice.Text = String.Empty
        ' A chosen row fills the form, and the navigation combo is set to its code so navigation
        ' continues from it. Cancelling closes this form, which is how a search opened from the
        ' menu ends.
        If RowCommessa IsNot Nothing Then
          ConfigurazioniSoftware.RiempiForm(Me, RowCommessa)
          cmbCommesseMuovi.Text = txtCodice.Text
        End If

        '--- Visualizzazione dei Totali
        ShowData()

        Visible = True
      Else
        Me.Close()
      End If
    End With
    frmRicerca.Dispose()
    frmRicerca = Nothing
  End Sub

  '---------------------------------------------------------
  '--- Proprietà di configurazione della maschera
  '---------------------------------------------------------
  Public Property RicercaDaMenu() As Boolean
    Get
      Return _RicercaDaMenu
    End Get
    Set(ByVal value As Boolean)
      ' Set this before the form loads, because Anagrafica_Load reads it only once.
      If Not (value = _RicercaDaMenu) Then
        _RicercaDaMenu = value
      End If
    End Set
  End Property

End Class
