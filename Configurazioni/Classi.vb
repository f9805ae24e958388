''' <summary>
''' One job. DataFine equal to DataInizio means an open job; DipendentiValidi empty = every employee.
''' </summary>
Public Class CommessaClass
  Public Property Codice As Integer
  Public Property Descrizione As String = ""
  Public Property Cliente As String = ""
  Public Property OrariValidi As String = ""
  Public Property Note As String = ""
  Public Property DataInizio As Date
  Public Property DataFine As Date
  Public Property DipendentiValidi As New List(Of Integer)
End Class

Public Class DipendenteClass
  Public Property Codice As Integer
  Public Property Cognome As String = ""
  Public Property Nome As String = ""
  Public Property Squadra As String = ""
  Public Property DataAssunzione As Date
  ''' <summary>Date.MinValue = still employed.</summary>
  Public Property DataLicenziamento As Date

  Public ReadOnly Property NomeCompleto As String
    Get
      Return (Cognome & " " & Nome).Trim
    End Get
  End Property

  ''' <summary>
  ''' Hired on or before the date (no hire date counts as hired) and not gone before it.
  ''' </summary>
  Public Function IsAttivo(ByVal Data As Date) As Boolean
    Return DataAssunzione.Date <= Data.Date AndAlso (DataLicenziamento = Date.MinValue OrElse DataLicenziamento.Date >= Data.Date)
  End Function
End Class

''' <summary>
''' Standard time of an employee on a job for one weekday (Giorno 1 = Monday .. 7) and schedule.
''' </summary>
Public Class OrarioStandardClass
  Public Property DipendenteCodice As Integer
  Public Property CommessaCodice As Integer
  Public Property CodiceOrario As Integer
  Public Property Giorno As Integer
  Public Property Ore As Integer
  Public Property Minuti As Integer
End Class

''' <summary>
''' A schedule (kind of time). Colours are ARGB integers as text: black text on white by default.
''' </summary>
Public Class OrarioConfigurazioneClass
  Public Property Codice As Integer
  Public Property Descrizione As String = ""
  Public Property HasGiorniDefinition As Boolean
  Public Property HasDefault As Boolean
  Public Property ColoreTesto As String = "-16777216"
  Public Property ColoreSfondo As String = "-1"
End Class

Public Class OraClass
  Public Property Data As Date
  Public Property DipendenteCodice As Integer
  Public Property CommessaCodice As Integer
  Public Property CodiceOrario As Integer
  Public Property Giorni As Double
  Public Property Ore As Integer
  Public Property Minuti As Integer
End Class

''' <summary>
''' Totals of one schedule; minutes are not carried into hours.
''' </summary>
Public Class OrariTotaliClass
  Public Property CodiceOrario As Integer
  Public Property Giorni As Double
  Public Property Ore As Integer
  Public Property Minuti As Integer
End Class

Public Class AllegatoCommessaClass
  Public Property NomeFile As String = ""
  Public Property Note As String = ""
End Class

' Key/text pair for lists bound by ValueMember/DisplayMember.
Public Class GenericListClass
  Public Property Key As String = ""
  Public Property Descrizione As String = ""
End Class
