' Stand-in for the host's parameter tree: a node has its own value (key "") and children by key,
' case-insensitive.
Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Class SAFParams
        Implements ISAFParams

        Private mValue As Object
        Private ReadOnly mChildren As New Dictionary(Of String, SAFParams)(StringComparer.OrdinalIgnoreCase)

        ' The module's ParamsValue setter walks with aux = aux(key), so a missing child is created.
        Private Function Child(Key As Object) As SAFParams
            Dim sKey = CStr(Key)
            If Not mChildren.ContainsKey(sKey) Then mChildren(sKey) = New SAFParams
            Return mChildren(sKey)
        End Function

        Private ReadOnly Property HoldsData As Boolean
            Get
                Return mValue IsNot Nothing OrElse Count > 0
            End Get
        End Property

        Default Public Property Item(Key As String) As Object Implements ISAFParams.Item
            Get
                If Key = "" Then Return mValue
                Return Child(Key)
            End Get
            Set(value As Object)
                If Key = "" Then
                    mValue = value
                ElseIf TypeOf value Is SAFParams Then
                    mChildren(Key) = DirectCast(value, SAFParams)
                Else
                    Child(Key).mValue = value
                End If
            End Set
        End Property

        Public Property ParamsValue(ParamArray Keys() As Object) As Object Implements ISAFParams.ParamsValue
            Get
                Dim mNode = Me
                For Each oKey In Keys
                    If Not mNode.mChildren.TryGetValue(CStr(oKey), mNode) Then Return Nothing
                Next
                Return mNode.mValue
            End Get
            Set(value As Object)
                Dim mNode = Me
                For Each oKey In Keys
                    mNode = mNode.Child(oKey)
                Next
                mNode.mValue = value
            End Set
        End Property

        Public ReadOnly Property ParamsObject(Key As String) As ISAFParams Implements ISAFParams.ParamsObject
            Get
                Dim mNode As SAFParams = Nothing
                Return If(mChildren.TryGetValue(Key, mNode), mNode, Nothing)
            End Get
        End Property

        Public Function Exists(Key As String) As Boolean Implements ISAFParams.Exists
            Dim mNode As SAFParams = Nothing
            Return mChildren.TryGetValue(Key, mNode) AndAlso mNode.HoldsData
        End Function

        ' Children created only by reading them hold nothing and are not counted.
        Public ReadOnly Property Count As Integer Implements ISAFParams.Count
            Get
                Return Enumerable.Count(mChildren.Values, Function(n) n.HoldsData)
            End Get
        End Property

    End Class

End Namespace
