' Stand-in for the ERP application server that hosts the plug-ins: the server object
' (ISAFServer) and the connection (ISAFConnect) on one SQLite database file. It creates the
' plug-in classes by type name or ProgId, gives other modules' types a generic data object on
' their table, keeps options, rights, audit, log and translations in small tables, and makes
' the tables of a new database.
Imports System.Reflection
Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Namespace Mellaria.SAF.DataManagement

    Public Class SAFServer
        Implements ISAFServer

        Friend ReadOnly Db As SqliteConnection
        Friend Transaction As SqliteTransaction
        Friend TransactionLevel As Integer
        Private ReadOnly mPlugins As New List(Of Type)
        Public ReadOnly Property Connection As SAFConnect

        ''' <summary>Opens (or makes) the database file and loads the plug-in classes of the given assemblies.</summary>
        Public Sub New(ByVal DatabaseFile As String, ByVal ParamArray PluginAssemblies() As Assembly)
            Dim isNew = Not IO.File.Exists(DatabaseFile) OrElse New IO.FileInfo(DatabaseFile).Length = 0
            Db = New SqliteConnection("Data Source=" & DatabaseFile)
            Db.Open()
            SQLAdapter.Register(Db)
            For Each a In PluginAssemblies
                For Each t In a.GetTypes()
                    If t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(ISAFObject).IsAssignableFrom(t) Then mPlugins.Add(t)
                Next
            Next
            Connection = New SAFConnect(Me)
            If isNew Then CreateDatabase()
        End Sub

        Public Sub Close()
            Db.Close()
            SqliteConnection.ClearPool(Db)
        End Sub

        Public ReadOnly Property PluginTypes As IEnumerable(Of Type)
            Get
                Return mPlugins
            End Get
        End Property

        Private Sub CreateDatabase()
            Using r As New IO.StreamReader(GetType(SAFServer).Assembly.GetManifestResourceStream("schema.sql"))
                Connection.ExecuteSQL(r.ReadToEnd())
            End Using
            For Each t In mPlugins
                Dim o = NewObject(t.Name)
                o.Execute("UpdateTableStruc", newISAFParams())
            Next
        End Sub

        Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
            Return New SAFParams.SAFParams()
        End Function

        Public Function NewObject(ByVal Name As String) As ISAFObject Implements ISAFServer.NewObject
            Dim o As ISAFObject
            Dim t = mPlugins.FirstOrDefault(Function(p) String.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(p.GetCustomAttribute(Of Runtime.InteropServices.ProgIdAttribute)()?.Value, Name, StringComparison.OrdinalIgnoreCase))
            If t IsNot Nothing Then
                o = CType(Activator.CreateInstance(t), ISAFObject)
            Else
                o = New SAFDataObject(Name)
                o.Query = "SELECT * FROM " & Name
                ' Another module's document (L_<Name> beside GDocument) is stored as the vouchers are.
                If Connection.TableColumns("L_" & Name).Count > 0 Then
                    o.Attributes(ISAFObjectAttributeEnum.Table) = "L_" & Name
                    o.Attributes(ISAFObjectAttributeEnum.Query) = "SELECT * FROM L_" & Name & " INNER JOIN GDocument ON L_" & Name & ".IDRef = GDocument.ID"
                End If
            End If
            o.SAFConnect = Connection
            Return o
        End Function

        Public Function InitObject(Optional ByVal Name As String = "", Optional ByVal Fields As String = "", Optional ByVal Filter As String = "", Optional ByVal Order As String = "", Optional ByVal RecordSetType As SAFRecordSetType = 0) As ISAFObject Implements ISAFServer.InitObject
            Dim o As ISAFObject
            If IsSelect(Name) Then
                o = New SAFDataObject("")
                o.SAFConnect = Connection
                o.Query = Name
            Else
                o = NewObject(Name)
            End If
            If Filter <> "" Then o.Filter = Filter
            If Order <> "" Then o.Order = Order
            o.Init()
            Return o
        End Function

        Public Shared Function IsSelect(ByVal SQL As String) As Boolean
            Dim s = SQL.TrimStart().ToUpperInvariant()
            Return s.StartsWith("SELECT") OrElse s.StartsWith("WITH") OrElse s.StartsWith("(")
        End Function

        Public Function Translate(ByVal Key As String, Optional ByVal FromLanguage As SAFLanguageEnum = 0, Optional ByVal Kind As SAFLanguageEnum = 0) As String Implements ISAFServer.Translate
            Dim v = Connection.Scalar("SELECT Text FROM SAF_TRANSLATE WHERE Name=$p0", Key)
            Return If(v Is Nothing OrElse IsDBNull(v), Key, CStr(v))
        End Function

        ''' <summary>
        ''' Which modules the server has enabled: that follows the server's licence, which the
        ''' stand-in does not have, so no module counts as enabled.
        ''' </summary>
        Public ReadOnly Property Attributes(ByVal index As SAFServerAttributeEnum) As Object Implements ISAFServer.Attributes
            Get
                Return Nothing
            End Get
        End Property
    End Class

    Public Class SAFConnect
        Implements ISAFConnect

        Private ReadOnly mServer As SAFServer
        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)
        Public Property User As Integer = 1

        Friend Sub New(ByVal Server As SAFServer)
            mServer = Server
        End Sub

        Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
            Get
                Return mServer
            End Get
        End Property

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
            Get
                Return User
            End Get
        End Property

        Public Function GetISAFObjectImpl() As ISAFObject Implements ISAFConnect.GetISAFObjectImpl
            Return New SAFDataObject("")
        End Function

        ''' <summary>A command on the database, with the SQL adapted and values bound as $p0, $p1, ...</summary>
        Friend Function Command(ByVal SQL As String, ByVal ParamArray Values() As Object) As SqliteCommand
            Dim c = mServer.Db.CreateCommand()
            c.Transaction = mServer.Transaction
            c.CommandText = SQLAdapter.Adapt(SQL)
            For i = 0 To Values.Length - 1
                c.Parameters.AddWithValue("$p" & i, SQLAdapter.ToDb(Values(i)))
            Next
            Return c
        End Function

        Friend Function Scalar(ByVal SQL As String, ByVal ParamArray Values() As Object) As Object
            Using c = Command(SQL, Values)
                Return c.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteSQL(ByVal SQL As String, Optional ByVal flags As SQLExecuteEnum = 0) As Object Implements ISAFConnect.ExecuteSQL
            Try
                Using c = Command(SQL)
                    c.ExecuteNonQuery()
                End Using
                Return True
            Catch ex As SqliteException When (flags And SQLExecuteEnum.SQLSuppressErrors) <> 0
                Return False
            End Try
        End Function

        Public Function GetOption(Optional ByVal IDUser As Integer = 0, Optional ByVal Section As String = "", Optional ByVal Name As String = "", Optional ByVal DefaultValue As Object = Nothing, Optional ByVal Reload As Boolean = False) As Object Implements ISAFConnect.GetOption
            Dim v = Scalar("SELECT Value FROM SAF_OPTION WHERE Section=$p0 AND Name=$p1 AND IDUser IN ($p2, 0) ORDER BY IDUser DESC", Section, Name, IDUser)
            If v Is Nothing OrElse IsDBNull(v) Then Return DefaultValue
            Return v
        End Function

        Public Function GetUserOption(Optional ByVal IDUser As Integer = 0, Optional ByVal Section As String = "", Optional ByVal Name As String = "", Optional ByVal DefaultValue As Object = Nothing, Optional ByVal Reload As Boolean = False) As Object Implements ISAFConnect.GetUserOption
            Return GetOption(If(IDUser = 0, UserID, IDUser), Section, Name, DefaultValue, Reload)
        End Function

        ''' <summary>The rights of SAF_ACCESS within Mask; a user with no row there has every right.</summary>
        Public Function GetAccess(ByVal IDUser As Integer, ByVal Kind As String, ByVal Name As String, ByVal ID As Integer, ByVal Mask As Integer, ByVal Extra As String) As Integer Implements ISAFConnect.GetAccess
            Dim v = Scalar("SELECT Rights FROM SAF_ACCESS WHERE IDUser=$p0 AND Kind=$p1 AND Name=$p2", IDUser, Kind, Name)
            Return If(v Is Nothing OrElse IsDBNull(v), Mask, CInt(v) And Mask)
        End Function

        ''' <summary>The audit level of SAF_AUDIT within Mask; none where no row is set.</summary>
        Public Function GetAudit(ByVal IDUser As Integer, ByVal Kind As String, ByVal Name As String, ByVal ID As Integer, ByVal Mask As Integer) As Integer Implements ISAFConnect.GetAudit
            Dim v = Scalar("SELECT Level FROM SAF_AUDIT WHERE Kind=$p0 AND Name=$p1 AND IDUser IN ($p2, 0) ORDER BY IDUser DESC", Kind, Name, IDUser)
            Return If(v Is Nothing OrElse IsDBNull(v), 0, CInt(v) And Mask)
        End Function

        Public Function WriteLog(ByVal Action As LogActionEnum, ByVal ObjectName As String, ByVal ID As Integer, ByVal Text As String, ByVal Code As String, ByVal Flags As Integer) As Boolean Implements ISAFConnect.WriteLog
            Using c = Command("INSERT INTO SAF_LOG (Action, ObjectName, IDObject, Text, Code, IDUser, LogTime) VALUES ($p0, $p1, $p2, $p3, $p4, $p5, $p6)", CInt(Action), ObjectName, ID, Text, Code, UserID, Now)
                c.ExecuteNonQuery()
            End Using
            Return True
        End Function

        ''' <summary>
        ''' The connection's commands: ExecuteSP (a stored procedure, see StoredProcedures), CreateView
        ''' (Name, Select), Lock and UnLock (the records SAFType / ID(i) for this user).
        ''' </summary>
        Public Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing) As Object Implements ISAFConnect.Execute
            Select Case name
                Case "ExecuteSP"
                    Return StoredProcedures.Run(Me, params)
                Case "CreateView"
                    ExecuteSQL("DROP VIEW IF EXISTS " & CStr(ParamsValue(params, "Name")))
                    Return ExecuteSQL("CREATE VIEW " & CStr(ParamsValue(params, "Name")) & " AS " & CStr(ParamsValue(params, "Select")))
                Case "Lock", "UnLock"
                    Dim type = If(CStr(ParamsValue(params, "SAFType")), "")
                    ' UnLock without SAFType frees the IDs whatever their type, and without IDs every
                    ' lock of the user (IDSAFUser, else this user): the callers' cleanup passes only
                    ' the user (VDVoucher.CreateBookingOrder.vb, VPIMadeOutDoc.vb).
                    If name = "UnLock" AndAlso ParamsObject(params, "ID").Count = 0 Then
                        Using c = Command("DELETE FROM SAF_LOCK WHERE ($p0='' OR SAFType=$p0) AND IDUser=$p1", type, If(ParamsValue(params, "IDSAFUser"), UserID))
                            c.ExecuteNonQuery()
                        End Using
                    End If
                    For Each item As ISAFParams In ParamsObject(params, "ID")
                        If name = "UnLock" Then
                            Using c = Command("DELETE FROM SAF_LOCK WHERE ($p0='' OR SAFType=$p0) AND IDObject=$p1 AND IDUser=$p2", type, item.Value, If(ParamsValue(params, "IDSAFUser"), UserID))
                                c.ExecuteNonQuery()
                            End Using
                        ElseIf CLng(Scalar("SELECT COUNT(*) FROM SAF_LOCK WHERE SAFType=$p0 AND IDObject=$p1 AND IDUser<>$p2", type, item.Value, UserID)) > 0 Then
                            Return False
                        Else
                            Using c = Command("INSERT INTO SAF_LOCK (SAFType, IDObject, IDUser) SELECT $p0, $p1, $p2 WHERE NOT EXISTS (SELECT * FROM SAF_LOCK WHERE SAFType=$p0 AND IDObject=$p1)", type, item.Value, UserID)
                                c.ExecuteNonQuery()
                            End Using
                        End If
                    Next
                    Return True
            End Select
            Err.Raise(vbObjectError + 1, "SAFServer", "Unknown connection command " & name)
            Return Nothing
        End Function
        Public Function BeginTrans(Optional ByVal kind As SAFTransactionType = 0) As Boolean Implements ISAFConnect.BeginTrans
            If mServer.TransactionLevel = 0 Then mServer.Transaction = mServer.Db.BeginTransaction()
            mServer.TransactionLevel += 1
            Return True
        End Function

        Public Function CommitTrans(Optional ByVal Force As Boolean = False) As Boolean Implements ISAFConnect.CommitTrans
            If mServer.TransactionLevel = 0 Then Return False
            mServer.TransactionLevel -= 1
            If mServer.TransactionLevel = 0 Then
                mServer.Transaction.Commit()
                mServer.Transaction = Nothing
            End If
            Return True
        End Function

        Public Function Rollback() As Boolean Implements ISAFConnect.Rollback
            If mServer.TransactionLevel = 0 Then Return False
            mServer.Transaction.Rollback()
            mServer.Transaction = Nothing
            mServer.TransactionLevel = 0
            Return True
        End Function

        Public Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object Implements ISAFConnect.Attributes
            Get
                Dim v As Object = Nothing
                Return If(mAttributes.TryGetValue(index, v), v, Nothing)
            End Get
            Set(ByVal value As Object)
                mAttributes(index) = value
            End Set
        End Property

        ''' <summary>Rows of a select: column names and values, DBNull for NULL.</summary>
        Public Function Rows(ByVal SQL As String, ByRef Columns As List(Of String), ByVal ParamArray Values() As Object) As List(Of Object())
            Dim dates As List(Of String) = Nothing
            Return ReadRows(SQL, Columns, dates, Values)
        End Function

        ''' <summary>Rows of a select, and the columns that the database declares as dates.</summary>
        Friend Function ReadRows(ByVal SQL As String, ByRef Columns As List(Of String), ByRef DateColumns As List(Of String), ByVal Values() As Object) As List(Of Object())
            Dim result As New List(Of Object())
            Using c = Command(SQL, Values), r = c.ExecuteReader()
                Columns = Enumerable.Range(0, r.FieldCount).Select(Function(i) r.GetName(i)).ToList()
                DateColumns = Enumerable.Range(0, r.FieldCount).Where(Function(i) r.GetDataTypeName(i) = "DATETIME").Select(Function(i) r.GetName(i)).ToList()
                While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    r.GetValues(row)
                    result.Add(row)
                End While
            End Using
            Return result
        End Function

        Friend Function TableColumns(ByVal Table As String) As List(Of String)
            Dim cols As List(Of String) = Nothing
            Return Rows("SELECT name FROM pragma_table_info($p0)", cols, Table).Select(Function(r) CStr(r(0))).ToList()
        End Function

        ''' <summary>A new ID, above every ID given so far and every ID of the table.</summary>
        Friend Function NewID(ByVal Table As String) As Integer
            Dim maxID = Scalar("SELECT IFNULL(MAX(ID), 0) FROM " & Table)
            Dim last = CLng(Scalar("SELECT LastID FROM SAF_COUNTER"))
            Dim id = Math.Max(last, CLng(maxID)) + 1
            Using c = Command("UPDATE SAF_COUNTER SET LastID=$p0", id)
                c.ExecuteNonQuery()
            End Using
            Return CInt(id)
        End Function
    End Class

End Namespace
