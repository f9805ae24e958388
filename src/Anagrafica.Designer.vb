Imports Configurazioni

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Anagrafica
  Inherits MyForm

  <System.Diagnostics.DebuggerNonUserCode()>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso components IsNot Nothing Then
      components.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub

  Private components As System.ComponentModel.IContainer

  <System.Diagnostics.DebuggerStepThrough()>
  Private Sub InitializeComponent()
    components = New System.ComponentModel.Container
    '
    'Anagrafica
    '
    AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Text = "Anagrafica"
  End Sub

  '--- Variabili form.
  Private ReadOnly lblCodice As New MyLabel(1)
  Private ReadOnly txtCodice As New MyNumericBox
  Private ReadOnly lblDescrizione As New MyLabel(1)
  Private ReadOnly txtDescrizione As New MyTextBox(1)
  Private ReadOnly lblCliente As New MyLabel(1)
  Private ReadOnly cmbCliente As New MyComboBox(1)

  Private ReadOnly lblDataInizio As New MyLabel(1)
  Private ReadOnly lblDataFine As New MyLabel(1)
  Private ReadOnly txtDataInizio As New MyDateBox
  Private ReadOnly txtDataFine As New MyDateBox
  Private ReadOnly lnkNoDataFine As New MyLink_NoData

  Private ReadOnly panelOrari As New MyPanel
  Private ReadOnly lblOrariValidi As New MyLabel(1)
  Private ReadOnly tvwOrariValidi As New MyTreeViewCheck

  Private ReadOnly panelDipendenti As New MyPanel
  Private ReadOnly lblSquadra As New MyLabel(1)
  Private ReadOnly cmbSquadra As New MyComboBox(1)

  Private ReadOnly gridDipendenti As New MyDataGrid
  Private ReadOnly gridDipendenti_colDipendenteID As New MyDataGridNumericColumn
  Private ReadOnly gridDipendenti_colIsAbilitato As New MyDataGridCheckBoxColumn
  Private ReadOnly gridDipendenti_colDipendenteDescrizione As New MyDataGridTextColumn
  Private ReadOnly gridDipendenti_colOrariDescrizione As New MyDataGridTextColumn
  Private ReadOnly gridDipendenti_colOpen As New MyDataGridTextColumn

  Private ReadOnly gridTotali As New MyDataGrid

  Private ReadOnly lblNote As New MyLabel(1)
  Private ReadOnly txtNote As New MyTextBox(1)

  '--- Toolbar standard.
  Private ReadOnly tlbStandard As New MyToolBar
  Private ReadOnly tlbSep1 As New MyToolBarButton
  Private ReadOnly tlbBtnNuovo As New MyToolBarButton
  Private ReadOnly tlbBtnSalva As New MyToolBarButton
  Private ReadOnly tlbBtnAbbandona As New MyToolBarButton
  Private ReadOnly tlbBtnElimina As New MyToolBarButton
  Private ReadOnly tlbBtnTrova As New MyToolBarButton
  Private ReadOnly tlbBtnVideo As New MyToolBarButton
  Private ReadOnly tlbBtnStampa As New MyToolBarButton
  Private ReadOnly tlbBtnHelp As New MyToolBarButton
  Private ReadOnly tlbBtnPrimo As New MyToolBarButton
  Private ReadOnly tlbBtnPrecedente As New MyToolBarButton
  Private ReadOnly tlbBtnSuccessivo As New MyToolBarButton
  Private ReadOnly tlbBtnUltimo As New MyToolBarButton
  Private ReadOnly tlbBtnAllegati As New MyToolBarButton

  Private ReadOnly btnAnnulla As New MyButton(1)

  Private ReadOnly cmbCommesseMuovi As New System.Windows.Forms.ComboBox

End Class
