Public Class AnagraficaTest

  <Fact>
  Public Sub Avvio_SenzaCommesse_ApreUnaNuovaCommessa()
    Dim frm As Commesse.Anagrafica = Apri(NuovaCartella(False))
    Assert.True(frm.Visible)
    Assert.Equal("", Campo(Of MyNumericBox)(frm, "txtCodice").Text)
    Assert.True(Campo(Of MyNumericBox)(frm, "txtCodice").Enabled)
    Chiudi()
  End Sub

  <Fact>
  Public Sub Salva_CodiceGiaUsato_AvvisaENonSalva()
    Dim frm As Commesse.Anagrafica = Apri(NuovaCartella())
    Premi(frm, "NUOVO")
    Campo(Of MyNumericBox)(frm, "txtCodice").Text = "2"
    Campo(Of MyTextBox)(frm, "txtDescrizione").Text = "Doppia"
    Dim sbTesto As New Text.StringBuilder
    Rispondi(DialogResult.OK, sbTesto)
    Premi(frm, "SALVA")
    Assert.Contains("Strada", sbTesto.ToString)
    Chiudi()
  End Sub

  <Fact>
  Public Sub Griglia_SpuntaDipendente()
    Dim frm As Commesse.Anagrafica = Apri(NuovaCartella())
    Dim grid As MyDataGrid = Campo(Of MyDataGrid)(frm, "gridDipendenti")
    Dim dv As DataView = grid.DataSource
    Dim bPrima As Boolean = dv(0)("DipendenteIsAbilitato")
    Clic(grid, 0, "DipendenteIsAbilitato")
    Assert.NotEqual(bPrima, CBool(dv(0)("DipendenteIsAbilitato")))
    Assert.True(Campo(Of Boolean)(frm, "bModifica"))
    Chiudi()
  End Sub

End Class
