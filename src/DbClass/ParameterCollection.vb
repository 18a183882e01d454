' Holds IDataParameter objects in a CollectionBase list and finds them by name for
' IDataParameterCollection. The name-based members walk the list from the start with a
' case-insensitive StrComp, so the first entry whose ParameterName matches wins. The object-based
' IList and ICollection members pass straight through to the inner ArrayList.
Imports System.Data
Imports System.Data.SqlClient

Namespace DbClass

#Region "<<ParameterCollection>>"

Public Class ParameterCollection
    Inherits CollectionBase
    Implements IDataParameterCollection

    ''' <summary>
    ''' Get returns the first match or Nothing. Set replaces the first match, or appends the
    ''' value when no entry has that name.
    ''' </summary>
    Public Default Property Item(ByVal parameterName As String) As Object Implements IDataParameterCollection.Item

        Get
            For Each value As IDataParameter In List
                ' Text comparison ignores case, so a lookup for "@id" returns a parameter named
                ' "@ID". Every entry must be an IDataParameter or the For Each cast fails.
                If StrComp(value.ParameterName, parameterName, CompareMethod.Text) = 0 Then Return value
            Next
            Return Nothing
        End Get

        Set(ByVal Value As Object)
            ' Reuses the name search, so assigning to a known name replaces that slot and keeps
            ' its position.
            Dim i As Integer = IndexOf(parameterName)
            If i >= 0 Then List(i) = Value Else List.Add(Value)
        End Set

    End Property

    Public Function Contains(ByVal parameterName As String) As Boolean Implements IDataParameterCollection.Contains

        For Each value As IDataParameter In List
            If StrComp(value.ParameterName, parameterName, CompareMethod.Text) = 0 Then Return True
        Next

        Return False

    End Function

    Public Function IndexOf(ByVal parameterName As String) As Integer Implements IDataParameterCollection.IndexOf

        ' An index loop is used so the position can be returned; -1 means no entry has that name.
        For i As Integer = 0 To List.Count - 1

            Dim Value As IDataParameter = List.Item(i)

            If StrComp(Value.ParameterName, parameterName, CompareMethod.Text) = 0 Then

                Return i

            End If

        Next

        Return -1

    End Function

    Public Overloads Sub RemoveAt(ByVal parameterName As String) Implements IDataParameterCollection.RemoveAt

        For i As Integer = 0 To List.Count - 1

            Dim Value As IDataParameter = List.Item(i)

            If StrComp(Value.ParameterName, parameterName, CompareMethod.Text) = 0 Then

                ' Only the first match is removed. Exit Sub is needed because the loop bound was
                ' fixed before the removal. An unmatched name leaves the list unchanged.
                List.RemoveAt(i)
                
                Exit Sub

            End If

        Next

    End Sub

    Public Function Contains(ByVal value As Object) As Boolean Implements IList.Contains
        ' The object-based members below work on InnerList directly, so CollectionBase's OnInsert,
        ' OnRemove and OnValidate hooks are not raised for them. Add and the Item setter go
        ' through List and do raise those hooks.
        Return (InnerList.Contains(value))
    End Function

    Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements ICollection.CopyTo
        InnerList.CopyTo(array, index)
    End Sub

    Public Function IndexOf(ByVal value As Object) As Integer Implements IList.IndexOf
        Return (InnerList.IndexOf(value))
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As Object) Implements IList.Insert
        InnerList.Insert(index, value)
    End Sub

    Public Function Add(ByVal item As IDataParameter) As Integer
        ' Returns the index at which the parameter was appended.
        Return List.Add(item)
    End Function

    Public ReadOnly Property IsFixedSize() As Boolean Implements IList.IsFixedSize
        Get
            Return InnerList.IsFixedSize
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements IList.IsReadOnly
        Get
            Return InnerList.IsReadOnly
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            Return InnerList.IsSynchronized
        End Get
    End Property

    Public Sub Remove(ByVal value As Object) Implements IList.Remove
        InnerList.Remove(value)
    End Sub

    Public Overloads Sub RemoveAt(ByVal index As Integer) Implements IList.RemoveAt
        InnerList.RemoveAt(index)
    End Sub

    Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            Return InnerList.SyncRoot
        End Get
    End Property

End Class

#End Region

End Namespace
