' Builds stored play strings from admin-entered video sources and addresses, and moves videos
' between categories. transferUrl pairs a comma list of sources with a comma list of address
' blocks by position, writing "source$$addresses" entries joined by "$$$". repairUrlForm takes
' parallel comma lists of address blocks and source names. It maps each source name to a player id
' through getReferedId, then passes each block with that id to repairStr, which numbers the
' block's lines as episodes. VideoSetType reads posted fields, checks their format, runs one batch
' update, then logs and redirects.
Imports System.Text.RegularExpressions
Partial Public Class content
    '-------------------盗链转换开始-------------------
    Public Function transferUrl(ByVal fromStr As String, ByVal playStr As String) As String
        Dim urlTemp As String = ""
        If Fun.isNul(fromStr) And Fun.isNul(playStr) Then
            transferUrl = ""
        Else
            ' "$$" is removed from both inputs and "##" from the addresses, so the text cannot
            ' already contain the separators this method writes.
            fromStr = Fun.replaceStr(fromStr, "$$", "")
            playStr = Fun.replaceStr(Fun.replaceStr(playStr, "##", ""), "$$", "")
            playStr = Fun.replaceStr(playStr, Chr(10), "")
            ' Each line of an address block becomes one "##"-joined entry, e.g. "x" CR LF "y,z"
            ' becomes "x##y,z".
            playStr = Fun.replaceStr(playStr, Chr(13), "##")
            playStr = Fun.trimOuterStr(playStr, "##")   '去掉左右两边的##
            fromStr = Fun.trimOuterStr(fromStr, ",")    '去掉串左右两边的,号
            playStr = Fun.trimOuterStr(playStr, ",")    '去掉串左右两边的,号
            Dim fromStrArr() As String = Split(fromStr, ",")     '将来源串组转成数组
            Dim vUBound As Integer = UBound(fromStrArr)           '取数组最大下标
            Dim playStrArr() As String = Split(playStr, ",")     '将地址串组转成数组
            Dim formUBound As Integer = UBound(playStrArr)        '取数组最大下标
            ' Sources and addresses pair by position, so their comma counts must match; otherwise
            ' Fun.die is called with an incomplete-input message.
            If vUBound <> formUBound Then
                Call Fun.die("来源或者地址没有填写完整")
            End If
            ' A single pair is written directly, without the loop's emptiness checks, so source
            ' "A" with an empty address yields "A$$".
            If vUBound = 0 Then
                '只有一项
                transferUrl = Trim(fromStrArr(0)) + "$$" + Trim(playStrArr(0))
            Else      '大于1项需要循环替换
                Dim i As Integer
                For i = 0 To vUBound
                    ' With sources "A,B" and the addresses above, the result is "A$$x##y$$$B$$z".
                    ' A pair with an empty address is dropped without error.
                    If Not Fun.isNul(fromStrArr(i)) And Not Fun.isNul(playStrArr(i)) Then
                        urlTemp = Trim(urlTemp) & Trim(fromStrArr(i)) & "$$" & Trim(Fun.trimOuterStr(playStrArr(i), "##")) & "$$$"
                    Else
                        ' An address with no source calls Fun.die, while a source with no address
                        ' is only skipped.
                        If Fun.isNul(fromStrArr(i)) And Not Fun.isNul(playStrArr(i)) Then
                            Call Fun.die("来源没有填写完整")
                        End If
                    End If
                Next
                ' Removes the "$$$" left after the last appended entry.
                transferUrl = Fun.trimOuterStr(urlTemp, "$$$")
            End If
        End If
    End Function

    '外部盗用处理开始
    '取出外部和内部的地址(默认网址.如A,1,2,3,4,5$$$B,1,2,3,4,5,6)
    Function repairUrlForm(ByVal vstr As String, ByVal formstr As String) As String
        Dim tem As String = ""
        Dim vArr() As String = Split(Fun.trimOuterStr(vstr, ","), ",") '去掉串左右两边的,号后将串组转成数组
        Dim vArrUBound As Integer = UBound(vArr)
        Dim formArr() As String = Split(Fun.trimOuterStr(formstr, ","), ",") '去掉串左右两边的,号后将串组转成数组
        Dim formArrUBound As Integer = UBound(formArr)
        Dim i As Integer
        ' When the counts differ, tem stays empty and an empty string is returned instead of an
        ' error.
        If vArrUBound <> formArrUBound Then
            '地址和服务器没有一一对应关系时不处理
        Else
            For i = 0 To vArrUBound
                ' A blank address keeps its slot as an empty entry, so later positions still match
                ' the source list.
                If Trim(vArr(i)) <> "" Then
                    tem = tem & repairStr(vArr(i), getReferedId(formArr(i))) & ","
                Else
                    tem = tem & ","
                End If
            Next
        End If
        repairUrlForm = Fun.trimOuterStr(tem, ",")
    End Function

    '取播放器类型
    Function getReferedId(ByVal str As String) As String
        If InStr(str, "优酷") > 0 Then
            getReferedId = "youku"
        ElseIf InStr(str, "土豆高清") > 0 Then
            getReferedId = "hd_tudou"
        ElseIf InStr(str, "土豆") > 0 Then
            getReferedId = "tudou"
        ElseIf InStr(str, "奇艺") > 0 Then
            getReferedId = "qiyi"
        ElseIf InStr(str, "新浪高清") > 0 Then
            getReferedId = "hd_iask"
        ElseIf InStr(str, "搜狐高清") > 0 Then
            getReferedId = "hd_sohu"
        ElseIf InStr(str, "天线高清") > 0 Then
            getReferedId = "hd_openv"
        ElseIf InStr(str, "56高清") > 0 Then
            getReferedId = "hd_56"
        ElseIf InStr(str, "56") > 0 Then
            getReferedId = "56"
        ElseIf InStr(str, "搜狐") > 0 Then
            getReferedId = "sohu"
        ElseIf InStr(str, "新浪") > 0 Then
            getReferedId = "iask"
        ElseIf InStr(str, "六间房") > 0 Then
            getReferedId = "6rooms"
        ElseIf InStr(str, "qq") > 0 Then
            getReferedId = "qq"
        ElseIf InStr(str, "youtube") > 0 Then
            getReferedId = "youtube"
        ElseIf InStr(str, "17173") > 0 Then
            getReferedId = "17173"
        ElseIf InStr(str, "ku6视频") > 0 Then
            getReferedId = "ku6"
        ElseIf InStr(str, "FLV") > 0 Then
            getReferedId = "flv"
        ElseIf InStr(str, "SWF") > 0 Then
            getReferedId = "swf"
        ElseIf InStr(str, "real") > 0 Then
            getReferedId = "real"
        ElseIf InStr(str, "media") > 0 Then
            getReferedId = "media"
        ElseIf InStr(str, "快播") > 0 Then
            getReferedId = "qvod"
        ElseIf InStr(str, "ppstream") > 0 Then
            getReferedId = "pps"
        ElseIf InStr(str, "迅播高清") > 0 Then
            getReferedId = "gvod"
        ElseIf InStr(str, "远古高清") > 0 Then
            getReferedId = "wp2008"
        ElseIf InStr(str, "ppvod高清") > 0 Then
            getReferedId = "ppvod"
        ElseIf InStr(str, "播客CC") > 0 Then
            getReferedId = "cc"
        ElseIf InStr(str, "皮皮影音") > 0 Then
            getReferedId = "pipi"
        ElseIf InStr(str, "激动") > 0 Then
            getReferedId = "joy"
        ElseIf InStr(str, "百度影音") > 0 Then
            getReferedId = "bdhd"
        Else
            ' Unmatched names return this fallback text, which repairStr then writes in the player
            ' id position.
            getReferedId = "找不到播放器"
        End If
    End Function

    Function repairStr(ByVal vstr As String, ByVal formstr As String) As String 'formstr播放器ID
        ' The counter is declared as a String, and episode + 1 converts it to a number and back,
        ' so it reads "1", "2" and so on.
        Dim episode As String = 1
        ' Concatenating with "" turns a Nothing argument into an empty string before Replace and
        ' Split run.
        vstr = "" & vstr
        Dim playStr As String = ""
        ' Removing LF and then splitting on CR handles both CRLF and bare CR line endings.
        vstr = Replace(vstr, Chr(10), "")
        Dim vs() As String = Split(vstr, Chr(13))
        Dim i As Integer
        For i = 0 To UBound(vs)
            If Not Fun.isNul(vs(i)) Then
                ' Each non-empty line gives one CRLF line, an episode. For "a" with id "flv":
                ' "第1集$a$flv".
                playStr = playStr & "第" & episode & "集" & "$" & Trim(vs(i)) & "$" & formstr & Chr(13) & Chr(10)
                ' The counter advances only on non-empty lines, so blank lines leave no gaps in
                ' the episode numbers.
                episode = episode + 1
            End If
        Next
        ' The result keeps the CRLF written after the last episode.
        repairStr = playStr
    End Function
    '-------------------盗链转换结束-------------------

    Public Sub VideoSetType()
        Dim ids, toType As String
        toType = Fun.getForm("movetype", "post")
        ' Spaces are stripped, so "3, 5" becomes "3,5" before the format check.
        ids = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
        If Fun.isNul(ids) Then
            Fun.die("请选择需要移动分类的数据")
        End If
        ' The category must be one optionally signed integer, and the ids must be a comma list of
        ' them. "3,5" passes, while "3,,5" or "3a" calls Fun.die.
        If Not Regex.IsMatch("" & toType, "^-?\d+$") OrElse Not Regex.IsMatch("" & ids, "^-?\d+(,-?\d+)*$") Then
            Fun.die("分类或数据ID格式不正确")
        End If
        ' The checked values are concatenated into one statement that sets the category of every
        ' listed id.
        conn.db("update {pre}video set {pre}type=" & toType & " where {pre}id in(" & ids & ")", "execute")
        admin.InsertLog(1, "数据→视频管理→批量移动（将视频ID为:[" & ids & "]的视频移动到分类ID为:[" & toType & "]下）")
        ' Runs after the update and the log entry, using the referring page from Fun.getRefer.
        Fun.alertMsg("", Fun.getRefer())
    End Sub


End Class
