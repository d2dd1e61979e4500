' Provides helpers for template rendering: turning a type code into a list link, filling product
' loop fields, reading category data from the {pre}type table, finding a field's column in query
' results, and loading files through the application cache. ClassID3Name walks the table upward
' through upid, and getTypeIds walks it downward. loadFileOnCache calls the cache field's chkCache
' and then getCache, and on a miss it loads the file and stores it with setCache.
Partial Public Class MainClass_Template
    Private cache As Object
    Public Function typelink(ByVal fieldVals As String, ByVal attr As Object) As String
        Dim [getType], go_link, tempWhere As String
        ' attr is read as a dictionary, so a missing "where" key gives an empty filter.
        If attr.ContainsKey("where") Then tempWhere = attr("where") Else tempWhere = ""
        ' Example: a where text of "type=1 and x" gives "1", which maps to "news"; codes outside 0
        ' to 10 are kept as they are.
        [getType] = Fun.StrSlice(tempWhere, "type=", " ")
        Select Case [getType]
            Case "0"
                [getType] = "video"
            Case "1"
                [getType] = "news"
            Case "2"
                [getType] = "product"
            Case "3"
                [getType] = "manager"
            Case "4"
                [getType] = "user"
            Case "5"
                [getType] = "photo"
            Case "6"
                [getType] = "help"
            Case "7"
                [getType] = "topic"
            Case "8"
                [getType] = "club"
            Case "9"
                [getType] = "brand"
            Case "10"
                [getType] = "space"
        End Select
        ' user and club links are built from sitePath, manager links are relative, and every other
        ' type goes through getLink with "list".
        Select Case [getType]
            Case "user"
                go_link = "/" & Fun.getConfig("sitePath") & "user/?list/" & fieldVals & Fun.getConfig("fileSuffix")
            Case "club"
                go_link = "/" & Fun.getConfig("sitePath") & "club/?list/" & fieldVals & Fun.getConfig("fileSuffix")
            Case "manager"
                go_link = "?list/" & fieldVals & Fun.getConfig("fileSuffix")
            Case Else
                go_link = getLink(fieldVals, "list", [getType])
        End Select
        Return go_link
    End Function
    Public Function tempProductLoop(ByVal fieldName As String, ByVal str As String, ByVal fieldVal As String, ByVal fieldVals As String) As String
        Select Case fieldName
            Case "bindname"
                ' bindname values must be numeric category ids; they are replaced by the category
                ' path from ClassID3Name.
                str = Fun.replacestr(str, fieldVal, ClassID3Name(CInt(fieldVals)))
            Case Else
                str = Fun.replacestr(str, fieldVal, fieldVals)
        End Select
        tempProductLoop = str
    End Function
    '获取根分类的名称
    Public Function ClassID3Name(ByVal iClsID As Integer) As String
        Dim rs As Object, typeName, sql, typePath As String
        Dim id As String
        ' Category 0 means none, so an empty string is returned.
        If iClsID = 0 Then
            ClassID3Name = ""
            Exit Function
        End If
        id = iClsID
        typePath = ""
        If id = "" Then id = 0
        ' Climbs parent links until upid is 0, putting each name and id in front, so the root
        ' comes first. Example: id 7 under root 2 gives root name, markers, 2, then the entry for
        ' 7.
        While Not (id = 0)
            sql = "select {pre}upid,{pre}name from {pre}type where {pre}id=" & id
            rs = conn.db(sql, "")
            If rs.read() Then
                typeName = rs(1).ToString()
                typePath = typeName & "[taldebex:1]" & id & "[taldebex:2]" & typePath
                id = rs(0).ToString()
            Else
                id = 0
                typePath = 0
                rs = Nothing
            End If
        End While
        ClassID3Name = typePath
    End Function
    Public Function getTypeIds(ByVal id As String, ByVal m_type As String) As String
        Dim rs As Object, sql, ids As String
        If id = "" Then
            getTypeIds = "0"
        Else
            ' Val turns a non-numeric id into 0.
            sql = "select {pre}id from {pre}type where {pre}upid=" & Val(id)
            If Not (m_type = "") Then
                sql = "select {pre}id from {pre}type where {pre}upid=" & Val(id) & " and {pre}type=" & Val(m_type)
            End If
            rs = conn.db(sql, "")
            '获取下级分类
            ids = id
            While rs.read()
                ' Child lookups pass no type filter, so m_type limits only the first level.
                ' Example: id 3 with children 5 and 6, where 6 has child 9, gives "3,5,6,9".
                ids = ids & "," & getTypeIds(rs(0).ToString(), "")
            End While
            getTypeIds = ids
        End If
    End Function
    '按字段列返回列值
    Public Function ArrayOrObject(ByVal rsObj As Object, ByVal x As String, ByVal fieldName As String) As String
        Dim field_name, field_arr As String, temp_num, fieldIndex As Integer
        Select Case fieldName
            ' Derived fields are looked up through the column they are computed from.
            Case "bindname", "typename", "typelink"
                fieldName = "type"
            Case "link", "isid", "textlink", "isExistFile"
                fieldName = "id"
        End Select
        If InStr(fieldName, ".") <> 0 Then
            field_name = Fun.replacestr(fieldName, ".", ".{pre}")
        Else
            field_name = "{pre}" & fieldName
        End If

        ' Example: with pre_fields "{pre}id,{pre}type,{pre}name", field "type" is found at
        ' position 9, which leaves "{pre}id," before it and gives index 1. An unknown field falls
        ' back to column 0.
        temp_num = InStrRev(pre_fields & ",", field_name & ",") - 1
        If temp_num < 0 Then temp_num = 0
        field_arr = Mid(pre_fields, 1, temp_num)
        fieldIndex = UBound(Split(field_arr, ","))
        ' A single record is indexed by column, and a two-dimensional array is indexed by column
        ' and row x.
        If Not IsArray(rsObj) Then
            ArrayOrObject = rsObj(fieldIndex).ToString()
        Else
            ArrayOrObject = rsObj(fieldIndex, x)
        End If
    End Function
    '二级缓存函数
    Public Function loadFileOnCache(ByVal fileFlag As String, ByVal filePath As String) As String
        Dim html As String
        Dim v_cacheName As String
        ' The key joins flag and path; setCache lower-cases it.
        v_cacheName = fileFlag & filePath
        ' When cacheStart is not 1, the file is read from disk on every call.
        If cacheStart = 1 Then
            If cache.chkCache(v_cacheName) Then
                loadFileOnCache = cache.getCache(v_cacheName)
            Else
                html = Fun.LoadFile(filePath)
                cache.setCache(v_cacheName, html)
                loadFileOnCache = html
            End If
        Else
            loadFileOnCache = Fun.LoadFile(filePath)
        End If
    End Function
End Class
