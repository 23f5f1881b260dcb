' Part of the stand-in for the framework's server: the generic data object that holds the fields,
' query and rows of a business object (GetISAFObjectImpl), of a table or view by name (NewObject),
' or of an SQL text (InitObject, read-only). Rows are loaded into memory; Update writes the current
' row back with parameters once the parent business object's IsValid passes. A document (a table
' L_<name> exists) writes GDOCUMENT and L_<name>.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Server

    Public Class SAFDataObject
        Implements ISAFObject

        Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss"

        Protected mConnect As SAFConnect
        Private ReadOnly mName As String
        Private mFields As New SAFFields
        Private mQuery As String = ""
        Private mFilter As String = ""
        Private mOrder As String = ""
        Private mRows As New List(Of Dictionary(Of String, Object))
        Private mPos As Integer
        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)
        Private mParent As ISAFObject
        Private mTag As Object
        Private mReadOnly As Boolean
        Private mNewRow As Dictionary(Of String, Object)
        Private mBefore As Dictionary(Of String, Object)
        Private ReadOnly mChanged As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mLinks As New Dictionary(Of String, ISAFObject)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mLinkProperty As New SAFProperty

        ''' <summary>An object on the table or view name, with a field per column; "" gives an empty one.</summary>
        Public Sub New(connect As SAFConnect, name As String)
            mConnect = connect
            mName = name
            If name <> "" AndAlso connect.Exists(name) Then
                mQuery = "SELECT * FROM " & name
                For Each col In connect.Columns(name)
                    mFields.Add(SAFField.FromColumn(col.Key, col.Value))
                Next
            End If
        End Sub

        ''' <summary>A read-only record set over an SQL text.</summary>
        Public Shared Function ForSql(connect As SAFConnect, sql As String) As SAFDataObject
            Return New SAFDataObject(connect, "") With {.mQuery = sql, .mReadOnly = True}
        End Function

        Private ReadOnly Property Current As Dictionary(Of String, Object)
            Get
                Return If(mPos >= 0 AndAlso mPos < mRows.Count, mRows(mPos), Nothing)
            End Get
        End Property

        ''' <summary>The table or view the query reads, e.g. SDORDER for "SELECT * FROM SDORDER".</summary>
        Private ReadOnly Property BaseName As String
            Get
                Dim m = Regex.Match(mQuery, "^\s*SELECT\s+\*\s+FROM\s+(\w+)\s*$", RegexOptions.IgnoreCase)
                Return If(m.Success, m.Groups(1).Value, mName)
            End Get
        End Property

        ''' <summary>L_&lt;name&gt; for a document, else Nothing.</summary>
        Private ReadOnly Property DocTable As String
            Get
                Dim named = CStr(Attributes(ISAFObjectAttributeEnum.TableName))
                If named IsNot Nothing AndAlso named.StartsWith("L_", StringComparison.OrdinalIgnoreCase) Then Return named
                If BaseName <> "" AndAlso Not mReadOnly AndAlso mConnect.Exists("L_" & BaseName) Then Return "L_" & BaseName
                Return Nothing
            End Get
        End Property

        ''' <summary>Forgets the pending edit: the new row, the values before the edit, the changed
        ''' names and the linked objects.</summary>
        Private Sub EndEdit()
            mNewRow = Nothing
            mBefore = Nothing
            mChanged.Clear()
            mLinks.Clear()
        End Sub

        Private Function Load() As Boolean
            EndEdit()
            mPos = 0
            If mQuery = "" Then
                mRows = New List(Of Dictionary(Of String, Object))
                Return True
            End If
            Dim sql = mQuery
            If mFilter <> "" Then sql &= If(Regex.IsMatch(sql, "\bWHERE\b", RegexOptions.IgnoreCase), " AND (", " WHERE (") & mFilter & ")"
            If mOrder <> "" Then sql &= " ORDER BY " & mOrder
            mRows = mConnect.Rows(mConnect.Translate(sql))
            Return True
        End Function

#Region "Values"

        Private Shared Function FromDb(value As Object, f As SAFField) As Object
            If value Is Nothing OrElse f Is Nothing Then Return value
            Select Case f.Kind
                Case FieldKind.Date
                    If TypeOf value Is String Then
                        Dim d As Date
                        If Date.TryParse(CStr(value), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
                    End If
                Case FieldKind.Bool
                    If TypeOf value Is Long OrElse TypeOf value Is Double Then Return CDbl(value) <> 0
                Case FieldKind.Int
                    If TypeOf value Is Long AndAlso CLng(value) >= Integer.MinValue AndAlso CLng(value) <= Integer.MaxValue Then Return CInt(value)
            End Select
            Return value
        End Function

        Public Shared Function ToDb(value As Object, f As SAFField) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
            If f IsNot Nothing AndAlso TypeOf value Is String Then
                Dim text = CStr(value)
                Select Case f.Kind
                    Case FieldKind.Date
                        If text = "" Then Return DBNull.Value
                        Dim d As Date
                        If Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then value = d
                    Case FieldKind.Bool
                        value = text <> "" AndAlso CBool(text)
                    Case FieldKind.Int, FieldKind.Real
                        If text = "" Then Return DBNull.Value
                End Select
            End If
            If TypeOf value Is Date Then Return CDate(value).ToString(DateFormat, CultureInfo.InvariantCulture)
            If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)
            If TypeOf value Is Decimal OrElse TypeOf value Is Single Then Return CDbl(value)
            If TypeOf value Is [Enum] Then Return CInt(value)
            Return value
        End Function

        ''' <summary>A value as an SQL literal, for a link's filter.</summary>
        Private Shared Function Literal(value As Object) As String
            value = ToDb(value, Nothing)
            If TypeOf value Is DBNull Then Return "NULL"
            If TypeOf value Is String Then Return "'" & CStr(value).Replace("'", "''") & "'"
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

#End Region

#Region "Fields and links"

        ''' <summary>The object a link field points at, filtered by its LinkQuery for this row.</summary>
        Private Function LinkOf(f As SAFField) As ISAFObject
            Dim link As ISAFObject = Nothing
            If mLinks.TryGetValue(f.Name, link) Then Return link
            Dim key As Object = Nothing
            If Current IsNot Nothing Then Current.TryGetValue(CStr(f.LinkProperty.Value), key)
            link = mConnect.Server.NewObject(f.LinkObject)
            link.Filter = f.LinkQuery.Replace("<?>", Literal(key))
            link.Init()
            mLinks(f.Name) = link
            Return link
        End Function

        Public Property Field(pIndex As String) As Object Implements ISAFObject.Field
            Get
                Dim row = Current
                Dim f = mFields.Item(pIndex)
                Dim dot = pIndex.IndexOf("."c)
                If f Is Nothing AndAlso dot > 0 AndAlso (row Is Nothing OrElse Not row.ContainsKey(pIndex)) Then
                    Dim link = TryCast(Field(pIndex.Substring(0, dot)), ISAFObject)
                    Return If(link Is Nothing, Nothing, link.Field(pIndex.Substring(dot + 1)))
                End If
                If f IsNot Nothing AndAlso f.IsLink Then Return LinkOf(f)
                If row Is Nothing Then Return Nothing
                Dim value As Object = Nothing
                If Not row.TryGetValue(pIndex, value) AndAlso f Is Nothing Then
                    Throw New ArgumentException("'" & pIndex & "' is not a field of " & SAFType & ".")
                End If
                Return FromDb(value, f)
            End Get
            Set(value As Object)
                Dim f = mFields.Item(pIndex)
                Dim dot = pIndex.IndexOf("."c)
                If f Is Nothing AndAlso dot > 0 Then
                    DirectCast(Field(pIndex.Substring(0, dot)), ISAFObject).Field(pIndex.Substring(dot + 1)) = value
                    Return
                End If
                Dim row = Current
                If mReadOnly Then Throw New InvalidOperationException(SAFType & " is read-only.")
                If row Is Nothing Then Throw New InvalidOperationException(SAFType & " has no current record.")
                If f Is Nothing AndAlso Not row.ContainsKey(pIndex) Then Throw New ArgumentException("'" & pIndex & "' is not a field of " & SAFType & ".")
                If f IsNot Nothing AndAlso f.IsLink Then
                    mLinks(f.Name) = TryCast(value, ISAFObject)
                    Return
                End If
                If mBefore Is Nothing Then mBefore = New Dictionary(Of String, Object)(row, StringComparer.OrdinalIgnoreCase)
                Dim name = If(f Is Nothing, pIndex, f.Name)
                row(name) = value
                mChanged.Add(name)
                For Each linkField As SAFField In mFields
                    If linkField.IsLink AndAlso String.Equals(CStr(linkField.LinkProperty.Value), name, StringComparison.OrdinalIgnoreCase) Then mLinks.Remove(linkField.Name)
                Next
            End Set
        End Property

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return mFields
            End Get
        End Property

        Public Function ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
            mFields = New SAFFields
            For Each f As ISAFField In newFields
                mFields.Add(f)
            Next
            Return True
        End Function

        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
            Get
                Return mLinkProperty
            End Get
        End Property

#End Region

#Region "Records"

        Public Function Init() As Boolean Implements ISAFObject.Init
            Return Load()
        End Function

        Public Function Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
            Return Load()
        End Function

        ''' <summary>Appends a blank row (0, "" or False by field type, or the field's default) and
        ''' makes it current. Only the defaults and what is set later are written by Update.</summary>
        Public Function AddNew() As Boolean Implements ISAFObject.AddNew
            If mReadOnly Then Return False
            Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            EndEdit()
            For Each f As SAFField In mFields
                If f.Name = "" OrElse f.IsLink Then Continue For
                row(f.Name) = If(f.DefaultValue, {CObj(0), CObj(0), CObj(""), Nothing, CObj(False), Nothing}(f.Kind))
                If f.DefaultValue IsNot Nothing Then mChanged.Add(f.Name)
            Next
            mRows.Add(row)
            mPos = mRows.Count - 1
            mNewRow = row
            Return True
        End Function

        Private Function Columns(table As String) As HashSet(Of String)
            Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each c In mConnect.Columns(table)
                names.Add(c.Key)
            Next
            Return names
        End Function

        ''' <summary>The changed columns of the row with their values: all of them, or only those the
        ''' table has and exclude does not name.</summary>
        Private Function Changes(row As Dictionary(Of String, Object), Optional table As String = Nothing, Optional exclude As HashSet(Of String) = Nothing) As List(Of KeyValuePair(Of String, Object))
            Dim cols = If(table Is Nothing, Nothing, Columns(table))
            Dim list As New List(Of KeyValuePair(Of String, Object))
            For Each name In mChanged
                If name.Equals("ID", StringComparison.OrdinalIgnoreCase) OrElse name.Equals("IDREF", StringComparison.OrdinalIgnoreCase) Then Continue For
                If cols IsNot Nothing AndAlso (Not cols.Contains(name) OrElse (exclude IsNot Nothing AndAlso exclude.Contains(name))) Then Continue For
                list.Add(New KeyValuePair(Of String, Object)(name, ToDb(row(name), mFields.Item(name))))
            Next
            Return list
        End Function

        Private Function Insert(table As String, changes As List(Of KeyValuePair(Of String, Object)), Optional keyName As String = Nothing, Optional key As Object = Nothing) As Long
            Dim names As New List(Of String)
            Dim values As New List(Of Object)
            If keyName IsNot Nothing Then
                names.Add(keyName)
                values.Add(key)
            End If
            For Each c In changes
                names.Add(c.Key)
                values.Add(c.Value)
            Next
            Dim marks = Enumerable.Range(0, names.Count).Select(Function(i) "@p" & i)
            If names.Count = 0 Then
                mConnect.Run("INSERT INTO " & table & " DEFAULT VALUES")
            Else
                mConnect.Run("INSERT INTO " & table & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", marks) & ")", values.ToArray())
            End If
            Return CLng(mConnect.Scalar("SELECT last_insert_rowid()"))
        End Function

        Private Sub UpdateTable(table As String, keyName As String, key As Object, changes As List(Of KeyValuePair(Of String, Object)))
            If changes.Count = 0 Then Return
            Dim values As New List(Of Object)
            Dim sets As New List(Of String)
            For Each c In changes
                sets.Add(c.Key & " = @p" & values.Count)
                values.Add(c.Value)
            Next
            values.Add(key)
            mConnect.Run("UPDATE " & table & " SET " & String.Join(", ", sets) & " WHERE " & keyName & " = @p" & (values.Count - 1), values.ToArray())
        End Sub

        Public Function Update() As Boolean Implements ISAFObject.Update
            Dim row = Current
            If row Is Nothing OrElse mReadOnly Then Return False
            ' The business object's rules are checked before anything is written.
            If mParent IsNot Nothing AndAlso Not mParent.IsValid Then Return False
            If Not LinksPass(Function(link) link.Update()) Then Return False
            Dim lTable = DocTable
            Dim id As Object = Nothing
            row.TryGetValue("ID", id)
            If row Is mNewRow AndAlso lTable Is Nothing Then
                id = Insert(BaseName, Changes(row))
            ElseIf row Is mNewRow Then
                id = Insert("GDOCUMENT", Changes(row, "GDOCUMENT"))
                Insert(lTable, Changes(row, lTable, Columns("GDOCUMENT")), "IDREF", id)
            Else
                ' A document's view writes GDOCUMENT and L_X through its INSTEAD OF trigger.
                UpdateTable(BaseName, "ID", id, If(lTable Is Nothing, Changes(row), Changes(row, BaseName)))
            End If
            EndEdit()
            Dim saved = mConnect.Rows("SELECT * FROM " & BaseName & " WHERE ID = @p0", id)
            row.Clear()
            If saved.Count > 0 Then
                For Each c In saved(0)
                    row(c.Key) = c.Value
                Next
            Else
                row("ID") = id
            End If
            Return True
        End Function

        Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
            Dim row = Current
            If row IsNot Nothing AndAlso row Is mNewRow Then
                mRows.Remove(row)
            ElseIf row IsNot Nothing AndAlso mBefore IsNot Nothing Then
                row.Clear()
                For Each c In mBefore
                    row(c.Key) = c.Value
                Next
            End If
            EndEdit()
            Return True
        End Function

        Public Function Delete() As Boolean Implements ISAFObject.Delete
            Dim row = Current
            If row Is Nothing OrElse mReadOnly Then Return False
            If row IsNot mNewRow Then
                ' A document's view deletes from GDOCUMENT and L_X through its INSTEAD OF trigger.
                mConnect.Run("DELETE FROM " & BaseName & " WHERE ID = @p0", row("ID"))
            End If
            mRows.RemoveAt(mPos)
            EndEdit()
            Return True
        End Function

        ''' <summary>True while the linked objects changed through a dotted name pass.</summary>
        Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                Return LinksPass(Function(link) link.IsValid)
            End Get
        End Property

        ''' <summary>Runs the check on each linked object that holds changes; the first one refused
        ''' gives False, with that object's error text.</summary>
        Private Function LinksPass(check As Func(Of ISAFObject, Boolean)) As Boolean
            For Each link In mLinks.Values.ToList()
                If link IsNot Nothing AndAlso CBool(link.Attributes(ISAFObjectAttributeEnum.IsDirty)) AndAlso Not check(link) Then
                    mAttributes(ISAFObjectAttributeEnum.SAFErrorDescription) = link.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                    Return False
                End If
            Next
            Return True
        End Function

#End Region

#Region "Navigation"

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mRows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                Return mRows.Count = 0 OrElse mPos < 0
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mRows.Count = 0 OrElse mPos >= mRows.Count
            End Get
        End Property

        Private Function MoveTo(position As Integer) As Boolean
            mLinks.Clear()
            mPos = Math.Max(-1, Math.Min(position, mRows.Count))
            Return Current IsNot Nothing
        End Function

        Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
            Return MoveTo(0)
        End Function

        Public Function LastRec() As Boolean Implements ISAFObject.LastRec
            Return MoveTo(mRows.Count - 1)
        End Function

        Public Function NextRec() As Boolean Implements ISAFObject.NextRec
            Return MoveTo(mPos + 1)
        End Function

        Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
            Return MoveTo(mPos - 1)
        End Function

        Public Function Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
            Return MoveTo(If(start Is Nothing, mPos, mRows.IndexOf(TryCast(start, Dictionary(Of String, Object)))) + off)
        End Function

        ''' <summary>The current row; setting it makes that row current again.</summary>
        Public Property Bookmark As Object Implements ISAFObject.Bookmark
            Get
                Return Current
            End Get
            Set(value As Object)
                Dim i = mRows.IndexOf(TryCast(value, Dictionary(Of String, Object)))
                MoveTo(If(i < 0, mRows.Count, i))
            End Set
        End Property

        ''' <summary>Finds "FIELD=value" from the first row on.</summary>
        Public Function Find(vFind As String, Optional direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
            Dim m = Regex.Match(vFind, "^\s*(\w+)\s*=\s*(.*?)\s*$")
            If Not m.Success Then Return False
            Dim wanted = m.Groups(2).Value.Trim("'"c)
            For i = 0 To mRows.Count - 1
                Dim v As Object = Nothing
                mRows(i).TryGetValue(m.Groups(1).Value, v)
                Dim text = If(v Is Nothing, "", Convert.ToString(ToDb(v, Nothing), CultureInfo.InvariantCulture))
                If String.Equals(text, wanted, StringComparison.OrdinalIgnoreCase) OrElse
                        (IsNumeric(text) AndAlso IsNumeric(wanted) AndAlso Val(text) = Val(wanted)) Then Return MoveTo(i)
            Next
            MoveTo(mRows.Count)
            Return False
        End Function

        ''' <summary>Values as (field, row) from the start row on, as many rows as asked (-1 all).</summary>
        Public Function GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
            Dim first = If(start Is Nothing, Math.Max(mPos, 0), mRows.IndexOf(TryCast(start, Dictionary(Of String, Object))))
            Dim taken = mRows.Skip(first).Take(If(rows < 0, Integer.MaxValue, rows)).ToList()
            Dim names = If(taken.Count = 0, New List(Of String), taken(0).Keys.ToList())
            Dim result(Math.Max(names.Count - 1, 0), Math.Max(taken.Count - 1, 0)) As Object
            For r = 0 To taken.Count - 1
                For c = 0 To names.Count - 1
                    result(c, r) = taken(r)(names(c))
                Next
            Next
            Return result
        End Function

#End Region

#Region "Properties"

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return If(mName <> "", mName, BaseName)
            End Get
        End Property

        Public Property Query As String Implements ISAFObject.Query
            Get
                Return mQuery
            End Get
            Set(value As String)
                mQuery = value
            End Set
        End Property

        Public Property Filter As String Implements ISAFObject.Filter
            Get
                Return mFilter
            End Get
            Set(value As String)
                mFilter = If(value, "")
            End Set
        End Property

        Public Property Order As String Implements ISAFObject.Order
            Get
                Return mOrder
            End Get
            Set(value As String)
                mOrder = If(value, "")
            End Set
        End Property

        ''' <summary>Stores what is set; answers "record is new" and "holds changes" itself.</summary>
        Public Property Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                Select Case index
                    Case ISAFObjectAttributeEnum.IsNew
                        Return Current IsNot Nothing AndAlso Current Is mNewRow
                    Case ISAFObjectAttributeEnum.IsDirty
                        Return mChanged.Count > 0 OrElse (Current IsNot Nothing AndAlso Current Is mNewRow)
                End Select
                Dim value As Object = Nothing
                mAttributes.TryGetValue(index, value)
                Return value
            End Get
            Set(value As Object)
                mAttributes(index) = value
            End Set
        End Property

        Public Property Tag As Object Implements ISAFObject.Tag
            Get
                Return mTag
            End Get
            Set(value As Object)
                mTag = value
            End Set
        End Property

        Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return mConnect
            End Get
            Set(value As ISAFConnect)
                mConnect = DirectCast(value, SAFConnect)
            End Set
        End Property

        Public Property Parent As ISAFObject Implements ISAFObject.Parent
            Get
                Return mParent
            End Get
            Set(value As ISAFObject)
                mParent = value
            End Set
        End Property

#End Region

#Region "Commands"

        ''' <summary>UpdateTableStruc builds the table; the logging switches are accepted; any other
        ''' command is written to the log table.</summary>
        Public Overridable Function Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
            Select Case name.ToUpperInvariant()
                Case "UPDATETABLESTRUC"
                    BuildStructure()
                    Return True
                Case "DISABLELOGGING", "ENABLELOGGING"
                    Return True
            End Select
            mConnect.Log(SAFType, name, pID, SAFParams.Text(params))
            Return Nothing
        End Function

        Private Shared Function ColumnDef(f As SAFField) As String
            Dim def = f.Name & " " & f.SqlType
            If f.DefaultValue IsNot Nothing Then Return def & " DEFAULT " & Literal(f.DefaultValue)
            Select Case f.Kind
                Case FieldKind.Text : Return def & " DEFAULT ''"
                Case FieldKind.Real, FieldKind.Bool : Return def & " DEFAULT 0"
                Case FieldKind.Int : Return If(f.Name.StartsWith("ID", StringComparison.OrdinalIgnoreCase), def, def & " DEFAULT 0")
            End Select
            Return def
        End Function

        ''' <summary>Creates the table, or adds the columns it lacks.</summary>
        Private Sub EnsureTable(table As String, keyDef As String, fields As List(Of SAFField))
            If Not mConnect.Exists(table) Then
                mConnect.Run("CREATE TABLE " & table & " (" & String.Join(", ", {keyDef}.Concat(fields.Select(AddressOf ColumnDef))) & ")")
                Return
            End If
            Dim cols = Columns(table)
            For Each f In fields
                If Not cols.Contains(f.Name) Then mConnect.Run("ALTER TABLE " & table & " ADD COLUMN " & ColumnDef(f))
            Next
        End Sub

        ''' <summary>The table from the non-link fields (a document: L_X, and view X over it and
        ''' GDOCUMENT), plus the indexes the parent's index-definition attribute names.</summary>
        Private Sub BuildStructure()
            Dim fields = mFields.Cast(Of SAFField)().Where(Function(f) f.Name <> "" AndAlso Not f.IsLink).ToList()
            Dim lTable = DocTable
            Dim gCols = Columns("GDOCUMENT")
            If lTable Is Nothing Then
                EnsureTable(BaseName, "ID INTEGER PRIMARY KEY AUTOINCREMENT", fields.Where(Function(f) Not f.Name.Equals("ID", StringComparison.OrdinalIgnoreCase)).ToList())
            Else
                EnsureTable(lTable, "IDREF INTEGER PRIMARY KEY", fields.Where(Function(f) Not gCols.Contains(f.Name) AndAlso Not f.Name.Equals("IDREF", StringComparison.OrdinalIgnoreCase)).ToList())
                mConnect.DocumentView(BaseName, lTable)
            End If
            If mParent Is Nothing Then Return
            Dim indexes = TryCast(mParent.Attributes(ISAFObjectAttributeEnum.SAFIndexes), SAFParams)
            If indexes Is Nothing Then Return
            For Each entry In indexes.Children
                If Not entry.Key.StartsWith("I_", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim cols = entry.Value.Children.Select(Function(c) CStr(c.Value.Value)).ToList()
                Dim table = If(lTable Is Nothing, BaseName, If(cols.All(Function(c) gCols.Contains(c)), "GDOCUMENT", lTable))
                mConnect.Run("CREATE INDEX IF NOT EXISTS " & entry.Key & " ON " & table & " (" & String.Join(", ", cols) & ")")
            Next
        End Sub

#End Region

    End Class

End Namespace
