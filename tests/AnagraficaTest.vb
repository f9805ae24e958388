''' <summary>
''' The jobs of the jobs window, driven through its toolbar, keys and controls.
''' </summary>
Public Class AnagraficaTest
  Implements IDisposable

  ''' <summary>
  ''' xUnit builds a new instance for each test, so each test gets its own folder from
  ''' NuovaCartella. The tests below expect that folder to hold job 1 "Ponte" and job 2 "Strada".
  ''' NuovaCartella(False) instead gives a folder whose window opens with an empty code.
  ''' </summary>
  Private ReadOnly strCartella As String = NuovaCartella()

  Public Sub Dispose() Implements IDisposable.Dispose
    ' xUnit calls Dispose after each test, even one whose assertion failed, so Chiudi still runs
    ' and no window is left open for the next test.
    Chiudi()
  End Sub

  Private Function Testo(ByVal frm As Form, ByVal Nome As String) As String
    ' Assertions compare the control's Text as a string, so a number reads as "1" and an empty
    ' field as "".
    Return Campo(Of Control)(frm, Nome).Text
  End Function

  Private Function Riga(ByVal Codice As Integer) As DataRow
    ' Commesse.xml is read again on every call, so the row shows what was saved, not what the
    ' window holds. The result is Nothing when no job has that code.
    Return Archivio(strCartella, "Commesse.xml").Select("Codice = " & Codice).FirstOrDefault
  End Function

  ''' <summary>
  ''' Two cases: the seeded folder opens on its first job with the code field locked, and an empty
  ''' folder opens on a new job with the code editable.
  ''' </summary>
  <Fact>
  Public Sub Avvio_ApreLaPrimaCommessaOUnaNuova()
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Assert.True(frm.Visible)
    Assert.Equal("1", Testo(frm, "txtCodice"))
    Assert.Equal("Ponte", Testo(frm, "txtDescrizione"))
    Assert.False(Campo(Of MyNumericBox)(frm, "txtCodice").Enabled)
    ' The first window is closed before the second one is opened on another folder.
    Chiudi()
    frm = Apri(NuovaCartella(False))
    Assert.Equal("", Testo(frm, "txtCodice"))
    Assert.True(Campo(Of MyNumericBox)(frm, "txtCodice").Enabled)
  End Sub

  <Fact>
  Public Sub Avvio_InRicerca_ApreLaRicercaEAnnullandoChiude()
    ' strVista is set only inside the dialog action, so it stays Nothing and the check below fails
    ' if no dialog appears.
    Dim strVista As String = Nothing
    Poi(Sub(dlg)
          strVista = dlg.GetType.FullName
          Bottone(dlg, "btnAnnulla")
        End Sub)
    Dim frm As Commesse.Anagrafica = Apri(strCartella, True)
    ' Attendi gives the dialog action time to cancel the search before the checks; the window
    ' opened in search mode must then be disposed.
    Attendi()
    Assert.Equal("Ricerca.Commesse", strVista)
    Assert.True(frm.IsDisposed)
  End Sub

  <Fact>
  Public Sub Nuovo_CommessaVuotaConIDipendentiAttivi()
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Premi(frm, "NUOVO")
    Assert.Equal("", Testo(frm, "txtCodice"))
    Assert.Equal("", Testo(frm, "txtDescrizione"))
    Assert.True(Campo(Of MyNumericBox)(frm, "txtCodice").Enabled)
    Dim dv As DataView = Campo(Of MyDataGrid)(frm, "gridDipendenti").DataSource
    ' A new job lists both employees in this order, and every row is ticked as enabled, unlike job
    ' 1, which enables only the employees stored on it.
    Assert.Equal({"Bianchi Luca", "Rossi Mario"}, dv.Cast(Of DataRowView).Select(Function(r) r("DipendenteDescrizione").ToString))
    Assert.All(dv.Cast(Of DataRowView), Sub(r) Assert.True(CBool(r("DipendenteIsAbilitato"))))
  End Sub

  <Fact>
  Public Sub Salva_CodiceVuoto_ProssimoNumeroConOrariDipendentiEDataFineVuota()
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Premi(frm, "NUOVO")
    Campo(Of MyTextBox)(frm, "txtDescrizione").Text = "Galleria"
    Campo(Of MyComboBox)(frm, "cmbCliente").Text = "Provincia"
    ' Setting ImageKey to "ON" ticks the first schedule node, which is stored as "1,".
    Campo(Of MyTreeViewCheck)(frm, "tvwOrariValidi").Nodes(0).ImageKey = "ON"
    Premi(frm, "SALVA")
    ' With the code left empty the job takes the next number: the folder holds codes 1 and 2, so
    ' the new job is 3.
    Dim row As DataRow = Riga(3)
    Assert.Equal("Galleria", row("Descrizione"))
    ' The lists are stored as codes each followed by a comma, e.g. "1," for schedule 1 and "2,1,"
    ' for both employees.
    Assert.Equal("1,", row("OrariValidi"))
    Assert.Equal("2,1,", row("DipendentiValidi"))
    ' An empty end date is stored equal to DataInizio, while the window keeps showing it as empty.
    Assert.Equal(row("DataInizio"), row("DataFine"))
    Assert.Equal(txtDataFineVuota(frm), True)
    ' The client typed into the combo is among its items after the save.
    Assert.Contains("Provincia", Campo(Of MyComboBox)(frm, "cmbCliente").Items.Cast(Of Object).Select(Function(o) o.ToString))
    Assert.False(Campo(Of MyNumericBox)(frm, "txtCodice").Enabled)
    ' Saved again with the code locked, the same job is updated.
    Campo(Of MyTextBox)(frm, "txtDescrizione").Text = "Galleria nord"
    Premi(frm, "SALVA")
    Assert.Equal("Galleria nord", Riga(3)("Descrizione"))
    Assert.Equal("Ponte", Riga(1)("Descrizione"))
    ' Three rows prove the second save updated job 3 instead of adding a row.
    Assert.Equal(3, Archivio(strCartella, "Commesse.xml").Rows.Count)
  End Sub

  ''' <summary>
  ''' An empty date shows as the box's NoDataValue text, so this comparison is the check for no
  ''' date.
  ''' </summary>
  Private Function txtDataFineVuota(ByVal frm As Form) As Boolean
    Dim txt As MyDateBox = Campo(Of MyDateBox)(frm, "txtDataFine")
    Return txt.Text = txt.NoDataValue
  End Function

  <Fact>
  Public Sub Salva_CodiceDigitato_NuovaCommessaOAvvisoSeGiaUsato()
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Premi(frm, "NUOVO")
    ' Code 2 already belongs to "Strada"; the warning answered with OK must name it.
    Campo(Of MyNumericBox)(frm, "txtCodice").Text = "2"
    Campo(Of MyTextBox)(frm, "txtDescrizione").Text = "Doppia"
    Dim sbAvviso As New Text.StringBuilder
    Rispondi(DialogResult.OK, sbAvviso)
    Premi(frm, "SALVA")
    Assert.Contains("Strada", sbAvviso.ToString)
    ' Still two rows: nothing is stored under a code already in use.
    Assert.Equal(2, Archivio(strCartella, "Commesse.xml").Rows.Count)
    ' With a free code the same fields are saved as job 7.
    Campo(Of MyNumericBox)(frm, "txtCodice").Text = "7"
    Premi(frm, "SALVA")
    Assert.Equal("Doppia", Riga(7)("Descrizione"))
  End Sub

  <Fact>
  Public Sub Salva_NonRiuscito_NessunaRigaNuovaECodiceAperto()
    ' An archive without the Note column can't take the form's fields.
    Dim dt As DataTable = Archivio(strCartella, "Commesse.xml")
    dt.Columns.Remove("Note")
    ' The reduced table is written back to Commesse.xml before Apri, so the window works on the
    ' archive without Note.
    Call New ConfigurazioniSoftware(strCartella).SalvaArchivio(dt, "Commesse.xml")
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Premi(frm, "NUOVO")
    Campo(Of MyTextBox)(frm, "txtDescrizione").Text = "Galleria"
    Rispondi(DialogResult.OK)
    Premi(frm, "SALVA")
    ' After the failed save no row is added and the code stays editable.
    Assert.Equal(2, Archivio(strCartella, "Commesse.xml").Rows.Count)
    Assert.True(Campo(Of MyNumericBox)(frm, "txtCodice").Enabled)
  End Sub

  <Fact>
  Public Sub Abbandona_RimostraLaCommessaRegistrata()
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Campo(Of MyTextBox)(frm, "txtDescrizione").Text = "Cambiata"
    ' ABBANDONA drops the edit and shows job 1 again as stored; the archive never received
    ' "Cambiata".
    Premi(frm, "ABBANDONA")
    Assert.Equal("Ponte", Testo(frm, "txtDescrizione"))
    Assert.Equal("Ponte", Riga(1)("Descrizione"))
  End Sub

  <Fact>
  Public Sub Elimina_DopoSiCancellaCommessaEAllegati()
    Dim cs As New ConfigurazioniSoftware(strCartella)
    Dim objCommesse As New Configurazioni.Commesse With {.ConfigurazioniSoftware = cs}
    ' An attachment is stored for job 1 through Configurazioni.Commesse before the window opens,
    ' so the delete must clear it as well.
    objCommesse.SaveAllegati(1, New List(Of AllegatoCommessaClass) From {New AllegatoCommessaClass With {.NomeFile = "a.pdf"}})
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    ' A No to the confirmation keeps job 1; a Yes removes the job and its attachments and leaves
    ' the form on an empty code.
    Rispondi(DialogResult.No)
    Premi(frm, "ELIMINA")
    Assert.NotNull(Riga(1))
    Rispondi(DialogResult.Yes)
    Premi(frm, "ELIMINA")
    Assert.Null(Riga(1))
    Assert.Empty(objCommesse.LoadAllegati(1))
    Assert.Equal("", Testo(frm, "txtCodice"))
    ' With job 1 gone, PRIMO reaches job 2 "Strada".
    Premi(frm, "PRIMO")
    Assert.Equal("Strada", Testo(frm, "txtDescrizione"))
    ' A new job is deleted only once stored, and then that job alone.
    Premi(frm, "NUOVO")
    Campo(Of MyNumericBox)(frm, "txtCodice").Text = "9"
    ' Job 9 exists only in the form, so ELIMINA removes no row and job 2 is untouched.
    Premi(frm, "ELIMINA")
    Assert.NotNull(Riga(2))
    Campo(Of MyTextBox)(frm, "txtDescrizione").Text = "Galleria"
    Premi(frm, "SALVA")
    Rispondi(DialogResult.Yes)
    ' Once job 9 is saved, the confirmed delete removes row 9 and leaves row 2.
    Premi(frm, "ELIMINA")
    Assert.Null(Riga(9))
    Assert.NotNull(Riga(2))
  End Sub

  <Fact>
  Public Sub Navigazione_PerCodice()
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Premi(frm, "NUOVO")
    ' ULTIMO leaves the new job for the highest code, 2, and locks the code field again.
    Premi(frm, "ULTIMO")
    Assert.False(Campo(Of MyNumericBox)(frm, "txtCodice").Enabled)
    Assert.Equal("Strada", Testo(frm, "txtDescrizione"))
    ' SUCCESSIVO on the last job stays on code 2, and PRECEDENTE then moves to code 1.
    Premi(frm, "SUCCESSIVO")
    Assert.Equal("2", Testo(frm, "txtCodice"))
    Premi(frm, "PRECEDENTE")
    Assert.Equal("1", Testo(frm, "txtCodice"))
    Premi(frm, "SUCCESSIVO")
    ' PRIMO returns to job 1 from wherever the form is.
    Premi(frm, "PRIMO")
    Assert.Equal("Ponte", Testo(frm, "txtDescrizione"))
  End Sub

  <Fact>
  Public Sub Trova_LaRicercaScegieLaCommessa()
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Poi(Sub(dlg)
          ' "anas" does not occur in "Strada", so the search has to match job 2 through another of
          ' its fields.
          Campo(Of MyTextBox)(dlg, "txtCerca").Text = "anas"
          Bottone(dlg, "btnOK")
        End Sub)
    Premi(frm, "TROVA")
    Assert.True(frm.Visible)
    Assert.Equal("Strada", Testo(frm, "txtDescrizione"))
    ' PRECEDENTE moving from job 2 to job 1 shows the form is positioned on the chosen job, not
    ' just showing its fields.
    Premi(frm, "PRECEDENTE")
    Assert.Equal("Ponte", Testo(frm, "txtDescrizione"))
  End Sub

  <Fact>
  Public Sub Allegati_ModificatiERegistratiDaSalva()
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Poi(Sub(dlg)
          ' The attachments dialog shows the current job's description.
          Assert.Equal("Ponte", CType(dlg, Commesse.Allegati).txtCommessa.Text)
          ' The added row holds a file path and a note. Confirming marks the form modified, but
          ' the attachment reaches storage only with SALVA.
          Campo(Of DataTable)(dlg, "dtAllegati").Rows.Add("/tmp/pianta.pdf", "Pianta")
          Bottone(dlg, "btnOK")
        End Sub)
    Premi(frm, "ALLEGATI")
    Assert.True(Campo(Of Boolean)(frm, "bModifica"))
    Premi(frm, "SALVA")
    ' Reopening the folder proves the attachment was written out, not just kept in the list.
    Chiudi()
    frm = Apri(strCartella)
    Dim objAllegato As AllegatoCommessaClass = Assert.Single(Campo(Of List(Of AllegatoCommessaClass))(frm, "AllegatiList"))
    Assert.Equal("Pianta", objAllegato.Note)
  End Sub

  <Fact>
  Public Sub Squadra_FiltraIDipendenti()
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Dim cmb As MyComboBox = Campo(Of MyComboBox)(frm, "cmbSquadra")
    Dim dv As DataView = Campo(Of MyDataGrid)(frm, "gridDipendenti").DataSource
    ' Index 2 is team "Beta" and narrows the same DataView to Bianchi Luca; index 0 shows both
    ' employees again.
    cmb.SelectedIndex = 2
    Assert.Equal("Beta", cmb.Text)
    Assert.Equal("Bianchi Luca", Assert.Single(dv.Cast(Of DataRowView))("DipendenteDescrizione"))
    cmb.SelectedIndex = 0
    Assert.Equal(2, dv.Count)
  End Sub

  <Fact>
  Public Sub Dipendenti_AbilitatiDallaCommessaESpuntaUtente()
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Dim grid As MyDataGrid = Campo(Of MyDataGrid)(frm, "gridDipendenti")
    Dim dv As DataView = grid.DataSource
    ' Job 1 enables employee 1 only; enabled employees come first.
    Assert.Equal({True, False}, dv.Cast(Of DataRowView).Select(Function(r) CBool(r("DipendenteIsAbilitato"))))
    Assert.Equal("Rossi Mario", dv(0)("DipendenteDescrizione"))
    ' Clicking the DipendenteIsAbilitato cell of row 1 ticks Bianchi Luca and marks the form
    ' modified.
    Clic(grid, 1, "DipendenteIsAbilitato")
    Assert.True(CBool(dv(1)("DipendenteIsAbilitato")))
    Assert.True(Campo(Of Boolean)(frm, "bModifica"))
    Premi(frm, "SALVA")
    ' The save stores both employee codes for job 1 as "1,2,".
    Assert.Equal("1,2,", Riga(1)("DipendentiValidi"))
  End Sub

  <Fact>
  Public Sub OrariStandard_DallaGrigliaERegistratiDaSalva()
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Dim grid As MyDataGrid = Campo(Of MyDataGrid)(frm, "gridDipendenti")
    Poi(Sub(dlg)
          ' Only schedule 1 is ticked on the job and has a default without days.
          Dim dt As DataTable = Campo(Of DataTable)(dlg, "dtGestione")
          Assert.Equal({"Giorno", "GiornoDescrizione", "Ore_1", "Minuti_1"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
          ' Row 0 is Monday and row 4 is Friday, as the description checked below shows.
          dt.Rows(0)("Ore_1") = 8
          dt.Rows(0)("Minuti_1") = 30
          dt.Rows(4)("Minuti_1") = 15
          Bottone(dlg, "btnOK")
        End Sub)
    ' The dialog opens from the HasOrariStandard cell of row 1, which is employee 2.
    Clic(grid, 1, "HasOrariStandard")
    Dim dv As DataView = grid.DataSource
    ' Friday has minutes only, so its text carries no hours part.
    Assert.Equal("Lunedì: 8 ore 30 minuti, Venerdì: 15 minuti", dv(1)("OrariDescrizione"))
    ' Giving the employee standard hours also enables them on the job.
    Assert.True(CBool(dv(1)("DipendenteIsAbilitato")))
    Premi(frm, "SALVA")
    Dim dtOre As DataTable = Archivio(strCartella, "OreStandard.xml")
    ' Two rows are stored for employee 2, job 1, schedule 1: Monday and Friday. The days left
    ' empty store nothing.
    Assert.Equal(2, dtOre.Select("DipendenteCodice = 2 AND CommessaCodice = 1 AND CodiceOrario = 1").Length)
  End Sub

  <Fact>
  Public Sub Totali_PerOrarioConRiportoDeiMinutiEColori()
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Dim grid As MyDataGrid = Campo(Of MyDataGrid)(frm, "gridTotali")
    Dim dt As DataTable = grid.DataSource
    ' 7 h 45 min and 90 min: 9 h 15 min; one day of Ferie; job 2's hours are not counted.
    Assert.Equal(9, dt.Rows(0)("Ore_1"))
    Assert.Equal(15, dt.Rows(0)("Minuti_1"))
    Assert.Equal(1.0, dt.Rows(0)("Giorni_2"))
    ' A schedule with no hours on the job leaves Ore_3 as DBNull rather than 0.
    Assert.True(IsDBNull(dt.Rows(0)("Ore_3")))
    Dim colOre As DataGridViewColumn = grid.Vista.Columns.Cast(Of DataGridViewColumn).First(Function(c) c.DataPropertyName = "Ore_1")
    ' The grid is drawn into a bitmap and a pixel 3 px inside the first Ore_1 cell is read, so the
    ' check sees the colour actually drawn: blue for this total.
    Dim bmp As New Bitmap(grid.Vista.Width, grid.Vista.Height)
    grid.Vista.DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
    Dim rett As Rectangle = grid.Vista.GetCellDisplayRectangle(colOre.Index, 0, False)
    Assert.Equal(Color.Blue.ToArgb, bmp.GetPixel(rett.Left + 3, rett.Top + 3).ToArgb)
  End Sub

  <Fact>
  Public Sub Chiusura_ConModifiche_ChiedePrima()
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Dim txt As MyTextBox = Campo(Of MyTextBox)(frm, "txtDescrizione")
    txt.Focus()
    txt.Text = "Ponte sul fiume"
    ' The change counts once a key press is raised on the form through Chiama after the text is
    ' set; the asserts expect bModifica to be set then.
    Chiama(frm, GetType(Control), "OnKeyPress", New KeyPressEventArgs("e"c))
    Assert.True(Campo(Of Boolean)(frm, "bModifica"))
    ' A No to the prompt raised by btnAnnulla keeps the window open; a Yes to the prompt raised by
    ' Close lets it close.
    Rispondi(DialogResult.No)
    Bottone(frm, "btnAnnulla")
    Attendi()
    Assert.False(frm.IsDisposed)
    Rispondi(DialogResult.Yes)
    frm.Close()
    Attendi()
    Assert.True(frm.IsDisposed)
    ' The window closed on Yes without writing the changed description.
    Assert.Equal("Ponte", Riga(1)("Descrizione"))
  End Sub

  <Fact>
  Public Sub Tasti_Funzione()
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    ' F2 opens a new job, F3 saves, F4 shows the stored job again, F5 asks before deleting and F6
    ' opens the search, like the matching toolbar buttons.
    Tasto(frm, Keys.F1)
    Tasto(frm, Keys.F2)
    Assert.True(Campo(Of MyNumericBox)(frm, "txtCodice").Enabled)
    Campo(Of MyTextBox)(frm, "txtDescrizione").Text = "Diga"
    Tasto(frm, Keys.F3)
    ' The job made with F2 and F3 takes the next code, 3.
    Assert.Equal("Diga", Riga(3)("Descrizione"))
    Campo(Of MyTextBox)(frm, "txtDescrizione").Text = "Diga alta"
    Tasto(frm, Keys.F4)
    Assert.Equal("Diga", Testo(frm, "txtDescrizione"))
    Rispondi(DialogResult.No)
    Tasto(frm, Keys.F5)
    Assert.NotNull(Riga(3))
    Poi(Sub(dlg)
          Campo(Of MyTextBox)(dlg, "txtCerca").Text = "Ponte"
          Bottone(dlg, "btnOK")
        End Sub)
    Tasto(frm, Keys.F6)
    Assert.Equal("1", Testo(frm, "txtCodice"))
  End Sub

  <Fact>
  Public Sub NessunaData_SvuotaLaDataFine()
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Assert.False(txtDataFineVuota(frm))
    ' The link is clicked by raising LinkLabel.OnLinkClicked through Chiama, which empties a date
    ' that was set. Once saved, it is stored equal to DataInizio, as for a new job.
    Chiama(Campo(Of MyLink_NoData)(frm, "lnkNoDataFine"), GetType(LinkLabel), "OnLinkClicked", New LinkLabelLinkClickedEventArgs(Nothing))
    Assert.True(txtDataFineVuota(frm))
    Premi(frm, "SALVA")
    Assert.Equal(Riga(1)("DataInizio"), Riga(1)("DataFine"))
  End Sub

End Class
