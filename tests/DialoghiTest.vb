''' <summary>
''' The dialogs that the jobs window opens: standard hours, report and its printing, and the
''' layout and texts of the windows.
''' </summary>
Public Class DialoghiTest
  Implements IDisposable

  Private ReadOnly strCartella As String = NuovaCartella()

  Public Sub Dispose() Implements IDisposable.Dispose
    Chiudi()
  End Sub

  <Fact>
  Public Sub OrariStandard_AnnullaONessunOrarioNonCambiaNulla()
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Dim grid As MyDataGrid = Campo(Of MyDataGrid)(frm, "gridDipendenti")
    Dim dv As DataView = grid.DataSource
    Poi(Sub(dlg)
          Tasto(dlg, Keys.F1)
          Campo(Of DataTable)(dlg, "dtGestione").Rows(0)("Ore_1") = 8
          Bottone(dlg, "btnAnnulla")
        End Sub)
    Clic(grid, 0, "HasOrariStandard")
    ' Cancelling leaves the row unmarked and its standard-hours list empty, despite the value
    ' typed into dtGestione.
    Assert.False(CBool(dv(0)("HasChanged")))
    Assert.Equal(0, DirectCast(dv(0)("OrariStandard"), List(Of OrarioStandardClass)).Count)
    ' With no schedule ticked on the job the dialog closes by itself.
    For Each nodo As TreeNode In Campo(Of MyTreeViewCheck)(frm, "tvwOrariValidi").Nodes
      nodo.ImageKey = "OFF"
    Next
    Clic(grid, 0, "HasOrariStandard")
    Assert.False(CBool(dv(0)("HasChanged")))
    ' With nothing ticked, the click returns with the row unmarked and the grid still shown.
    Assert.True(grid.Visible)
  End Sub

  <Fact>
  Public Sub OrariStandard_RiletteRicostruiteDallaGriglia()
    Dim cs As New ConfigurazioniSoftware(strCartella)
    Dim objDipendenti As New Configurazioni.Dipendenti With {.ConfigurazioniSoftware = cs}
    ' Two Tuesday entries (Giorno 2) are stored for employee 1 on job 1, one for schedule 1 and
    ' one for schedule 3.
    objDipendenti.SaveOreStandard(New List(Of OrarioStandardClass) From {
      New OrarioStandardClass With {.DipendenteCodice = 1, .CommessaCodice = 1, .CodiceOrario = 1, .Giorno = 2, .Ore = 6},
      New OrarioStandardClass With {.DipendenteCodice = 1, .CommessaCodice = 1, .CodiceOrario = 3, .Giorno = 2, .Ore = 1}})
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Dim grid As MyDataGrid = Campo(Of MyDataGrid)(frm, "gridDipendenti")
    Dim dv As DataView = grid.DataSource
    ' The grid text lists both stored entries, including the one for the unticked schedule 3.
    Assert.Equal("Martedì: 6 ore , Martedì: 1 ore ", dv(0)("OrariDescrizione"))
    Poi(Sub(dlg)
          Dim dt As DataTable = Campo(Of DataTable)(dlg, "dtGestione")
          ' Rows run by day from Monday at row 0, so row 1 is Tuesday with its 6 hours and row 2
          ' is Wednesday.
          Assert.Equal(6, dt.Rows(1)("Ore_1"))
          dt.Rows(1)("Ore_1") = DBNull.Value
          ' Tuesday's hours are cleared and 5 hours are set on Wednesday.
          dt.Rows(2)("Ore_1") = 5
          Bottone(dlg, "btnOK")
        End Sub)
    Clic(grid, 0, "HasOrariStandard")
    Premi(frm, "SALVA")
    ' Schedule 3 is not ticked on the job, so its entry is dropped with the rebuilt list.
    Dim objOra As OrarioStandardClass = Assert.Single(objDipendenti.LoadOreStandard(1, 1))
    ' What remains is one entry: Giorno 3, 5 hours, schedule 1.
    Assert.Equal({3, 5, 1}, {objOra.Giorno, objOra.Ore, objOra.CodiceOrario})
  End Sub

  <Fact>
  Public Sub Video_CommesseSpuntateNellOrdineScelto()
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Dim collRighe As New List(Of List(Of KeyValuePair(Of String, String)))
    Poi(Sub(dlg)
          Campo(Of MyRadioButton)(dlg, "optSeleziona").Checked = True
          For Each nodo As TreeNode In Campo(Of MyTreeViewCheck)(dlg, "tvwCommesse").Nodes
            nodo.ImageKey = "ON"
          Next
          ' With every job ticked, ordering by client and then description is expected to put
          ' "Strada" before "Ponte".
          Campo(Of MyComboBox)(dlg, "cmbOrdinamento").SelectedValue = "Cliente, Descrizione"
          Bottone(dlg, "btnOK")
          dlg.Close()
        End Sub)
    Poi(Sub(dlg)
          ' The second dialog is the report. RigheDettaglio turns each detail row into key/value
          ' lines, and the job's description is the value at index 1.
          Dim rpt As Reports.ReportConfig_New = dlg
          For Each row As DataRow In rpt.dtDetails.Rows
            collRighe.Add(rpt.RigheDettaglio(row))
          Next
          dlg.Close()
        End Sub)
    Premi(frm, "VIDEO")
    Assert.Equal({"Strada", "Ponte"}, collRighe.Select(Function(r) r(1).Value))
    Assert.Equal("Commessa", collRighe(1)(0).Key)
    ' The printed totals match the grid: 9 hours 15 minutes and 1 day of Ferie.
    Assert.Contains(New KeyValuePair(Of String, String)("", "Ordinario: 9 ore, minuti 15"), collRighe(1))
    Assert.Contains(New KeyValuePair(Of String, String)("", "Ferie: 1 giorni"), collRighe(1))
    ' Empty notes and schedules without time print nothing.
    Assert.Equal(7, collRighe(1).Count)
    ' The last line of "Strada" is its note.
    Assert.Equal("Nota", collRighe(0).Last.Value)
  End Sub

  <Fact>
  Public Sub Stampa_AllaStampantePredefinita()
    ' Printing is checked by counting files in the PDF folder under the user profile, where the
    ' default printer is expected to write its output.
    Dim strCartellaPdf As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
    IO.Directory.CreateDirectory(strCartellaPdf)
    Dim intPrima As Integer = IO.Directory.GetFiles(strCartellaPdf).Length
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Poi(Sub(dlg)
          Bottone(dlg, "btnOK")
          dlg.Close()
        End Sub)
    Premi(frm, "STAMPA")
    ' The folder is polled every half second for up to 60 seconds, since the file may appear only
    ' after Premi returns.
    Dim datFine As Date = Now.AddSeconds(60)
    Do While IO.Directory.GetFiles(strCartellaPdf).Length = intPrima AndAlso Now < datFine
      Threading.Thread.Sleep(500)
    Loop
    ' Exactly one new file must appear.
    Assert.Equal(intPrima + 1, IO.Directory.GetFiles(strCartellaPdf).Length)
  End Sub

  <Theory>
  <InlineData(Nothing, "Anagrafica Commesse", "Descrizione")>
  <InlineData("INGLESE", "Jobs File", "Description")>
  Public Sub Finestre_DispostaInterEConTestiInLingua(ByVal Lingua As String, ByVal Titolo As String, ByVal Etichetta As String)
    ' Without an options file the language is Italian.
    If Lingua IsNot Nothing Then
      ' Opzioni.xml with a single LinguaUtente value selects the window's language.
      Dim dt As New DataTable
      dt.Columns.Add("LinguaUtente")
      dt.Rows.Add(Lingua)
      Call New ConfigurazioniSoftware(strCartella).SalvaArchivio(dt, "Opzioni.xml")
    End If
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Assert.StartsWith(Titolo & " (", frm.Text)
    Assert.Equal(Etichetta, Campo(Of MyLabel)(frm, "lblDescrizione").Text)
    Dim tlb As MyToolBar = Campo(Of MyToolBar)(frm, "tlbStandard")
    ' Every toolbar button with a Tag must have a tooltip, and the search button's tooltip ends
    ' with its key.
    Assert.All(tlb.Buttons.OfType(Of MyToolBarButton).Where(Function(b) b.Tag IsNot Nothing), Sub(b) Assert.NotEmpty(b.ToolTipText))
    Assert.EndsWith("(F6)", Campo(Of MyToolBarButton)(frm, "tlbBtnTrova").ToolTipText)
    For Each ctl As Control In frm.Controls
      ' Hidden controls and the toolbar are skipped. Every other control must lie inside the
      ' client area, and a failure names the control and its bounds.
      If Not ctl.Visible OrElse TypeOf ctl Is ToolBar Then Continue For
      Assert.True(frm.ClientRectangle.Contains(ctl.Bounds), ctl.GetType.Name & " " & ctl.Bounds.ToString)
      If TypeOf ctl Is MyLabel OrElse TypeOf ctl Is MyButton Then Assert.NotEmpty(ctl.Text)
    Next
    Dim pnl As MyPanel = Campo(Of MyPanel)(frm, "panelDipendenti")
    ' No control in panelDipendenti may extend past the panel's right edge.
    Assert.DoesNotContain(pnl.Controls.Cast(Of Control), Function(c) c.Right > pnl.Width)
  End Sub

End Class
