Imports System.Runtime.Caching
Imports System.Web
Imports System.Web.Caching
''' <summary>
''' Get returns the type's default for a missing key, so a stored default value looks the same as an
''' absent one. Use IsSet to tell them apart.
''' </summary>
Public Interface ICacheManager
    ''' <summary>
    ''' get cache
    ''' </summary>
    ''' <param name="key">access key</param>
    ''' <returns>value contained in key (return ‘default’, if the key is not included)</returns>
    Function [Get](Of T)(ByVal key As String) As T

    ''' <summary>
    ''' add the value associated with a particular key within the cache
    ''' </summary>
    ''' <param name="key">access key</param>
    ''' <param name="data">value</param>
    ''' <param name="cacheTime">cache retention period (minutes)</param>
    Sub [Set](ByVal key As String, ByVal data As Object, ByVal cacheTime As Integer)
    ''' <summary>
    ''' confirm that the value of such key is cached in
    ''' </summary>
    ''' <param name="key">access key</param>
    ''' <returns>result</returns>
    Function IsSet(ByVal key As String) As Boolean
    ''' <summary>
    ''' deletion of cache values for key
    ''' </summary>
    ''' <param name="key">access key</param>
    Sub Remove(ByVal key As String)
    ''' <summary>
    ''' delete all cache values whose keys match the pattern
    ''' </summary>
    ''' <param name="pattern">pattern to match</param>
    Sub RemoveByPattern(ByVal pattern As String)
    ''' <summary>
    ''' delete all cache values
    ''' </summary>
    Sub Clear()
End Interface
