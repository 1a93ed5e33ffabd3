' Helpers for reading and writing nested ISAFParams trees, plus small conversions used across the
' service module. ParamsValue, ParamsObject and ParamsCount all walk a path the same way: each key
' picks a child of the current node, and a node's own value sits under the empty-string key. The
' isDocument, isReport and isRegister checks pass an object type name through ParamsValue into the
' connection's table infos to read a per-type flag. The other functions turn strings into raw
' UTF-16 bytes and back, and loosely parse numbers and Booleans, giving False or 0 instead of
' raising.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Module SAFServFunctions

    ''' <summary>
    ''' Members run from 1 to 10 between the str_First (0) and str_Last (11) bounds, so a loop from
    ''' str_First + 1 to str_Last - 1 visits each entry.
    ''' </summary>
    Friend Enum safStrings
        str_First = 0
        str_askCertifyDocs = str_First + 1
        str_askCertifyBookings = str_First + 2
        str_askExistsReserved = str_First + 3
        str_systemAccounting = str_First + 4
        str_systemStore = str_First + 5
        str_systemBank = str_First + 6
        str_systemCA = str_First + 7
        str_systemPurchase = str_First + 8
        str_systemSales = str_First + 9
        str_systemWages = str_First + 10
        str_Last = str_First + 11
    End Enum

    'public ParameterArray keys para suportar várias Keys/ um único parâmetro
    Public Property ParamsValue(ByVal param As ISAFParams, ByVal ParamArray keys() As String) As Object
        Get
            Dim aux As ISAFParams
            aux = param
            Dim auxParam As ISAFParams = Nothing
            Dim I As Integer
            ' Walks one key per level, and an empty keys list reads param's own value. A missing
            ' node gives "". An item that is not a node ends the walk at once and is returned even
            ' when keys remain, so keys ("a", "b") on a plain value under "a" give that value.
            For I = 0 To keys.Length - 1
                If aux Is Nothing Then
                    Return ""
                End If

                auxParam = TryCast(aux.Item(keys(I)), ISAFParams)

                If auxParam Is Nothing Then
                    Return aux.Item(keys(I))
                Else
                    aux = auxParam
                End If
            Next

            If aux.Item("") Is Nothing AndAlso aux.Count > 0 Then
                Return Nothing
            Else
                Return aux.Item("")
            End If

        End Get
        Set(ByVal Value As Object)
            Dim aux As ISAFParams
            aux = param
            Dim I As Integer

            ' Descends through the default indexer for each key, then stores the value under the
            ' last node's empty key, the slot the getter reads.
            For I = 0 To keys.Length - 1
                ' An intermediate node keeps no own value, so the getter gives Nothing for it.
                aux = aux(keys(I))
            Next

            aux.Item("") = Value

        End Set
    End Property

    Public ReadOnly Property ParamsObject(ByVal param As ISAFParams, ByVal ParamArray keys() As String) As ISAFParams
        Get
            Dim aux As ISAFParams
            aux = param
            Dim auxParam As ISAFParams = Nothing
            Dim I As Integer
            ' Unlike ParamsValue, a step that is missing or holds a plain value gives Nothing, so
            ' callers get either a node or Nothing.
            For I = 0 To keys.Length - 1
                If IsNothing(aux) Then
                    Return Nothing
                End If

                auxParam = TryCast(aux.Item(keys(I)), ISAFParams)

                If IsNothing(auxParam) Then
                    Return Nothing
                Else
                    aux = auxParam
                End If
            Next

            Return aux
        End Get
    End Property

    Public Function ParamsCount(ByVal param As ISAFParams, ByVal ParamArray keys() As String) As Integer
        Dim aux As ISAFParams
        aux = param
        Dim I As Integer
        ' Item types are not checked between steps, and if the path breaks before its last key the
        ' count is 0.
        For I = 0 To keys.Length - 1
            If IsNothing(aux) Then
                Return 0
            End If

            aux = aux.Item(keys(I))
        Next

        Return aux.Count
    End Function

    Public Function GetBytes(ByVal str As String) As Byte()
        ' Copies the string's UTF-16 code units as they are, two bytes each, with no encoding
        ' step, so "AB" gives 4 bytes.
        Dim b(str.Length * 2 - 1) As Byte
        Buffer.BlockCopy(str.ToCharArray(), 0, b, 0, b.Length)
        Return b
    End Function

    Public Function GetString(ByVal bytes As Byte()) As String
        ' Reverses GetBytes: each pair of bytes becomes one char, so the 4 bytes built from "AB"
        ' give "AB" back.
        Dim chars(bytes.Length \ 2 - 1) As Char
        System.Buffer.BlockCopy(bytes, 0, chars, 0, bytes.Length)
        Return New String(chars)
    End Function

    Public Function isDocument(ByVal SAFConn As ISAFConnect, Optional ByVal ISAFOB As ISAFObject = Nothing, Optional ByVal SAFType As String = "") As Boolean
        ' An error, such as a missing parent or a flag that won't convert to Boolean, skips the
        ' failing statement, and the function returns False.
        On Error Resume Next

        Dim obTyp As String = ""

1:
        ' An object's SAFType takes precedence over the SAFType argument.
        If Not ISAFOB Is Nothing Then
2:
            obTyp = ISAFOB.SAFType
3:
        Else
4:
            obTyp = SAFType
5:
        End If

6:
        If obTyp = "" Then
7:
            Return False
8:
        End If

9:
        ' Reads TableInfos(type)("isDocument"), and with Option Strict Off the result is converted
        ' to Boolean on return. An unknown type gives "", which fails that conversion.
        Return ParamsValue(SAFConn.Parent.TableInfos, obTyp, "isDocument")
    End Function

    Public Function isReport(ByVal SAFConn As ISAFConnect, Optional ByVal ISAFOB As ISAFObject = Nothing, Optional ByVal SAFType As String = "") As Boolean
        ' Same steps as isDocument, reading the isReport flag instead.
        On Error Resume Next

        Dim obTyp As String = ""

1:
        If Not ISAFOB Is Nothing Then
2:
            obTyp = ISAFOB.SAFType
3:
        Else
4:
            obTyp = SAFType
5:
        End If

6:
        If obTyp = "" Then
7:
            Return False
8:
        End If

9:
        Return ParamsValue(SAFConn.Parent.TableInfos, obTyp, "isReport")
    End Function

    Public Function isRegister(ByVal SAFConn As ISAFConnect, Optional ByVal ISAFOB As ISAFObject = Nothing, Optional ByVal SAFType As String = "") As Boolean
        ' Same steps as isDocument, reading the isRegister flag instead.
        On Error Resume Next

        Dim obTyp As String = ""

1:
        If Not ISAFOB Is Nothing Then
2:
            obTyp = ISAFOB.SAFType
3:
        Else
4:
            obTyp = SAFType
5:
        End If

6:
        If obTyp = "" Then
7:
            Return False
8:
        End If

9:
        Return ParamsValue(SAFConn.Parent.TableInfos, obTyp, "isRegister")
    End Function

    Public Function SAFNumeric(ByVal StrVal As Object) As Boolean
        ' Converting first turns Nothing into "", which is not numeric. The text is tried as it
        ' is, then with dots and then with commas replaced by what Vb6Format(0, ".") returns, and
        ' passes if any form is numeric.
        StrVal = CStr(StrVal)
        If IsNumeric(StrVal) Then
            SAFNumeric = True
        ElseIf IsNumeric(Replace(CStr(StrVal), ".", Vb6Format(0, ".")))
            SAFNumeric = True
        ElseIf IsNumeric(Replace(CStr(StrVal), ",", Vb6Format(0, ".")))
            SAFNumeric = True
        Else
            SAFNumeric = False
        End If
    End Function

    ''' <summary>
    ''' Non-empty values go through the implicit Boolean conversion, so "True" and nonzero numbers
    ''' give True, while "False" and 0 give False.
    ''' </summary>
    Public Function SAFCBool(ByVal objVal As Object) As Boolean

        Try

            ' CStr lets Booleans and numbers pass the empty test; values that fail the Boolean
            ' conversion end in the Catch and give False.
            If objVal Is Nothing OrElse CStr(objVal) = "" Then
                SAFCBool = False
            Else
                SAFCBool = objVal
            End If

        Catch ex As Exception
            SAFCBool = False
        End Try

    End Function

    Public Function SAFDbl(ByVal StrVal As String) As Double
        ' Tries the same three forms as SAFNumeric and converts through Decimal before Double.
        ' Text that fits none of them, such as "abc", gives 0.
        If IsNumeric(StrVal) Then
            SAFDbl = CDbl(CDec(StrVal))
        ElseIf IsNumeric(Replace(StrVal, ".", Vb6Format(0, ".")))
            SAFDbl = CDbl(CDec(Replace(StrVal, ".", Vb6Format(0, "."))))
        ElseIf IsNumeric(Replace(StrVal, ",", Vb6Format(0, ".")))
            SAFDbl = CDbl(CDec(Replace(StrVal, ",", Vb6Format(0, "."))))
        Else
            SAFDbl = 0
        End If
    End Function

End Module
