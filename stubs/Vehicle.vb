' Stand-in for the game's vehicles and peds as its .NET script hook shows them, not the game: plain
' state that the scripts and the natives set and read back. Rotation.Z is the heading in degrees,
' 0 along +Y; a body is a sphere of the vehicle's length, enough to tell when two of them touch.
Namespace GTA

    Public Class Vehicle
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Model As Model
        Public ReadOnly Property Length As Single
        Public ReadOnly Property IsTrain As Boolean
        Public Property Deleted As Boolean
        Public Property Position As Vector3
        Public Property Rotation As Vector3
        Public Property Speed As Single
        Public Property Color As ColorIndex
        Public Property Dirtyness As Single
        Public Property Health As Integer = 1000
        Public Property PetrolTankHealth As Single = 1000
        Public Property EngineRunning As Boolean
        Public Property DoorLock As DoorLock
        Public Property Visible As Boolean = True
        Public Property Collision As Boolean = True
        Public ReadOnly ExtrasOff As New SortedSet(Of Integer)
        ''' <summary>Open doors and how far each is open.</summary>
        Public ReadOnly Doors As New SortedDictionary(Of Integer, Single)
        Public ReadOnly Seats As New Dictionary(Of VehicleSeat, Ped)
        ''' <summary>A train engine's carriages 1, 2, ….</summary>
        Public ReadOnly Carriages As New List(Of Vehicle)
        Public Property AttachedTo As Vehicle
        Private attachOffset As Vector3

        Friend Sub New(model As Model, position As Vector3, length As Single, isTrain As Boolean)
            Id = World.NewId()
            Me.Model = model
            Me.Position = position
            Me.Length = length
            Me.IsTrain = isTrain
        End Sub

        Public ReadOnly Property Direction As Vector3
            Get
                Dim heading = Rotation.Z * Math.PI / 180
                Return New Vector3(CSng(-Math.Sin(heading)), CSng(Math.Cos(heading)), 0)
            End Get
        End Property

        Public Function GetPedOnSeat(seat As VehicleSeat) As Ped
            Dim ped As Ped = Nothing
            Seats.TryGetValue(seat, ped)
            Return ped
        End Function

        ''' <summary>A point given in the vehicle's own space: X to the right, Y ahead, Z up.</summary>
        Public Function GetOffsetPosition(offset As Vector3) As Vector3
            Dim ahead = Direction
            Dim right As New Vector3(ahead.Y, -ahead.X, 0)
            Return Position + right * offset.X + ahead * offset.Y + Vector3.WorldUp * offset.Z
        End Function

        ''' <summary>The part of the force along the vehicle's direction adds to its speed.</summary>
        Public Sub ApplyForce(force As Vector3)
            Dim ahead = Direction
            Speed += force.X * ahead.X + force.Y * ahead.Y + force.Z * ahead.Z
        End Sub

        ''' <summary>Upright on the ground, which lies at height 0.</summary>
        Public Sub PlaceOnGroundProperly()
            If AttachedTo IsNot Nothing Then Return
            Position = New Vector3(Position.X, Position.Y, 0)
            Rotation = New Vector3(0, 0, Rotation.Z)
        End Sub

        ''' <summary>The game may clean the vehicle up later; it stays here.</summary>
        Public Sub NoLongerNeeded()
        End Sub

        ''' <summary>Removes the vehicle: its occupants are left standing, what rides on it goes on
        ''' with the speed it has, and its effects end.</summary>
        Public Sub Delete()
            If Deleted Then Return
            Deleted = True
            World.Vehicles.Remove(Me)
            For Each ped In Seats.Values.ToList()
                ped.LeaveVehicle()
            Next
            For Each rider In World.Vehicles.Where(Function(v) v.AttachedTo Is Me)
                rider.AttachedTo = Nothing
            Next
            For Each handle In World.Effects.Where(Function(e) e.Value.Vehicle Is Me).Select(Function(e) e.Key).ToList()
                World.Effects.Remove(handle)
            Next
        End Sub

        Public Sub Repair()
            Health = 1000
        End Sub

        ''' <summary>True when the two bodies overlap.</summary>
        Public Function isTouching(other As Vehicle) As Boolean
            Return other IsNot Nothing AndAlso Not other.Deleted AndAlso
                Position.DistanceTo(other.Position) < (Length + other.Length) / 2
        End Function

        ''' <summary>Rides with carrier at offset, in the carrier's own space.</summary>
        Friend Sub AttachTo(carrier As Vehicle, offset As Vector3)
            AttachedTo = carrier
            attachOffset = offset
            FollowCarrier()
        End Sub

        Friend Sub FollowCarrier()
            Position = AttachedTo.GetOffsetPosition(attachOffset)
            Rotation = AttachedTo.Rotation
            Speed = AttachedTo.Speed
        End Sub

        Public Overrides Function ToString() As String
            Return Model.ToString() & "#" & Id
        End Function
    End Class

    Public Class Ped
        Public ReadOnly Property Id As Integer = World.NewId()
        Public ReadOnly Property Task As New PedTasks(Me)
        Public Property CurrentVehicle As Vehicle
        Public Property WillFlyThroughWindscreen As Boolean = True
        Public Property Visible As Boolean = True
        ''' <summary>Proofs to bullets, fire, explosions, falls and melee, in MakeProofTo's order.</summary>
        Public ReadOnly Proofs(4) As Boolean
        Private standing As Vector3

        Public ReadOnly Property Position As Vector3
            Get
                Return If(CurrentVehicle Is Nothing, standing, CurrentVehicle.Position)
            End Get
        End Property

        Public Function IsInVehicle() As Boolean
            Return CurrentVehicle IsNot Nothing
        End Function

        ''' <summary>Into the seat at once; a ped already there is put out. A driver starts the engine.</summary>
        Public Sub WarpIntoVehicle(vehicle As Vehicle, seat As VehicleSeat)
            If vehicle Is Nothing OrElse vehicle.Deleted Then Return
            LeaveVehicle()
            Dim sitting = vehicle.GetPedOnSeat(seat)
            If sitting IsNot Nothing Then sitting.LeaveVehicle()
            vehicle.Seats(seat) = Me
            CurrentVehicle = vehicle
            If seat = VehicleSeat.Driver Then vehicle.EngineRunning = True
        End Sub

        Friend Sub LeaveVehicle()
            If CurrentVehicle Is Nothing Then Return
            standing = CurrentVehicle.Position
            For Each seat In CurrentVehicle.Seats.Where(Function(s) s.Value Is Me).Select(Function(s) s.Key).ToList()
                CurrentVehicle.Seats.Remove(seat)
            Next
            CurrentVehicle = Nothing
        End Sub

        Public Sub MakeProofTo(bullets As Boolean, fire As Boolean, explosions As Boolean, falls As Boolean, melee As Boolean)
            Proofs(0) = bullets
            Proofs(1) = fire
            Proofs(2) = explosions
            Proofs(3) = falls
            Proofs(4) = melee
        End Sub

        Public Overrides Function ToString() As String
            Return "ped#" & Id
        End Function
    End Class

    Public Class PedTasks
        Private ReadOnly ped As Ped

        Public Sub New(ped As Ped)
            Me.ped = ped
        End Sub

        Public Sub WarpIntoVehicle(vehicle As Vehicle, seat As VehicleSeat)
            ped.WarpIntoVehicle(vehicle, seat)
        End Sub
    End Class

End Namespace
