''' <summary>
''' Declares no members; this screen reads input as kEntradas values.
''' </summary>
Public Class Entradas

End Class
