''' <summary>
''' Declares no members; this screen reads input as kEntradas values.
''' </summary>
Public Class Entradas

End Class

''' <summary>
''' The keys that every screen takes in Entrada. The Spanish names are aliases of the k-names.
''' </summary>
Public Enum kEntradas
    kUp
    kDown
    kLeft
    kRight
    kOk
    kPlay
    kBack
    kCancel
    kReverse
    kForward
    Arriba = kUp
    Abajo = kDown
    Izquierda = kLeft
    Derecha = kRight
    Seleccionar = kOk
    Obtener = kOk
    Play = kPlay
    Volver = kBack
    Cancelar = kCancel
    Escape = kCancel
End Enum
