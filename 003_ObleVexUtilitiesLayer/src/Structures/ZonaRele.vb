' Pairs a zone code with a description; ToString returns the description.
Namespace Structures
Public Class ZonaRele

   Public Property zona As String
   Public Property descripcion As String


   Public Overrides Function ToString() As String
      Return descripcion
   End Function

End Class
End Namespace
