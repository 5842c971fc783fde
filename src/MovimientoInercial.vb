''' <summary>
''' Moves a value toward a settable target with inertia. Each Paso call changes the acceleration by
''' plus or minus delta_t, depending on where the predicted position lands, and then integrates
''' velocity and position once.
''' </summary>
Public Class MovimientoInercial
    Private delta_t As Double
    Private x As Double
    Private x_final As Double
    Private v As Double = 0
    Private a As Double = 0

    Public Sub New(ByVal x_inicial As Double, ByVal delta_t As Double)
        Me.x = x_inicial
        Me.x_final = Me.x
        Me.delta_t = delta_t
    End Sub

    Public Sub Paso()
        ' t is the number of steps needed to cancel the current speed, and x_predicho is where the
        ' value would end up; for example, v=0.3 with delta_t=0.1 gives t=3.
        Dim t As Double = 1 / Me.delta_t * Math.Abs(Me.v)
        Dim x_predicho As Double = Me.x + Me.v * t + 0.5 * Me.a * t ^ 2
        If x_predicho > x_final + delta_t Then
            a = a - delta_t
        ElseIf x_predicho < x_final - delta_t Then
            a = a + delta_t
        Else
            a = 0
        End If

        v = v + a
        x = x + v
    End Sub

    Public ReadOnly Property Posicion() As Double
        Get
            Return Me.x
        End Get
    End Property

    Public Property PosicionFinal() As Double
        Get
            Return Me.x_final
        End Get
        Set(ByVal value As Double)
            Me.x_final = value
        End Set
    End Property
End Class
