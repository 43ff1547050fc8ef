''' <summary>
''' One point of a value history chart: the log time and the value.
''' </summary>
Public Class DataPoint
    Public Sub New(valX As Date, valY As Double)
        Me.ValX = valX
        Me.ValY = valY
    End Sub

    Public ReadOnly Property ValX As Date
    Public ReadOnly Property ValY As Double
End Class
