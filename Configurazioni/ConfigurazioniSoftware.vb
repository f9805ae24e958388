''' <summary>
''' Settings of the suite for one data folder: language texts, constants, images, options and the
''' helpers that move data between the maker's controls and the archives.
''' </summary>
Public Class ConfigurazioniSoftware

  Private ReadOnly _PercorsoArchivi As String
  Private ReadOnly collDescrizioni As New Dictionary(Of Integer, String)

  Public ReadOnly Constants As New Costanti
  Public ReadOnly CurrentOptions As New Opzioni
  ''' <summary>
  ''' Day names of the user language, "K1" (Monday) to "K7" (Sunday).
  ''' </summary>
  Public ReadOnly collGiorni As New Dictionary(Of String, String)
  Public ReadOnly imlStandard As New ImageList
  Public ReadOnly imlCheck As New ImageList

  Public Sub New(ByVal PercorsoArchivi As String)
    _PercorsoArchivi = PercorsoArchivi

    '--- Opzioni dell'utente (ITALIANO e nessuno sfondo se il file manca).
    Dim dtOpzioni As DataTable = LeggiArchivio("Opzioni.xml")
    If dtOpzioni.Rows.Count > 0 Then
      With dtOpzioni.Rows(0)
        If dtOpzioni.Columns.Contains("LinguaUtente") AndAlso .Item("LinguaUtente").ToString.Trim.Length > 0 Then CurrentOptions.LinguaUtente = .Item("LinguaUtente").ToString.Trim.ToUpper
        If dtOpzioni.Columns.Contains("FileSfondo") Then CurrentOptions.FileSfondo = .Item("FileSfondo").ToString.Trim
      End With
    End If

    '--- Testi della lingua: una riga per testo, indice e testo separati da tabulazione.
    For Each strRiga As String In IO.File.ReadAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, CurrentOptions.LinguaUtente & ".txt"))
      Dim intTab As Integer = strRiga.IndexOf(vbTab)
      If intTab > 0 Then collDescrizioni(Integer.Parse(strRiga.Substring(0, intTab))) = strRiga.Substring(intTab + 1)
    Next

    Dim objCultura As New Globalization.CultureInfo(If(CurrentOptions.LinguaUtente = "ITALIANO", "it-IT", "en-GB"))
    For intGiorno As Integer = 1 To 7
      Dim strGiorno As String = objCultura.DateTimeFormat.GetDayName(CType(intGiorno Mod 7, DayOfWeek))
      collGiorni.Add("K" & intGiorno, Char.ToUpper(strGiorno(0)) & strGiorno.Substring(1))
    Next

    '--- Immagini: segnaposto vuoti (una cornice) per la toolbar, caselle di spunta disegnate per ON e OFF.
    Dim bmpVuota As New Bitmap(16, 16)
    Using g As Graphics = Graphics.FromImage(bmpVuota)
      g.DrawRectangle(Pens.Gray, 0, 0, 15, 15)
    End Using
    For Each strChiave As String In "HELP NUOVO SALVA ABBANDONA ELIMINA PRIMO PRECEDENTE SUCCESSIVO ULTIMO TROVA VIDEO STAMPA ATTACH APRI".Split(" "c)
      imlStandard.Images.Add(strChiave, bmpVuota)
    Next
    For Each strChiave As String In New String() {"ON", "OFF"}
      Dim bmpCheck As New Bitmap(16, 16)
      Using g As Graphics = Graphics.FromImage(bmpCheck)
        g.Clear(Color.White)
        g.DrawRectangle(Pens.Black, 1, 1, 13, 13)
        If strChiave = "ON" Then g.DrawLines(New Pen(Color.Black, 2), New Point() {New Point(4, 8), New Point(7, 11), New Point(12, 4)})
      End Using
      imlCheck.Images.Add(strChiave, bmpCheck)
    Next
  End Sub

  ''' <summary>
  ''' Folder that holds the archive files and the options file.
  ''' </summary>
  Public ReadOnly Property PercorsoArchivi() As String
    Get
      Return _PercorsoArchivi
    End Get
  End Property

  Public ReadOnly Property PercorsoFilesFoto() As String
    Get
      Return IO.Path.Combine(PercorsoArchivi, "Foto")
    End Get
  End Property

  Public Function DescrizioniInLingua(ByVal Indice As Integer) As String
    Dim strTesto As String = String.Empty
    collDescrizioni.TryGetValue(Indice, strTesto)
    Return strTesto
  End Function

  ''' <summary>
  ''' Opens the suite's manual (Guida.chm beside the program) at the topic.
  ''' </summary>
  Public Sub Help_Avvia(ByVal Argomento As String)
    Help.ShowHelp(Nothing, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Guida.chm"), HelpNavigator.KeywordIndex, Argomento)
  End Sub

  ''' <summary>
  ''' Reads an archive file written with its schema; a missing file is an empty archive.
  ''' </summary>
  Public Function LeggiArchivio(ByVal NomeFile As String) As DataTable
    Dim strPercorso As String = IO.Path.Combine(PercorsoArchivi, NomeFile)
    If Not IO.File.Exists(strPercorso) Then Return New DataTable(IO.Path.GetFileNameWithoutExtension(NomeFile))
    Dim ds As New DataSet
    ds.ReadXml(strPercorso)
    Dim dt As DataTable = ds.Tables(0)
    ds.Tables.Remove(dt)
    Return dt
  End Function

  Public Sub SalvaArchivio(ByVal dt As DataTable, ByVal NomeFile As String)
    dt.TableName = IO.Path.GetFileNameWithoutExtension(NomeFile)
    IO.Directory.CreateDirectory(PercorsoArchivi)
    dt.WriteXml(IO.Path.Combine(PercorsoArchivi, NomeFile), XmlWriteMode.WriteSchema)
  End Sub

#Region "Forms"

  ''' <summary>
  ''' Common traits of every form; MyForm itself follows the focused control.
  ''' </summary>
  Public Sub DefinizioneObjStd(ByVal Form As Form, ByVal Parametro As String)
    With Form
      .KeyPreview = True
      .Font = New Font(FontFamily.GenericSansSerif, 8.25!)
      .StartPosition = FormStartPosition.CenterScreen
      .FormBorderStyle = FormBorderStyle.FixedSingle
      .MaximizeBox = False
    End With
  End Sub

  ''' <summary>
  ''' Texts from IndiceDescrizione, then the layout by PosizioneRiga and PosizioneColonna below the
  ''' toolbar.
  ''' </summary>
  Public Sub ConfigurazioneStandardOggetti(ByVal Form As Form, ByVal Parametro As Object)
    ImpostaTesti(Form)
    Dim intAlto As Integer = 10
    For Each ctl As Control In Form.Controls
      If TypeOf ctl Is MyToolBar Then intAlto += ctl.Height
    Next
    Disponi(Form, 10, intAlto, 10)
  End Sub

  Private Sub ImpostaTesti(ByVal Contenitore As Control)
    For Each ctl As Control In Contenitore.Controls
      If TypeOf ctl Is MyToolBar Then
        For Each btn As MyToolBarButton In CType(ctl, MyToolBar).Buttons
          If btn.IndiceDescrizione > 0 Then btn.ToolTipText = DescrizioniInLingua(btn.IndiceDescrizione)
        Next
      ElseIf TypeOf ctl Is MyDataGrid Then
        CType(ctl, MyDataGrid).ApplicaColonne(Me)
      ElseIf TypeOf ctl Is MyTreeViewCheck Then
        For Each nodo As TreeNode In CType(ctl, MyTreeViewCheck).Nodes
          ctl.Width = Math.Max(ctl.Width, TextRenderer.MeasureText(nodo.Text, ctl.Font).Width + 60)
        Next
      ElseIf Proprieta(ctl, "IndiceDescrizione") > 0 Then
        ctl.Text = DescrizioniInLingua(Proprieta(ctl, "IndiceDescrizione"))
        If ctl.AutoSize Then ctl.Size = ctl.PreferredSize
      End If
      ImpostaTesti(ctl)
    Next
  End Sub

  ''' <summary>
  ''' Rows top to bottom, each as tall as its tallest control; column 1 at the left margin and each
  ''' further column right of the widest control of the one before (a control with nothing to its
  ''' right in its row spans on). A panel lays out its own children first and takes their size.
  ''' </summary>
  Private Sub Disponi(ByVal Contenitore As Control, ByVal intMargine As Integer, ByVal intAlto As Integer, ByVal intSpazio As Integer)
    Dim collRighe As New SortedDictionary(Of Integer, Integer)
    Dim collColonne As New SortedDictionary(Of Integer, Integer)
    Dim collUltime As New Dictionary(Of Integer, Integer)
    For Each ctl As Control In Contenitore.Controls
      Dim intRiga As Integer = Proprieta(ctl, "PosizioneRiga")
      collUltime(intRiga) = Math.Max(If(collUltime.ContainsKey(intRiga), collUltime(intRiga), 0), Proprieta(ctl, "PosizioneColonna"))
    Next
    For Each ctl As Control In Contenitore.Controls
      If TypeOf ctl Is MyPanel Then
        Dim bMinimo As Boolean = "NOBORDER-SPACEMIN".Equals(ctl.Tag)
        Disponi(ctl, If(bMinimo, 0, 5), If(bMinimo, 0, 5), If(bMinimo, 2, 5))
      End If
      Dim intRiga As Integer = Proprieta(ctl, "PosizioneRiga")
      Dim intColonna As Integer = Proprieta(ctl, "PosizioneColonna")
      If intRiga > 0 Then collRighe(intRiga) = Math.Max(If(collRighe.ContainsKey(intRiga), collRighe(intRiga), 0), ctl.Height)
      If intColonna > 0 Then collColonne(intColonna) = Math.Max(If(collColonne.ContainsKey(intColonna), collColonne(intColonna), 0), If(intColonna < collUltime(intRiga), ctl.Width, 0))
    Next
    Dim collTop As New Dictionary(Of Integer, Integer)
    For Each objRiga As KeyValuePair(Of Integer, Integer) In collRighe
      collTop(objRiga.Key) = intAlto
      intAlto += objRiga.Value + intSpazio
    Next
    Dim collLeft As New Dictionary(Of Integer, Integer)
    Dim intLeft As Integer = intMargine
    For Each objColonna As KeyValuePair(Of Integer, Integer) In collColonne
      collLeft(objColonna.Key) = intLeft
      intLeft += objColonna.Value + intSpazio
    Next
    Dim intLarghezza As Integer = 0
    Dim intAltezza As Integer = 0
    For Each ctl As Control In Contenitore.Controls
      If Proprieta(ctl, "PosizioneRiga") > 0 Then ctl.Top = collTop(Proprieta(ctl, "PosizioneRiga"))
      If Proprieta(ctl, "PosizioneColonna") > 0 Then ctl.Left = collLeft(Proprieta(ctl, "PosizioneColonna"))
      intLarghezza = Math.Max(intLarghezza, ctl.Right)
      intAltezza = Math.Max(intAltezza, ctl.Bottom)
    Next
    If TypeOf Contenitore Is MyPanel Then Contenitore.Size = New Size(intLarghezza + intMargine + 2, intAltezza + intMargine + 2)
  End Sub

  ''' <summary>
  ''' An Integer property of one of the maker's controls by name, 0 for other controls.
  ''' </summary>
  Private Function Proprieta(ByVal ctl As Control, ByVal Nome As String) As Integer
    Dim objProprieta As Reflection.PropertyInfo = ctl.GetType.GetProperty(Nome)
    If objProprieta Is Nothing Then Return 0
    Return CInt(objProprieta.GetValue(ctl, Nothing))
  End Function

#End Region

#Region "Dati"

  ''' <summary>
  ''' The data controls of a form and of its panels, those with a DataField.
  ''' </summary>
  Private Function ControlliDati(ByVal Contenitore As Control) As List(Of Control)
    Dim collControlli As New List(Of Control)
    For Each ctl As Control In Contenitore.Controls
      Dim objCampo As Reflection.PropertyInfo = ctl.GetType.GetProperty("DataField")
      If objCampo IsNot Nothing AndAlso TypeOf ctl IsNot MyDataGrid AndAlso CStr(objCampo.GetValue(ctl, Nothing)) <> "" Then collControlli.Add(ctl)
      collControlli.AddRange(ControlliDati(ctl))
    Next
    Return collControlli
  End Function

  Public Sub AzzeraForm(ByVal Form As Form)
    For Each ctl As Object In ControlliDati(Form)
      If TypeOf ctl Is MyDateBox Then
        ctl.Format = DateTimePickerFormat.Short
        ctl.Value = Date.Today
      ElseIf TypeOf ctl Is MyTreeViewCheck Then
        SpuntaNodi(ctl, String.Empty)
      Else
        ctl.Text = String.Empty
      End If
    Next
  End Sub

  Public Sub RiempiForm(ByVal Form As Form, ByVal Row As DataRow)
    For Each ctl As Object In ControlliDati(Form)
      If Not Row.Table.Columns.Contains(ctl.DataField) Then Continue For
      Dim objValore As Object = Row(ctl.DataField)
      If TypeOf ctl Is MyDateBox Then
        ctl.Format = DateTimePickerFormat.Short
        ctl.Value = If(IsDBNull(objValore), Date.Today, objValore)
      ElseIf TypeOf ctl Is MyTreeViewCheck Then
        SpuntaNodi(ctl, objValore.ToString)
      Else
        ctl.Text = objValore.ToString.Trim
      End If
    Next
  End Sub

  ''' <summary>
  ''' Ticks the nodes whose Tag is in a comma list such as "1,3,".
  ''' </summary>
  Private Sub SpuntaNodi(ByVal tvw As MyTreeViewCheck, ByVal Elenco As String)
    Dim collTag As String() = Elenco.Split(","c)
    For Each nodo As TreeNode In tvw.Nodes
      nodo.ImageKey = If(Array.IndexOf(collTag, nodo.Tag.ToString) >= 0, "ON", "OFF")
      nodo.SelectedImageKey = nodo.ImageKey
    Next
  End Sub

  ''' <summary>
  ''' Copies the form's fields into the row; tells the user and returns False when a value can't
  ''' be stored.
  ''' </summary>
  Public Function SalvataggioDati(ByVal Form As Form, ByVal Row As DataRow) As Boolean
    Try
      For Each ctl As Object In ControlliDati(Form)
        If TypeOf ctl Is MyDateBox Then
          Row(ctl.DataField) = ctl.Value.Date
        ElseIf TypeOf ctl Is MyTreeViewCheck Then
          Dim strElenco As String = String.Empty
          For Each nodo As TreeNode In ctl.Nodes
            If nodo.ImageKey = "ON" Then strElenco &= nodo.Tag.ToString & ","
          Next
          Row(ctl.DataField) = strElenco
        ElseIf ctl.Text.Trim.Length = 0 Then
          Row(ctl.DataField) = DBNull.Value
        Else
          Row(ctl.DataField) = ctl.Text.Trim
        End If
      Next
      Return True
    Catch ex As Exception
      MessageBox.Show(ex.Message, DescrizioniInLingua(Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' An archive table with a column for each data control of the form.
  ''' </summary>
  Public Function CreateTable(ByVal Form As Form) As DataTable
    Dim dt As New DataTable(Form.Name)
    For Each ctl As Object In ControlliDati(Form)
      If TypeOf ctl Is MyDateBox Then
        dt.Columns.Add(ctl.DataField, GetType(Date))
      ElseIf TypeOf ctl Is MyNumericBox Then
        dt.Columns.Add(ctl.DataField, If(ctl.Decimali = 0, GetType(Integer), GetType(Double)))
      Else
        dt.Columns.Add(ctl.DataField, GetType(String))
      End If
    Next
    Return dt
  End Function

#End Region

  ''' <summary>
  ''' Options of the user, from Opzioni.xml in the data folder.
  ''' </summary>
  Public Class Opzioni
    Public LinguaUtente As String = "ITALIANO"
    Public FileSfondo As String = String.Empty
  End Class

  Public Class Costanti
    Public ReadOnly Application As New CostantiApplicazione
    Public ReadOnly Key As New CostantiTasti
    Public ReadOnly Screen As New CostantiSchermo
    Public ReadOnly Messages As New CostantiMessaggi
    Public ReadOnly StandardDescriptions As New CostantiDescrizioni
  End Class

  Public Class CostantiApplicazione
    Public ReadOnly Versione As String = If(Reflection.Assembly.GetEntryAssembly(), GetType(CostantiApplicazione).Assembly).GetName.Version.ToString
  End Class

  Public Class CostantiTasti
    Public ReadOnly Help As Keys = Keys.F1
    Public ReadOnly Nuovo As Keys = Keys.F2
    Public ReadOnly Salva As Keys = Keys.F3
    Public ReadOnly Abbandona As Keys = Keys.F4
    Public ReadOnly Elimina As Keys = Keys.F5
    Public ReadOnly Ricerca As Keys = Keys.F6
  End Class

  ''' <summary>
  ''' Factors from the screen size to the 1024 x 768 the layouts were drawn for.
  ''' </summary>
  Public Class CostantiSchermo
    Public ReadOnly Width_FattoreMoltiplicativo As Double = Windows.Forms.Screen.PrimaryScreen.Bounds.Width / 1024
    Public ReadOnly Height_FattoreMoltiplicativo As Double = Windows.Forms.Screen.PrimaryScreen.Bounds.Height / 768
  End Class

  Public Class CostantiMessaggi
    Public ReadOnly Attenzione As Integer = 110
  End Class

  Public Class CostantiDescrizioni
    Public ReadOnly Versione As Integer = 1
    Public ReadOnly Annulla As Integer = 9
    Public ReadOnly OK As Integer = 17
  End Class

End Class
