' Stand-in for the game API's GTA.Math namespace: only the members the scripts call.
Namespace GTA.Math
    Public Structure Vector3
        Public X As Single, Y As Single, Z As Single
        Public Shared ReadOnly Zero As New Vector3(0, 0, 0)

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Function DistanceTo(other As Vector3) As Single
            Return CSng(System.Math.Sqrt((X - other.X) ^ 2 + (Y - other.Y) ^ 2 + (Z - other.Z) ^ 2))
        End Function

        ''' <summary>
        ''' Prints "(x, y, z)" to two decimals; the game API's Vector3 labels each axis.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.##}, {1:0.##}, {2:0.##})", X, Y, Z)
        End Function
    End Structure
End Namespace
