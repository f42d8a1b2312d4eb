' Stand-in for the game's world as its .NET script hook shows it, not the game: a small in-memory
' world of vehicles, peds, trains, effects, sounds and lights on flat ground. Game time runs in
' frames of FrameMs; each frame every vehicle moves along its direction at its speed, and an
' attached vehicle rides with the one it is attached to.
Namespace GTA

    Public NotInheritable Class World
        Public Const FrameMs As Integer = 10

        ''' <summary>Ms of game time since the host started.</summary>
        Public Shared Property Time As Integer
        Public Shared Property Player As Player
        Public Shared ReadOnly Vehicles As New List(Of Vehicle)
        Public Shared ReadOnly Lights As New List(Of Light)
        ''' <summary>Live particle effects by handle.</summary>
        Public Shared ReadOnly Effects As New Dictionary(Of Integer, Effect)
        ''' <summary>Playing sounds: sound id and sound name.</summary>
        Public Shared ReadOnly Sounds As New Dictionary(Of Integer, String)
        Private Shared output As TextWriter = Console.Out
        Private Shared lastId As Integer
        Private Shared ReadOnly random As New Random()

        ''' <summary>A new empty world with the player standing at the origin.</summary>
        Public Shared Sub Reset(writer As TextWriter)
            output = writer
            Time = 0
            lastId = 0
            Vehicles.Clear()
            Lights.Clear()
            Effects.Clear()
            Sounds.Clear()
            Player = New Player()
        End Sub

        Public Shared Sub Print(text As String)
            output.WriteLine(text)
        End Sub

        Friend Shared Function NewId() As Integer
            lastId += 1
            Return lastId
        End Function

        Friend Shared Function RandomAngle() As Double
            Return random.NextDouble() * 2 * Math.PI
        End Function

        ''' <summary>Nothing for a model that is no vehicle.</summary>
        Public Shared Function CreateVehicle(model As Model, position As Vector3) As Vehicle
            If String.IsNullOrEmpty(model.Name) Then Return Nothing
            Dim created As New Vehicle(model, position, 4.5F, False)
            Vehicles.Add(created)
            Return created
        End Function

        ''' <summary>An engine on straight rails through position, heading along +Y, with carriages 1
        ''' and 2 coupled behind it.</summary>
        Public Shared Function CreateMissionTrain(position As Vector3) As Vehicle
            Dim engine As New Vehicle("train", position, 10, True)
            Vehicles.Add(engine)
            For index = 1 To 2
                Dim carriage As New Vehicle("carriage", position, 10, True)
                Vehicles.Add(carriage)
                carriage.AttachTo(engine, New Vector3(0, -10 * index, 0))
                engine.Carriages.Add(carriage)
            Next
            Return engine
        End Function

        ''' <summary>Lets ms of game time pass, at least one frame.</summary>
        Public Shared Sub Advance(ms As Integer)
            For frame = 1 To Math.Max(1, CInt(Math.Ceiling(ms / FrameMs)))
                Time += FrameMs
                For Each moving In Vehicles.Where(Function(v) v.AttachedTo Is Nothing)
                    moving.Position += moving.Direction * (moving.Speed * FrameMs / 1000)
                Next
                For Each riding In Vehicles.Where(Function(v) v.AttachedTo IsNot Nothing)
                    riding.FollowCarrier()
                Next
            Next
        End Sub

        Friend Shared Function StartEffect(name As String, vehicle As Vehicle, scale As Single) As Integer
            Dim handle = NewId()
            Effects(handle) = New Effect(name, vehicle, scale)
            Return handle
        End Function
    End Class

    Public Class Effect
        Public ReadOnly Property Name As String
        Public ReadOnly Property Vehicle As Vehicle
        Public ReadOnly Property Scale As Single

        Public Sub New(name As String, vehicle As Vehicle, scale As Single)
            Me.Name = name
            Me.Vehicle = vehicle
            Me.Scale = scale
        End Sub
    End Class

    Public NotInheritable Class Game
        ''' <summary>Shows text on screen; the host prints it.</summary>
        Public Shared Sub DisplayText(text As String)
            World.Print("text " & text)
        End Sub
    End Class

    Public Class Player
        Public ReadOnly Property Character As New Ped()
    End Class

    Public Structure Model
        Public ReadOnly Property Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public Shared Widening Operator CType(name As String) As Model
            Return New Model(name)
        End Operator

        Public Shared Operator =(a As Model, b As Model) As Boolean
            Return String.Equals(a.Name, b.Name, StringComparison.OrdinalIgnoreCase)
        End Operator

        Public Shared Operator <>(a As Model, b As Model) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return If(Name, "(none)")
        End Function
    End Structure

    Public Structure Vector3
        Public X, Y, Z As Single

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared ReadOnly Property WorldUp As New Vector3(0, 0, 1)

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator *(a As Vector3, factor As Single) As Vector3
            Return New Vector3(a.X * factor, a.Y * factor, a.Z * factor)
        End Operator

        ''' <summary>A point at distance from this one, in a random direction on the ground.</summary>
        Public Function Around(distance As Single) As Vector3
            Dim angle = World.RandomAngle()
            Return New Vector3(CSng(X + distance * Math.Cos(angle)), CSng(Y + distance * Math.Sin(angle)), Z)
        End Function

        Public Function DistanceTo(other As Vector3) As Single
            Return CSng(Math.Sqrt((X - other.X) ^ 2 + (Y - other.Y) ^ 2 + (Z - other.Z) ^ 2))
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0:0.##}, {1:0.##}, {2:0.##})", X, Y, Z)
        End Function
    End Structure

    Public Structure ColorIndex
        Public ReadOnly Property Index As Integer

        Public Sub New(index As Integer)
            Me.Index = index
        End Sub

        Public Overrides Function ToString() As String
            Return Index.ToString()
        End Function
    End Structure

    Public Enum VehicleSeat
        Driver = -1
        RightFront = 0
    End Enum

    Public Enum DoorLock
        None = 0
    End Enum

    ''' <summary>A light's state; the world lists every light so the host can show the lit ones.</summary>
    Public Class Light
        Public Property Color As Color
        Public Property Intensity As Single
        Public Property Range As Single
        Public Property Enabled As Boolean
        Public Property Position As Vector3

        Public Sub New()
            World.Lights.Add(Me)
        End Sub
    End Class

End Namespace
