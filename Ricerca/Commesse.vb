''' <summary>
''' Search of the jobs: the rows of dtRicerca, narrowed by the text typed above the list. OK or a
''' double click picks the current row into RowCommessa and sets bSeleziona.
''' </summary>
Public Class Commesse
  Inherits MyForm

  Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
  ''' <summary>
  ''' Must be set before the form loads. The columns bind to Codice, Descrizione, Cliente,
  ''' DataInizio and DataFine, the view sorts by Descrizione, and the filter reads Descrizione and
  ''' Cliente, so the table needs all of these columns.
  ''' </summary>
  Public Property dtRicerca As DataTable
  ''' <summary>
  ''' Only Seleziona sets this and RowCommessa. Annulla or closing the window leaves both as the
  ''' caller set them.
  ''' </summary>
  Public Property bSeleziona As Boolean
  Public Property RowCommessa As DataRow

  Private ReadOnly lblCerca As New MyLabel(1)
  Private ReadOnly txtCerca As New MyTextBox(1)
  Private ReadOnly gridCommesse As New MyDataGrid
  Private ReadOnly colCodice As New MyDataGridTextColumn
  Private ReadOnly colDescrizione As New MyDataGridTextColumn
  Private ReadOnly colCliente As New MyDataGridTextColumn
  Private ReadOnly colDataInizio As New MyDataGridTextColumn
  Private ReadOnly colDataFine As New MyDataGridTextColumn
  Private ReadOnly btnOK As New MyButton(1)
  Private ReadOnly btnAnnulla As New MyButton(1)
  ''' <summary>
  ''' Created in Load over dtRicerca. The grid shows this sorted and filtered view, so a grid row
  ''' index is an index into the view, not into the table.
  ''' </summary>
  Private dvRicerca As DataView

  Private Sub Commesse_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
    AddHandler txtCerca.TextChanged, AddressOf txtCerca_TextChanged
    AddHandler txtCerca.KeyDown, AddressOf txtCerca_KeyDown
    AddHandler gridCommesse.Vista.CellDoubleClick, AddressOf gridCommesse_CellDoubleClick
    AddHandler btnOK.Click, AddressOf btnOK_Click
    AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

    ' ConfigurazioniSoftware must already be assigned here, because Load uses it before anything
    ' else.
    ConfigurazioniSoftware.DefinizioneObjStd(Me, "")
    Text = ConfigurazioniSoftware.DescrizioniInLingua(813)

    With lblCerca
      .IndiceDescrizione = 814
      .PosizioneRiga = 1
      .PosizioneColonna = 1
    End With
    Controls.Add(lblCerca)
    With txtCerca
      .PosizioneRiga = lblCerca.PosizioneRiga
      .PosizioneColonna = 2
      .Definisci_MaxLenght(40)
    End With
    Controls.Add(txtCerca)

    '--- Colonne: codice, descrizione, cliente, date; tutte in sola lettura.
    Dim intSchermo As Integer = Screen.PrimaryScreen.Bounds.Width
    ' Widths are fractions of the screen width. On a 1920-pixel screen Codice gets 96, Descrizione
    ' 480, and Cliente 345.6, which becomes 346 when passed as Integer.
    DefinisciColonna(colCodice, 778, "Codice", intSchermo * 0.05)
    DefinisciColonna(colDescrizione, 779, "Descrizione", intSchermo * 0.25)
    DefinisciColonna(colCliente, 780, "Cliente", intSchermo * 0.18)
    DefinisciColonna(colDataInizio, 782, "DataInizio", intSchermo * 0.07)
    DefinisciColonna(colDataFine, 783, "DataFine", intSchermo * 0.07)
    colCodice.Allineamento = MyDataGridTextColumn.valAllineamento.AlDestra

    With gridCommesse
      ' The grid gets no column: ConfiguraOggetti puts it under the label.
      .PosizioneRiga = lblCerca.PosizioneRiga + 1
      .MaxRow = 15
      .AllowAddNew = False
      .AllowDelete = False
      .AllowColSelect = False
      .AllowSort = False
      .Columns.Add(colCodice)
      .Columns.Add(colDescrizione)
      .Columns.Add(colCliente)
      .Columns.Add(colDataInizio)
      .Columns.Add(colDataFine)
      .Splits(0).MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.HighlightRow
    End With
    Controls.Add(gridCommesse)
    ' The rows are sorted by Descrizione. The search later sets RowFilter on this same view, so
    ' the grid keeps the sort while it narrows.
    dvRicerca = New DataView(dtRicerca) With {.Sort = "Descrizione"}
    gridCommesse.SetDataBinding(dvRicerca, String.Empty, True)

    btnOK.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.OK
    Controls.Add(btnOK)
    btnAnnulla.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
    Controls.Add(btnAnnulla)

    ' Runs only after every control is added, because it places the grid and buttons relative to
    ' the label and text box.
    ConfiguraOggetti()
    ActiveControl = txtCerca
  End Sub

  Private Sub DefinisciColonna(ByVal Colonna As MyDataGridTextColumn, ByVal Indice As Integer, ByVal Campo As String, ByVal Larghezza As Integer)
    Colonna.IndiceDescrizione = Indice
    Colonna.DataField = Campo
    Colonna.Width = Larghezza
    Colonna.Locked = True
    ' Only DataInizio and DataFine start with "Data", so only they get the short-date format.
    If Campo.StartsWith("Data") Then Colonna.NumberFormat = "d"
  End Sub

  Private Sub ConfiguraOggetti()
    ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

    gridCommesse.Left = lblCerca.Left
    ' The right edge is whichever reaches further, the grid or the text box. Annulla is aligned to
    ' it, and OK sits to its left with a scaled 30-unit gap.
    Dim intDestra As Integer = Math.Max(gridCommesse.Right, txtCerca.Right)
    btnAnnulla.Top = gridCommesse.Bottom + 20 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo
    btnAnnulla.Left = intDestra - btnAnnulla.Width
    btnOK.Top = btnAnnulla.Top
    btnOK.Left = btnAnnulla.Left - btnOK.Width - 30 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
    ' The client area adds a margin equal to the label's left offset on the right and at the
    ' bottom.
    ClientSize = New Size(intDestra + lblCerca.Left, btnAnnulla.Bottom + lblCerca.Left)
    CenterToScreen()
  End Sub

  ''' <summary>
  ''' Narrows the list to the jobs whose description or client holds the text, wildcards taken
  ''' literally.
  ''' </summary>
  Private Sub txtCerca_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
    ' A quote is doubled so it stays inside the filter's string literal. The characters [, ], *
    ' and % are wrapped in brackets so LIKE matches them literally. For example, 50% becomes 50[%]
    ' and D'Amico becomes D''Amico.
    Dim strTesto As String = System.Text.RegularExpressions.Regex.Replace(txtCerca.Text.Replace("'", "''"), "[\[\]*%]", "[$0]")
    ' Empty text clears the filter and shows every row.
    dvRicerca.RowFilter = If(strTesto.Length = 0, "", String.Format("Descrizione LIKE '*{0}*' OR Cliente LIKE '*{0}*'", strTesto))
  End Sub

  ''' <summary>
  ''' Enter in the search box only moves to the list.
  ''' </summary>
  Private Sub txtCerca_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
    If e.KeyCode = Keys.Enter Then
      ' Suppressing the key press keeps Enter from reaching the text box.
      e.SuppressKeyPress = True
      ' Moves forward to the next tab stop, wrapping at the end.
      SelectNextControl(txtCerca, True, True, True, True)
    End If
  End Sub

  Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)
    ' The Y value is -1 when there is no current cell. Seleziona ignores it.
    Seleziona(gridCommesse.Vista.CurrentCellAddress.Y)
  End Sub

  Private Sub gridCommesse_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
    ' A double click on the header gives RowIndex -1, which is skipped.
    If e.RowIndex >= 0 Then Seleziona(e.RowIndex)
  End Sub

  ''' <summary>
  ''' Picks the archive row shown at that index of the list (none when the list is empty).
  ''' </summary>
  Private Sub Seleziona(ByVal intRiga As Integer)
    ' Skips an index outside the view, such as any index when the filter leaves no rows.
    If intRiga < 0 OrElse intRiga >= dvRicerca.Count Then Exit Sub
    ' Takes the underlying DataRow of dtRicerca, so the result does not depend on the view's later
    ' filter.
    RowCommessa = dvRicerca(intRiga).Row
    bSeleziona = True
    Close()
  End Sub

  Private Sub btnAnnulla_Click(ByVal sender As Object, ByVal e As EventArgs)
    ' Closes without touching bSeleziona or RowCommessa.
    Close()
  End Sub

End Class
