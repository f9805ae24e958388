''' <summary>
''' The control that has the focus and its text when it got it.
''' </summary>
Public Class MyObjDefinition
  Public Property Oggetto As Control
  Public Property OldValue As String
End Class

''' <summary>
''' Form that follows its focused control, also inside containers and for controls added later.
''' </summary>
Public Class MyForm
  Inherits Form

  Public objActiveControl As New MyObjDefinition With {.Oggetto = New Control, .OldValue = String.Empty}

  Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
    MyBase.OnControlAdded(e)
    Registra(e.Control)
  End Sub

  Private Sub Registra(ByVal ctl As Control)
    RemoveHandler ctl.Enter, AddressOf Controllo_Enter
    RemoveHandler ctl.ControlAdded, AddressOf Controllo_ControlAdded
    AddHandler ctl.Enter, AddressOf Controllo_Enter
    AddHandler ctl.ControlAdded, AddressOf Controllo_ControlAdded
    For Each figlio As Control In ctl.Controls
      Registra(figlio)
    Next
  End Sub

  Private Sub Controllo_ControlAdded(ByVal sender As Object, ByVal e As ControlEventArgs)
    Registra(e.Control)
  End Sub

  Private Sub Controllo_Enter(ByVal sender As Object, ByVal e As EventArgs)
    objActiveControl.Oggetto = DirectCast(sender, Control)
    objActiveControl.OldValue = objActiveControl.Oggetto.Text
  End Sub
End Class

''' <summary>
''' Helpers shared by the controls.
''' </summary>
Friend Module Misure
  ''' <summary>
  ''' Width of a box showing n digits in the control's font.
  ''' </summary>
  Friend Function LarghezzaCaratteri(ByVal ctl As Control, ByVal n As Integer) As Integer
    Return TextRenderer.MeasureText(New String("0"c, n), ctl.Font).Width + 8
  End Function

  ''' <summary>
  ''' Keys a numeric entry accepts: control keys, digits, and one decimal separator when Decimali > 0.
  ''' </summary>
  Friend Function TastoNumerico(ByVal Tasto As Char, ByVal Decimali As Integer, ByVal Testo As String) As Boolean
    Dim strSeparatore As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
    Return Char.IsControl(Tasto) OrElse Char.IsDigit(Tasto) OrElse (Decimali > 0 AndAlso Tasto = strSeparatore AndAlso Not Testo.Contains(strSeparatore))
  End Function
End Module

Public Class MyLabel
  Inherits DevComponents.DotNetBar.LabelX

  Public ReadOnly Property Tipo As Integer
  Public Property PosizioneRiga As Integer
  Public Property PosizioneColonna As Integer
  Public Property IndiceDescrizione As Integer

  Public Sub New(ByVal Tipo As Integer)
    Me.Tipo = Tipo
    AutoSize = True
  End Sub
End Class

Public Class MyTextBox
  Inherits TextBox

  Public ReadOnly Property Tipo As Integer
  Public Property PosizioneRiga As Integer
  Public Property PosizioneColonna As Integer
  Public Property DataField As String = String.Empty

  Public Sub New(ByVal Tipo As Integer)
    Me.Tipo = Tipo
  End Sub

  ''' <summary>
  ''' Sets the maximum length; the width fits it, up to 40 characters.
  ''' </summary>
  Public Sub Definisci_MaxLenght(ByVal Lunghezza As Integer)
    MaxLength = Lunghezza
    Width = LarghezzaCaratteri(Me, Math.Min(Lunghezza, 40))
  End Sub
End Class

Public Class MyNumericBox
  Inherits TextBox

  Private _Massimo As Double = Double.MaxValue
  Private _Minimo As Double = Double.MinValue
  Public Property PosizioneRiga As Integer
  Public Property PosizioneColonna As Integer
  Public Property DataField As String = String.Empty
  Public ReadOnly Property Decimali As Integer

  Public Sub New()
    TextAlign = HorizontalAlignment.Right
  End Sub

  ''' <summary>
  ''' Limits of the number: only digits (and the separator when Decimali > 0) may be typed, as
  ''' many as Massimo has, and a value out of range is brought back in range on leaving.
  ''' </summary>
  Public Sub Definisci_Limiti(ByVal Massimo As Double, ByVal Minimo As Double, ByVal Decimali As Integer)
    _Massimo = Massimo
    _Minimo = Minimo
    _Decimali = Decimali
    MaxLength = Fix(Math.Abs(Massimo)).ToString.Length + If(Decimali > 0, Decimali + 1, 0)
    Width = LarghezzaCaratteri(Me, MaxLength + 1)
  End Sub

  Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
    e.Handled = Not TastoNumerico(e.KeyChar, Decimali, Text)
    MyBase.OnKeyPress(e)
  End Sub

  Protected Overrides Sub OnValidating(ByVal e As ComponentModel.CancelEventArgs)
    Dim dblValore As Double
    If Double.TryParse(Text, dblValore) AndAlso (dblValore > _Massimo OrElse dblValore < _Minimo) Then Text = Math.Max(_Minimo, Math.Min(_Massimo, dblValore)).ToString
    MyBase.OnValidating(e)
  End Sub
End Class

Public Class MyComboBox
  Inherits ComboBox

  Public ReadOnly Property Tipo As Integer
  Public Property PosizioneRiga As Integer
  Public Property PosizioneColonna As Integer
  Public Property DataField As String = String.Empty

  Public Sub New(ByVal Tipo As Integer)
    Me.Tipo = Tipo
  End Sub

  ''' <summary>
  ''' Sets the maximum length; the width fits it, up to 40 characters, and the drop-down button.
  ''' </summary>
  Public Sub Definisci_MaxLenght(ByVal Lunghezza As Integer)
    MaxLength = Lunghezza
    Width = LarghezzaCaratteri(Me, Math.Min(Lunghezza, 40)) + SystemInformation.VerticalScrollBarWidth
  End Sub
End Class

''' <summary>
''' Date box that can show no date: Format Custom with CustomFormat = NoDataValue, and then Text
''' is NoDataValue.
''' </summary>
Public Class MyDateBox
  Inherits DateTimePicker

  Public Property PosizioneRiga As Integer
  Public Property PosizioneColonna As Integer
  Public Property DataField As String = String.Empty
  Public Property NoDataValue As String = " "

  Public Sub New()
    Format = DateTimePickerFormat.Short
  End Sub

  ''' <summary>
  ''' Mono keeps the blank custom format trimmed, so it is compared trimmed; setting "" does nothing.
  ''' </summary>
  Public Overrides Property Text As String
    Get
      If Format = DateTimePickerFormat.Custom AndAlso CustomFormat IsNot Nothing AndAlso CustomFormat.Trim = NoDataValue.Trim Then Return NoDataValue
      Return MyBase.Text
    End Get
    Set(ByVal value As String)
      If Not String.IsNullOrEmpty(value) Then MyBase.Text = value
    End Set
  End Property
End Class

''' <summary>
''' Link that blanks its date box.
''' </summary>
Public Class MyLink_NoData
  Inherits LinkLabel

  Public Property PosizioneRiga As Integer
  Public Property PosizioneColonna As Integer
  Public Property IndiceDescrizione As Integer = 812
  Public Property txtControlData As MyDateBox

  Public Sub New()
    AutoSize = True
  End Sub

  Protected Overrides Sub OnLinkClicked(ByVal e As LinkLabelLinkClickedEventArgs)
    MyBase.OnLinkClicked(e)
    txtControlData.Format = DateTimePickerFormat.Custom
    txtControlData.CustomFormat = txtControlData.NoDataValue
  End Sub
End Class

Public Class MyPanel
  Inherits DevComponents.DotNetBar.PanelEx

  Public Property PosizioneRiga As Integer
  Public Property PosizioneColonna As Integer
End Class

''' <summary>
''' Tree of check nodes: a click on a node switches its image between "ON" and "OFF".
''' </summary>
Public Class MyTreeViewCheck
  Inherits TreeView

  Private _MaxVisibleNodes As Integer
  Public Property PosizioneRiga As Integer
  Public Property PosizioneColonna As Integer
  Public Property DataField As String = String.Empty

  ''' <summary>
  ''' Nodes seen without scrolling; sets the height.
  ''' </summary>
  Public Property MaxVisibleNodes As Integer
    Get
      Return _MaxVisibleNodes
    End Get
    Set(ByVal value As Integer)
      _MaxVisibleNodes = value
      Height = value * ItemHeight + 4
    End Set
  End Property

  Protected Overrides Sub OnNodeMouseClick(ByVal e As TreeNodeMouseClickEventArgs)
    MyBase.OnNodeMouseClick(e)
    e.Node.ImageKey = If(e.Node.ImageKey = "ON", "OFF", "ON")
    e.Node.SelectedImageKey = e.Node.ImageKey
  End Sub
End Class

Public Class MyTreeViewNodeCheck
  Inherits TreeNode

  Public Sub New()
    ImageKey = "OFF"
    SelectedImageKey = "OFF"
  End Sub
End Class

''' <summary>
''' Grid of the maker's columns; ApplicaColonne gives them texts and display settings and sizes the
''' grid to its visible columns and MaxRow rows.
''' </summary>
Public Class MyDataGrid
  Inherits C1TrueDBGrid

  Public Property PosizioneRiga As Integer
  Public Property PosizioneColonna As Integer
  Public Property MaxRow As Integer

  Public Sub New()
    AddHandler Vista.EditingControlShowing, AddressOf Vista_EditingControlShowing
    AddHandler Vista.CellValueChanged, AddressOf Vista_CellValueChanged
  End Sub

  Public Sub ApplicaColonne(ByVal Testi As ConfigurazioniSoftware)
    InizioModifiche()
    For Each col As C1DataColumn In Columns
      Dim colonna As MyDataGridColumn = TryCast(col, MyDataGridColumn)
      If colonna Is Nothing Then Continue For
      If colonna.IndiceDescrizione > 0 Then colonna.Caption = Testi.DescrizioniInLingua(colonna.IndiceDescrizione)
      For intSplit As Integer = 0 To Splits.Count - 1
        With Splits(intSplit).DisplayColumns(colonna)
          .Visible = colonna.Visibile AndAlso intSplit = colonna.Split
          .Width = colonna.Width
          .Locked = colonna.Locked
          .Button = colonna.Pulsante
          .Style.HorizontalAlignment = colonna.AllineamentoGriglia
        End With
      Next
    Next
    FineModifiche()
    Dim intLarghezza As Integer = Vista.Columns.Cast(Of DataGridViewColumn).Sum(Function(v) v.Width)
    If Vista.RowHeadersVisible Then intLarghezza += Vista.RowHeadersWidth
    If VScrollBar.Style <> ScrollBarStyleEnum.None Then intLarghezza += SystemInformation.VerticalScrollBarWidth
    Width = intLarghezza + 3
    Height = Vista.ColumnHeadersHeight + MaxRow * Vista.RowTemplate.Height + 3
  End Sub

  ''' <summary>
  ''' The numeric column shown in a view column, Nothing for other columns.
  ''' </summary>
  Private Function ColonnaNumerica(ByVal Indice As Integer) As MyDataGridNumericColumn
    Return Columns.OfType(Of MyDataGridNumericColumn).FirstOrDefault(Function(c) c.DataField = Vista.Columns(Indice).DataPropertyName)
  End Function

  Private Sub Vista_EditingControlShowing(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs)
    RemoveHandler e.Control.KeyPress, AddressOf Editor_KeyPress
    If ColonnaNumerica(Vista.CurrentCell.ColumnIndex) IsNot Nothing Then AddHandler e.Control.KeyPress, AddressOf Editor_KeyPress
  End Sub

  Private Sub Editor_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
    e.Handled = Not TastoNumerico(e.KeyChar, ColonnaNumerica(Vista.CurrentCell.ColumnIndex).Decimali, DirectCast(sender, Control).Text)
  End Sub

  ''' <summary>
  ''' A number stored in a numeric column is brought within its limits and decimals (Mono parses the
  ''' typed text itself, without CellParsing).
  ''' </summary>
  Private Sub Vista_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
    Dim col As MyDataGridNumericColumn = If(e.RowIndex < 0, Nothing, ColonnaNumerica(e.ColumnIndex))
    If col Is Nothing OrElse IsDBNull(Vista(e.ColumnIndex, e.RowIndex).Value) Then Return
    Dim dblValore As Double = CDbl(Vista(e.ColumnIndex, e.RowIndex).Value)
    Dim dblLimitato As Double = Math.Round(Math.Max(col.Minimo, Math.Min(col.Massimo, dblValore)), col.Decimali)
    If dblLimitato <> dblValore Then Vista(e.ColumnIndex, e.RowIndex).Value = dblLimitato
  End Sub
End Class

''' <summary>
''' Settings common to the maker's grid columns, applied by MyDataGrid.ApplicaColonne.
''' </summary>
Public MustInherit Class MyDataGridColumn
  Inherits C1DataColumn

  Public Property IndiceDescrizione As Integer
  Public Property Visibile As Boolean = True
  Public Property Locked As Boolean
  Public Property Width As Integer = 90
  Public Property Split As Integer

  Friend Overridable ReadOnly Property Pulsante As Boolean
    Get
      Return False
    End Get
  End Property

  Friend MustOverride ReadOnly Property AllineamentoGriglia As AlignHorzEnum
End Class

Public Class MyDataGridNumericColumn
  Inherits MyDataGridColumn

  Friend Massimo As Double = Double.MaxValue
  Friend Minimo As Double = Double.MinValue
  Friend Decimali As Integer

  Public Sub Definisci_Limiti(ByVal Massimo As Double, ByVal Minimo As Double, ByVal Decimali As Integer)
    Me.Massimo = Massimo
    Me.Minimo = Minimo
    Me.Decimali = Decimali
    NumberFormat = If(Decimali > 0, "N" & Decimali, String.Empty)
  End Sub

  Friend Overrides ReadOnly Property AllineamentoGriglia As AlignHorzEnum
    Get
      Return AlignHorzEnum.Far
    End Get
  End Property
End Class

Public Class MyDataGridTextColumn
  Inherits MyDataGridColumn

  Public Enum valAllineamento
    AlSinistra
    AlCentro
    AlDestra
  End Enum

  Public Property Allineamento As valAllineamento
  Public Property ButtonStyle As Boolean

  Friend Overrides ReadOnly Property Pulsante As Boolean
    Get
      Return ButtonStyle
    End Get
  End Property

  Friend Overrides ReadOnly Property AllineamentoGriglia As AlignHorzEnum
    Get
      Return {AlignHorzEnum.Near, AlignHorzEnum.Center, AlignHorzEnum.Far}(Allineamento)
    End Get
  End Property
End Class

Public Class MyDataGridCheckBoxColumn
  Inherits MyDataGridColumn

  Public Sub New()
    ValueItems.Presentation = PresentationEnum.CheckBox
  End Sub

  Friend Overrides ReadOnly Property AllineamentoGriglia As AlignHorzEnum
    Get
      Return AlignHorzEnum.Center
    End Get
  End Property
End Class

''' <summary>
''' Flat toolbar at the top of the form; the label ToolTip at its right shows the tooltip of the
''' button under the mouse.
''' </summary>
Public Class MyToolBar
  Inherits ToolBar

  Public ReadOnly Property ToolTip As New Label With {.AutoSize = False, .Width = 250, .TextAlign = ContentAlignment.MiddleLeft, .BackColor = Color.Transparent}

  Public Sub New()
    Appearance = ToolBarAppearance.Flat
    Dock = DockStyle.Top
    Controls.Add(ToolTip)
  End Sub

  Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
    MyBase.OnMouseMove(e)
    Dim btn As ToolBarButton = Buttons.Cast(Of ToolBarButton).FirstOrDefault(Function(b) b.Rectangle.Contains(e.Location))
    ToolTip.Text = If(btn Is Nothing, String.Empty, btn.ToolTipText)
  End Sub

  Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
    MyBase.OnMouseLeave(e)
    ToolTip.Text = String.Empty
  End Sub
End Class

Public Class MyToolBarButton
  Inherits ToolBarButton

  Public Property IndiceDescrizione As Integer
End Class

Public Class MyButton
  Inherits Button

  Public ReadOnly Property Tipo As Integer
  Public Property PosizioneRiga As Integer
  Public Property PosizioneColonna As Integer
  Public Property IndiceDescrizione As Integer

  Public Sub New(ByVal Tipo As Integer)
    Me.Tipo = Tipo
  End Sub
End Class

Public Class MyRadioButton
  Inherits RadioButton

  Public Property PosizioneRiga As Integer
  Public Property PosizioneColonna As Integer
  Public Property IndiceDescrizione As Integer

  Public Sub New()
    AutoSize = True
  End Sub
End Class
