' Stand-in for ComponentOne's True DBGrid, written from this program's callers, with only the members they call.
' It shows its data on a WinForms DataGridView (Vista) docked inside the grid.
Namespace C1.Win.C1TrueDBGrid

  Public Enum AlignHorzEnum
    General
    Near
    Center
    Far
  End Enum

  Public Enum MarqueeEnum
    DottedCellBorder
    HighlightRow
    HighlightCell
    NoMarquee
  End Enum

  Public Enum ScrollBarStyleEnum
    None
    Always
    Automatic
  End Enum

  Public Enum PresentationEnum
    Normal
    CheckBox
  End Enum

  ''' <summary>
  ''' Data grid bound to a DataTable or DataView. The view shows, split after split, the columns
  ''' visible in each split; every setting changed after SetDataBinding rebuilds it.
  ''' </summary>
  Public Class C1TrueDBGrid
    Inherits Panel

    Public ReadOnly Property Vista As New DataGridView
    Public ReadOnly Property Columns As C1DataColumnCollection
    Public ReadOnly Property Splits As SplitCollection
    Public ReadOnly Property VScrollBar As New ScrollBarSettings
    Public ReadOnly Property HScrollBar As New ScrollBarSettings
    Public ReadOnly Property DataSource As Object
    ''' <summary>
    ''' This stub stores the value but never reads it, so it changes nothing; in True DBGrid it
    ''' decides whether a click on a column header selects the whole column.
    ''' </summary>
    Public Property AllowColSelect As Boolean = True
    Private ReadOnly _ListaSplit As New List(Of Split)
    Private _AllowSort As Boolean = True
    Private _Sospeso As Integer
    Private _DueRighe As Boolean

    Public Event ButtonClick(sender As Object, e As ColEventArgs)
    Public Event BeforeColUpdate(sender As Object, e As BeforeColUpdateEventArgs)
    Public Event FetchCellStyle(sender As Object, e As FetchCellStyleEventArgs)

    Public Sub New()
      Columns = New C1DataColumnCollection(Me)
      Splits = New SplitCollection(_ListaSplit)
      _ListaSplit.Add(New Split(Me))
      VScrollBar.Avvisa = AddressOf ApplicaBarre
      HScrollBar.Avvisa = AddressOf ApplicaBarre
      With Vista
        .Dock = DockStyle.Fill
        .AutoGenerateColumns = False
        .AllowUserToAddRows = False
        .AllowUserToDeleteRows = False
        .AllowUserToResizeRows = False
        .MultiSelect = False
        .RowHeadersWidth = 20
        .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        AddHandler .CellFormatting, AddressOf Vista_CellFormatting
        AddHandler .CellValidating, AddressOf Vista_CellValidating
        AddHandler .CellContentClick, AddressOf Vista_CellContentClick
        AddHandler .CellClick, AddressOf Vista_CellClick
        AddHandler .CellPainting, AddressOf Vista_CellPainting
        AddHandler .DataError, AddressOf Vista_DataError
      End With
      Controls.Add(Vista)
    End Sub

    Public Property AllowAddNew As Boolean
      Get
        Return Vista.AllowUserToAddRows
      End Get
      Set(value As Boolean)
        Vista.AllowUserToAddRows = value
      End Set
    End Property

    Public Property AllowDelete As Boolean
      Get
        Return Vista.AllowUserToDeleteRows
      End Get
      Set(value As Boolean)
        Vista.AllowUserToDeleteRows = value
      End Set
    End Property

    Public Property AllowColMove As Boolean
      Get
        Return Vista.AllowUserToOrderColumns
      End Get
      Set(value As Boolean)
        Vista.AllowUserToOrderColumns = value
      End Set
    End Property

    Public Property AllowSort As Boolean
      Get
        Return _AllowSort
      End Get
      Set(value As Boolean)
        _AllowSort = value
        Cambiato()
      End Set
    End Property

    ''' <summary>
    ''' Binds a DataTable or DataView (member is not used) and builds the view.
    ''' </summary>
    Public Sub SetDataBinding(source As Object, member As String, holdFields As Boolean)
      ' member and holdFields are ignored, and no column is ever made from the source, so the view
      ' shows only the columns added to Columns; True DBGrid, with holdFields False, builds its
      ' columns from the fields of the source.
      _DataSource = source
      Vista.DataSource = source
      Ricostruisci()
    End Sub

    ''' <summary>
    ''' Value of column col in row row of the bound rows (DBNull when null).
    ''' </summary>
    Default Public ReadOnly Property Item(row As Integer, col As Integer) As Object
      Get
        Return Righe()(row)(Columns(col).DataField)
      End Get
    End Property

    Public Sub InsertHorizontalSplit(index As Integer)
      _ListaSplit.Insert(index, New Split(Me))
      Cambiato()
    End Sub

    ''' <summary>
    ''' Holds back the rebuilds of many settings in a row; FineModifiche rebuilds once.
    ''' </summary>
    Protected Sub InizioModifiche()
      _Sospeso += 1
    End Sub

    Protected Sub FineModifiche()
      _Sospeso -= 1
      If _Sospeso = 0 Then Ricostruisci()
    End Sub

    Friend Sub Cambiato()
      If _Sospeso = 0 AndAlso DataSource IsNot Nothing Then Ricostruisci()
    End Sub

    Friend Function Righe() As DataView
      If TypeOf DataSource Is DataTable Then Return DirectCast(DataSource, DataTable).DefaultView
      Return DirectCast(DataSource, DataView)
    End Function

    Private Function TipoDato(col As C1DataColumn) As Type
      If DataSource Is Nothing OrElse Not Righe().Table.Columns.Contains(col.DataField) Then Return GetType(String)
      Return Righe().Table.Columns(col.DataField).DataType
    End Function

    Private Function Display(indice As Integer) As C1DisplayColumn
      Return DirectCast(Vista.Columns(indice).Tag, C1DisplayColumn)
    End Function

    Private Sub ApplicaBarre()
      ' Always acts like Automatic here, since the DataGridView shows a bar only when it is
      ' needed, while True DBGrid keeps an Always bar in view; HScrollBar None with VScrollBar
      ' Always gives 0 + 2, which is ScrollBars.Vertical.
      Vista.ScrollBars = CType(If(HScrollBar.Style = ScrollBarStyleEnum.None, 0, 1) + If(VScrollBar.Style = ScrollBarStyleEnum.None, 0, 2), ScrollBars)
    End Sub

    ''' <summary>
    ''' Rebuilds the view columns: for each split, each visible column, headed by the split caption
    ''' (two header lines when any split has one) and the column caption.
    ''' </summary>
    Private Sub Ricostruisci()
      _DueRighe = _ListaSplit.Any(Function(s) s.Caption.Trim.Length > 0)
      With Vista
        .Columns.Clear()
        .ColumnHeadersHeight = If(_DueRighe, 2, 1) * Font.Height + 8
        .RowTemplate.Height = Font.Height + 8
        For Each riga As DataGridViewRow In .Rows
          riga.Height = .RowTemplate.Height
        Next
        ' Only the first split's MarqueeStyle counts, and it applies to the whole view; in True
        ' DBGrid each split keeps its own.
        .SelectionMode = If(_ListaSplit(0).MarqueeStyle = MarqueeEnum.HighlightRow, DataGridViewSelectionMode.FullRowSelect, DataGridViewSelectionMode.CellSelect)
        ' All splits are laid side by side in one DataGridView and scroll together; in True DBGrid
        ' each horizontal split scrolls on its own.
        For Each s As Split In _ListaSplit
          For Each col As C1DataColumn In Columns
            Dim d As C1DisplayColumn = s.DisplayColumns(col)
            If Not d.Visible Then Continue For
            Dim v As DataGridViewColumn
            Dim bImmagini As Boolean = col.ValueItems.Translate AndAlso col.ValueItems.Values.Any(Function(x) TypeOf x.DisplayValue Is Image)
            If col.ValueItems.Presentation = PresentationEnum.CheckBox OrElse (TipoDato(col) Is GetType(Boolean) AndAlso Not col.ValueItems.Translate) Then
              v = New DataGridViewCheckBoxColumn
            ElseIf bImmagini Then
              v = New DataGridViewImageColumn
              v.DefaultCellStyle.NullValue = Nothing
            ElseIf d.Button Then
              v = New DataGridViewButtonColumn
            Else
              v = New DataGridViewTextBoxColumn
            End If
            v.DataPropertyName = col.DataField
            v.HeaderText = If(_DueRighe, s.Caption & vbLf, "") & col.Caption
            v.HeaderCell.Style.Alignment = Allineamento(s.CaptionStyle.HorizontalAlignment, GetType(String))
            v.DefaultCellStyle.Alignment = Allineamento(d.Style.HorizontalAlignment, TipoDato(col))
            v.DefaultCellStyle.Format = col.NumberFormat
            ' A width the user drags is not written back to the display column, so the next
            ' rebuild restores Width; in True DBGrid the drag changes the column's Width.
            v.Width = d.Width
            v.ReadOnly = d.Locked
            v.SortMode = If(AllowSort AndAlso TypeOf v Is DataGridViewTextBoxColumn, DataGridViewColumnSortMode.Automatic, DataGridViewColumnSortMode.NotSortable)
            v.Tag = d
            .Columns.Add(v)
          Next
        Next
      End With
    End Sub

    Private Shared Function Allineamento(valore As AlignHorzEnum, tipo As Type) As DataGridViewContentAlignment
      Dim bNumero As Boolean = (tipo.IsPrimitive AndAlso tipo IsNot GetType(Boolean)) OrElse tipo Is GetType(Decimal)
      Return {If(bNumero, DataGridViewContentAlignment.MiddleRight, DataGridViewContentAlignment.MiddleLeft), DataGridViewContentAlignment.MiddleLeft,
        DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleRight}(valore)
    End Function

    ''' <summary>
    ''' Raises BeforeColUpdate for the edit of a view column; False when a handler cancels it.
    ''' </summary>
    Private Function PrimaDiAggiornare(indice As Integer) As Boolean
      Dim d As C1DisplayColumn = Display(indice)
      Dim e As New BeforeColUpdateEventArgs(Columns.IndexOf(d.DataColumn), d)
      RaiseEvent BeforeColUpdate(Me, e)
      Return Not e.Cancel
    End Function

    Private Sub Vista_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
      If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
      Dim d As C1DisplayColumn = Display(e.ColumnIndex)
      With d.DataColumn.ValueItems
        If .Translate Then
          Dim strValore As String = If(e.Value Is Nothing, "", e.Value.ToString)
          Dim vi As ValueItem = .Values.FirstOrDefault(Function(x) CStr(x.Value) = strValore)
          If vi IsNot Nothing OrElse TypeOf Vista.Columns(e.ColumnIndex) Is DataGridViewImageColumn Then
            e.Value = If(vi Is Nothing, Nothing, vi.DisplayValue)
            e.FormattingApplied = True
          End If
        End If
      End With
      If d.FetchStyle Then
        Dim stile As New Style With {.ForeColor = e.CellStyle.ForeColor, .BackColor = e.CellStyle.BackColor, .HorizontalAlignment = d.Style.HorizontalAlignment}
        RaiseEvent FetchCellStyle(Me, New FetchCellStyleEventArgs(e.RowIndex, Columns.IndexOf(d.DataColumn), stile))
        ' Only the two colors come back from the handler, and an alignment it sets on the style is
        ' dropped; True DBGrid applies the whole style the handler returns.
        e.CellStyle.ForeColor = stile.ForeColor
        e.CellStyle.BackColor = stile.BackColor
        e.CellStyle.SelectionForeColor = stile.ForeColor
        e.CellStyle.SelectionBackColor = stile.BackColor
      End If
    End Sub

    ''' <summary>
    ''' An edited cell whose value changes raises BeforeColUpdate (Mono validates a check box at
    ''' once after its toggle); a cancel puts the old value back once the edit is over, as Mono
    ''' can't cancel an edit while validating.
    ''' </summary>
    Private Sub Vista_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs)
      If Not Vista.IsCurrentCellInEditMode OrElse Equals(e.FormattedValue, Vista(e.ColumnIndex, e.RowIndex).FormattedValue) Then Return
      If PrimaDiAggiornare(e.ColumnIndex) Then Return
      Dim cella As DataGridViewCell = Vista(e.ColumnIndex, e.RowIndex)
      Dim valore As Object = cella.Value
      BeginInvoke(New Action(Sub() cella.Value = valore))
    End Sub

    ''' <summary>
    ''' A check box toggle is committed at once.
    ''' </summary>
    Private Sub Vista_CellContentClick(sender As Object, e As DataGridViewCellEventArgs)
      If TypeOf Vista.CurrentCell Is DataGridViewCheckBoxCell Then Vista.EndEdit()
    End Sub

    ''' <summary>
    ''' A click on a button cell raises ButtonClick once the click is over, so that handlers may
    ''' change the rows or open dialogs.
    ''' </summary>
    Private Sub Vista_CellClick(sender As Object, e As DataGridViewCellEventArgs)
      If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse Not Display(e.ColumnIndex).Button Then Return
      Dim d As C1DisplayColumn = Display(e.ColumnIndex)
      BeginInvoke(New Action(Sub() RaiseEvent ButtonClick(Me, New ColEventArgs(Columns.IndexOf(d.DataColumn), d))))
    End Sub

    ''' <summary>
    ''' With split captions a header is two bands: the split caption across all the columns of
    ''' the split, and the column caption below it.
    ''' </summary>
    Private Sub Vista_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs)
      If e.RowIndex <> -1 OrElse e.ColumnIndex < 0 OrElse Not _DueRighe Then Return
      Dim s As Split = Display(e.ColumnIndex).Padre
      Dim intX As Integer = e.CellBounds.X
      Dim intLarghezza As Integer = 0
      For i As Integer = 0 To Vista.Columns.Count - 1
        If Display(i).Padre IsNot s Then Continue For
        If i < e.ColumnIndex Then intX -= Vista.Columns(i).Width
        intLarghezza += Vista.Columns(i).Width
      Next
      Dim intMeta As Integer = e.CellBounds.Height \ 2
      Dim rettSplit As New Rectangle(intX, e.CellBounds.Y, intLarghezza - 1, intMeta)
      Dim formato As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or
        {TextFormatFlags.Left, TextFormatFlags.Left, TextFormatFlags.HorizontalCenter, TextFormatFlags.Right}(s.CaptionStyle.HorizontalAlignment)
      Dim stato As Drawing2D.GraphicsState = e.Graphics.Save()
      e.Graphics.SetClip(e.CellBounds)
      e.PaintBackground(e.CellBounds, False)
      Using pennello As New SolidBrush(e.CellStyle.BackColor)
        e.Graphics.FillRectangle(pennello, rettSplit)
      End Using
      e.Graphics.DrawLine(SystemPens.ControlDark, e.CellBounds.Left, e.CellBounds.Top + intMeta, e.CellBounds.Right, e.CellBounds.Top + intMeta)
      TextRenderer.DrawText(e.Graphics, s.Caption, e.CellStyle.Font, rettSplit, e.CellStyle.ForeColor, formato)
      TextRenderer.DrawText(e.Graphics, Display(e.ColumnIndex).DataColumn.Caption, e.CellStyle.Font, New Rectangle(e.CellBounds.X, e.CellBounds.Y + intMeta, e.CellBounds.Width - 1, e.CellBounds.Height - intMeta), e.CellStyle.ForeColor, formato)
      e.Graphics.Restore(stato)
      e.Handled = True
    End Sub

    Private Sub Vista_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
      e.ThrowException = False
    End Sub
  End Class

  Public Class C1DataColumnCollection
    Inherits ObjectModel.Collection(Of C1DataColumn)

    Private ReadOnly _Griglia As C1TrueDBGrid

    Friend Sub New(griglia As C1TrueDBGrid)
      _Griglia = griglia
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As C1DataColumn)
      item.Griglia = _Griglia
      MyBase.InsertItem(index, item)
      _Griglia.Cambiato()
    End Sub
  End Class

  Public Class SplitCollection
    Inherits ObjectModel.ReadOnlyCollection(Of Split)

    Friend Sub New(lista As List(Of Split))
      MyBase.New(lista)
    End Sub
  End Class

  Public Class C1DataColumn
    Friend Griglia As C1TrueDBGrid
    Private _DataField As String = ""
    Private _Caption As String = ""
    Private _NumberFormat As String = ""

    Public ReadOnly Property ValueItems As New ValueItems

    Public Sub New()
      ValueItems.Avvisa = AddressOf Cambia
    End Sub

    Private Sub Cambia()
      If Griglia IsNot Nothing Then Griglia.Cambiato()
    End Sub

    Public Property DataField As String
      Get
        Return _DataField
      End Get
      Set(value As String)
        _DataField = value
        Cambia()
      End Set
    End Property

    Public Property Caption As String
      Get
        Return _Caption
      End Get
      Set(value As String)
        _Caption = value
        Cambia()
      End Set
    End Property

    Public Property NumberFormat As String
      Get
        Return _NumberFormat
      End Get
      Set(value As String)
        _NumberFormat = value
        Cambia()
      End Set
    End Property

    ''' <summary>
    ''' Value of this column in the grid's current row as shown ("" when there is none).
    ''' </summary>
    Public ReadOnly Property Text As String
      Get
        If Griglia Is Nothing OrElse Griglia.DataSource Is Nothing Then Return ""
        Dim intRiga As Integer = Griglia.Vista.CurrentCellAddress.Y
        If intRiga < 0 OrElse intRiga >= Griglia.Righe.Count Then Return ""
        Dim valore As Object = Griglia.Righe()(intRiga)(DataField)
        If TypeOf valore Is IFormattable AndAlso NumberFormat.Length > 0 Then Return DirectCast(valore, IFormattable).ToString(NumberFormat, Nothing)
        Return valore.ToString
      End Get
    End Property
  End Class

  Public Class ValueItems
    Friend Avvisa As Action
    Private _Translate As Boolean
    Private _Presentation As PresentationEnum

    Public ReadOnly Property Values As New ValueItemCollection

    Public Property Translate As Boolean
      Get
        Return _Translate
      End Get
      Set(value As Boolean)
        _Translate = value
        Avvisa()
      End Set
    End Property

    Public Property Presentation As PresentationEnum
      Get
        Return _Presentation
      End Get
      Set(value As PresentationEnum)
        _Presentation = value
        Avvisa()
      End Set
    End Property
  End Class

  Public Class ValueItemCollection
    Inherits ObjectModel.Collection(Of ValueItem)
  End Class

  Public Class ValueItem
    Public Property Value As Object
    Public Property DisplayValue As Object
  End Class

  Public Class Split
    Friend ReadOnly Griglia As C1TrueDBGrid
    Private ReadOnly _Colonne As New Dictionary(Of C1DataColumn, C1DisplayColumn)
    Private _Caption As String = ""
    Private _MarqueeStyle As MarqueeEnum = MarqueeEnum.DottedCellBorder

    Public ReadOnly Property CaptionStyle As New Style
    ''' <summary>
    ''' The grid never reads these settings, so they have no effect here; True DBGrid gives each
    ''' split its own horizontal scroll bar.
    ''' </summary>
    Public ReadOnly Property HScrollBar As New ScrollBarSettings

    Friend Sub New(griglia As C1TrueDBGrid)
      Me.Griglia = griglia
      CaptionStyle.Avvisa = AddressOf griglia.Cambiato
    End Sub

    Public Property Caption As String
      Get
        Return _Caption
      End Get
      Set(value As String)
        _Caption = value
        Griglia.Cambiato()
      End Set
    End Property

    Public Property MarqueeStyle As MarqueeEnum
      Get
        Return _MarqueeStyle
      End Get
      Set(value As MarqueeEnum)
        _MarqueeStyle = value
        Griglia.Cambiato()
      End Set
    End Property

    ''' <summary>
    ''' Display settings of a data column in this split (made on first use, visible by default).
    ''' </summary>
    Public ReadOnly Property DisplayColumns(col As C1DataColumn) As C1DisplayColumn
      Get
        If Not _Colonne.ContainsKey(col) Then _Colonne(col) = New C1DisplayColumn(Me, col)
        Return _Colonne(col)
      End Get
    End Property

    Public ReadOnly Property DisplayColumns(index As Integer) As C1DisplayColumn
      Get
        Return DisplayColumns(Griglia.Columns(index))
      End Get
    End Property
  End Class

  Public Class C1DisplayColumn
    Friend ReadOnly Padre As Split
    Private _Visible As Boolean = True
    Private _Width As Integer = 100
    Private _Locked As Boolean
    Private _Button As Boolean

    Public ReadOnly Property DataColumn As C1DataColumn
    Public ReadOnly Property Style As New Style
    Public Property FetchStyle As Boolean

    Friend Sub New(s As Split, col As C1DataColumn)
      Padre = s
      DataColumn = col
      Style.Avvisa = AddressOf s.Griglia.Cambiato
    End Sub

    Public Property Visible As Boolean
      Get
        Return _Visible
      End Get
      Set(value As Boolean)
        _Visible = value
        Padre.Griglia.Cambiato()
      End Set
    End Property

    Public Property Width As Integer
      Get
        Return _Width
      End Get
      Set(value As Integer)
        _Width = value
        Padre.Griglia.Cambiato()
      End Set
    End Property

    Public Property Locked As Boolean
      Get
        Return _Locked
      End Get
      Set(value As Boolean)
        _Locked = value
        Padre.Griglia.Cambiato()
      End Set
    End Property

    Public Property Button As Boolean
      Get
        Return _Button
      End Get
      Set(value As Boolean)
        _Button = value
        Padre.Griglia.Cambiato()
      End Set
    End Property
  End Class

  Public Class Style
    Friend Avvisa As Action
    Private _HorizontalAlignment As AlignHorzEnum

    ''' <summary>
    ''' Neither color is read when the view is built, and setting one starts no rebuild, so these
    ''' colors change nothing on a column or caption style; True DBGrid paints the cells with them.
    ''' </summary>
    Public Property ForeColor As Color
    Public Property BackColor As Color

    Public Property HorizontalAlignment As AlignHorzEnum
      Get
        Return _HorizontalAlignment
      End Get
      Set(value As AlignHorzEnum)
        _HorizontalAlignment = value
        If Avvisa IsNot Nothing Then Avvisa()
      End Set
    End Property
  End Class

  Public Class ScrollBarSettings
    Friend Avvisa As Action
    Private _Style As ScrollBarStyleEnum = ScrollBarStyleEnum.Automatic

    Public Property Style As ScrollBarStyleEnum
      Get
        Return _Style
      End Get
      Set(value As ScrollBarStyleEnum)
        _Style = value
        If Avvisa IsNot Nothing Then Avvisa()
      End Set
    End Property
  End Class

  Public Class ColEventArgs
    Inherits EventArgs

    Public ReadOnly Property ColIndex As Integer
    Public ReadOnly Property Column As C1DisplayColumn

    Public Sub New(colIndex As Integer, column As C1DisplayColumn)
      Me.ColIndex = colIndex
      Me.Column = column
    End Sub
  End Class

  Public Class BeforeColUpdateEventArgs
    Inherits ColEventArgs

    Public Property Cancel As Boolean

    Public Sub New(colIndex As Integer, column As C1DisplayColumn)
      MyBase.New(colIndex, column)
    End Sub
  End Class

  Public Class FetchCellStyleEventArgs
    Inherits EventArgs

    Public ReadOnly Property Row As Integer
    Public ReadOnly Property Col As Integer
    Public ReadOnly Property CellStyle As Style

    Public Sub New(row As Integer, col As Integer, cellStyle As Style)
      Me.Row = row
      Me.Col = col
      Me.CellStyle = cellStyle
    End Sub
  End Class

End Namespace
