'采集映射表: open(id) 打开一张键值表(如 列表页链接→图片地址), 同一 id 的条目在进程内保留, 后续的采集处理可以读回
Public Class TMappingFile
    ''' <summary>
    ''' This is shared by every instance in the application, so tables outlive the request that
    ''' filled them. Each access locks on this one object because concurrent requests can open the
    ''' same id.
    ''' </summary>
    Private Shared ReadOnly Files As New Dictionary(Of String, Dictionary(Of String, Object))
    ''' <summary>
    ''' An instance that is never opened writes to this private table, which no other instance can
    ''' reach.
    ''' </summary>
    Private Items As New Dictionary(Of String, Object)

    Public Sub open(ByVal id As String, ByVal flag As Boolean)
        SyncLock Files
            ' For a known id, TryGetValue points Items at the stored table, so two instances
            ' opened with the same id read and write the same entries.
            If Not Files.TryGetValue(id, Items) Then
                Items = New Dictionary(Of String, Object)
                Files(id) = Items
            End If
        End SyncLock
    End Sub

    '不存在的键返回 Nothing
    Default Public Property Item(ByVal key As String) As Object
        Get
            Dim v As Object = Nothing
            SyncLock Files
                Items.TryGetValue(key, v)
            End SyncLock
            Return v
        End Get
        Set(ByVal value As Object)
            SyncLock Files
                Items(key) = value
            End SyncLock
        End Set
    End Property

    Public Function Exists(ByVal key As String) As Boolean
        SyncLock Files
            Return Items.ContainsKey(key)
        End SyncLock
    End Function

    Public Sub Remove(ByVal key As String)
        SyncLock Files
            Items.Remove(key)
        End SyncLock
    End Sub

    ''' <summary>
    ''' This clears the entries but leaves the id registered, so a later open gets the same, now
    ''' empty, table.
    ''' </summary>
    Public Sub RemoveAll()
        SyncLock Files
            Items.Clear()
        End SyncLock
    End Sub
End Class
