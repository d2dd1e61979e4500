'采集进程: admin_Collect.GatHerProcess(规则名, 模式, 调用者) 建立. CreateTask 建立的第一个任务为列表页(TK1), 第二个为内容页(TK2).
'设置 init 后在本次请求中执行整个采集: 先取内容页, 再取列表页, 按设置的名称 "处理过程([arguments])" 回调调用者的处理过程.
Public Class TGatherProcess
    ''' <summary>
    ''' charset is handed to every fetch in Run. onprogress and oncomplete hold handler names in the
    ''' "name(arguments)" form. Count is read by the progress callback, and iPage and itemsize are
    ''' kept here for the owner's handlers to read and set.
    ''' </summary>
    Public ID, mode, charset, onprogress, oncomplete As String
    Public Count, iPage, itemsize As Integer
    Public startTime As Object
    Private ReadOnly Owner As Object, Collect As admin_Collect
    Private ReadOnly Tasks As New List(Of TGatherTask)

    Public Sub New(ByVal ID As String, ByVal mode As String, ByVal owner As Object, ByVal collect As admin_Collect)
        Me.ID = ID : Me.mode = mode : Me.Owner = owner : Me.Collect = collect
    End Sub

    Public Function CreateTask() As TGatherTask
        CreateTask = New TGatherTask()
        Tasks.Add(CreateTask)
    End Function

    ''' <summary>
    ''' Setting this property runs the whole gather before the assignment returns. The value is the
    ''' name of the owner's first handler, which receives this process so it can create tasks and
    ''' set charset before any fetch.
    ''' </summary>
    Public WriteOnly Property init As String
        Set(ByVal value As String)
            Run(value)
        End Set
    End Property

    Private Sub Run(ByVal oninit As String)
        Dim done, lists As Integer
        Handle(oninit, Me)
        Do
            ' Taking the last task that still has URLs means content pages queued by a list page's
            ' onsuccess are all fetched before the next list page.
            Dim task As TGatherTask = Tasks.LastOrDefault(Function(t) t.Count > 0)
            If task Is Nothing Then Exit Do
            Dim url As String = task.Shift(), txt As String = Nothing, err As Exception = Nothing
            ' lists counts only fetches from the first task created, the list-page task.
            If task Is Tasks(0) Then lists += 1
            Try
                txt = Collect.HttpText(url, charset)
            Catch ex As Exception
                err = ex
            End Try
            If err Is Nothing Then
                Handle(task.onsuccess, txt, url)
            Else
                ' The status is the HTTP status code when the server sent a response, and 0 for
                ' failures with no response, such as a refused connection or a bad charset name.
                Dim status As Object = If(TypeOf err Is Net.WebException AndAlso CType(err, Net.WebException).Response IsNot Nothing, CInt(CType(CType(err, Net.WebException).Response, Net.HttpWebResponse).StatusCode), 0)
                Handle(task.onerror, status, err.Message, url)
            End If
            done += 1
            '进度: 已完成 = b - Count + 1, 总数 = 每页条数 × Count + a
            Handle(onprogress, lists, done + Count - 1, url)
        Loop
        Handle(oncomplete)
    End Sub

    '回调 "名称([arguments])" 中的名称
    Private Sub Handle(ByVal handler As String, ByVal ParamArray args() As Object)
        ' Only the text before "(" is used as the method name, so any arguments written in the
        ' handler string are ignored. An empty name skips the call.
        If handler <> "" Then CallByName(Owner, Split(handler, "(")(0), CallType.Method, args)
    End Sub
End Class

'采集任务: 待采集网址的队列
Public Class TGatherTask
    Public onsuccess, onerror As String
    Private ReadOnly Urls As New Queue(Of String)

    '加入一个网址或一组网址, 空网址不加入
    Public Sub Add(ByVal x As Object)
        If IsArray(x) Then
            For Each u As Object In x
                Add(u)
            Next
        ElseIf "" & x <> "" Then
            Urls.Enqueue(x)
        End If
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Urls.Count
        End Get
    End Property

    Friend Function Shift() As String
        ' Dequeue throws on an empty queue. Run only calls this on a task whose Count is above
        ' zero.
        Return Urls.Dequeue()
    End Function
End Class
