''' <summary>
''' The rules that the jobs rest on: the framework's data helpers and the archives.
''' </summary>
Public Class ConfigurazioniTest
  Implements IDisposable

  Public Sub Dispose() Implements IDisposable.Dispose
    Chiudi()
  End Sub

  <Fact>
  Public Sub PrimoSalvataggio_CreaLArchivioERiletturaDopoRiavvio()
    ' The folder starts with no jobs, so this first save has to create the archive and give the
    ' job code 1.
    Dim strCartella As String = NuovaCartella(False)
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Campo(Of MyTextBox)(frm, "txtDescrizione").Text = "Viadotto"
    Campo(Of MyTextBox)(frm, "txtNote").Text = "Prima riga"
    ' Only the third schedule node is ticked, so after the reload the nodes read OFF, OFF, ON.
    Campo(Of MyTreeViewCheck)(frm, "tvwOrariValidi").Nodes(2).ImageKey = "ON"
    Campo(Of MyDateBox)(frm, "txtDataInizio").Value = #2/1/2026#
    Premi(frm, "SALVA")
    ' Closing and reopening reads everything back from the folder, as after a restart.
    Chiudi()
    frm = Apri(strCartella)
    Assert.Equal("1", Campo(Of MyNumericBox)(frm, "txtCodice").Text)
    Assert.Equal("Viadotto", Campo(Of MyTextBox)(frm, "txtDescrizione").Text)
    Assert.Equal("Prima riga", Campo(Of MyTextBox)(frm, "txtNote").Text)
    Assert.Equal({"OFF", "OFF", "ON"}, Campo(Of MyTreeViewCheck)(frm, "tvwOrariValidi").Nodes.Cast(Of TreeNode).Select(Function(n) n.ImageKey))
    Assert.Equal(#2/1/2026#, Campo(Of MyDateBox)(frm, "txtDataInizio").Value)
    Dim txtFine As MyDateBox = Campo(Of MyDateBox)(frm, "txtDataFine")
    ' The end date was never set, so it comes back empty, not as DataInizio.
    Assert.Equal(txtFine.NoDataValue, txtFine.Text)
  End Sub

  <Fact>
  Public Sub Salvataggio_ValoreNonRegistrabile_AvvisaELasciaLeModifiche()
    Dim strCartella As String = NuovaCartella()
    Dim dt As DataTable = Archivio(strCartella, "Commesse.xml")
    dt.Columns.Remove("Note")
    Call New ConfigurazioniSoftware(strCartella).SalvaArchivio(dt, "Commesse.xml")
    Dim frm As Commesse.Anagrafica = Apri(strCartella)
    Campo(Of MyTextBox)(frm, "txtNote").Text = "Nota nuova"
    Dim sbAvviso As New Text.StringBuilder
    Rispondi(DialogResult.OK, sbAvviso)
    Premi(frm, "SALVA")
    ' The warning names the column the archive lacks.
    Assert.Contains("Note", sbAvviso.ToString)
    ' DipendentiValidi still holds job 1's stored "1,", so the failed save changed nothing in the
    ' archive.
    Assert.Equal("1,", Archivio(strCartella, "Commesse.xml").Rows(0)("DipendentiValidi"))
  End Sub

  <Fact>
  Public Sub Dipendenti_AttiviDallAssunzioneAllUscita()
    Dim objDipendente As New DipendenteClass With {.DataAssunzione = #3/1/2021#, .DataLicenziamento = #1/1/2022#}
    ' Both ends count: the hiring day and the leaving day are active, the day before and the day
    ' after are not. Without a leaving date, any later day is active.
    Assert.False(objDipendente.IsAttivo(#2/28/2021#))
    Assert.True(objDipendente.IsAttivo(#3/1/2021#))
    Assert.True(objDipendente.IsAttivo(#1/1/2022#))
    Assert.False(objDipendente.IsAttivo(#1/2/2022#))
    Assert.True(New DipendenteClass With {.DataAssunzione = #3/1/2021#}.IsAttivo(#1/1/2030#))
  End Sub

  <Fact>
  Public Sub Ore_PeriodoETotaliPerDipendenteECommessa()
    Dim objOre As New Configurazioni.Ore With {.ConfigurazioniSoftware = New ConfigurazioniSoftware(NuovaCartella())}
    ' In the seeded data the three days from 3 to 5 March give three entries.
    Dim collOre As List(Of OraClass) = objOre.Load(#3/3/2026#, #3/5/2026#, True, 0, 0)
    Assert.Equal(3, collOre.Count)
    ' Totals are keyed by schedule code as a string; for employee 1 on job 1 over those days only
    ' schedule "2" appears.
    Dim collTotali As Dictionary(Of String, OrariTotaliClass) = objOre.GetTotaliForDipendenteCommessa(collOre, 1, 1, Date.MinValue, Date.MinValue, 0, False)
    Assert.Equal({"2"}, collTotali.Keys)
    collTotali = objOre.GetTotaliForDipendenteCommessa(objOre.Load(#1/1/2026#, #12/31/2026#, True, 0, 0), 0, 1, Date.MinValue, Date.MinValue, 0, False)
    ' With 0 as the first code over the whole year, schedule 1 totals 7 h and 135 min. Minutes are
    ' not carried here, while the window's totals grid shows the same 7 h 45 plus 90 min as 9 h
    ' 15.
    Assert.Equal({7, 135}, {collTotali("1").Ore, collTotali("1").Minuti})
  End Sub

End Class
