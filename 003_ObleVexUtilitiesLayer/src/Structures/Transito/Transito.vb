' Defines a transit record holding a vehicle's plate, trailer, tare, entry and exit times and
' phase id, plus the phase, phase-change list, marking list and job linked to it, and a shared
' TEST factory that builds sample transits. TEST first calls Fase, Marcaje, FaseSeguimiento and
' Trabajo TEST once each. It then sets the ids of every record and resolves its linked objects
' from those sets by matching ids. The TrabajoFase getter never returns Nothing: an empty backing
' field is replaced by a placeholder job whose Lugar is the not-found tag.
Imports System.Collections.ObjectModel

Namespace Structures.Transito
    Public Class Transito

#Region "Propiedades"
        ''' <summary>
        ''' Assigning Nothing to a value type gives its default. An unset TransitoId, Tara, FaseId
        ''' or TrabajoId therefore reads as 0, and an unset Entrada or Salida reads as Date.MinValue
        ''' rather than as a missing value.
        ''' </summary>
        Public Property TransitoId As Integer = Nothing
        Public Property Matricula As String = Nothing
        Public Property Remolque As String = Nothing
        Public Property Tara As Integer = Nothing
        Public Property Entrada As Date = Nothing
        Public Property Salida As Date = Nothing
        Public Property FaseId As Integer = Nothing

        ''' <summary>
        ''' Linked objects start as Nothing. In TEST, FaseTransito stays Nothing when no phase
        ''' matches FaseId, while the two lists come from ToList and so are empty, not Nothing, when
        ''' nothing matches.
        ''' </summary>
        Public Property FaseTransito As Fase = Nothing
        Public Property CambiosFase As List(Of FaseSeguimiento) = Nothing
        Public Property MarcajesFase As List(Of Marcaje) = Nothing

        ''' <summary>
        ''' TEST uses this key to resolve TrabajoFase, and in every sample record it is set equal to
        ''' TransitoId.
        ''' </summary>
        Public Property TrabajoId As Integer = Nothing
        Public Property TrabajoFase As Trabajo
            Get
                ' Runs when no job was ever assigned or Nothing was assigned, for example from a
                ' FirstOrDefault with no match. The placeholder is stored in the backing field, so
                ' later reads return that same instance until the setter replaces it.
                If _trabajofase Is Nothing Then
                    _trabajofase = New Trabajo With {
                       .Lugar = ObleVex.UtilitiesLayer.Code.AppBase.Tag_NotDataFound
                            }
                End If
                Return _trabajofase
            End Get
            Set(ByVal value As Trabajo)
                ' Nothing is accepted here, and the next read turns it into a fresh placeholder.
                _trabajofase = value
            End Set
        End Property

        ''' <summary>
        ''' Backing field for TrabajoFase. Only the getter above substitutes a placeholder for its
        ''' Nothing, so code reading this field directly can still see Nothing.
        ''' </summary>
        Dim _trabajofase As Trabajo
#End Region

        ''' <summary>
        ''' Builds eleven sample transits with ids 0 to 10 in insertion order. They are returned as
        ''' an ObservableCollection, which raises change notifications when items are later added or
        ''' removed.
        ''' </summary>
        Public Shared Function TEST() As ObservableCollection(Of Transito)
            Dim res As New ObservableCollection(Of Transito)
            ' Each sample source is fetched once here and reused as the lookup source for every
            ' record below.
            Dim fases = Fase.TEST
            Dim marcajes = Marcaje.TEST
            Dim segui = FaseSeguimiento.TEST
            Dim trabajos = Trabajo.TEST

            ' Inside a With initializer a leading dot reads a property already set on the new
            ' object. FaseId and TransitoId must therefore be assigned before the lookups that use
            ' them, and TrabajoId before TrabajoFase. ToList and FirstOrDefault run the lambdas
            ' immediately, so they see those values as already assigned.
            res.Add(
                 New Transito With {.TransitoId = 0, .Matricula = "2565XDJ", .Tara = 15320, .FaseId = 0,
                                         .FaseTransito = fases.Where(Function(x) x.FaseId = .FaseId).FirstOrDefault,
                                         .CambiosFase = segui.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                         .MarcajesFase = marcajes.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                         .TrabajoId = .TransitoId, .TrabajoFase = trabajos.Where(Function(x) x.TrabajoId = .TrabajoId).FirstOrDefault
                                 } _
                 )
            ' Entrada and Salida are offsets from the moment of the call, so they differ on every
            ' call. Here exit falls 296 - 238 = 58 minutes after entry.
            res.Add(
                        New Transito With {.TransitoId = 1, .Matricula = "8793KGP", .Remolque = "R8731BDT", .Tara = 16700,
                                           .Entrada = Date.Now.AddMinutes(238), .Salida = Date.Now.AddMinutes(296), .FaseId = 4,
                                           .FaseTransito = fases.Where(Function(x) x.FaseId = .FaseId).FirstOrDefault,
                                           .CambiosFase = segui.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                           .MarcajesFase = marcajes.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                           .TrabajoId = .TransitoId, .TrabajoFase = trabajos.Where(Function(x) x.TrabajoId = .TrabajoId).FirstOrDefault
                                  } _
                            )
            ' Records 2, 7 and 9 set only plate and FaseId 0, so Remolque stays Nothing, Tara
            ' reads 0 and both times read Date.MinValue.
            res.Add(
                New Transito With {.TransitoId = 2, .Matricula = "2593KGO", .FaseId = 0,
                                         .FaseTransito = fases.Where(Function(x) x.FaseId = .FaseId).FirstOrDefault,
                                         .CambiosFase = segui.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                         .MarcajesFase = marcajes.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                         .TrabajoId = .TransitoId, .TrabajoFase = trabajos.Where(Function(x) x.TrabajoId = .TrabajoId).FirstOrDefault
                                 } _
            )
            ' Record 3 has an entry time 325 minutes ahead but no Salida, which stays
            ' Date.MinValue.
            res.Add(
                        New Transito With {.TransitoId = 3, .Matricula = "1222FXZ", .Remolque = "R4747BDL", .Tara = 20000,
                                           .Entrada = Date.Now.AddMinutes(325), .FaseId = 2,
                                           .FaseTransito = fases.Where(Function(x) x.FaseId = .FaseId).FirstOrDefault,
                                           .CambiosFase = segui.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                           .MarcajesFase = marcajes.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                           .TrabajoId = .TransitoId, .TrabajoFase = trabajos.Where(Function(x) x.TrabajoId = .TrabajoId).FirstOrDefault
                                  } _
                            )
            ' Records 4 and 5 share FaseId 2 with record 3 but set neither time.
            res.Add(
                 New Transito With {.TransitoId = 4, .Matricula = "1582GYH", .Remolque = "R5567NJK", .Tara = 13020, .FaseId = 2,
                                         .FaseTransito = fases.Where(Function(x) x.FaseId = .FaseId).FirstOrDefault,
                                         .CambiosFase = segui.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                         .MarcajesFase = marcajes.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                         .TrabajoId = .TransitoId, .TrabajoFase = trabajos.Where(Function(x) x.TrabajoId = .TrabajoId).FirstOrDefault
                                 } _
             )
            ' Record 5 carries the same trailer as record 3. Nothing in this class compares
            ' trailers across records.
            res.Add(
                            New Transito With {.TransitoId = 5, .Matricula = "1712HVK", .Remolque = "R4747BDL", .Tara = 15000, .FaseId = 2,
                                               .FaseTransito = fases.Where(Function(x) x.FaseId = .FaseId).FirstOrDefault,
                                               .CambiosFase = segui.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                               .MarcajesFase = marcajes.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                               .TrabajoId = .TransitoId, .TrabajoFase = trabajos.Where(Function(x) x.TrabajoId = .TrabajoId).FirstOrDefault
                                       } _
            )
            ' Record 6 spans 80 - 74 = 6 minutes and sits in FaseId 4 with record 1.
            res.Add(
                        New Transito With {.TransitoId = 6, .Matricula = "2301JVP",
                                           .Remolque = "R2832BDM", .Tara = 12000,
                                           .Entrada = Date.Now.AddMinutes(74), .Salida = Date.Now.AddMinutes(80),
                                           .FaseId = 4,
                                           .FaseTransito = fases.Where(Function(x) x.FaseId = .FaseId).FirstOrDefault,
                                           .CambiosFase = segui.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                           .MarcajesFase = marcajes.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                           .TrabajoId = .TransitoId, .TrabajoFase = trabajos.Where(Function(x) x.TrabajoId = .TrabajoId).FirstOrDefault
                                       } _
                            )
            ' Same plate-only pattern as record 2, so every field except the ids and Matricula
            ' keeps its default.
            res.Add(
                 New Transito With {.TransitoId = 7, .Matricula = "2509KYX", .FaseId = 0,
                                         .FaseTransito = fases.Where(Function(x) x.FaseId = .FaseId).FirstOrDefault,
                                         .CambiosFase = segui.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                         .MarcajesFase = marcajes.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                         .TrabajoId = .TransitoId, .TrabajoFase = trabajos.Where(Function(x) x.TrabajoId = .TrabajoId).FirstOrDefault
                                 } _
             )
            ' Record 8 repeats record 6's trailer-style fields and time offsets but is the only
            ' record with FaseId 3.
            res.Add(
                        New Transito With {.TransitoId = 8, .Matricula = "2655KMJ",
                                           .Remolque = "R2839MMP", .Tara = 12000,
                                           .Entrada = Date.Now.AddMinutes(74), .Salida = Date.Now.AddMinutes(80),
                                           .FaseId = 3,
                                           .FaseTransito = fases.Where(Function(x) x.FaseId = .FaseId).FirstOrDefault,
                                           .CambiosFase = segui.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                           .MarcajesFase = marcajes.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                           .TrabajoId = .TransitoId, .TrabajoFase = trabajos.Where(Function(x) x.TrabajoId = .TrabajoId).FirstOrDefault
                                       } _
                            )
            res.Add(
                 New Transito With {.TransitoId = 9, .Matricula = "4718LNS", .FaseId = 0,
                                         .FaseTransito = fases.Where(Function(x) x.FaseId = .FaseId).FirstOrDefault,
                                         .CambiosFase = segui.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                         .MarcajesFase = marcajes.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                         .TrabajoId = .TransitoId, .TrabajoFase = trabajos.Where(Function(x) x.TrabajoId = .TrabajoId).FirstOrDefault
                                 } _
             )
            ' Record 10 is the only record with FaseId 1. Its Tara equals record 0's, and it has
            ' no times.
            res.Add(
                        New Transito With {.TransitoId = 10, .Matricula = "6453KKB", .Remolque = "R6249LPZ", .Tara = 15320, .FaseId = 1,
                                           .FaseTransito = fases.Where(Function(x) x.FaseId = .FaseId).FirstOrDefault,
                                           .CambiosFase = segui.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                           .MarcajesFase = marcajes.Where(Function(x) x.TransitoId = .TransitoId).ToList,
                                           .TrabajoId = .TransitoId, .TrabajoFase = trabajos.Where(Function(x) x.TrabajoId = .TrabajoId).FirstOrDefault
                                       } _
                                )



            ' A new collection is built on every call, so changes a caller makes to it are not
            ' seen by later calls.
            Return res
        End Function

    End Class
End Namespace
