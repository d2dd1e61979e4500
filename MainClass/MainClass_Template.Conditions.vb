Imports System.Text.RegularExpressions

Partial Public Class MainClass_Template

    ''' <summary>
    ''' Script engine shared by JSeval and VBeval; each sets the language before calling Eval, so
    ''' the two can take turns on one object.
    ''' </summary>
    Dim objScrCtl 'as object
    'IF语句解析，增加Else语句开始解析
    Function parseandIf(num As Integer, des As String, a As String, b As String) As String
        Dim label As String = ""
        Dim branches As Array
        Dim curNum As Integer
        Dim labelYes As Boolean
        Dim i As Integer
        Dim elseParts As Array
        Dim strHTML As String
        Dim lastflag As String
        Dim temp As String
        Dim mc As MatchCollection
        Dim m As Object
        Dim mGroups As GroupCollection
        Dim ifCondition As String
        Dim ifContent As String
        Dim condition As String
        Dim elseflag As String
        Dim getcontent As String

        '读取一对if  else
        elseflag = a & "elseif" & num & vbCrLf
        ' Markers carry num, so only blocks with this number are handled. With a "{", b "}" and
        ' num 1, the else marker is "{else}1" followed by CRLF.
        lastflag = a & "else" & b & num & vbCrLf

        '查找标记是否成对，取if 内容
        Dim oRegExp As Object = New Regex("\" & a & "if:" & num & "\[taldebex:vbcrlf\]" & vbCrLf & "(.*?)\" & b & "([\s\S]*?)\" & a & "end\s+if\" & b & num & "\[taldebex:vbcrlf\]" & vbCrLf)
        ' Group 1 is the condition, the text after the if marker line up to the first b. Group 2
        ' is the body, matched non-greedily up to the end if marker with the same num.
        mc = oRegExp.Matches(des)

        For Each m In mc
            labelYes = False
            label = ""
            mGroups = m.Groups
            condition = mGroups(1).Value
            getcontent = mGroups(2).Value

            '有无匹配的Elseif，有就提取
            If InStr(getcontent, elseflag) > 0 Then
                ' Piece 0 is the if body, and each later piece is one elseif branch. The last
                ' piece may also carry the else part after lastflag.
                branches = Regex.Split(getcontent, elseflag)
                curNum = UBound(branches, 1)

                ' Elseif conditions are tested in order and the first true one wins. They run
                ' before the if condition itself is evaluated.
                For i = 1 To curNum

                    ifCondition = Fun.getSubStrByFromAndEnd(branches(i), ":", b, "")

                    ifContent = Fun.getSubStrByFromAndEnd(branches(i), b, "", "start")

                    '如果有符合条件的返回true
                    If JSeval(ifCondition) Then
                        label = ifContent
                        labelYes = True
                        Exit For
                    End If
                Next i

                ' A true if condition overrides any elseif that matched.
                If JSeval(condition) Then
                    label = Split(branches(0), elseflag)(0)
                Else
                    '如果没有符合条件的elseif，取else部分
                    If labelYes = False Then
                        ' No elseif matched, so the else part is whatever follows lastflag in the
                        ' last branch. With no else marker, label stays "".
                        If InStr(branches(curNum), lastflag) Then
                            label = Split(branches(curNum), lastflag)(1)
                        End If
                        labelYes = False
                    End If
                    ' A matched last elseif still carries the else part, so only the text before
                    ' lastflag is kept.
                    If InStr(label, lastflag) Then elseParts = Split(label, lastflag) : label = elseParts(0)
                End If
                ' Every copy of the matched block is replaced, and an empty label removes it.
                des = Replace(des, m.Value, label)
                '没有elseif，则进行判断
            ElseIf InStr(getcontent, lastflag) Then
                strHTML = Split(getcontent, lastflag)(0)
                temp = Split(getcontent, lastflag)(1)
                If JSeval(condition) Then
                    des = Replace(des, m.Value, strHTML)
                Else
                    des = Replace(des, m.Value, temp)
                End If
            Else
                If JSeval(condition) Then
                    des = Replace(des, m.Value, getcontent)
                Else
                    des = Replace(des, m.Value, "")
                End If
            End If
        Next

        mc = Nothing
        parseandIf = des
    End Function

    '运算JS表达式
    Function JSeval(pstrInput As String) As Boolean
        Try
            objScrCtl.language = "JavaScript"
            ' The result is forced to Boolean. On any failure the expression goes to Fun.die and
            ' the condition counts as false.
            JSeval = CBool(objScrCtl.Eval(pstrInput)) 'evaluate expression from argument string
        Catch ex As Exception
            Fun.die("运算JS字符串出错：" & pstrInput)
            JSeval = False
        End Try
    End Function
    '运算VB语句
    Function VBeval(pstrInput As String)
        Try
            objScrCtl.language = "VBScript"
            ' This returns the raw result, not a Boolean, and False on failure.
            VBeval = objScrCtl.Eval(pstrInput) 'evaluate expression from argument string
        Catch ex As Exception
            Fun.die("运算VB字符串出错：" & pstrInput)
            VBeval = False
        End Try
    End Function
End Class
