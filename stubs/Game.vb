' Stand-in for the game's script host: the game's state that QuickSilver sets and reads. A host sets
' the keys held and the ped's state, and reads the model, the forces, the clearings of tasks and
' the time scale back.
Namespace GTA

    Public Enum GameKey
        Aim
        MoveForward
        MoveLeft
        MoveRight
        Jump
    End Enum

    Public NotInheritable Class Game
        Public Shared TimeScale As Single = 1
        Public Shared ReadOnly KeysHeld As New HashSet(Of Keys)
        Public Shared ReadOnly GameKeysHeld As New HashSet(Of GameKey)

        Public Shared Function isKeyPressed(ByVal key As Keys) As Boolean
            Return KeysHeld.Contains(key)
        End Function

        Public Shared Function isGameKeyPressed(ByVal key As GameKey) As Boolean
            Return GameKeysHeld.Contains(key)
        End Function
    End Class

    Public Class Player
        Public Model As Model
        Public ReadOnly Character As New Ped
    End Class

    Public Class Model
        Public ReadOnly Name As String

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class Ped
        Public MaxHealth As Integer
        Public Health As Integer
        Public isDead As Boolean
        Public isRagdoll As Boolean
        Public isInAir As Boolean
        Public PreventRagdoll As Boolean
        Public Direction As Vector3
        Public ReadOnly Forces As New List(Of Vector3)
        Public ReadOnly Task As New PedTasks

        ''' <summary>
        ''' Only adds the force to Forces, so a host can read it back; the game's version pushes the
        ''' ped.
        ''' </summary>
        Public Sub ApplyForce(ByVal force As Vector3)
            Forces.Add(force)
        End Sub
    End Class

    Public Class PedTasks
        Public Cleared As Integer

        ''' <summary>
        ''' Only counts the call and stops no task, unlike the game's version.
        ''' </summary>
        Public Sub ClearAllImmediately()
            Cleared += 1
        End Sub
    End Class

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single
    End Structure

    Public Class AnimationSet
    End Class

End Namespace

Namespace GTA.Native

    ''' <summary>Native calls: each is kept with its name and values, in order.</summary>
    Public NotInheritable Class [Function]
        Public Shared ReadOnly Calls As New List(Of Tuple(Of String, Object()))

        ''' <summary>
        ''' Records the name and argument values instead of running the native, so no call has any
        ''' effect.
        ''' </summary>
        Public Shared Sub [Call](ByVal name As String, ByVal ParamArray arguments As Parameter())
            Calls.Add(Tuple.Create(name, Array.ConvertAll(arguments, Function(p) p.Value)))
        End Sub
    End Class

    Public Class Parameter
        Public ReadOnly Value As Object

        Private Sub New(ByVal value As Object)
            Me.Value = value
        End Sub

        Public Shared Widening Operator CType(ByVal value As Single) As Parameter
            Return New Parameter(value)
        End Operator

        Public Shared Widening Operator CType(ByVal value As Integer) As Parameter
            Return New Parameter(value)
        End Operator

        Public Shared Widening Operator CType(ByVal value As Double) As Parameter
            Return New Parameter(value)
        End Operator

        Public Shared Widening Operator CType(ByVal value As String) As Parameter
            Return New Parameter(value)
        End Operator

        Public Shared Widening Operator CType(ByVal value As Ped) As Parameter
            Return New Parameter(value)
        End Operator
    End Class

End Namespace
