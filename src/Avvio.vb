''' <summary>
''' The start: the data folder is the first argument, else the folder Archivi beside the program;
''' the /RICERCA switch opens the jobs file on the search dialog, as the suite's menu did.
''' </summary>
Public Module Avvio

  Public Sub Main(ByVal Argomenti As String())
    Dim strArchivi As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Archivi")
    Dim bRicerca As Boolean = False
    For Each strArgomento As String In Argomenti
      If strArgomento.ToUpper = "/RICERCA" Then
        bRicerca = True
      Else
        strArchivi = strArgomento
      End If
    Next
    Dim frmAnagrafica As New Anagrafica
    frmAnagrafica.ConfigurazioniSoftware = New Configurazioni.ConfigurazioniSoftware(strArchivi)
    frmAnagrafica.RicercaDaMenu = bRicerca
    Application.Run(frmAnagrafica)
  End Sub

End Module
