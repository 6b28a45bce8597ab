' Holds the data for patrol rounds and derives display lists and wire strings from it. RondaInfo
' joins the scheduled pass times in HorasDePaso with Rondas or Puntos to build Ronda_Inicio items,
' whose ToString formats them for display. Marcaje turns one recorded punch into a pipe-separated
' record wrapped in VIG_MARCAJE tags and ending in '#', and parses such records back; its shared
' helpers do the same for whole lists. MarcajesReales picks background and font colours from
' sentinel values in HoraReal.
Namespace Structures.Vigilance
Public Class RondaInfo

   Public Property Puntos As List(Of PuntoControl)
   Public Property Rondas As List(Of Ronda)
   Public Property HorasDePaso As List(Of HorasPaso)

   Public Property MarcajesReales As List(Of MarcajesReales)

   ''' <summary>
   ''' Takes the pass with Orden = 0 from each round, sorted by RondaUID, and names it from the
   ''' matching Rondas entry. ToList runs the query inside the Try, so any failure gives an empty
   ''' list, never a partial one. Failures include HorasDePaso or Rondas being Nothing and a Ronda
   ''' with no match, where First throws.
   ''' </summary>
   Public ReadOnly Property RondasInicio As List(Of Ronda_Inicio)
      Get
         Try

            Return (From itm In HorasDePaso
                    Where itm.Orden = 0
                    Order By itm.RondaUID).Select(Function(itm) New Ronda_Inicio With {
                                                     .RondaUID = itm.RondaUID,
                                                     .RondaHoraInicio = itm.HoraPaso,
                                                     .RondaName = (From x In Rondas Where x.Ronda = itm.Ronda).First.Descripcion
                                                 }).ToList
         Catch ex As Exception
            Return New List(Of Ronda_Inicio)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Lists every pass of one round in Orden order. Here RondaUID is set to the pass's Orden rather
   ''' than the round, RondaName to the checkpoint description, and PuntoId to the checkpoint code.
   ''' Any failure, such as a point missing from Puntos, gives an empty list.
   ''' </summary>
   Public Function GetPuntosInicio(rondaUID As Integer) As List(Of Ronda_Inicio)
      Try

         Return (From itm In HorasDePaso
                    Where itm.RondaUID = rondaUID
                    Order By itm.Orden).Select(Function(itm) New Ronda_Inicio With {
                                                     .RondaUID = itm.Orden,
                                                     .RondaHoraInicio = itm.HoraPaso,
                                                     .RondaName = (From x In Puntos Where x.Punto = itm.Punto).First.Descripcion,
                                                   .PuntoId = (From x In Puntos Where x.Punto = itm.Punto).First.Punto
                                                 }).ToList
      Catch ex As Exception
         Return New List(Of Ronda_Inicio)
      End Try
   End Function

   ''' <summary>
   ''' Runs exactly the same query as RondasInicio, so it returns the first pass of each round named
   ''' after the round, not the checkpoint.
   ''' </summary>
   Public ReadOnly Property PuntosInicio As List(Of Ronda_Inicio)
      Get
         Try

            Return (From itm In HorasDePaso
                    Where itm.Orden = 0
                    Order By itm.RondaUID).Select(Function(itm) New Ronda_Inicio With {
                                                     .RondaUID = itm.RondaUID,
                                                     .RondaHoraInicio = itm.HoraPaso,
                                                     .RondaName = (From x In Rondas Where x.Ronda = itm.Ronda).First.Descripcion
                                                 }).ToList
         Catch ex As Exception
            Return New List(Of Ronda_Inicio)
         End Try
      End Get
   End Property

End Class

Public Class Ronda_Inicio

   Public Property RondaUID As Integer
   Public Property RondaName As String
   Public Property RondaHoraInicio As Date
   Public Property PuntoId As String


   ''' <summary>
   ''' HH is a 24-hour clock; a start time of 19:05 for round "Norte" displays as "(19:05) Norte".
   ''' </summary>
   Public Overrides Function ToString() As String
      Return $"({RondaHoraInicio:HH:mm}) {RondaName}"
   End Function

End Class


Public Class Marcaje

   Public Property RondaUID As Integer
   Public Property Punto As String
   Public Property Fecha As Date
   Public Property Hora As Date
   Public Property Latitud As Double?
   Public Property Longitud As Double?
   Public Property Orden As Integer
   Public Property Ronda As Integer
   Public Property Incidencia As Integer
   Public Property Comentario As String

   ''' <summary>
   ''' Returns True only when every field converts. On failure, ErrMessages gets a "&lt;&lt;Err:
   ''' ...&gt;&gt;" text, and any properties assigned before the failing field keep their new
   ''' values. Fewer than ten pipe-separated fields raise an index error that the Catch turns into
   ''' the message.
   ''' </summary>
   Public Function FromSerialized(strSerialized As String, Optional ByRef ErrMessages As String = "") As Boolean
      Dim blnResult As Boolean = False

      If Not String.IsNullOrWhiteSpace(strSerialized) Then
         strSerialized = strSerialized.Replace("<VIG_MARCAJE>", "")
         strSerialized = strSerialized.Replace("</VIG_MARCAJE>", "")
         If Not String.IsNullOrWhiteSpace(strSerialized) Then
            If strSerialized.Contains("|") Then
               Dim strField = strSerialized.Split("|"c)
               Try
                  RondaUID = CInt(strField(0))
                  Punto = strField(1)
                  ' Characters 0-3 of field 2 give the year, 4-5 the month and 6-7 the day,
                  ' matching the yyyyMMdd format written by ToSerializedString.
                  Fecha = New Date(CInt(strField(2).Substring(0, 4)), CInt(strField(2).Substring(4, 2)), CInt(strField(2).Substring(6, 2)), 0, 0, 0)
                  ' Only hour and minute are read from HHmm, and the date part is today's, so
                  ' "0930" becomes 09:30:00 on the day of parsing, not on Fecha.
                  Hora = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, CInt(strField(3).Substring(0, 2)), CInt(strField(3).Substring(2, 2)), 0)

                  ' An empty coordinate field becomes Nothing. CDbl and Double.ToString both use
                  ' the current culture, so the decimal separator must match on both sides.
                  If String.IsNullOrWhiteSpace(strField(4)) Then Latitud = Nothing Else Latitud = CDbl(strField(4))
                  If String.IsNullOrWhiteSpace(strField(5)) Then Longitud = Nothing Else Longitud = CDbl(strField(5))

                  Orden = CInt(strField(6))

                  Ronda = CInt(strField(7))
                  Incidencia = CInt(strField(8))
                  ' Split breaks on every '|', so if the comment contained a pipe only the text
                  ' before it ends up in Comentario.
                  Comentario = strField(9)

                  blnResult = True

               Catch ex As Exception
                  ErrMessages = "<<Err: " & ex.Message & ">>"
               End Try
            Else
               ErrMessages = "<<Err: Pipe no encontrada>>"
            End If
         Else
            ErrMessages = "<<Err: XmlNode>>"
         End If
      Else
         ErrMessages = "<<Err: Cadena nula>>"
      End If
      Return blnResult
   End Function

   Public Function ToSerializedString() As String
      ' Punto and Comentario are written as they are, so a '|' or '#' inside them shifts or splits
      ' the fields when the record is parsed back.
      Return $"<VIG_MARCAJE>{RondaUID}|{Punto}|{Fecha.ToString("yyyyMMdd")}|{Hora.ToString("HHmm")}|{If(Latitud.HasValue, Latitud.ToString, "")}|{If(Longitud.HasValue, Longitud.ToString, "")}|{Orden}|{Ronda}|{Incidencia}|{Comentario}</VIG_MARCAJE>#"
   End Function

   Public Shared Function ListToString(oList As List(Of Marcaje)) As String
      Dim sbResultado As New Text.StringBuilder
      If Not oList Is Nothing Then
         For Each Itm In oList
            ' ToSerializedString already ends in '#', so this adds a second one and items are
            ' separated by "##". StringToList splits on '#', and the empty pieces fail
            ' FromSerialized and are skipped.
            sbResultado.AppendFormat("{0}#", Itm.ToSerializedString)
         Next
      End If
      Return sbResultado.ToString
   End Function

   Public Shared Function StringToList(strList As String) As List(Of Marcaje)
      Dim lstResult As New List(Of Marcaje)
      If Not String.IsNullOrWhiteSpace(strList) Then
         Dim lstItems = strList.Split("#"c)
         For Each strItem In lstItems
            ' A fresh Marcaje for each piece; pieces that do not parse are dropped without notice,
            ' since the error text is not kept.
            Dim oMarcaje As New Marcaje
            If oMarcaje.FromSerialized(strItem) Then
               lstResult.Add(oMarcaje)
            End If
         Next
      End If
      Return lstResult
   End Function

End Class


Public Class MarcajesReales

   ''' <summary>
   ''' Sentinel values stored in HoraReal in place of a real time; the colour properties below
   ''' compare against them exactly.
   ''' </summary>
   Public Const SIGUIENTE_MARCAJE As String = "99:99"
   Public Const MARCAJE_NO_REALIZADO As String = "88:88"
   Public Const MARCAJE_ERROR As String = "77:77"

   Public Property Punto As String
   Public Property HoraTeo As String
   Public Property HoraReal As String

   Public ReadOnly Property ColorFondo As Drawing.Color
      Get


         ' Any HoraReal that is not a sentinel, including a real time such as "10:15" or Nothing,
         ' gets LightGreen.
         Select Case HoraReal
            Case MARCAJE_NO_REALIZADO
               Return Drawing.Color.White
            Case SIGUIENTE_MARCAJE
               Return Drawing.Color.Gold
            Case MARCAJE_ERROR
               Return Drawing.Color.Coral
            Case Else
               Return Drawing.Color.LightGreen
         End Select

      End Get
   End Property

   ''' <summary>
   ''' For each sentinel the font colour equals the background, so the text does not show; "88:88"
   ''' gives White on White. Other values get black text.
   ''' </summary>
   Public ReadOnly Property ColorFuente As Drawing.Color
      Get
         Select Case HoraReal
            Case MARCAJE_NO_REALIZADO
               Return ColorFondo
            Case SIGUIENTE_MARCAJE
               Return ColorFondo
            Case MARCAJE_ERROR
               Return ColorFondo
            Case Else
               Return Drawing.Color.Black
         End Select
      End Get
   End Property


End Class


End Namespace
