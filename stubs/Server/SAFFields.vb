' Part of the stand-in for the framework's server: the field list of the generic data object.
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Server

    Public Class SAFProperty
        Implements ISAFProperty
        Public Property Name As String = "" Implements ISAFProperty.Name
        Public Property Value As Object Implements ISAFProperty.Value
    End Class

    Public Class SAFField
        Implements ISAFField

        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)

        Public Property Name As String = "" Implements ISAFField.Name
        Public Property FType As SAFDataType Implements ISAFField.FType
        Public Property Size As Integer Implements ISAFField.Size
        Public Property IndexType As IndexTypeEnum Implements ISAFField.IndexType
        Public Property LinkAttributes As LinkAttributeEnum Implements ISAFField.LinkAttributes
        Public Property LinkObject As String = "" Implements ISAFField.LinkObject
        Public Property LinkQuery As String = "" Implements ISAFField.LinkQuery
        Public Property DefaultValue As Object Implements ISAFField.DefaultValue
        Public ReadOnly Property LinkProperty As ISAFProperty = New SAFProperty() Implements ISAFField.LinkProperty

        Public Property Attributes(index As ISAFFieldAttributeEnum) As Object Implements ISAFField.Attributes
            Get
                Dim value As Object = Nothing
                mAttributes.TryGetValue(index, value)
                Return value
            End Get
            Set(value As Object)
                mAttributes(index) = value
            End Set
        End Property

        ''' <summary>The storage kind of FType; the ranges are those of SAFDataType.</summary>
        Public ReadOnly Property Kind As FieldKind
            Get
                Select Case CInt(FType)
                    Case 3, 10 To 99 : Return FieldKind.Int
                    Case 4, 5, 100 To 199 : Return FieldKind.Real
                    Case 300 To 399 : Return FieldKind.Date
                    Case 400 To 499 : Return FieldKind.Bool
                    Case 500 To 599 : Return FieldKind.Link
                    Case Else : Return FieldKind.Text
                End Select
            End Get
        End Property

        Public ReadOnly Property IsLink As Boolean
            Get
                Return Kind = FieldKind.Link OrElse LinkObject <> ""
            End Get
        End Property

        ' The SQLite column type of each kind, in the order of FieldKind.
        Private Shared ReadOnly SqlTypes As String() = {"INTEGER", "REAL", "TEXT", "DATETIME", "BIT", ""}

        ''' <summary>The SQLite column type of the field's kind.</summary>
        Public ReadOnly Property SqlType As String
            Get
                Return SqlTypes(Kind)
            End Get
        End Property

        ''' <summary>A field from a column of a table or view, typed by the column's declared type.</summary>
        Public Shared Function FromColumn(name As String, sqlType As String) As SAFField
            Dim types = {SAFDataType.SAFDataType_I4, SAFDataType.SAFDataType_R8, SAFDataType.SAFDataType_STR, SAFDataType.atDateTime, SAFDataType.atBoolean}
            Dim i = Array.IndexOf(SqlTypes, sqlType.ToUpperInvariant())
            Return New SAFField With {.Name = name, .FType = If(i < 0 OrElse i >= types.Length, SAFDataType.SAFDataType_STR, types(i))}
        End Function
    End Class

    Public Enum FieldKind
        Int
        Real
        Text
        [Date]
        Bool
        Link
    End Enum

    Public Class SAFFields
        Implements ISAFFields

        Private ReadOnly mList As New List(Of ISAFField)

        Public Sub Clear() Implements ISAFFields.Clear
            mList.Clear()
        End Sub

        Public Function newField() As ISAFField Implements ISAFFields.newField
            Return New SAFField()
        End Function

        Public Sub Add(field As ISAFField) Implements ISAFFields.Add
            mList.Add(field)
        End Sub

        Public ReadOnly Property Count As Integer Implements ISAFFields.Count
            Get
                Return mList.Count
            End Get
        End Property

        ''' <summary>The named field, or Nothing.</summary>
        Public Function Item(name As String) As SAFField
            For Each f As SAFField In mList
                If String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase) Then Return f
            Next
            Return Nothing
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator()
        End Function
    End Class

End Namespace
