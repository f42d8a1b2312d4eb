' Stand-in for the game's .NET script hook, not the hook itself: the Script base class and what it
' hands to the scripts (keys, console commands, settings), with only the members they call. The
' host in Host.vb raises the events.
Namespace GTA

    Public Class KeyEventArgs
        Inherits EventArgs

        Public ReadOnly Property Key As Keys

        Public Sub New(key As Keys)
            Me.Key = key
        End Sub
    End Class

    ''' <summary>The words typed after a console command's name.</summary>
    Public Class ParameterCollection
        Private ReadOnly words As String()

        Public Sub New(words As String())
            Me.words = words
        End Sub

        ''' <summary>Word index as a number; 0 where it is missing or not a number.</summary>
        Public Function ToInteger(index As Integer) As Integer
            Dim value As Integer
            If index < words.Length AndAlso Integer.TryParse(words(index), value) Then Return value
            Return 0
        End Function
    End Class

    ''' <summary>A script's settings file: [section] lines and name=value lines.</summary>
    Public Class SettingsFile
        Private ReadOnly values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(path As String)
            If Not File.Exists(path) Then Return
            Dim section = ""
            For Each line In File.ReadAllLines(path).Select(Function(l) l.Trim())
                Dim at = line.IndexOf("="c)
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Substring(1, line.Length - 2).Trim()
                ElseIf at > 0 AndAlso Not line.StartsWith(";") Then
                    values(section & "/" & line.Substring(0, at).Trim()) = line.Substring(at + 1).Trim()
                End If
            Next
        End Sub

        ''' <summary>A key stored as an integer; missing or not a number gives the default.</summary>
        Public Function GetValueKey(name As String, section As String, defaultValue As Keys) As Keys
            Dim number As Integer
            If Integer.TryParse(GetValue(name, section), number) Then Return CType(number, Keys)
            Return defaultValue
        End Function

        ''' <summary>A model by name; a missing one gives a model that is no vehicle.</summary>
        Public Function GetValueModel(name As String, section As String) As Model
            Return New Model(GetValue(name, section))
        End Function

        Private Function GetValue(name As String, section As String) As String
            Dim value As String = Nothing
            values.TryGetValue(section & "/" & name, value)
            Return value
        End Function
    End Class

    Public Class Script
        Private ReadOnly boundKeys As New List(Of KeyValuePair(Of Keys, Action))
        Private ReadOnly commands As New Dictionary(Of String, Action(Of ParameterCollection))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Game time at which the host raises the next Tick.</summary>
        Friend NextTick As Integer

        Public Event Tick As EventHandler
        Public Event KeyDown(sender As Object, e As KeyEventArgs)
        Public Event KeyUp(sender As Object, e As KeyEventArgs)

        ''' <summary>Ms of game time between two Ticks.</summary>
        Public Property Interval As Integer
        Public ReadOnly Property Player As Player
        Public ReadOnly Property Settings As SettingsFile

        ''' <summary>Settings and Player are ready here, before the script's own field initializers.</summary>
        Public Sub New()
            Player = World.Player
            Settings = New SettingsFile(Path.Combine("Scripts", [GetType]().Name & ".ini"))
        End Sub

        Public Sub BindKey(key As Keys, handler As Action)
            boundKeys.Add(New KeyValuePair(Of Keys, Action)(key, handler))
        End Sub

        Public Sub BindConsoleCommand(name As String, handler As Action(Of ParameterCollection), help As String)
            commands(name) = handler
        End Sub

        ''' <summary>Lets ms of game time pass for the world; this script does not tick meanwhile.</summary>
        Public Sub Wait(ms As Integer)
            World.Advance(ms)
        End Sub

        Public Shared Function Exists(vehicle As Vehicle) As Boolean
            Return vehicle IsNot Nothing AndAlso Not vehicle.Deleted
        End Function

        Public Shared Function Exists(ped As Ped) As Boolean
            Return ped IsNot Nothing
        End Function

        ''' <summary>KeyDown, then the handlers bound to the key.</summary>
        Friend Sub PressKey(key As Keys)
            RaiseEvent KeyDown(Me, New KeyEventArgs(key))
            For Each bound In boundKeys.Where(Function(b) b.Key = key).ToList()
                bound.Value.Invoke()
            Next
        End Sub

        Friend Sub ReleaseKey(key As Keys)
            RaiseEvent KeyUp(Me, New KeyEventArgs(key))
        End Sub

        ''' <summary>Runs the command named by words(0), if this script has it.</summary>
        Friend Function RunCommand(words As String()) As Boolean
            Dim handler As Action(Of ParameterCollection) = Nothing
            If Not commands.TryGetValue(words(0), handler) Then Return False
            handler(New ParameterCollection(words.Skip(1).ToArray()))
            Return True
        End Function

        Friend Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
            NextTick = World.Time + Interval
        End Sub
    End Class

End Namespace
