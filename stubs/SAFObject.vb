' Stand-in for the host's record set object: the rows of a SELECT or of a table, read into memory,
' with the members the module calls.
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.SAFHost

    Public Class SAFField
        Implements ISAFField

        Public Sub New(Name As String, FType As Integer)
            Me.Name = Name
            Me.FType = FType
        End Sub

        Public ReadOnly Property Name As String Implements ISAFField.Name
        Public ReadOnly Property FType As Integer Implements ISAFField.FType
    End Class

    Public Class SAFFields
        Implements ISAFFields

        Private ReadOnly mObject As SAFObject

        Friend Sub New(Owner As SAFObject)
            mObject = Owner
        End Sub

        ' A link name X exists where the row has an IDX column and table X exists.
        Public Function Exists(Name As String) As Boolean Implements ISAFFields.Exists
            Return mObject.ColumnIndex(Name) >= 0 OrElse (mObject.ColumnIndex("ID" & Name) >= 0 AndAlso mObject.Server.TableExists(Name))
        End Function

        ' A name that is no column gives a field with an empty Name.
        Public ReadOnly Property Item(Name As String) As ISAFField Implements ISAFFields.Item
            Get
                Return If(mObject.ColumnIndex(Name) >= 0, mObject.FieldList(mObject.ColumnIndex(Name)), New SAFField("", 0))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of ISAFField) Implements IEnumerable(Of ISAFField).GetEnumerator
            Return mObject.FieldList.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class SAFObject
        Implements ISAFObject

        Friend ReadOnly Server As SAFServer
        Private ReadOnly mTable As String
        Private ReadOnly mSource As String
        Private ReadOnly mFilter As String
        Private mOrder As String
        Private mRows As New List(Of Object())
        Private mChanged As New HashSet(Of Integer)
        Private mPosition As Integer
        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)
        Friend ReadOnly FieldList As New List(Of ISAFField)

        Private Sub New(Server As SAFServer, Source As String, Filter As String, Order As String)
            Me.Server = Server
            mFilter = Filter
            mOrder = Order
            If Source.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                mSource = Source
                mTable = ""
            Else
                mTable = Source
                mSource = "SELECT * FROM " & Source
            End If
            SAFConnect = Server.LastConnect
        End Sub

        ''' <summary>Nothing where the SQL fails, as the real server's InitObject.</summary>
        Friend Shared Function Open(Server As SAFServer, Source As String, Filter As String, Order As String) As SAFObject
            Dim mObject As New SAFObject(Server, Source, Filter, Order)
            Try
                mObject.Read()
            Catch ex As SqliteException
                Return Nothing
            End Try
            Return mObject
        End Function

        ' A SELECT runs as given; a table is read with the filter and the order.
        Private Function SelectText() As String
            Dim sSQL = mSource
            If mTable = "" Then Return sSQL
            If mFilter <> "" Then sSQL &= " WHERE " & mFilter
            If mOrder <> "" Then sSQL &= " ORDER BY " & mOrder
            Return sSQL
        End Function

        Private Sub Read()
            Dim mRows As New List(Of Object())
            Using mCommand = Server.Command(SQLDialect.ToSQLite(SelectText())), mReader = mCommand.ExecuteReader()
                FieldList.Clear()
                For i = 0 To mReader.FieldCount - 1
                    Dim sType = mReader.GetDataTypeName(i).ToUpperInvariant()
                    FieldList.Add(New SAFField(mReader.GetName(i), If(sType.Contains("INT"), 3, If(sType.Contains("REAL"), 5, 202))))
                Next
                While mReader.Read()
                    Dim mRow(mReader.FieldCount - 1) As Object
                    For i = 0 To mReader.FieldCount - 1
                        mRow(i) = SAFServer.FromDb(mReader.GetValue(i))
                    Next
                    mRows.Add(mRow)
                End While
            End Using
            Me.mRows = mRows
            mChanged.Clear()
        End Sub

        Friend Function ColumnIndex(Name As String) As Integer
            Return FieldList.FindIndex(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mPosition >= mRows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                Return mPosition < 0 OrElse mRows.Count = 0
            End Get
        End Property

        Public Sub NextRec() Implements ISAFObject.NextRec
            If mPosition < mRows.Count Then mPosition += 1
        End Sub

        Public Sub PrevRec() Implements ISAFObject.PrevRec
            If mPosition >= 0 Then mPosition -= 1
        End Sub

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mRows.Count
            End Get
        End Property

        ''' <summary>
        ''' A column of the current row, Nothing where there is none; "X.Y" reads column Y of table
        ''' X at the row whose ID is this row's IDX.
        ''' </summary>
        Public Property Field(Name As String) As Object Implements ISAFObject.Field
            Get
                If EOF OrElse BOF Then Return Nothing
                Dim lIndex = ColumnIndex(Name)
                If lIndex < 0 AndAlso Name.Contains("."c) Then
                    Dim sTable = Name.Substring(0, Name.LastIndexOf("."c))
                    Dim sColumn = Name.Substring(Name.LastIndexOf("."c) + 1)
                    If Not Server.TableExists(sTable) OrElse Not Regex.IsMatch(sTable & sColumn, "^\w+$") Then Throw New ArgumentException("No field " & Name)
                    Return Server.Scalar("SELECT " & sColumn & " FROM " & sTable & " WHERE ID = @p0", Field("ID" & sTable))
                End If
                If lIndex < 0 Then Throw New ArgumentException("No field " & Name)
                Return mRows(mPosition)(lIndex)
            End Get
            Set(value As Object)
                Dim lIndex = ColumnIndex(Name)
                If lIndex < 0 OrElse EOF OrElse BOF Then Throw New ArgumentException("No field " & Name)
                mRows(mPosition)(lIndex) = value
                mChanged.Add(lIndex)
            End Set
        End Property

        ''' <summary>Writes the current row's changed columns to its table by ID.</summary>
        Public Sub Update() Implements ISAFObject.Update
            If mChanged.Count = 0 Then Return
            Dim sSet = String.Join(", ", mChanged.Select(Function(i, n) FieldList(i).Name & " = @p" & (n + 1)))
            Dim mValues As New List(Of Object) From {Field("ID")}
            mValues.AddRange(mChanged.Select(Function(i) mRows(mPosition)(i)))
            Server.Run("UPDATE " & TableName & " SET " & sSet & " WHERE ID = @p0", mValues.ToArray())
            mChanged.Clear()
        End Sub

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return New SAFFields(Me)
            End Get
        End Property

        Private ReadOnly Property TableName As String
            Get
                If mTable <> "" Then Return mTable
                Dim mMatch = Regex.Match(mSource, "\bFROM\s+(\w+)", RegexOptions.IgnoreCase)
                Return If(mMatch.Success, mMatch.Groups(1).Value, "")
            End Get
        End Property

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return TableName
            End Get
        End Property

        Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect

        ''' <summary>The table's name under coTypeName, SAFObj_TABLENAME and AttrDispName; any other is set and read back.</summary>
        Public Property Attributes(Attribute As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                If mAttributes.ContainsKey(Attribute) Then Return mAttributes(Attribute)
                Select Case Attribute
                    Case ISAFObjectAttributeEnum.coTypeName, ISAFObjectAttributeEnum.SAFObj_TABLENAME, ISAFObjectAttributeEnum.AttrDispName
                        Return TableName
                End Select
                Return Nothing
            End Get
            Set(value As Object)
                mAttributes(Attribute) = value
            End Set
        End Property

        ''' <summary>GetBalance, ParseFields and LinkedTableName are answered; the real server's other operations are recorded.</summary>
        Public Function Execute(Name As String, Optional Params As ISAFParams = Nothing, Optional Flags As Integer = 0) As Object Implements ISAFObject.Execute
            Select Case Name
                Case "GetBalance"
                    Dim sKey = If(Params.Exists("IDVRCashDesk"), "IDVRCashDesk", "IDGRBankAccount")
                    Params.ParamsValue("Balance") = If(Server.Scalar("SELECT Sum(DebitFlow - CreditFlow) FROM " & TableName & " WHERE " & sKey & " = @p0 AND DocDate <= @p1", Params.ParamsValue(sKey), Params.ParamsValue("Date")), 0)
                    Return True
                Case "ParseFields"
                    Params.ParamsValue("From") = TableName & " A23"
                    Params.ParamsValue("Where") = ""
                    Return Replace(CStr(Params.ParamsValue("SelectQuery")), "<<<23>>>", "")
                Case "LinkedTableName"
                    Dim sParts = CStr(Params.ParamsValue("Field")).Split("."c)
                    Return If(sParts.Length > 1, sParts(sParts.Length - 2), "")
            End Select
            Server.Operations.Add((TableName & "." & Name, Params))
            Return True
        End Function

        ''' <summary>Moves to the first row that satisfies the SQL condition.</summary>
        Public Function Find(Condition As String) As Boolean Implements ISAFObject.Find
            Dim mIDs As New HashSet(Of Object)
            Using mCommand = Server.Command(SQLDialect.ToSQLite("SELECT ID FROM (" & SelectText() & ") WHERE " & Condition)), mReader = mCommand.ExecuteReader()
                While mReader.Read()
                    mIDs.Add(SAFServer.FromDb(mReader.GetValue(0)))
                End While
            End Using
            Dim lIndex = ColumnIndex("ID")
            Dim lRow = mRows.FindIndex(Function(r) mIDs.Contains(r(lIndex)))
            If lRow < 0 Then Return False
            mPosition = lRow
            Return True
        End Function

        Public Property Bookmark As Object Implements ISAFObject.Bookmark
            Get
                Return mPosition
            End Get
            Set(value As Object)
                mPosition = CInt(value)
            End Set
        End Property

        ''' <summary>Setting the order reads the rows again in that order.</summary>
        Public Property Order As String Implements ISAFObject.Order
            Get
                Return mOrder
            End Get
            Set(value As String)
                mOrder = value
                Read()
            End Set
        End Property

        Public Sub Requery(Optional KeepPosition As Boolean = False) Implements ISAFObject.Requery
            Dim oID = If(KeepPosition AndAlso ColumnIndex("ID") >= 0, Field("ID"), Nothing)
            Read()
            mPosition = If(oID Is Nothing, 0, Math.Max(0, mRows.FindIndex(Function(r) Equals(r(ColumnIndex("ID")), oID))))
        End Sub

    End Class

End Namespace
