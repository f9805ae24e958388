''' <summary>
''' File helpers, grouped by kind (File).
''' </summary>
Public Class GestioneFiles

  Public ReadOnly Property File As New FunzioniFile

  Public Class FunzioniFile
    ''' <summary>
    ''' True when the path names an existing file (False for a blank path).
    ''' </summary>
    Public Function TestaEsistenza(ByVal Percorso As String) As Boolean
      Return IO.File.Exists(Percorso)
    End Function
  End Class

End Class

''' <summary>
''' String helpers.
''' </summary>
Public Class FormattaStringhe

  ''' <summary>
  ''' The rightmost n characters of the text (all of it when shorter).
  ''' </summary>
  Public Function Stringa_Destra(ByVal Testo As String, ByVal n As Integer) As String
    Return Strings.Right(Testo, n)
  End Function

End Class
