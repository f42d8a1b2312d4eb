<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The host started on the built mod as the start command starts it, with the lines a user types
''' going through its own command handling. The world is the host's, one at a time.
''' </summary>
Public Class Session
    Private ReadOnly output As New StringWriter()
    Private ReadOnly host As Host

    Public Sub New()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        host = New Host(GetType(SpawnDeloreans).Assembly, output)
    End Sub

    ''' <summary>Types the lines and returns what they printed; none of them may fail.</summary>
    Public Function Type(ParamArray lines As String()) As String
        Dim start = output.GetStringBuilder().Length
        For Each line In lines
            host.Run(line)
        Next
        Dim printed = output.ToString().Substring(start)
        Assert.DoesNotContain("error:", printed)
        Return printed
    End Function

    Public ReadOnly Property Car As Vehicle
        Get
            Return World.Player.Character.CurrentVehicle
        End Get
    End Property
End Class
