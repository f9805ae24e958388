Option Strict Off
Option Explicit On

Partial Public Class OrariStandard
	Inherits Configurazioni.MyForm

#Region "Dichiarazioni Variabili - Properties"
    Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
	Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
	Private _ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware
	''' <summary>
	''' Form_Load dereferences this at once for layout, texts, day list and slot loading, so the
	''' caller must assign it before the form is shown.
	''' </summary>
	Public Property ConfigurazioniSoftware() As Configurazioni.ConfigurazioniSoftware
		Get
			Return _ConfigurazioniSoftware
		End Get
		Set(ByVal Value As Configurazioni.ConfigurazioniSoftware)
			_ConfigurazioniSoftware = Value
		End Set
	End Property
	''' <summary>
	''' Only time slot codes contained in this list get hour and minute columns. If the list is
	''' empty, no slot qualifies and the form closes during Load.
	''' </summary>
	Private _OrariValidi As New List(Of Integer)
	Public Property OrariValidi() As List(Of Integer)
		Get
			Return _OrariValidi
		End Get
		Set(ByVal Value As List(Of Integer))
			_OrariValidi = Value
		End Set
	End Property
    ''' <summary>
    ''' Serves as both input and output. On load, its entries prefill the grid. On OK, it is cleared
    ''' and rebuilt from the grid, so the caller reads the result from here once HasSaved is true.
    ''' </summary>
    Private _OrariStandard As New List(Of Configurazioni.OrarioStandardClass)
    Public Property StandardScheduleEntries() As List(Of Configurazioni.OrarioStandardClass)
        Get
            Return _OrariStandard
        End Get
        Set(ByVal Value As List(Of Configurazioni.OrarioStandardClass))
            _OrariStandard = Value
        End Set
    End Property
    ''' <summary>
    ''' Shown in the heading label placed above the grid.
    ''' </summary>
    Private _Descrizione As String = String.Empty
	Public Property Descrizione() As String
		Get
			Return _Descrizione
		End Get
		Set(ByVal Value As String)
			_Descrizione = Value
		End Set
	End Property
	''' <summary>
	''' Its Load depends on ConfigurazioniSoftware being copied into it first, which Form_Load does
	''' before asking it for slots.
	''' </summary>
	Private ReadOnly GestioneOrariConfigurazione As New Configurazioni.OrariConfigurazione

	''' <summary>
	''' Only the OK button sets this to True. Cancel or closing the window leaves it False, so the
	''' caller can tell whether StandardScheduleEntries was rebuilt.
	''' </summary>
	Private _HasSaved As Boolean = False
	Public Property HasSaved() As Boolean
		Get
			Return _HasSaved
		End Get
		Set(ByVal Value As Boolean)
			_HasSaved = Value
		End Set
	End Property

#End Region

#Region "Definizione oggetti"

    Private ReadOnly lblDescrizione As New Configurazioni.MyLabel(1)
    Private ReadOnly tlbStandard As New Configurazioni.MyToolBar
	Private ReadOnly tlbBtnHelp As New Configurazioni.MyToolBarButton
    Private ReadOnly gridGestione As New Configurazioni.MyDataGrid
	Private ReadOnly gridGestione_colGiorno As New Configurazioni.MyDataGridTextColumn
	''' <summary>
	''' Holds one row per day. It starts with Giorno and GiornoDescrizione, then gains an
	''' Ore_/Minuti_ column pair for each qualifying slot. It is the grid's data source and the only
	''' thing btnOK_Click reads.
	''' </summary>
	Private ReadOnly dtGestione As New DataTable
	Private ReadOnly btnOK As New Configurazioni.MyButton(1)
	Private ReadOnly btnAnnulla As New Configurazioni.MyButton(1)

#End Region

#Region "Routines Form"

	Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		AddHandler tlbStandard.ButtonClick, AddressOf tlbStandard_ButtonClick
		AddHandler btnOK.Click, AddressOf btnOK_Click
		AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click
		' The form stays hidden while controls are built and sized, and is shown again at the end
		' of Load.
		Me.Visible = False
		With ConfigurazioniSoftware
			Call .DefinizioneObjStd(Me, "")
			Me.Text = .DescrizioniInLingua(894) & " (" & .DescrizioniInLingua(.Constants.StandardDescriptions.Versione) & " " & .Constants.Application.Versione & ")"
		End With
		'################################################################################
		With tlbStandard
			.Buttons.Add(tlbBtnHelp)
			.ImageList = ConfigurazioniSoftware.imlStandard
			With tlbBtnHelp
				.ImageKey = "HELP"
				.IndiceDescrizione = 3
				.Tag = "HELP"
			End With
			Me.Controls.Add(tlbStandard) 'aggiunta della toolbar sul form
		End With
		'################################################################################
		With GestioneOrariConfigurazione
			.ConfigurazioniSoftware = ConfigurazioniSoftware
		End With
		'	###############################################################################
		With lblDescrizione
			.PosizioneRiga = 1
			.AutoSize = False
			.BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
			.BackgroundStyle.Border = DevComponents.DotNetBar.eStyleBorderType.Solid
			Me.Controls.Add(lblDescrizione)
		End With
		'##############################################################################
		With dtGestione.Columns
			.Add("Giorno", GetType(Integer))
			.Add("GiornoDescrizione", GetType(String))
		End With
		Dim intNrSplit As Integer
		Dim colOrario As Configurazioni.MyDataGridNumericColumn
		Dim colMinuto As Configurazioni.MyDataGridNumericColumn
		Dim colOrarioCollection As New List(Of Configurazioni.MyDataGridNumericColumn)
		Dim colMinutoCollection As New List(Of Configurazioni.MyDataGridNumericColumn)
		With gridGestione_colGiorno
			.DataField = "GiornoDescrizione"
			.Locked = True
		End With
		' Each entry in collGiorni becomes one row. Giorno receives the text Stringa_Destra takes
		' from the key, and Option Strict Off converts it into the integer column, so that text
		' must be numeric.
		For Each myGiorno As KeyValuePair(Of String, String) In ConfigurazioniSoftware.collGiorni
			With dtGestione
				Dim oNewRow As DataRow = .Rows.Add
				oNewRow("Giorno") = FunzioniStringhe.Stringa_Destra(myGiorno.Key, 1)
				oNewRow("GiornoDescrizione") = myGiorno.Value
			End With
		Next
		intNrSplit = 0
		' Split 0 holds only the locked day description column. Every qualifying slot later gets
		' its own split.
		gridGestione.InsertHorizontalSplit(intNrSplit)
		gridGestione.Splits(intNrSplit).Caption = ConfigurazioniSoftware.DescrizioniInLingua(69)
		For Each orarioconfigurazioneclass As Configurazioni.OrarioConfigurazioneClass In GestioneOrariConfigurazione.Load("", False, False, False, False)
			' A slot gets columns only when it has a default, has no per-day definition, and its
			' code is in OrariValidi.
			If orarioconfigurazioneclass.HasDefault AndAlso Not orarioconfigurazioneclass.HasGiorniDefinition AndAlso OrariValidi.Contains(orarioconfigurazioneclass.Codice) Then
				'aggiungere le 2 colonne per ore e minuti per ogni orario 
				With dtGestione.Columns
                    ' Column names embed the slot code, for example code 5 gives "Ore_5" and
                    ' "Minuti_5". btnOK_Click parses the code back from the text after the
                    ' underscore, so this format and the integer code must stay in step.
                    .Add("Ore_" & orarioconfigurazioneclass.Codice.ToString.TrimEnd, GetType(Integer))
                    .Add("Minuti_" & orarioconfigurazioneclass.Codice.ToString.TrimEnd, GetType(Integer))
				End With
				' Prefills the grid. Each stored entry for this slot is written to the row with
				' the same day. Zero values are not written, so those cells stay DBNull and show
				' blank. If two entries share a day and slot, the later one overwrites the
				' earlier.
				For Each orarioStandard As Configurazioni.OrarioStandardClass In StandardScheduleEntries
					If orarioStandard.CodiceOrario = orarioconfigurazioneclass.Codice Then
						For Each row As DataRow In dtGestione.Rows
							If CType(row("Giorno"), Integer) = orarioStandard.Giorno Then

								If orarioStandard.Ore > 0 Then row("Ore_" & orarioStandard.CodiceOrario.ToString.TrimEnd) = orarioStandard.Ore
								If orarioStandard.Minuti > 0 Then row("Minuti_" & orarioStandard.CodiceOrario.ToString.TrimEnd) = orarioStandard.Minuti
							End If
						Next

					End If
				Next
                colOrario = New Configurazioni.MyDataGridNumericColumn
                With colOrario
					.IndiceDescrizione = 701
                    .DataField = "Ore_" & orarioconfigurazioneclass.Codice.ToString.TrimEnd
					.Definisci_Limiti(24, 0, 0)
					' The width is 5% of the screen width, for example 96 pixels on a 1920-pixel
					' screen. The minutes column reuses the same width.
					.Width = My.Computer.Screen.Bounds.Width * 0.05
					' Points at the split that is inserted just below after the counter is
					' incremented, so the first slot's pair goes to split 1, the second slot's to
					' split 2, and so on.
					.Split = intNrSplit + 1

				End With
				colOrarioCollection.Add(colOrario)
				colMinuto = New Configurazioni.MyDataGridNumericColumn
				With colMinuto
					.IndiceDescrizione = 702
                    .DataField = "Minuti_" & orarioconfigurazioneclass.Codice.ToString.TrimEnd
					.Definisci_Limiti(59, 0, 0)
					.Width = colOrario.Width
					.Split = intNrSplit + 1
				End With
				colMinutoCollection.Add(colMinuto)
				intNrSplit = intNrSplit + 1
				With gridGestione
					.InsertHorizontalSplit(intNrSplit)
					.Splits(intNrSplit).CaptionStyle.HorizontalAlignment = C1.Win.C1TrueDBGrid.AlignHorzEnum.Center
					.Splits(intNrSplit).Caption = orarioconfigurazioneclass.Descrizione
				End With
			End If
		Next
		' Only the two day columns exist, so no slot qualified: the form is closed and no layout
		' is built.
		If dtGestione.Columns.Count = 2 Then
			Me.Close()
			Exit Sub
		End If
		With gridGestione
			.AllowAddNew = False
			.AllowColMove = False
			.AllowColSelect = False
			' Room is kept for every day plus two, and the vertical scrollbar is removed, so all
			' days show at once without scrolling.
			.MaxRow = ConfigurazioniSoftware.collGiorni.Count + 2
			.VScrollBar.Style = C1.Win.C1TrueDBGrid.ScrollBarStyleEnum.None
			.PosizioneRiga = lblDescrizione.PosizioneRiga + 1
			.PosizioneColonna = 1
			.Splits(0).CaptionStyle.HorizontalAlignment = C1.Win.C1TrueDBGrid.AlignHorzEnum.Center
			.Columns.Add(gridGestione_colGiorno)
			' All hour columns are added before all minute columns. Each column carries its own
			' split index, which places it inside its slot's split next to its partner.
			For Each colcolonna As Configurazioni.MyDataGridNumericColumn In colOrarioCollection
				.Columns.Add(colcolonna)
				.Splits(colcolonna.Split).HScrollBar.Style = gridGestione.HScrollBar.Style
			Next
			For Each colcolonna As Configurazioni.MyDataGridNumericColumn In colMinutoCollection
				.Columns.Add(colcolonna)
				.Splits(colcolonna.Split).HScrollBar.Style = gridGestione.HScrollBar.Style
			Next
		End With
		Me.Controls.Add(gridGestione)
		' Binding happens after every column is defined, so each DataField matches a dtGestione
		' column.
		gridGestione.SetDataBinding(dtGestione, String.Empty, True)
		With btnOK
			.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.OK
			' Only the rows are set here. ConfiguraOggetti sets the horizontal positions once the
			' grid width is final.
			.PosizioneRiga = gridGestione.PosizioneRiga + 1
			Me.Controls.Add(btnOK)
		End With
		With btnAnnulla
			.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
			.PosizioneRiga = btnOK.PosizioneRiga
			Me.Controls.Add(btnAnnulla)
		End With
		' Must run after all controls are added, because it sizes the form from the grid and
		' button positions.
		Call ConfiguraOggetti()
		Me.Visible = True
	End Sub
	''' <summary>
	''' Turns Enter into Tab so that Enter moves focus to the next field.
	''' </summary>
	Private Sub Form_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
		If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Enter) Then
			SendKeys.Send(Chr(Keys.Tab))
		End If
	End Sub
	Private Sub Form_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
		' The help key opens a topic by user language. This topic name differs from the one the
		' toolbar button opens.
		If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
			If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
				ConfigurazioniSoftware.Help_Avvia("Gestione Giornaliera")
			Else
				ConfigurazioniSoftware.Help_Avvia("Daily Management")
			End If
			 
			Return
		End If
	End Sub
	Private Sub Form_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Disposed
		' The table is not a control, so the form's disposal does not reach it and it is released
		' here.
		dtGestione.Dispose()
		If Me.BackgroundImage IsNot Nothing Then Me.BackgroundImage.Dispose()
	End Sub
	Private Sub ConfiguraOggetti()
		' Standard sizing runs first. The widths and positions set below override it.
		ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)
		With tlbBtnHelp
			.ToolTipText &= " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
		End With
		With gridGestione
			' The grid is widened by 20 scaled units, for example 30 pixels with a factor of 1.5.
			.Width = .Width + CInt(20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
			' Cancel is right-aligned with the grid, and OK sits to its left with a 30-unit gap.
			' The form then extends 20 units past Cancel and 45 units below it.
			btnAnnulla.Left = gridGestione.Left + gridGestione.Width - btnAnnulla.Width
			btnOK.Left = btnAnnulla.Left - btnOK.Width - 30 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
			Me.Width = btnAnnulla.Left + btnAnnulla.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
			Me.Height = btnAnnulla.Top + btnAnnulla.Height + 45 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo
			With lblDescrizione
				.Text = Descrizione
				.Left = gridGestione.Left
				.Width = gridGestione.Width
			End With
			' A background image is loaded only when a path is configured and the file exists.
			If ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 AndAlso FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.CurrentOptions.FileSfondo) Then
				Me.BackgroundImage = Drawing.Image.FromFile(ConfigurazioniSoftware.CurrentOptions.FileSfondo)
			End If
			With tlbStandard.ToolTip
				' Right-aligns the toolbar's tooltip area with the final form width.
				.Left = Me.Width - .Width
				.Height = tlbStandard.Height
			End With
			' Centering happens last, after the final size is known.
			Me.CenterToScreen()
		End With
	End Sub

#End Region

	Private Sub tlbStandard_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs)
		' The button is identified by its Tag, which Form_Load set to "HELP".
		Select Case e.Button.Tag.ToString
			Case "HELP"
				If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
					ConfigurazioniSoftware.Help_Avvia("Anagrafica Commesse")
				Else
					ConfigurazioniSoftware.Help_Avvia("Jobs File")
				End If
				 
		End Select
	End Sub
    Private Sub btnAnnulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Closes without touching StandardScheduleEntries, so HasSaved stays False.
        Me.Close()
    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Everything is discarded and rebuilt only from the grid. Entries for slots that had no
        ' columns in this form are therefore dropped too.
        StandardScheduleEntries.Clear()
        ' The Giorno column comes first in column order, so this value is set before the slot
        ' columns of the same row are read.
        Dim iGiorno As Integer = 0
        For Each myRow As DataRow In dtGestione.Rows
            For Each myColumn As DataColumn In dtGestione.Columns
                Select Case myColumn.ColumnName.ToLower
                    Case "giorno"
                        iGiorno = CType(myRow("Giorno"), Integer)
                    Case "giornodescrizione"
                    Case Else
                        Dim oOrarioStandard As New Configurazioni.OrarioStandardClass
                        With oOrarioStandard
                            ' The slot code is the text after the underscore. An object is also
                            ' created for Minuti columns but is never added, because only Ore
                            ' columns are processed.
                            .CodiceOrario = Integer.Parse(myColumn.ColumnName.Split("_"c)(1))
                            .Giorno = iGiorno
                            If myColumn.ColumnName.StartsWith("Ore") Then
                                ' DBNull or non-positive cells leave the value at its default.
                                ' Each Ore column then reads its matching Minuti column by
                                ' replacing "Ore" in its name.
                                If Not myRow(myColumn.ColumnName) Is DBNull.Value AndAlso CType(myRow(myColumn.ColumnName), Integer) > 0 Then
                                    .Ore = CType(myRow(myColumn.ColumnName), Integer)
                                End If
                                If Not myRow(myColumn.ColumnName.Replace("Ore", "Minuti")) Is DBNull.Value AndAlso CType(myRow(myColumn.ColumnName.Replace("Ore", "Minuti")), Integer) > 0 Then
                                    .Minuti = CType(myRow(myColumn.ColumnName.Replace("Ore", "Minuti")), Integer)
                                End If
                                ' The entry is stored only when either part is positive. For
                                ' example, 0 hours and 30 minutes is kept, but two blank cells
                                ' produce nothing.
                                If .Ore > 0 OrElse .Minuti > 0 Then
                                    StandardScheduleEntries.Add(oOrarioStandard)
                                End If
                            End If
                        End With

                End Select
            Next
        Next
        ' Marks the rebuilt list as valid for the caller, then closes.
        HasSaved = True
        Me.Close()
    End Sub
End Class
