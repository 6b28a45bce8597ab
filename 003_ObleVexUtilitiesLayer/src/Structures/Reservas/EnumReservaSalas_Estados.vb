Namespace Structures.Reservas
''' <summary>
''' Enumeración con los estados en que se puede encontrar una reserva de sala
''' </summary>
Public Enum EnumReservaSalas_Estados As Byte
    ''' <summary>
    ''' Values are implicit Bytes from 0 in declaration order, so reordering or inserting a member
    ''' changes them.
    ''' </summary>
    Disponible
    NoDisponible
    Solicitada
    Reservada
    Otros
    Efectuada
    Pendiente = Solicitada
    Aceptada = Reservada
    Pasada = Efectuada
End Enum

End Namespace
