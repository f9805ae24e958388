''' <summary>
''' Attachments of a job: files added and removed, notes edited in the list. OK hands back a new
''' AllegatiList and sets bSeleziona; Annulla leaves both as they were.
''' </summary>
Public Class Allegati
  Inherits Configurazioni.MyForm

  ''' <summary>
  ''' Must be set before Load, which uses it for texts and layout.
  ''' </summary>
  Public Property ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware
  ''' <summary>
  ''' Read in Load to fill dtAllegati. OK replaces it with a new list built from the table, and
  ''' Annulla leaves it unchanged.
  ''' </summary>
  Public Property AllegatiList As New List(Of Configurazioni.AllegatoCommessaClass)
  ''' <summary>
  ''' Becomes True only in btnOK_Click.
  ''' </summary>
  Public Property bSeleziona As Boolean
  ''' <summary>Description of the job, set by the caller before the form is shown.</summary>
  Public ReadOnly txtCommessa As New Configurazioni.MyTextBox(1)

  Private ReadOnly lblCommessa As New Configurazioni.MyLabel(1)
  Private ReadOnly gridAllegati As New Configurazioni.MyDataGrid
  Private ReadOnly colNomeFile As New Configurazioni.MyDataGridTextColumn
  Private ReadOnly colNote As New Configurazioni.MyDataGridTextColumn
  Private ReadOnly btnAggiungi As New Configurazioni.MyButton(1)
  Private ReadOnly btnRimuovi As New Configurazioni.MyButton(1)
  Private ReadOnly btnOK As New Configurazioni.MyButton(1)
  Private ReadOnly btnAnnulla As New Configurazioni.MyButton(1)
  ''' <summary>
  ''' A working copy with the columns NomeFile and Note. Edits stay here until OK copies them out.
  ''' </summary>
  Private ReadOnly dtAllegati As New DataTable("Allegati")

  Private Sub Allegati_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    AddHandler btnAggiungi.Click, AddressOf btnAggiungi_Click
    AddHandler btnRimuovi.Click, AddressOf btnRimuovi_Click
    AddHandler btnOK.Click, AddressOf btnOK_Click
    AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

    ConfigurazioniSoftware.DefinizioneObjStd(Me, "")
    Text = ConfigurazioniSoftware.DescrizioniInLingua(811)

    With lblCommessa
      .IndiceDescrizione = 779
      .PosizioneRiga = 1
      .PosizioneColonna = 1
    End With
    Controls.Add(lblCommessa)
    With txtCommessa
      .PosizioneRiga = lblCommessa.PosizioneRiga
      .PosizioneColonna = 2
      .Definisci_MaxLenght(40)
      ' Read-only and skipped by Tab, because it only shows the job.
      .ReadOnly = True
      .TabStop = False
    End With
    Controls.Add(txtCommessa)

    '--- Copia della lista: le modifiche restano qui fino ad OK.
    dtAllegati.Columns.Add("NomeFile", GetType(String))
    dtAllegati.Columns.Add("Note", GetType(String))
    ' Each attachment becomes one row, in list order.
    For Each Allegato As Configurazioni.AllegatoCommessaClass In AllegatiList
      dtAllegati.Rows.Add(Allegato.NomeFile, Allegato.Note)
    Next

    With colNomeFile
      .IndiceDescrizione = 818
      .DataField = "NomeFile"
      .Width = Screen.PrimaryScreen.Bounds.Width * 0.3
      ' The file name cannot be edited, so only the note can be changed in the grid.
      .Locked = True
    End With
    With colNote
      .IndiceDescrizione = 784
      .DataField = "Note"
      .Width = Screen.PrimaryScreen.Bounds.Width * 0.25
    End With
    With gridAllegati
      ' The grid gets no column: ConfiguraOggetti puts it under the label.
      .PosizioneRiga = lblCommessa.PosizioneRiga + 1
      .MaxRow = 10
      .AllowAddNew = False
      .AllowDelete = False
      .AllowColSelect = False
      .AllowSort = False
      .Columns.Add(colNomeFile)
      .Columns.Add(colNote)
    End With
    Controls.Add(gridAllegati)
    ' The grid is bound to the table. btnRimuovi maps the grid index through the table's
    ' DefaultView.
    gridAllegati.SetDataBinding(dtAllegati, String.Empty, True)

    btnAggiungi.IndiceDescrizione = 815
    Controls.Add(btnAggiungi)
    btnRimuovi.IndiceDescrizione = 817
    Controls.Add(btnRimuovi)
    btnOK.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.OK
    Controls.Add(btnOK)
    btnAnnulla.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
    Controls.Add(btnAnnulla)

    ConfiguraOggetti()
  End Sub

  Private Sub ConfiguraOggetti()
    ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

    '--- Aggiungi e Rimuovi a sinistra sotto la griglia, OK e Annulla a destra.
    Dim intSpazio As Integer = 30 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
    ' The right edge is whichever reaches further, the grid or the job box.
    Dim intDestra As Integer = Math.Max(gridAllegati.Right, txtCommessa.Right)
    gridAllegati.Left = lblCommessa.Left
    btnAggiungi.Top = gridAllegati.Bottom + 20 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo
    btnAggiungi.Left = gridAllegati.Left
    btnRimuovi.Top = btnAggiungi.Top
    btnRimuovi.Left = btnAggiungi.Right + intSpazio \ 3
    btnAnnulla.Top = btnAggiungi.Top
    ' Annulla ends at the right edge unless the four buttons need more room. For example, with
    ' Rimuovi ending at 200, a spacing of 30 and two 80-wide buttons, the minimum is
    ' 200+30+80+30+80=420. With a right edge of 600, Annulla.Left is 520.
    btnAnnulla.Left = Math.Max(intDestra, btnRimuovi.Right + intSpazio + btnOK.Width + intSpazio + btnAnnulla.Width) - btnAnnulla.Width
    btnOK.Top = btnAggiungi.Top
    btnOK.Left = btnAnnulla.Left - btnOK.Width - intSpazio
    ' The size follows Annulla, the rightmost and lowest button, plus a margin equal to the
    ' label's left offset.
    ClientSize = New Size(btnAnnulla.Right + lblCommessa.Left, btnAnnulla.Bottom + lblCommessa.Left)
    CenterToScreen()
  End Sub

  Private Sub btnAggiungi_Click(sender As Object, e As EventArgs)
    Using dlgFile As New OpenFileDialog
      ' Adds the chosen path with an empty note. Cancel adds nothing, and the same file can be
      ' added twice.
      If dlgFile.ShowDialog(Me) = DialogResult.OK Then dtAllegati.Rows.Add(dlgFile.FileName, String.Empty)
    End Using
  End Sub

  ''' <summary>
  ''' Removes the current row of the list.
  ''' </summary>
  Private Sub btnRimuovi_Click(sender As Object, e As EventArgs)
    Dim intRiga As Integer = gridAllegati.Vista.CurrentCellAddress.Y
    ' The index is -1 when there is no current cell. The row is removed through DefaultView so
    ' that it matches what the grid shows.
    If intRiga >= 0 AndAlso intRiga < dtAllegati.DefaultView.Count Then dtAllegati.Rows.Remove(dtAllegati.DefaultView(intRiga).Row)
  End Sub

  Private Sub btnOK_Click(sender As Object, e As EventArgs)
    '--- La nota in modifica entra nella tabella prima di copiarla.
    gridAllegati.Vista.EndEdit()
    Dim collAllegati As New List(Of Configurazioni.AllegatoCommessaClass)
    For Each Row As DataRow In dtAllegati.Rows
      ' Closes any pending row edit before the fields are read.
      Row.EndEdit()
      ' A DBNull note, for example from a source attachment with no note, becomes "" through
      ' ToString.
      collAllegati.Add(New Configurazioni.AllegatoCommessaClass With {.NomeFile = Row("NomeFile").ToString, .Note = Row("Note").ToString})
    Next
    ' Fresh objects go into a new list, so the objects of the caller's old list are not changed.
    AllegatiList = collAllegati
    bSeleziona = True
    Close()
  End Sub

  Private Sub btnAnnulla_Click(sender As Object, e As EventArgs)
    ' Closes leaving AllegatiList and bSeleziona as they were.
    Close()
  End Sub

End Class
