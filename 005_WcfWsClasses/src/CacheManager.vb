' Keeps named groups of cached values in the default MemoryCache, each group being a
' ConcurrentDictionary of CacheItem indexed by item key. Every public method upper-cases the group
' key and goes through GetCacheObj, which creates the group on first use. A lookup on an unknown
' group therefore leaves an empty group behind. Group keys are case-insensitive, but item keys are
' matched exactly. Per-item expiry is enforced only when GetCacheItem runs.
Imports System.Collections.Concurrent
Imports System.Runtime.Caching

''' <summary>
''' Classe per la gestione di oggetti messi in cache.
''' ==============> OBJECT PASSATO PER REFERENCE <--------------
''' </summary>
''' <remarks></remarks>
Public Class CacheManager
    Public Shared Function GetCacheContainer(CacheKey As String) As ConcurrentDictionary(Of String, CacheItem)
        CacheKey = CacheKey.ToUpper
        Return GetCacheObj(CacheKey)
    End Function

    Public Shared Function GetCacheItem(CacheKey As String, ItemKey As String) As CacheItem
        CacheKey = CacheKey.ToUpper
        Dim ConcurrentCollection As ConcurrentDictionary(Of String, CacheItem) = GetCacheObj(CacheKey)
        If ConcurrentCollection IsNot Nothing Then
            Try
                'Cerco elementi scaduti
                Dim RemoveList As List(Of String) = ConcurrentCollection.Where(Function(obj) obj.Value.DateExpiration < Date.Now).Select(Function(k) k.Key).ToList()

                For Each key As String In RemoveList
                    Try
                        Dim removed As CacheItem = Nothing
                        ConcurrentCollection.TryRemove(key, removed)
                    Catch ex As Exception
                    End Try
                Next key
            Catch ex As Exception
            End Try

            'Eseguo il TryGet dell'item
            Dim found As CacheItem = Nothing
            ' A Nothing item key still triggers the purge above but returns Nothing instead of
            ' reaching TryGetValue.
            If ItemKey Is Nothing Then
                Return Nothing
            ElseIf ConcurrentCollection.TryGetValue(ItemKey, found) Then
                Return found
            End If
        End If

        Return Nothing
    End Function

    Public Shared Sub SetCacheItem(CacheKey As String, ItemKey As String, ItemValue As CacheItem)
        CacheKey = CacheKey.ToUpper
        Dim ConcurrentCollection As ConcurrentDictionary(Of String, CacheItem) = GetCacheObj(CacheKey)
        If ConcurrentCollection IsNot Nothing Then
            ' Both branches use the indexer, which adds a missing key or replaces an existing
            ' value.
            If ConcurrentCollection.ContainsKey(ItemKey) Then
                ConcurrentCollection(ItemKey) = ItemValue
            Else
                ConcurrentCollection(ItemKey) = ItemValue
            End If
        End If
    End Sub

    Public Shared Sub RemoveCacheItem(CacheKey As String)
        CacheKey = CacheKey.ToUpper
        Dim ConcurrentCollection As ConcurrentDictionary(Of String, CacheItem) = GetCacheObj(CacheKey)
        If ConcurrentCollection IsNot Nothing Then
            ' This drops the whole group with all its items, not a single item.
            MemoryCache.Default.Remove(CacheKey)
        End If
    End Sub

    Public Shared Function GetList() As MemoryCache
        Return MemoryCache.Default
    End Function

    Private Shared Function GetCacheObj(CacheKey As String, Optional Expiration As Nullable(Of DateTimeOffset) = Nothing) As ConcurrentDictionary(Of String, CacheItem)
        CacheKey = CacheKey.ToUpper
        ' Callers shown here never pass Expiration, so groups get InfiniteAbsoluteExpiration.
        Dim oCacheItemPolicy As New CacheItemPolicy With {
            .AbsoluteExpiration = IIf(Expiration.HasValue, Expiration, ObjectCache.InfiniteAbsoluteExpiration)
        }
        ' If the key already exists, the existing group is kept and the new dictionary is
        ' discarded.
        MemoryCache.Default.AddOrGetExisting(CacheKey, New ConcurrentDictionary(Of String, CacheItem), oCacheItemPolicy)
        Dim ConcurrentCollection As ConcurrentDictionary(Of String, CacheItem) = MemoryCache.Default(CacheKey)
        Return ConcurrentCollection
    End Function
End Class

''' <summary>
''' Pairs a cached value with the date after which GetCacheItem removes it.
''' </summary>
Public Class CacheItem
    Public Property Item() As Object
    Public Property DateExpiration() As Date

    Public Sub New(ByVal it As Object, ByVal Expire As Date)
        Me.Item = it
        Me.DateExpiration = Expire
    End Sub

End Class
