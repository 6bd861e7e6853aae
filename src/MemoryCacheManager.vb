Imports System.Runtime.Caching
Imports System.Text.RegularExpressions

''' <summary>
''' ICacheManager over MemoryCache.Default, so every instance, one a request, shares the one cache.
''' </summary>
Public Class MemoryCacheManager
    Implements ICacheManager

    Private ReadOnly Property Cache As ObjectCache
        Get
            Return MemoryCache.Default
        End Get
    End Property

    Public Function [Get](Of T)(ByVal key As String) As T Implements ICacheManager.Get
        Return CType(Cache(key), T)
    End Function

    ''' <summary>
    ''' Keeps data for cacheTime minutes. Nothing (which MemoryCache refuses) and a cacheTime of 0 store nothing.
    ''' </summary>
    Public Sub [Set](ByVal key As String, ByVal data As Object, ByVal cacheTime As Integer) Implements ICacheManager.Set
        If data Is Nothing OrElse cacheTime <= 0 Then Return
        Cache.Set(key, data, DateTimeOffset.Now.AddMinutes(cacheTime))
    End Sub

    Public Function IsSet(ByVal key As String) As Boolean Implements ICacheManager.IsSet
        Return Cache.Contains(key)
    End Function

    Public Sub Remove(ByVal key As String) Implements ICacheManager.Remove
        Cache.Remove(key)
    End Sub

    ''' <summary>
    ''' Removes the keys that the regular expression matches.
    ''' </summary>
    Public Sub RemoveByPattern(ByVal pattern As String) Implements ICacheManager.RemoveByPattern
        Dim regex As New Regex(pattern)
        For Each key In Cache.Select(Function(item) item.Key).Where(Function(name) regex.IsMatch(name)).ToList()
            Remove(key)
        Next
    End Sub

    Public Sub Clear() Implements ICacheManager.Clear
        RemoveByPattern("")
    End Sub
End Class
