' Stand-in for the framework's parameter library (SAFParamsTypeLib): ISAFParams as the business
' objects call it, and the tree of named entries behind it.
Namespace SAFParamsTypeLib

    Public Interface ISAFParams
        Function Exists(name As String) As Boolean
        Property ParamsValue(keys As Object) As Object
    End Interface

    ''' <summary>
    ''' A named entry with a value and child entries in insertion order. Keys compare as text and
    ''' ignore case, so "1" and 1 name the same child.
    ''' </summary>
    Public Class SAFParams
        Implements ISAFParams

        Public Property Value As Object
        Public ReadOnly Property Children As New List(Of KeyValuePair(Of String, SAFParams))

        Public Function Child(key As Object, create As Boolean) As SAFParams
            Dim name As String = CStr(key)
            For Each c In Children
                If String.Equals(c.Key, name, StringComparison.OrdinalIgnoreCase) Then Return c.Value
            Next
            If Not create Then Return Nothing
            Dim made As New SAFParams
            Children.Add(New KeyValuePair(Of String, SAFParams)(name, made))
            Return made
        End Function

        ''' <summary>Follows the keys from this entry; an empty key names the entry itself.</summary>
        Public Function Path(keys As IEnumerable(Of Object), create As Boolean) As SAFParams
            Dim node As SAFParams = Me
            For Each key In keys
                If node Is Nothing Then Return Nothing
                If CStr(key) <> "" Then node = node.Child(key, create)
            Next
            Return node
        End Function

        Public Shared Function Flatten(keys As Object) As List(Of Object)
            Dim list As New List(Of Object)
            If TypeOf keys Is Array Then
                For Each k In DirectCast(keys, Array)
                    list.AddRange(Flatten(k))
                Next
            Else
                list.Add(keys)
            End If
            Return list
        End Function

        Public Function Exists(name As String) As Boolean Implements ISAFParams.Exists
            Return Child(name, False) IsNot Nothing
        End Function

        Public Property ParamsValue(keys As Object) As Object Implements ISAFParams.ParamsValue
            Get
                Dim node = Path(Flatten(keys), False)
                Return If(node Is Nothing, Nothing, node.Value)
            End Get
            Set(value As Object)
                Path(Flatten(keys), True).Value = value
            End Set
        End Property

        ''' <summary>The entries of params as "path=value; …", for the log.</summary>
        Public Shared Function Text(params As ISAFParams) As String
            Dim p = TryCast(params, SAFParams)
            Return If(p Is Nothing, "", String.Join("; ", p.Entries()))
        End Function

        ''' <summary>Every entry below this one as "path=value", for the log.</summary>
        Public Function Entries(Optional prefix As String = "") As List(Of String)
            Dim list As New List(Of String)
            For Each c In Children
                Dim name = If(prefix = "", c.Key, prefix & "." & c.Key)
                If c.Value.Value IsNot Nothing Then list.Add(name & "=" & Describe(c.Value.Value))
                list.AddRange(c.Value.Entries(name))
            Next
            Return list
        End Function

        Public Shared Function Describe(value As Object) As String
            If TypeOf value Is String OrElse TypeOf value Is Boolean Then Return CStr(value)
            If TypeOf value Is Array Then
                Dim parts As New List(Of String)
                For Each v In DirectCast(value, Array)
                    parts.Add(Describe(v))
                Next
                Return "{" & String.Join(", ", parts) & "}"
            End If
            If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss")
            If TypeOf value Is IFormattable Then Return DirectCast(value, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
            Return value.GetType().Name
        End Function
    End Class

End Namespace
