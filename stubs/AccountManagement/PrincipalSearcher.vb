' Stand-in for Mono's missing System.DirectoryServices.AccountManagement: finds all local accounts of the
' query filter's context (the code filters the results itself).
Public Class PrincipalSearcher
    Implements IDisposable

    Private ReadOnly queryFilter As Principal

    Public Sub New(queryFilter As Principal)
        Me.queryFilter = queryFilter
    End Sub

    ''' <summary>
    ''' A filter that is not a UserPrincipal throws InvalidCastException here, whereas the library
    ''' also searches with group filters.
    ''' </summary>
    Public Function FindAll() As PrincipalSearchResult(Of Principal)
        Return New PrincipalSearchResult(Of Principal)(DirectCast(queryFilter, UserPrincipal).Context.ReadUsers())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class PrincipalSearchResult(Of T)
    Implements IEnumerable(Of T), IDisposable

    Private ReadOnly items As IEnumerable(Of T)

    Friend Sub New(items As IEnumerable(Of T))
        Me.items = items
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return items.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
