Imports System.Windows.Forms
Imports Configurazioni
Imports Ricerca

Public Class Stampe

    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
    Public GestioneCommesse As Configurazioni.Commesse

    Private ReadOnly optAll As New MyRadioButton()
    Private ReadOnly optSeleziona As New MyRadioButton()
    Private ReadOnly tvwCommesse As New MyTreeViewCheck()
    Private ReadOnly lblOrdinamento As New MyLabel(1)
    Private ReadOnly cmbOrdinamento As New MyComboBox(1)
    Private ReadOnly btnOK As New MyButton(1)
    Private ReadOnly btnAnnulla As New MyButton(1)
    Private _OutputStampa As Reports.ReportConfig_New.valTipoDiStampa = Reports.ReportConfig_New.valTipoDiStampa.Viewer

    Public Sub New()

        InitializeComponent()

    End Sub

    Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(ByVal value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = value
        End Set
    End Property

    Private Sub Stampe_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Handlers are attached here rather than with Handles because the controls are built in
        ' code; the form stays hidden until everything is added and laid out at the end of this
        ' method.
        AddHandler optAll.CheckedChanged, AddressOf optStampe_CheckedChanged
        AddHandler optSeleziona.CheckedChanged, AddressOf optStampe_CheckedChanged
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click
        AddHandler btnOK.Click, AddressOf btnOK_Click
        Visible = False

        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")

        ' The title joins localized text 804 with the version text and the application
        ' version in parentheses.
        Text = ConfigurazioniSoftware.DescrizioniInLingua(804) & " (" & ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Versione) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"


        With optAll
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .IndiceDescrizione = 805
            .Checked = True
        End With
        Controls.Add(optAll)

        With optSeleziona
            .PosizioneRiga = optAll.PosizioneRiga + 1
            .PosizioneColonna = 1
            .IndiceDescrizione = 806
            .Checked = False
        End With
        Controls.Add(optSeleziona)

        With tvwCommesse
            .PosizioneRiga = optSeleziona.PosizioneRiga + 1
            .PosizioneColonna = 1
            ' The tree shows checkboxes as images from this list; a node counts as checked when
            ' its image key is "ON".
            .ImageList = ConfigurazioniSoftware.imlCheck
            .MaxVisibleNodes = 20
            ' The tree starts hidden because "all" is the default choice; it is shown only while
            ' the select option is checked.
            .Visible = False
        End With
        Controls.Add(tvwCommesse)

        ' The tree always lists every order sorted by description, and each node keeps the order
        ' code in Tag so the print step can match it again.
        For Each Commessa As CommessaClass In GestioneCommesse.Load("Descrizione", False, False, Date.MinValue, False)
            Dim node = New MyTreeViewNodeCheck With {
                .Tag = Commessa.Codice,
                .Text = Commessa.Descrizione & " - " & Commessa.Cliente
            }
            tvwCommesse.Nodes.Add(node)
        Next

        With lblOrdinamento
            .IndiceDescrizione = 807
            .PosizioneRiga = tvwCommesse.PosizioneRiga + 1
            .PosizioneColonna = 1
        End With
        Controls.Add(lblOrdinamento)

        ' Each entry's Key is passed unchanged as the sort argument when printing, so "Cliente,
        ' Descrizione" sorts by client and then by description.
        Dim cln As List(Of GenericListClass) = New List(Of GenericListClass)()

        Dim cl As GenericListClass = New GenericListClass()
        cl.Key = "Descrizione"
        cl.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(808)
        cln.Add(cl)

        cl = New GenericListClass()
        cl.Key = "Cliente, Descrizione"
        cl.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(809)
        cln.Add(cl)

        cl = New GenericListClass()
        cl.Key = "Codice"
        cl.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(810)
        cln.Add(cl)

        With cmbOrdinamento
            .PosizioneRiga = lblOrdinamento.PosizioneRiga
            .DropDownStyle = ComboBoxStyle.DropDownList
            ' The combo is sized to the longest localized caption so no choice is cut off.
            Dim MaxLenght As Integer = 0
            For Each x As GenericListClass In cln
                If x.Descrizione.Length > MaxLenght Then
                    MaxLenght = x.Descrizione.Length
                End If
            Next
            .Definisci_MaxLenght(MaxLenght)
        End With
        Controls.Add(cmbOrdinamento)

        With cmbOrdinamento
            .ValueMember = "Key"
            .DisplayMember = "Descrizione"
            .DataSource = cln
            ' The first entry, sort by description, is the default.
            .SelectedIndex = 0
        End With

        btnOK.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.OK
        Controls.Add(btnOK)

        btnAnnulla.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
        Controls.Add(btnAnnulla)

        ConfiguraOggetti()

        Visible = True

    End Sub

    Private Sub Stampe_KeyPress(sender As Object, e As KeyPressEventArgs) Handles MyBase.KeyPress
        ' Enter is turned into Tab so it moves focus to the next control.
        If e.KeyChar = ChrW(Keys.Enter) Then
            SendKeys.Send(vbTab)
        End If
    End Sub

    Private Sub Stampe_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Dispose()
    End Sub

    Private Sub ConfiguraOggetti()
        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        ' The combo sits to the right of its label with a 10-unit gap scaled to the screen factor;
        ' this runs after the standard configuration so the label's size is already known.
        cmbOrdinamento.Left = lblOrdinamento.Left + lblOrdinamento.Width + 10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        ' LeftMax is the right edge of whichever is wider, the combo or the tree, so the buttons
        ' line up with the widest control.
        Dim LeftMax = cmbOrdinamento.Left + cmbOrdinamento.Width
        If tvwCommesse.Left + tvwCommesse.Width > LeftMax Then LeftMax = tvwCommesse.Left + tvwCommesse.Width

        btnAnnulla.Top = cmbOrdinamento.Top + cmbOrdinamento.Height + 20 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo
        ' Cancel is right-aligned to LeftMax and OK sits 30 scaled units to its left on the same
        ' row.
        btnAnnulla.Left = LeftMax - btnAnnulla.Width
        btnOK.Top = btnAnnulla.Top
        btnOK.Left = btnAnnulla.Left - btnOK.Width - 30 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        ' Form size comes from the Cancel button's far corner plus margins, so the form grows with
        ' the widest control.
        Width = btnAnnulla.Left + btnAnnulla.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        Height = btnAnnulla.Top + btnAnnulla.Height + 45 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo
        CenterToScreen()

    End Sub

    Private Sub btnAnnulla_Click(sender As Object, e As EventArgs)
        Close()
    End Sub

    Private Sub optStampe_CheckedChanged(sender As Object, e As EventArgs)
        ' One handler serves both options; it shows the tree only while the select option is
        ' checked.
        tvwCommesse.Visible = optSeleziona.Checked
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        Cursor = Cursors.WaitCursor

        Dim CodiciCommesse As New List(Of Integer)

        Dim node As MyTreeViewNodeCheck
        For Each node In tvwCommesse.Nodes

            ' With "all" checked every node is taken, even though the tree is hidden; otherwise
            ' only nodes whose image key is "ON".
            If optAll.Checked Then
                CodiciCommesse.Add(CInt(node.Tag))
            ElseIf optSeleziona.Checked AndAlso node.ImageKey = "ON" Then
                CodiciCommesse.Add(CInt(node.Tag))
            End If

        Next

        ' Field order here is the order passed to the report: a description item with label 785,
        ' then description, client, start and end dates, one field per schedule, and notes last.
        Dim Campi As New List(Of Reports.clsCampoReport)
        Dim Campo As Reports.clsCampoReport

        Campo = New Reports.clsCampoReport
        Campo.Tipo = Reports.TipoCampoReport.Descrizione
        Campo.LabelIndex = 785
        Campi.Add(Campo)

        Campo = New Reports.clsCampoReport
        Campo.DataField = "Descrizione"
        Campo.LabelIndex = 779
        Campi.Add(Campo)

        Campo = New Reports.clsCampoReport
        Campo.DataField = "Cliente"
        Campo.LabelIndex = 780
        Campi.Add(Campo)

        Campo = New Reports.clsCampoReport
        Campo.DataField = "DataInizio"
        Campo.LabelIndex = 782
        Campi.Add(Campo)

        Campo = New Reports.clsCampoReport
        Campo.DataField = "DataFine"
        Campo.LabelIndex = 783
        Campi.Add(Campo)

        Dim GestOrario As New OrariConfigurazione With {
            .ConfigurazioniSoftware = ConfigurazioniSoftware
        }

        Dim dtTable As DataTable = New DataTable()

        With dtTable.Columns
            ' The table holds more columns than the report fields use; Note is defined here but
            ' its field is added only after the schedule fields.
            .Add("Codice", GetType(Double))
            .Add("Descrizione", GetType(String))
            .Add("Cliente", GetType(String))
            .Add("DataInizio", GetType(Date))
            .Add("DataFine", GetType(Date))
            .Add("Note", GetType(String))

            ' Each schedule gets its own text column named "O" plus its code, such as "O3", and a
            ' field with no label that is hidden when empty, so an order with no time on a
            ' schedule shows nothing for it.
            For Each Orario As OrarioConfigurazioneClass In GestOrario.Load("", False, False, False, False)
                .Add("O" & Orario.Codice.ToString, GetType(String))

                Campo = New Reports.clsCampoReport
                Campo.DataField = "O" & Orario.Codice.ToString
                Campo.SuppressIfNoValue = True
                Campi.Add(Campo)
            Next
        End With

        Campo = New Reports.clsCampoReport
        Campo.DataField = "Note"
        Campo.LabelIndex = 784
        Campo.SuppressIfNoValue = True
        Campi.Add(Campo)

        Dim GestOre As New Ore With {
            .ConfigurazioniSoftware = ConfigurazioniSoftware
        }

        ' Orders are reloaded in the chosen sort order and only those whose code is in the
        ' selected list are printed, so rows follow the combo choice rather than the tree order.
        For Each Commessa As CommessaClass In GestioneCommesse.Load(cmbOrdinamento.SelectedValue.ToString(), False, False, Date.MinValue, False)
            For Each Codice In CodiciCommesse
                If Codice = Commessa.Codice Then
                    ' The matched code is removed and the inner loop is left at once; the Exit For
                    ' is what keeps the removal from breaking the enumeration of the list.
                    CodiciCommesse.Remove(Codice)

                    Dim row = dtTable.Rows.Add()

                    row("Codice") = Commessa.Codice
                    row("Descrizione") = Commessa.Descrizione
                    row("Cliente") = Commessa.Cliente
                    row("DataInizio") = Commessa.DataInizio
                    row("DataFine") = Commessa.DataFine
                    row("Note") = Commessa.Note

                    Dim ClsOreCollection As List(Of OraClass)
                    ' When start and end differ, time is read over the order's own date range;
                    ' when they are equal, it is read from the first of January of the current
                    ' year, or from the start date if that is earlier, up to today.
                    If Commessa.DataFine <> Commessa.DataInizio Then
                        'Le ore sono conteggiate tutte
                        ClsOreCollection = GestOre.Load(Commessa.DataInizio, Commessa.DataFine, True, 0, 0)
                    Else
                        'Le ore sono conteggiate dall'inizio dell'anno fino alla data
                        Dim DataInizioAnno As Date = New Date(Now.Year, 1, 1, New System.Globalization.GregorianCalendar)
                        If Commessa.DataInizio < DataInizioAnno Then DataInizioAnno = Commessa.DataInizio
                        ClsOreCollection = GestOre.Load(DataInizioAnno, Now.Date, True, 0, 0)
                    End If

                    'Carica nel datatable degli orari
                    Dim OrariTotaliCollection = GestOre.GetTotaliForDipendenteCommessa(ClsOreCollection, 0, Commessa.Codice, Date.MinValue, Date.MinValue, 0, False)

                    ' Each total belongs to one schedule and fills that schedule's "O" column in
                    ' the current row.
                    For Each ClsTotale As OrariTotaliClass In OrariTotaliCollection.Values
                        Dim OrarioTotali As OrarioConfigurazioneClass = GestOrario.GetOrarioConfigura_ByID(ClsTotale.CodiceOrario)

                        ' Schedules defined in days print a day count with text 318; otherwise
                        ' hours and minutes are printed, and a total of zero leaves the column
                        ' empty.
                        If OrarioTotali.HasGiorniDefinition AndAlso ClsTotale.Giorni > 0 Then
                            row("O" & ClsTotale.CodiceOrario.ToString) = OrarioTotali.Descrizione & ": " & ClsTotale.Giorni & " " & ConfigurazioniSoftware.DescrizioniInLingua(318)
                        ElseIf ClsTotale.Ore > 0 OrElse ClsTotale.Minuti > 0 Then
                            ' Whole hours inside the minutes are carried into the hours: with 3
                            ' hours and 135 minutes, Fix(2.25) is 2, giving 5 hours, then text
                            ' 317, then 135 − 120 = 15 minutes.
                            row("O" & ClsTotale.CodiceOrario.ToString) = OrarioTotali.Descrizione & ": " & (ClsTotale.Ore + Fix(CDec(ClsTotale.Minuti / 60))) & ConfigurazioniSoftware.DescrizioniInLingua(317) & (ClsTotale.Minuti - Fix(CDec(ClsTotale.Minuti / 60)) * 60)
                        End If
                    Next
                    Exit For
                End If
            Next
        Next

        dtTable.TableName = "AnagraficaCommesse"

        ' The report takes the field list, the filled table and the output type chosen through
        ' OutputStampa.
        Dim FrmReport As New Reports.ReportConfig_New() With {
            .ConfigurazioniSoftware = ConfigurazioniSoftware,
            .ReportName = "COMMESSE",
            .CampiReport = Campi,
            .PathImages = ConfigurazioniSoftware.PercorsoFilesFoto,
            .dtDetails = dtTable,
            .TipoDiStampa = OutputStampa
        }
        ' The report runs modally, so the table is disposed and the cursor restored only after it
        ' closes.
        FrmReport.ShowDialog()
        FrmReport.Dispose()

        dtTable.Dispose()

        Cursor = Cursors.Default
    End Sub

    Public Property OutputStampa As Reports.ReportConfig_New.valTipoDiStampa
        Get
            Return _OutputStampa
        End Get
        Set(ByVal value As Reports.ReportConfig_New.valTipoDiStampa)
            ' The value is passed to the report as its print type when OK is pressed; Viewer is used
            ' if it is never set.
            If value <> _OutputStampa Then _OutputStampa = value
        End Set
    End Property
End Class
