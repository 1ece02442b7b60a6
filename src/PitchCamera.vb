Imports Microsoft.DirectX

''' <summary>
''' The Game View's camera. The world is Z-up: Look takes a direction relative to Position, and
''' Move steps along it, across it or along Z by the amount times Speed.
''' </summary>
Public Class PitchCamera

    Public Enum MoveDirection
        Forward
        Backward
        Left
        Right
        Up
        Down
    End Enum

    Public Position As New Vector3(0, 0, 0)
    Public Speed As Single = 1
    Private Direction As New Vector3(1, 0, 0)
    ' Shift steps through these speeds and back to the first.
    Private Shared ReadOnly Speeds() As Single = {1, 2, 4, 8}

    Public ReadOnly Property World() As Matrix
        Get
            Return Matrix.Identity
        End Get
    End Property

    Public ReadOnly Property View() As Matrix
        Get
            Return Matrix.LookAtLH(Position, Position + Direction, New Vector3(0, 0, 1))
        End Get
    End Property

    Public ReadOnly Property Projection() As Matrix
        Get
            Return Matrix.PerspectiveFovLH(CSng(Math.PI / 4), 456 / 327, 0.1F, 1000.0F)
        End Get
    End Property

    Public Sub Look(ByVal Target As Vector3)
        Direction = Target
    End Sub

    Public Sub Move(ByVal Towards As MoveDirection, ByVal Amount As Single)
        Dim Ahead As Vector3 = Vector3.Normalize(Direction)
        ' Z-up and left-handed: Up × Ahead points to the right.
        Dim Across As Vector3 = Vector3.Normalize(Vector3.Cross(New Vector3(0, 0, 1), Ahead))
        Dim Stepped As Single = Amount * Speed
        Select Case Towards
            Case MoveDirection.Forward
                Position = Position + Ahead * Stepped
            Case MoveDirection.Backward
                Position = Position - Ahead * Stepped
            Case MoveDirection.Right
                Position = Position + Across * Stepped
            Case MoveDirection.Left
                Position = Position - Across * Stepped
            Case MoveDirection.Up
                Position.Z += Stepped
            Case MoveDirection.Down
                Position.Z -= Stepped
        End Select
    End Sub

    Public Sub CycleSpeed()
        Speed = Speeds((Array.IndexOf(Speeds, Speed) + 1) Mod Speeds.Length)
    End Sub

End Class
