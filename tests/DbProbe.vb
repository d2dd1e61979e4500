Imports Xunit

' Test helper, served by the test copy of the site at /admin/ajax/dbprobe.aspx: runs
' MainClass_DB.db(sql, type) inside a real request and writes what it returned.
Public Class DbProbeHandler
    Implements IHttpHandler

    ''' <summary>
    ''' False makes the page framework create a new handler for every request.
    ''' </summary>
    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' GetValues returns Nothing when no value field was posted, so an empty array is passed
        ' instead.
        Dim kind = context.Request.Form("type"), values As Object() = If(context.Request.Form.GetValues("value"), {})
        Dim r As Object = New MainClass.MainClass_DB().db(context.Request.Form("sql"), kind, values)
        Dim out As String
        ' The shape of db's result depends on the type passed in.
        Select Case kind
            Case "count"
                ' An empty result, such as max over no rows, is written as "Nothing".
                out = If(r Is Nothing, "Nothing", CStr(r))
            Case "array"
                ' The result is read as [column, row]: one row of two columns gives 1x0 plus its
                ' first row, and no rows gives 1x-1.
                out = UBound(r, 1) & "x" & UBound(r, 2) & If(UBound(r, 2) >= 0, ":" & r(0, 0) & "," & r(1, 0), "")
            Case "execute"
                ' An update gives an Integer count of rows; otherwise the first item of the result
                ' is written, such as c.
                out = If(TypeOf r Is Integer, CStr(r), CStr(r(0)))
            Case Else
                ' For any other type the result is read as a data reader: the first row's first
                ' column is written as name=value.
                r.Read()
                out = r.GetName(0) & "=" & r(0)
        End Select
        context.Response.Write(out)
    End Sub
End Class

<Collection("site")>
Public Class DbTests
    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
        ' xUnit builds a new instance for every test, so cms_Task is reset to these three rows
        ' each time; row 2's NULL URL shows up as an empty second value in the array case.
        site.Execute("delete from cms_Task; insert into cms_Task(cms_id,cms_TaskName,cms_TaskURL) values (1,'a','u1'),(2,'b',NULL),(3,'c','u3')")
    End Sub

    <Theory>
    <InlineData("execute", "update {pre}Task set {pre}Remark='r' where {pre}id>1", "2")>
    <InlineData("execute", "select {pre}TaskName from {pre}Task where {pre}id=3", "c")>
    <InlineData("count", "select top 1 {pre}TaskName from {pre}Task order by {pre}id desc", "c")>
    <InlineData("count", "select max({pre}sort) from {pre}link where {pre}id<0", "Nothing")>
    <InlineData("array", "select {pre}id,{pre}TaskURL from {pre}Task where {pre}id=2", "1x0:2,")>
    <InlineData("array", "select {pre}id,{pre}TaskURL from {pre}Task where {pre}id<0", "1x-1")>
    <InlineData("", "select {pre}TaskName from {pre}Task order by {pre}id", "cms_TaskName=a")>
    Public Sub DbAnswersEachSqlType(ByVal type As String, ByVal sql As String, ByVal expected As String)
        ' The empty second argument is passed where the content tests give the action.
        Assert.Equal(expected, Site.Request("dbprobe", "", "type", type, "sql", sql))
    End Sub

    <Fact>
    Public Sub DbBindsQuestionMarksToTheGivenValuesInOrder()
        ' The two ? marks are bound in order, Remark to it's and TaskName to b, matching one row;
        ' the quote must survive the binding.
        Assert.Equal("1", Site.Request("dbprobe", "", "type", "execute", "sql", "update {pre}Task set {pre}Remark=? where {pre}TaskName=?", "value", "it's", "value", "b"))
        Assert.Equal("it's", Site.Request("dbprobe", "", "type", "count", "sql", "select {pre}Remark from {pre}Task where {pre}id=?", "value", "2"))
    End Sub
End Class
