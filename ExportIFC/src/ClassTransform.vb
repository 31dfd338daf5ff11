''' <summary>
''' Holds a translation point and three rotation angles, with each angle keeping both display text
''' and a numeric value.
''' </summary>
Public Class ClassTransform
    Public Property ptX As Double
    Public Property ptY As Double
    Public Property ptZ As Double

    Public Property AngX As New ValueAngle
    Public Property AngY As New ValueAngle
    Public Property AngZ As New ValueAngle

    Public Class ValueAngle
        Public Property Display As String
        Public Property Value As Double
    End Class

End Class
