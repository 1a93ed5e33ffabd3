' Stand-in for the host application server's type library SAFParamsTypeLib, which no registry
' serves: the parameter tree interface as the module calls it.
Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Interface ISAFParams
        Default Property Item(Key As String) As Object
        Property ParamsValue(ParamArray Keys() As Object) As Object
        ReadOnly Property ParamsObject(Key As String) As ISAFParams
        Function Exists(Key As String) As Boolean
        ReadOnly Property Count As Integer
    End Interface

End Namespace
