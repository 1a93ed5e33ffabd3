' Stand-in for the host application server, which can't be had: a plain server over one SQLite
' database that implements the host's interfaces as far as the module calls them. It is no
' rebuild of the host; operations only the real server performs are recorded, not carried out.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.SAFHost

    Public Class SAFServer
        Implements ISAFServer

        Public ReadOnly Property Connection As SqliteConnection
        ' What was asked through Execute of the real server's own operations, as "Target.Name".
        Public ReadOnly Property Operations As New List(Of (Name As String, Params As ISAFParams))
        Public Property BalanceMode As String = ""
        ' Audit flags by "Category|ObjName", for ISAFConnect.GetAudit.
        Public ReadOnly Property Audit As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mAttributes As New Dictionary(Of SAFServerAttributeEnum, Object)
        Private ReadOnly mTableInfos As New SAFParams

        ''' <summary>Opens the database (a file, or memory by default) and creates the schema.</summary>
        Public Sub New(Optional DataSource As String = ":memory:")
            Connection = New SqliteConnection("Data Source=" & DataSource)
            Connection.Open()
            ' Year(date) as SQL Server has it, over SQLDate's text.
            Connection.CreateFunction("Year", Function(d As String) If(d Is Nothing, CType(Nothing, Integer?), CInt(d.Substring(0, 4))))
            Using mReader As New IO.StreamReader(GetType(SAFServer).Assembly.GetManifestResourceStream("schema.sql"))
                If CLng(Scalar("SELECT count(*) FROM sqlite_master WHERE name = 'GDocument'")) = 0 Then Run(mReader.ReadToEnd())
            End Using
        End Sub

        ' Objects of this server belong to the connection made last.
        Friend Property LastConnect As SAFConnect

        Public Function Connect(UserID As Integer) As SAFConnect
            LastConnect = New SAFConnect(Me, UserID)
            Return LastConnect
        End Function

        Friend Function Command(SQL As String, ParamArray Values() As Object) As SqliteCommand
            Dim mCommand = Connection.CreateCommand()
            mCommand.CommandText = SQL
            For i = 0 To Values.Length - 1
                mCommand.Parameters.AddWithValue("@p" & i, ToDb(Values(i)))
            Next
            Return mCommand
        End Function

        ''' <summary>Runs statements of the creator's or the module's; the module's T-SQL is rewritten first.</summary>
        Public Sub Run(SQL As String, ParamArray Values() As Object)
            Using mCommand = Command(SQLDialect.ToSQLite(SQL), Values)
                mCommand.ExecuteNonQuery()
            End Using
        End Sub

        Public Function Scalar(SQL As String, ParamArray Values() As Object) As Object
            Using mCommand = Command(SQLDialect.ToSQLite(SQL), Values)
                Return FromDb(mCommand.ExecuteScalar())
            End Using
        End Function

        Friend Shared Function ToDb(Value As Object) As Object
            If Value Is Nothing Then Return DBNull.Value
            If TypeOf Value Is Date Then Return CDate(Value).ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
            If TypeOf Value Is Boolean Then Return If(CBool(Value), 1, 0)
            Return Value
        End Function

        ' SQL NULL gives Nothing, text in SQLDate's form a Date.
        Friend Shared Function FromDb(Value As Object) As Object
            If Value Is Nothing OrElse TypeOf Value Is DBNull Then Return Nothing
            If TypeOf Value Is String AndAlso Regex.IsMatch(CStr(Value), "^\d{4}-\d\d-\d\dT\d\d:\d\d:\d\d$") Then
                Return Date.ParseExact(CStr(Value), "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
            End If
            If TypeOf Value Is Long AndAlso CLng(Value) >= Integer.MinValue AndAlso CLng(Value) <= Integer.MaxValue Then Return CInt(Value)
            Return Value
        End Function

        Friend Function TableExists(Name As String) As Boolean
            Return CLng(Scalar("SELECT count(*) FROM sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", Name)) > 0
        End Function

        Public Function InitObject(Source As String, Optional Fields As String = "", Optional Filter As String = "", Optional Order As String = "", Optional RecordSetType As SAFRecordSetType = SAFRecordSetType.safStatic) As ISAFObject Implements ISAFServer.InitObject
            Return SAFObject.Open(Me, Source, Filter, Order)
        End Function

        Public Function NewObject(TableName As String) As ISAFObject Implements ISAFServer.NewObject
            Return SAFObject.Open(Me, TableName, "0=1", "")
        End Function

        Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
            Return New SAFParams
        End Function

        Public Function Translate(Key As String, Optional FromLanguage As SAFLanguageEnum = SAFLanguageEnum.SAFLANG_ENGLISH, Optional ToLanguage As SAFLanguageEnum = SAFLanguageEnum.SAFLANG_ENGLISH) As String Implements ISAFServer.Translate
            Return Key
        End Function

        ''' <summary>A node for each table of the database; the creator sets their flags.</summary>
        Public ReadOnly Property TableInfos As ISAFParams Implements ISAFServer.TableInfos
            Get
                Using mCommand = Command("SELECT name FROM sqlite_master WHERE type = 'table'"), mReader = mCommand.ExecuteReader()
                    While mReader.Read()
                        If Not mTableInfos.Exists(mReader.GetString(0)) Then mTableInfos.ParamsValue(mReader.GetString(0), "Name") = mReader.GetString(0)
                    End While
                End Using
                Return mTableInfos
            End Get
        End Property

        Public Property Attributes(Attribute As SAFServerAttributeEnum) As Object Implements ISAFServer.Attributes
            Get
                Return If(mAttributes.ContainsKey(Attribute), mAttributes(Attribute), Nothing)
            End Get
            Set(value As Object)
                mAttributes(Attribute) = value
            End Set
        End Property

    End Class

    Public Class SAFConnect
        Implements ISAFConnect

        Private ReadOnly mServer As SAFServer
        Private ReadOnly mAttributes As New Dictionary(Of ISAFConnectAttributeEnum, Object)

        Public Sub New(Server As SAFServer, UserID As Integer)
            mServer = Server
            Me.UserID = UserID
        End Sub

        Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
            Get
                Return mServer
            End Get
        End Property

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID

        ' The module's SQL is written for SQL Server.
        Public ReadOnly Property DBType As DBTypeEnum Implements ISAFConnect.DBType
            Get
                Return DBTypeEnum.DBTYPEMSSQL
            End Get
        End Property

        Public Sub ExecuteSQL(SQL As String, Optional Options As SQLExecuteEnum = SQLExecuteEnum.safExecuteNormal) Implements ISAFConnect.ExecuteSQL
            mServer.Run(SQL)
        End Sub

        Public Function GetOption(IDUser As Integer, Category As String, Name As String, DefValue As Object, Optional Reload As Boolean = False) As Object Implements ISAFConnect.GetOption
            Dim oValue = mServer.Scalar("SELECT OptValue FROM SAFOption WHERE Category = @p0 AND Name = @p1", Category, Name)
            Return If(oValue, DefValue)
        End Function

        Public Sub SetOption(IDUser As Integer, Category As String, Name As String, Value As Object, Optional Reload As Boolean = False) Implements ISAFConnect.SetOption
            Dim sValue = Convert.ToString(Value, CultureInfo.InvariantCulture)
            mServer.Run("DELETE FROM SAFOption WHERE Category = @p0 AND Name = @p1", Category, Name)
            mServer.Run("INSERT INTO SAFOption (Category, Name, OptValue) VALUES (@p0, @p1, @p2)", Category, Name, sValue)
        End Sub

        Public Function GetUserOption(IDUser As Integer, Category As String, Name As String, DefValue As Object) As Object Implements ISAFConnect.GetUserOption
            Dim oValue = mServer.Scalar("SELECT OptValue FROM SAFUserOption WHERE IDSAFUser = @p0 AND Category = @p1 AND Name = @p2", If(IDUser = 0, UserID, IDUser), Category, Name)
            Return If(oValue, DefValue)
        End Function

        Public Function Execute(Name As String, Optional Params As ISAFParams = Nothing) As Object Implements ISAFConnect.Execute
            If Name = "BalanceMode" Then Return mServer.BalanceMode
            mServer.Operations.Add((Name, Params))
            Return True
        End Function

        Public Property Attributes(Attribute As ISAFConnectAttributeEnum) As Object Implements ISAFConnect.Attributes
            Get
                Return If(mAttributes.ContainsKey(Attribute), mAttributes(Attribute), Nothing)
            End Get
            Set(value As Object)
                mAttributes(Attribute) = value
            End Set
        End Property

        Public Function GetAudit(IDUser As Integer, Category As String, ObjName As String, DefValue As Integer, Mask As Integer) As Integer Implements ISAFConnect.GetAudit
            Dim lFlags As Integer
            Return If(mServer.Audit.TryGetValue(Category & "|" & ObjName, lFlags), lFlags And Mask, DefValue)
        End Function

        Public Sub WriteLog(Action As LogActionEnum, ObjType As String, ObjID As Integer, Text As String, Code As String) Implements ISAFConnect.WriteLog
            mServer.Run("INSERT INTO SAFLog (Action, ObjType, ObjID, Text, Code) VALUES (@p0, @p1, @p2, @p3, @p4)", CInt(Action), ObjType, ObjID, Text, Code)
        End Sub

    End Class

End Namespace
