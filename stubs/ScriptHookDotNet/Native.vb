' Stand-in for the script hook's native call layer (GTA.Native): Function.Call logs every call with its
' arguments and answers from the stand-in's in-memory world the natives whose results the parts read.
Namespace GTA.Native

    Public Class Parameter
        Protected val As Object
        Public Sub New(v As Object)
            val = v
        End Sub
        Public Overridable Property Value As Object
            Get
                Return val
            End Get
            Set(v As Object)
                val = v
            End Set
        End Property
        Public Overrides Function ToString() As String
            Return If(val Is Nothing, "Nothing", val.ToString())
        End Function
        Public Shared Widening Operator CType(v As Integer) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(v As Single) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(v As Double) As Parameter
            Return New Parameter(CSng(v))
        End Operator
        Public Shared Widening Operator CType(v As Boolean) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(v As String) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(v As Base.HandleObject) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(v As Player) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(v As Model) As Parameter
            Return New Parameter(v.Hash)
        End Operator
    End Class

    ''' <summary>An out-argument of a native call; Value holds what the native wrote.</summary>
    Public Class Pointer
        Inherits Parameter
        Public ReadOnly Type As System.Type
        Public Sub New(t As System.Type)
            MyBase.New(Nothing)
            Type = t
            If t.IsValueType Then val = System.Activator.CreateInstance(t)
        End Sub
        Public Sub SetValue(v As Object)
            val = v
        End Sub
        Public Shared Narrowing Operator CType(p As Pointer) As Blip
            Return TryCast(p.Value, Blip)
        End Operator
        Public Shared Narrowing Operator CType(p As Pointer) As Camera
            Return TryCast(p.Value, Camera)
        End Operator
    End Class

    Public Class NativeCall
        Public Name As String
        Public Args As Object()
        Public Overrides Function ToString() As String
            Return Name & "(" & String.Join(", ", System.Array.ConvertAll(Args, Function(a) If(a Is Nothing, "Nothing", a.ToString()))) & ")"
        End Function
    End Class

    Public NotInheritable Class [Function]
        ''' <summary>Every native called, in order, with its arguments.</summary>
        Public Shared ReadOnly Log As New List(Of NativeCall)

        Public Shared Sub [Call](name As String, ParamArray args As Parameter())
            Answer(name, args)
        End Sub

        Public Shared Function [Call](Of T)(name As String, ParamArray args As Parameter()) As T
            Dim r = Answer(name, args)
            ' A native that this stub does not answer gives T's default (0, False or Nothing),
            ' where the real hook returns what the game's native gave back.
            If r Is Nothing Then Return Nothing
            If TypeOf r Is T Then Return DirectCast(r, T)
            Return CType(System.Convert.ChangeType(r, GetType(T)), T)
        End Function

        Private Shared Function Answer(name As String, args As Parameter()) As Object
            If args Is Nothing Then args = New Parameter() {}
            Dim values = System.Array.ConvertAll(args, Function(p) If(p Is Nothing, Nothing, p.Value))
            ' Each logged argument is its Value taken before the native runs, so a Pointer in the
            ' log shows its starting value, not what the native wrote into it.
            Log.Add(New NativeCall With {.Name = name, .Args = values})
            Return StandIn.AnswerNative(name, args)
        End Function
    End Class

End Namespace
