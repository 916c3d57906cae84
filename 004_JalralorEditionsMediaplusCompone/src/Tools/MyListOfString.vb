Namespace Tools

  ''' <summary>
  ''' Classe qui permet de comparer deux List car la méthode Equals n'utilise pas SequenceEqual
  ''' </summary>
  ''' <remarks></remarks>
  Public Class MyListOfString
    Inherits List(Of String)

#Region "Public Sub"

    ''' <summary>
    ''' Permet d'appeler la méthode equals sans le argument bSort
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
      Dim iCountOK As Integer = 0

      ' Any List(Of String), including another MyListOfString, is accepted; Nothing and other
      ' types give False.
      If obj Is Nothing OrElse Not TypeOf obj Is List(Of String) Then Return False

      '' Controle si les listes sont de la meme taille
      Dim maListe As List(Of String) = obj
      If Me.Count() <> maListe.Count Then Return False

      '' Contrôle si les listes sont identiques élément par élément, dans l'ordre
      For i As Integer = 0 To maListe.Count - 1
        ' Order matters here. VB string comparison treats Nothing and "" as equal.
        If Me(i) <> maListe(i) Then
          Return False
        End If
      Next

      Return True

    End Function

    ''' <summary>
    ''' Permet d'appeler Equals avec l'argument bSort
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <param name="bSort"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function Equals(ByVal obj As Object, ByVal bSort As Boolean) As Boolean
      Dim iCountOK As Integer = 0

      If obj Is Nothing OrElse Not TypeOf obj Is List(Of String) Then Return False

      '' Controle si les listes sont de la meme taille
      Dim maListe As List(Of String) = obj
      If Me.Count() <> maListe.Count Then Return False

      '' gérer le cas ou les deux liste ne sont pas trier et on veut quand meme comparer.
      If bSort = True Then
        ' With bSort True the comparison is positional, the same as Equals(obj); with False, order
        ' is ignored.
        Return Equals(obj)
      Else
        ' Controle chaque element de la liste
        'Controle que les listes soient les memes
        Dim bUsed(maListe.Count - 1) As Boolean
        For i As Integer = 0 To Me.Count - 1
          For j As Integer = 0 To maListe.Count - 1
            ' Counts each item of this list found anywhere in the other; the first hit on an item
            ' not yet matched ends the inner search and marks that item as matched.
            If Not bUsed(j) AndAlso Me(i) = maListe(j) Then
              bUsed(j) = True
              iCountOK = iCountOK + 1
              Exit For
            End If
          Next
        Next

        '' Si iCountOK est different du nombre d'element elle est fausse.
        If iCountOK <> maListe.Count Then Return False

      End If

      Return True

    End Function

#End Region

    ''' <summary>
    ''' Retourne une copie triée de la liste
    ''' </summary>
    ''' <returns>Liste triée</returns>
    ''' <remarks></remarks>
    Public Function copyAndSort() As List(Of String)
      '' Creation d'une nouvelle liste triée pour ne pas modifier la liste initiale.
      Dim lstCopy As List(Of String) = Me.GetRange(0, Me.Count())
      ' Sorts the copy with the default string comparer, which follows the current culture; an
      ' empty list gives an empty copy, and the original keeps its order.
      lstCopy.Sort()

      Return lstCopy

    End Function

  End Class
End Namespace
