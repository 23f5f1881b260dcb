' Part of the stand-in for the framework's server: the connection that the server hands to each
' business object. It runs the objects' T-SQL on SQLite after the rewrite in TSql, reads options
' and audit settings from their tables, and writes the log table.
Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Server

    Public Class SAFConnect
        Implements ISAFConnect

        Public ReadOnly Property Db As SqliteConnection
        Private ReadOnly mServer As SAFServer
        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)

        Public Sub New(server As SAFServer, db As SqliteConnection)
            mServer = server
            Me.Db = db
        End Sub

        ''' <summary>The user the host works for.</summary>
        Public Property UserID As Integer Implements ISAFConnect.UserID

        Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
            Get
                Return mServer
            End Get
        End Property

        Public ReadOnly Property Server As SAFServer
            Get
                Return mServer
            End Get
        End Property

        Public Function ExecuteSQL(sql As String, Optional mode As SQLExecuteEnum = 0) As Object Implements ISAFConnect.ExecuteSQL
            Try
                Run(Translate(sql))
            Catch ex As SqliteException When (mode And SQLExecuteEnum.SQLExecuteIgnoreErrors) <> 0
                Return False
            End Try
            Return True
        End Function

        Public Function Translate(sql As String) As String
            Return TSql.Rewrite(sql, AddressOf IsView)
        End Function

        Public Function IsView(name As String) As Boolean
            Return CStr(Scalar("SELECT type FROM sqlite_master WHERE name = @p0 COLLATE NOCASE", name)) = "view"
        End Function

        Public Function Exists(name As String) As Boolean
            Return Scalar("SELECT COUNT(*) FROM sqlite_master WHERE type IN ('table', 'view') AND name = @p0 COLLATE NOCASE", name) > 0
        End Function

        ''' <summary>Column names and declared types of a table or view.</summary>
        Public Function Columns(table As String) As List(Of KeyValuePair(Of String, String))
            Dim list As New List(Of KeyValuePair(Of String, String))
            For Each row In Rows("SELECT name, type FROM pragma_table_info(@p0)", table)
                list.Add(New KeyValuePair(Of String, String)(CStr(row("name")), CStr(row("type"))))
            Next
            Return list
        End Function

        Private Function Command(sql As String, args() As Object) As SqliteCommand
            Dim cmd = Db.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
            Next
            Return cmd
        End Function

        ''' <summary>Runs SQLite SQL with the values as parameters @p0, @p1, …</summary>
        Public Sub Run(sql As String, ParamArray args() As Object)
            Using cmd = Command(sql, args)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Function Scalar(sql As String, ParamArray args() As Object) As Object
            Using cmd = Command(sql, args)
                Dim v = cmd.ExecuteScalar()
                Return If(TypeOf v Is DBNull, Nothing, v)
            End Using
        End Function

        ''' <summary>The rows of a query, each as column name to value (NULL gives Nothing).</summary>
        Public Function Rows(sql As String, ParamArray args() As Object) As List(Of Dictionary(Of String, Object))
            Dim list As New List(Of Dictionary(Of String, Object))
            Using cmd = Command(sql, args), reader = cmd.ExecuteReader()
                While reader.Read()
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i = 0 To reader.FieldCount - 1
                        If Not row.ContainsKey(reader.GetName(i)) Then row(reader.GetName(i)) = If(reader.IsDBNull(i), Nothing, reader.GetValue(i))
                    Next
                    list.Add(row)
                End While
            End Using
            Return list
        End Function

        Private Function ReadOption(table As String, userID As Integer, section As String, name As String, defaultValue As Object) As Object
            Dim found = Rows("SELECT Value FROM " & table & " WHERE IDSAFUser = @p0 AND Section = @p1 COLLATE NOCASE AND Name = @p2 COLLATE NOCASE", userID, section, name)
            Return If(found.Count = 0, defaultValue, found(0)("Value"))
        End Function

        Public Function GetUserOption(userID As Integer, section As String, name As String, Optional defaultValue As Object = Nothing, Optional refresh As Boolean = False) As Object Implements ISAFConnect.GetUserOption
            Return ReadOption("SAFUserOption", userID, section, name, defaultValue)
        End Function

        Public Function GetOption(userID As Integer, section As String, name As String, Optional defaultValue As Object = Nothing, Optional refresh As Boolean = False) As Object Implements ISAFConnect.GetOption
            Return ReadOption("SAFOption", userID, section, name, defaultValue)
        End Function

        Public Function GetAudit(userID As Integer, section As String, name As String, Optional defaultValue As Object = Nothing, Optional mask As Integer = 0) As Object Implements ISAFConnect.GetAudit
            Return ReadOption("SAFAudit", userID, section, name, defaultValue)
        End Function

        ''' <summary>Writes a row to the log table.</summary>
        Public Sub Log(objectName As String, action As String, objectID As Integer, text As String)
            Run("INSERT INTO SAFLog (IDSAFUser, ObjectName, Action, ObjectID, Text) VALUES (@p0, @p1, @p2, @p3, @p4)", UserID, objectName, action, objectID, text)
        End Sub

        Public Function WriteLog(action As LogActionEnum, objectName As String, objectID As Integer, text As String, Optional docNo As String = "", Optional docDate As Integer = 0) As Object Implements ISAFConnect.WriteLog
            Log(objectName, action.ToString(), objectID, text & "; " & docNo & "; " & Date.FromOADate(docDate).ToString("yyyy-MM-dd"))
            Return True
        End Function

        ''' <summary>"ExecuteSP" writes the procedure's name and parameters to the log table.</summary>
        Public Function Execute(name As String, Optional ByRef params As ISAFParams = Nothing) As Object Implements ISAFConnect.Execute
            Log("SAFConnect", name, 0, SAFParams.Text(params))
            Return Nothing
        End Function

        ''' <summary>SAFConnectComm is the client callback the host set; Nothing until then.</summary>
        Public Property Attributes(index As ISAFConnectAttributeEnum) As Object Implements ISAFConnect.Attributes
            Get
                Dim value As Object = Nothing
                mAttributes.TryGetValue(index, value)
                Return value
            End Get
            Set(value As Object)
                mAttributes(index) = value
            End Set
        End Property

        ''' <summary>Document view X over L_X and GDOCUMENT, with INSTEAD OF triggers so that
        ''' SQL can update and delete through it.</summary>
        Public Sub DocumentView(view As String, lTable As String)
            Dim gCols = Columns("GDOCUMENT").Select(Function(c) c.Key).ToList()
            Dim lCols = Columns(lTable).Select(Function(c) c.Key).Where(Function(c) Not gCols.Contains(c, StringComparer.OrdinalIgnoreCase)).ToList()
            Dim setList = Function(cols As IEnumerable(Of String)) String.Join(", ", cols.Select(Function(c) c & " = NEW." & c))
            Run("DROP VIEW IF EXISTS " & view)
            Run("CREATE VIEW " & view & " AS SELECT " & String.Join(", ", gCols.Select(Function(c) "G." & c).Concat(lCols.Select(Function(c) "L." & c))) &
                " FROM " & lTable & " L INNER JOIN GDOCUMENT G ON L.IDREF = G.ID")
            Dim lSet = lCols.Where(Function(c) Not c.Equals("IDREF", StringComparison.OrdinalIgnoreCase)).ToList()
            Run("CREATE TRIGGER " & view & "_Update INSTEAD OF UPDATE ON " & view & " BEGIN UPDATE GDOCUMENT SET " &
                setList(gCols.Where(Function(c) Not c.Equals("ID", StringComparison.OrdinalIgnoreCase))) & " WHERE ID = OLD.ID; " &
                If(lSet.Count = 0, "", "UPDATE " & lTable & " SET " & setList(lSet) & " WHERE IDREF = OLD.ID; ") & "END")
            Run("CREATE TRIGGER " & view & "_Delete INSTEAD OF DELETE ON " & view & " BEGIN DELETE FROM " & lTable &
                " WHERE IDREF = OLD.ID; DELETE FROM GDOCUMENT WHERE ID = OLD.ID; END")
        End Sub

        Public Function GetISAFObjectImpl() As ISAFObject Implements ISAFConnect.GetISAFObjectImpl
            Return New SAFDataObject(Me, "")
        End Function

    End Class

End Namespace
