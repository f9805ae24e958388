''' <summary>
''' Helpers of the archive classes. Each archive is a DataTable kept as an XML file with its schema
''' in the data folder (ConfigurazioniSoftware.LeggiArchivio / SalvaArchivio).
''' </summary>
Friend Module ArchiviComuni

  ''' <summary>
  ''' Reads an archive; a missing file gives an empty table with the columns "Nome Tipo, ..." (System types).
  ''' </summary>
  Function LeggiTabella(cs As ConfigurazioniSoftware, NomeFile As String, Colonne As String) As DataTable
    Dim dt As DataTable = cs.LeggiArchivio(NomeFile)
    If dt.Columns.Count = 0 Then
      For Each strColonna As String In Colonne.Split(","c)
        Dim p() As String = strColonna.Trim.Split(" "c)
        dt.Columns.Add(p(0), Type.GetType("System." & p(1)))
      Next
    End If
    Return dt
  End Function

  ''' <summary>
  ''' A new T whose simple properties take the values of the columns of the same name;
  ''' a missing column, DBNull or blank keeps the property's default.
  ''' </summary>
  Function DaRiga(Of T As New)(r As DataRow) As T
    Dim o As New T
    For Each p As Reflection.PropertyInfo In GetType(T).GetProperties
      If p.CanWrite AndAlso Type.GetTypeCode(p.PropertyType) <> TypeCode.Object AndAlso r.Table.Columns.Contains(p.Name) _
        AndAlso r(p.Name).ToString.Trim.Length > 0 Then p.SetValue(o, Convert.ChangeType(r(p.Name), p.PropertyType))
    Next
    Return o
  End Function

  ''' <summary>
  ''' Adds a row to dt with the properties of o named like its columns.
  ''' </summary>
  Function AggiungiRiga(dt As DataTable, o As Object) As DataRow
    Dim r As DataRow = dt.Rows.Add()
    For Each c As DataColumn In dt.Columns
      Dim p As Reflection.PropertyInfo = o.GetType.GetProperty(c.ColumnName)
      If p IsNot Nothing Then r(c) = If(p.GetValue(o), DBNull.Value)
    Next
    Return r
  End Function

  ''' <summary>
  ''' Each non-blank value of the column once, sorted.
  ''' </summary>
  Function Distinti(dt As DataTable, Colonna As String) As List(Of String)
    Dim lista As New List(Of String)
    For Each r As DataRow In dt.Rows
      Dim s As String = r(Colonna).ToString
      If s.Trim.Length > 0 AndAlso Not lista.Contains(s) Then lista.Add(s)
    Next
    lista.Sort()
    Return lista
  End Function

  ''' <summary>
  ''' The rows passing Filtro, sorted by Ordinamento, as objects.
  ''' </summary>
  Function Elenco(Of T As New)(dt As DataTable, Filtro As String, Ordinamento As String) As List(Of T)
    Dim lista As New List(Of T)
    For Each rv As DataRowView In New DataView(dt, Filtro, Ordinamento, DataViewRowState.CurrentRows)
      lista.Add(DaRiga(Of T)(rv.Row))
    Next
    Return lista
  End Function

End Module

''' <summary>
''' Jobs (Commesse.xml) and their attachments (CommesseAllegati.xml).
''' </summary>
Public Class Commesse

  Private _dtArchivio As DataTable
  Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

  Public ReadOnly Property FileArchivio As String
    Get
      Return IO.Path.Combine(ConfigurazioniSoftware.PercorsoArchivi, "Commesse.xml")
    End Get
  End Property

  ''' <summary>
  ''' In-memory job table: read from the file on first use, then kept; SaveTable writes it.
  ''' </summary>
  Public Property dtArchivio As DataTable
    Get
      If _dtArchivio Is Nothing Then _dtArchivio = LeggiTabella(ConfigurazioniSoftware, "Commesse.xml", "Codice Int32, Descrizione String, Cliente String, OrariValidi String, Note String, DataInizio DateTime, DataFine DateTime")
      Return _dtArchivio
    End Get
    Set(value As DataTable)
      _dtArchivio = value
    End Set
  End Property

  ''' <summary>
  ''' The jobs sorted by Ordinamento (columns, e.g. "Cliente, Descrizione"; "" = by code).
  ''' </summary>
  Public Function Load(Ordinamento As String, b1 As Boolean, b2 As Boolean, Data As Date, b3 As Boolean) As List(Of CommessaClass)
    Dim lista As New List(Of CommessaClass)
    For Each rv As DataRowView In New DataView(dtArchivio, "", If(Ordinamento = "", "Codice", Ordinamento), DataViewRowState.CurrentRows)
      lista.Add(Commessa(rv.Row))
    Next
    Return lista
  End Function

  Private Function Commessa(r As DataRow) As CommessaClass
    Dim objCommessa As CommessaClass = DaRiga(Of CommessaClass)(r)
    ' Enabled employees are stored as "3,7,"; the first save adds the column.
    If r.Table.Columns.Contains("DipendentiValidi") Then
      For Each s As String In r("DipendentiValidi").ToString.Split(","c)
        If s.Trim.Length > 0 Then objCommessa.DipendentiValidi.Add(Integer.Parse(s))
      Next
    End If
    Return objCommessa
  End Function

  Public Function GetClienti(b As Boolean) As List(Of String)
    Return Distinti(dtArchivio, "Cliente")
  End Function

  ''' <summary>
  ''' The job with that code; an empty one (Codice 0) when none.
  ''' </summary>
  Public Function GetCommessa_ByCodice(Codice As Integer) As CommessaClass
    Dim r As DataRow = GetCommessaRow(Codice)
    Return If(r Is Nothing, New CommessaClass, Commessa(r))
  End Function

  Public Function GetFreeNumber() As Integer
    Dim intMax As Integer = 0
    For Each r As DataRow In dtArchivio.Rows
      If Not IsDBNull(r("Codice")) Then intMax = Math.Max(intMax, CInt(r("Codice")))
    Next
    Return intMax + 1
  End Function

  ''' <summary>
  ''' The row of dtArchivio with that code, Nothing when none.
  ''' </summary>
  Public Function GetCommessaRow(Codice As Integer) As DataRow
    For Each r As DataRow In dtArchivio.Rows
      If r("Codice").ToString = Codice.ToString Then Return r
    Next
    Return Nothing
  End Function

  Public Sub SaveTable()
    ' Read back into a table named after the file (a table made from the form has the form's name).
    ConfigurazioniSoftware.SalvaArchivio(dtArchivio, "Commesse.xml")
  End Sub

  Private Function LeggiAllegati() As DataTable
    Return LeggiTabella(ConfigurazioniSoftware, "CommesseAllegati.xml", "CommessaCodice Int32, NomeFile String, Note String")
  End Function

  Public Function LoadAllegati(Codice As Integer) As List(Of AllegatoCommessaClass)
    Return Elenco(Of AllegatoCommessaClass)(LeggiAllegati, "CommessaCodice = " & Codice, "")
  End Function

  ''' <summary>
  ''' Replaces the job's attachments with the list.
  ''' </summary>
  Public Sub SaveAllegati(Codice As Integer, Lista As List(Of AllegatoCommessaClass))
    Dim dt As DataTable = LeggiAllegati()
    For Each r As DataRow In dt.Select("CommessaCodice = " & Codice)
      dt.Rows.Remove(r)
    Next
    For Each objAllegato As AllegatoCommessaClass In Lista
      AggiungiRiga(dt, objAllegato)("CommessaCodice") = Codice
    Next
    ConfigurazioniSoftware.SalvaArchivio(dt, "CommesseAllegati.xml")
  End Sub

  Public Sub DeleteAllegati(Codice As Integer)
    SaveAllegati(Codice, New List(Of AllegatoCommessaClass))
  End Sub

End Class

''' <summary>
''' Employees (Dipendenti.xml) and their standard times per job (OreStandard.xml).
''' </summary>
Public Class Dipendenti

  Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
  Public Property dtArchivio As New DataTable   ' read by the last Load

  ''' <summary>
  ''' Reads the archive into dtArchivio and returns every employee by code.
  ''' </summary>
  Public Function Load(s As String) As List(Of DipendenteClass)
    dtArchivio = LeggiTabella(ConfigurazioniSoftware, "Dipendenti.xml", "Codice Int32, Cognome String, Nome String, Squadra String, DataAssunzione DateTime, DataLicenziamento DateTime")
    Return Elenco(Of DipendenteClass)(dtArchivio, "", "Codice")
  End Function

  ''' <summary>
  ''' Table with a "Squadra" column: a blank first row when RigaVuota, then each team once, sorted.
  ''' </summary>
  Public Function GetSquadre(RigaVuota As Boolean) As DataTable
    Dim dt As New DataTable("Squadre")
    dt.Columns.Add("Squadra", GetType(String))
    If RigaVuota Then dt.Rows.Add("")
    For Each s As String In Distinti(dtArchivio, "Squadra")
      dt.Rows.Add(s)
    Next
    Return dt
  End Function

  Private Function LeggiOreStandard() As DataTable
    Return LeggiTabella(ConfigurazioniSoftware, "OreStandard.xml", "DipendenteCodice Int32, CommessaCodice Int32, CodiceOrario Int32, Giorno Int32, Ore Int32, Minuti Int32")
  End Function

  Private Function Filtro(Dipendente As Integer, Commessa As Integer) As String
    Return "DipendenteCodice = " & Dipendente & " AND CommessaCodice = " & Commessa
  End Function

  ''' <summary>
  ''' Standard times of the employee on the job, by day then schedule.
  ''' </summary>
  Public Function LoadOreStandard(Dipendente As Integer, Commessa As Integer) As List(Of OrarioStandardClass)
    Return Elenco(Of OrarioStandardClass)(LeggiOreStandard, Filtro(Dipendente, Commessa), "Giorno, CodiceOrario")
  End Function

  Public Sub OreStandard_DeleteByParameter(Dipendente As Integer, Commessa As Integer)
    Dim dt As DataTable = LeggiOreStandard()
    For Each r As DataRow In dt.Select(Filtro(Dipendente, Commessa))
      dt.Rows.Remove(r)
    Next
    ConfigurazioniSoftware.SalvaArchivio(dt, "OreStandard.xml")
  End Sub

  Public Sub SaveOreStandard(Lista As List(Of OrarioStandardClass))
    Dim dt As DataTable = LeggiOreStandard()
    For Each o As OrarioStandardClass In Lista
      AggiungiRiga(dt, o)
    Next
    ConfigurazioniSoftware.SalvaArchivio(dt, "OreStandard.xml")
  End Sub

End Class

''' <summary>
''' Schedules (OrariConfigurazione.xml), read once per instance: the totals grid asks for each cell.
''' </summary>
Public Class OrariConfigurazione

  Private _Orari As List(Of OrarioConfigurazioneClass)
  Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

  ''' <summary>
  ''' Every schedule by code (blank colours keep the defaults).
  ''' </summary>
  Public Function Load(s As String, b1 As Boolean, b2 As Boolean, b3 As Boolean, b4 As Boolean) As List(Of OrarioConfigurazioneClass)
    Return New List(Of OrarioConfigurazioneClass)(Orari)
  End Function

  Private Function Orari() As List(Of OrarioConfigurazioneClass)
    If _Orari Is Nothing Then _Orari = Elenco(Of OrarioConfigurazioneClass)(LeggiTabella(ConfigurazioniSoftware, "OrariConfigurazione.xml",
      "Codice Int32, Descrizione String, HasGiorniDefinition Boolean, HasDefault Boolean, ColoreTesto String, ColoreSfondo String"), "", "Codice")
    Return _Orari
  End Function

  ''' <summary>
  ''' The schedule with that code; an empty one (Codice 0) when none. Searches the list read once,
  ''' without copying it: the totals grid asks for every cell it paints.
  ''' </summary>
  Public Function GetOrarioConfigura_ByID(Codice As Integer) As OrarioConfigurazioneClass
    Return If(Orari.Find(Function(o) o.Codice = Codice), New OrarioConfigurazioneClass)
  End Function

  Public Function OrariConfigura_List(Codice As Integer) As OrarioConfigurazioneClass
    Return GetOrarioConfigura_ByID(Codice)
  End Function

End Class

''' <summary>
''' Recorded times (Ore.xml).
''' </summary>
Public Class Ore

  Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

  ''' <summary>
  ''' The records with Dal &lt;= Data &lt;= Al (days only).
  ''' </summary>
  Public Function Load(Dal As Date, Al As Date, b As Boolean, i1 As Integer, i2 As Integer) As List(Of OraClass)
    Return Elenco(Of OraClass)(ConfigurazioniSoftware.LeggiArchivio("Ore.xml"), "", "").FindAll(Function(o) o.Data.Date >= Dal.Date AndAlso o.Data.Date <= Al.Date)
  End Function

  ''' <summary>
  ''' Per schedule (key = code as text), the sums of Giorni, Ore and Minuti of the records of the job,
  ''' of one employee or of all when Dipendente is 0. Minutes are not carried into hours.
  ''' </summary>
  Public Function GetTotaliForDipendenteCommessa(Ore As List(Of OraClass), Dipendente As Integer, Commessa As Integer, d1 As Date, d2 As Date, i As Integer, b As Boolean) As Dictionary(Of String, OrariTotaliClass)
    Dim totali As New Dictionary(Of String, OrariTotaliClass)
    For Each o As OraClass In Ore
      If o.CommessaCodice = Commessa AndAlso (Dipendente = 0 OrElse o.DipendenteCodice = Dipendente) Then
        Dim k As String = o.CodiceOrario.ToString
        If Not totali.ContainsKey(k) Then totali.Add(k, New OrariTotaliClass With {.CodiceOrario = o.CodiceOrario})
        With totali(k)
          .Giorni += o.Giorni
          .Ore += o.Ore
          .Minuti += o.Minuti
        End With
      End If
    Next
    Return totali
  End Function

End Class
