''' <summary>What the profile picture and remember me rest on, tried in process.</summary>
Public Class CacheAndCryptTests
    ''' <summary>
    ''' The second manager finds the value that the first stored, because both read
    ''' MemoryCache.Default, so acquire runs once; Set stores no Nothing, so that key stays empty
    ''' and each later Get for it runs acquire again, taking calls from 1 to 3.
    ''' </summary>
    <Fact>
    Public Sub CacheRunsAcquireOnceAndAgainWhereItGaveNothing()
        Dim calls = 0
        Dim acquire = Function(value As String) Function()
                                                    calls += 1
                                                    Return value
                                                End Function
        Dim cache As ICacheManager = New MemoryCacheManager()
        Assert.Equal("photo", cache.Get("test.photo", acquire("photo")))
        Assert.Equal("photo", New MemoryCacheManager().Get("test.photo", acquire("other")))
        Assert.Equal(1, calls)
        cache.Get("test.none", acquire(Nothing))
        cache.Get("test.none", acquire(Nothing))
        Assert.Equal(3, calls)
    End Sub

    <Fact>
    Public Sub RemoveByPatternRemovesJustTheKeysItMatches()
        Dim cache As ICacheManager = New MemoryCacheManager()
        For Each key In {"OMUser_a", "OMUser_b", "OMUserPhoto_a"}
            cache.Set(key, key, 60)
        Next
        ' The anchored pattern matches both OMUser_ keys but not OMUserPhoto_a, where "OMUser" is
        ' followed by "P".
        cache.RemoveByPattern("^OMUser_")
        Assert.Equal({False, False, True}, {"OMUser_a", "OMUser_b", "OMUserPhoto_a"}.Select(AddressOf cache.IsSet))
    End Sub

    <Fact>
    Public Sub CryptHidesTheTextInCookieSafeCharactersAndGetsItBack()
        Dim crypt As New Crypt()
        Dim secret = crypt.encrypt("pass word")
        ' URL-token base64 holds only letters, digits, "-" and "_".
        Assert.Matches("^[\w-]+$", secret)
        Assert.DoesNotContain("pass word", secret)
        Assert.Equal("pass word", crypt.decrypt(secret))
    End Sub
End Class
