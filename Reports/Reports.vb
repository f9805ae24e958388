''' <summary>
''' Kind of a report field: the value of a column, or the heading that opens each row.
''' </summary>
Public Enum TipoCampoReport
  Campo = 0
  Descrizione
End Enum

''' <summary>
''' One field of the report; the fields print in list order for every row.
''' </summary>
Public Class clsCampoReport
  Public Property Tipo As TipoCampoReport = TipoCampoReport.Campo
  Public Property LabelIndex As Integer
  Public Property DataField As String = ""
  ''' <summary>True: nothing is printed when the row has no value (DBNull or blank).</summary>
  Public Property SuppressIfNoValue As Boolean
End Class

''' <summary>
''' Prints dtDetails row after row, in the print preview (Viewer) or straight to the default
''' printer (Stampante, no window is shown).
''' </summary>
Public Class ReportConfig_New
  Inherits PrintPreviewDialog

  Public Enum valTipoDiStampa
    Viewer = 0
    Stampante = 1
  End Enum

  Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
  Public Property ReportName As String = ""
  Public Property CampiReport As New List(Of clsCampoReport)
  ''' <summary>Folder of the images; no image is printed by now.</summary>
  Public Property PathImages As String = ""
  Public Property dtDetails As DataTable
  Public Property TipoDiStampa As valTipoDiStampa = valTipoDiStampa.Viewer

  Private WithEvents Documento As New Printing.PrintDocument
  Private ReadOnly fntTesto As New Font(FontFamily.GenericSansSerif, 10)
  Private ReadOnly fntTitolo As New Font(FontFamily.GenericSansSerif, 11, FontStyle.Bold)
  '--- Riga di dtDetails e linea di quella riga da cui riprende la pagina successiva.
  Private intRiga, intLinea As Integer

  ''' <summary>
  ''' Stampante prints at once and shows no window; Viewer opens the preview.
  ''' </summary>
  Public Shadows Function ShowDialog() As DialogResult
    Documento.DocumentName = ReportName
    If TipoDiStampa = valTipoDiStampa.Viewer Then Return MyBase.ShowDialog()
    Documento.PrintController = New Printing.StandardPrintController
    Documento.Print()
    Return DialogResult.OK
  End Function

  Protected Overrides Sub OnLoad(ByVal e As EventArgs)
    Text = ConfigurazioniSoftware.DescrizioniInLingua(819) & " - " & ReportName
    Bounds = Screen.PrimaryScreen.WorkingArea
    WindowState = FormWindowState.Maximized
    Document = Documento
    MyBase.OnLoad(e)
  End Sub

  ''' <summary>
  ''' The lines of one row: Key the label ("" when none), Value the value; a heading has Value
  ''' Nothing. A suppressed field without a value gives no line.
  ''' </summary>
  Public Function RigheDettaglio(ByVal Row As DataRow) As List(Of KeyValuePair(Of String, String))
    Dim collLinee As New List(Of KeyValuePair(Of String, String))
    For Each Campo As clsCampoReport In CampiReport
      If Campo.Tipo = TipoCampoReport.Descrizione Then
        collLinee.Add(New KeyValuePair(Of String, String)(ConfigurazioniSoftware.DescrizioniInLingua(Campo.LabelIndex), Nothing))
        Continue For
      End If
      Dim objValore As Object = Row(Campo.DataField)
      Dim strValore As String = If(TypeOf objValore Is Date, CDate(objValore).ToShortDateString, objValore.ToString.Trim)
      If Campo.SuppressIfNoValue AndAlso strValore.Length = 0 Then Continue For
      collLinee.Add(New KeyValuePair(Of String, String)(If(Campo.LabelIndex > 0, ConfigurazioniSoftware.DescrizioniInLingua(Campo.LabelIndex), ""), strValore))
    Next
    Return collLinee
  End Function

  Private Sub Documento_BeginPrint(ByVal sender As Object, ByVal e As Printing.PrintEventArgs) Handles Documento.BeginPrint
    intRiga = 0
    intLinea = 0
  End Sub

  ''' <summary>
  ''' Headings span the page; labels take the left third and values wrap in the rest. A row that
  ''' fits a page is not split, a longer one breaks between lines. Text boxes have height 0 (no
  ''' clip): Mono prints nothing for a clipped box.
  ''' </summary>
  Private Sub Documento_PrintPage(ByVal sender As Object, ByVal e As Printing.PrintPageEventArgs) Handles Documento.PrintPage
    Dim rctPagina As Rectangle = e.MarginBounds
    Dim intEtichetta As Integer = rctPagina.Width \ 3
    Dim sngTop As Single = rctPagina.Top
    '--- Mono stampa in punti (1/72") le coordinate in centesimi di pollice: si riporta la scala.
    If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso Not Documento.PrintController.IsPreview Then e.Graphics.ScaleTransform(0.72!, 0.72!)
    Do While intRiga < dtDetails.Rows.Count
      Dim collLinee As List(Of KeyValuePair(Of String, String)) = RigheDettaglio(dtDetails.Rows(intRiga))
      Dim collAltezze As New List(Of Single)
      For Each Linea As KeyValuePair(Of String, String) In collLinee
        If Linea.Value Is Nothing Then
          collAltezze.Add(e.Graphics.MeasureString(Linea.Key, fntTitolo, rctPagina.Width).Height)
        Else
          collAltezze.Add(Math.Max(e.Graphics.MeasureString(Linea.Key, fntTesto, intEtichetta).Height, e.Graphics.MeasureString(Linea.Value, fntTesto, rctPagina.Width - intEtichetta).Height))
        End If
      Next
      Dim sngRiga As Single = collAltezze.Sum
      If intLinea = 0 AndAlso sngTop > rctPagina.Top AndAlso sngRiga <= rctPagina.Height AndAlso sngTop + sngRiga > rctPagina.Bottom Then
        e.HasMorePages = True
        Exit Sub
      End If
      Do While intLinea < collLinee.Count
        Dim Linea As KeyValuePair(Of String, String) = collLinee(intLinea)
        If sngTop > rctPagina.Top AndAlso sngTop + collAltezze(intLinea) > rctPagina.Bottom Then
          e.HasMorePages = True
          Exit Sub
        End If
        If Linea.Value Is Nothing Then
          e.Graphics.DrawString(Linea.Key, fntTitolo, Brushes.Black, New RectangleF(rctPagina.Left, sngTop, rctPagina.Width, 0))
        Else
          e.Graphics.DrawString(Linea.Key, fntTesto, Brushes.Black, New RectangleF(rctPagina.Left, sngTop, intEtichetta, 0))
          e.Graphics.DrawString(Linea.Value, fntTesto, Brushes.Black, New RectangleF(rctPagina.Left + intEtichetta, sngTop, rctPagina.Width - intEtichetta, 0))
        End If
        sngTop += collAltezze(intLinea)
        intLinea += 1
      Loop
      '--- Mezza riga vuota tra una riga e l'altra.
      sngTop += fntTesto.GetHeight(e.Graphics) / 2
      intLinea = 0
      intRiga += 1
    Loop
  End Sub

End Class
