Imports System.Web
Class JsonCls
    Private Inited As Boolean
    Private oRg As Object
    Private aRg As Object
    Private dRg As Object
    Private sRg As Object
    Private sRg2 As Object
    Private bRg As Object
    Private vRg As Object
    Private fjson As String
    Dim Fun = new MainClass.MainClass_Fun
    Dim conn = new MainClass.MainClass_DB
    ''' <summary>
    ''' Inited is set before the fields are filled, so later calls skip the block.
    ''' </summary>
    Private Sub Init()
        If Not Inited Then
        Inited = True
'匹配object的正则表达式，带有{}的
oRg = jsRegExp("/^\s*\{([\w\W]*)\}/i")
'匹配数组，带有[]的
aRg = jsRegExp("/^\s*\[([\w\W]*)\]/i")
'匹配数字，比如-0.121,+1.21
dRg = jsRegExp("/^\s*([\-\+\.0-9]+)[\w\W]*/i")
'匹配字符串，带双引号""双引号内的东西
sRg = jsRegExp("/^\s*\""(.*)\""/i")
'匹配字符串，带单引号'单引号内的东西
sRg2 = jsRegExp("/^\s*(\'(.*)\')/i")
'匹配布尔值
bRg = jsRegExp("/^\s*(true|false)[,\s!=]?[\w\W]*/i")
'匹配变量值
vRg = jsRegExp("/^\s*([a-zA-Z\$\_][\w\$\_]*)[,\s!=]?[\w\W]*/i")
        End If
    End Sub
   
    Public Function parseFile(ByVal sPath As String) As String
        If conn.isExistFile(sPath) Then
            fjson = Fun.LoadFile(sPath)
        Else
            fjson = ""
        End If
        parseFile = ""
    End Function
    '寻找一个句子，从x的头开始找，找到对应的分隔符{}[]""''为止
    Private Function findSentence(ByVal x As String) As String
        x = LTrim(x)
        Dim lenx, nextchar, khCount, yhFlag As String
        Dim ch, ch1 As String
        nextchar = 0
        khCount = 0
        yhFlag = False
        If x = "" Then
            findSentence = ""
            Exit Function
        End If
        lenx = Len(x)
        Do While nextchar < lenx
            ch = jsCharAt(x, nextchar)
            nextchar = nextchar + 1
            If ch = "{" or ch="[" Then
                '找到一个对象或一个数组开头
                khCount = khCount + 1
            ElseIf ch = "}" or ch = "]" Then
                '碰到了一个对象的结尾或一个数组的结尾
                khCount = khCount - 1
                If khCount = 0 Then
                    Exit Do
                End If
            ElseIf ch = """" or ch = "'" Then
                '碰到单引号中的内容或是双引号中的内容
                yhFlag = (nextchar = 1)
                Do While True
                '查找右边的另一个分隔符
                    nextchar = nextchar + InStr(jsSlice(x, nextchar, 0), ch) - 1
                    ch1 = jsCharAt(x, nextchar)
                    nextchar = nextchar + 1
                    ' A quote preceded by a backslash is escaped, so the search goes on past it.
                    If ch = ch1 And jsCharAt(x, nextchar - 2) <> "\" Then Exit Do
                Loop 'ch=ch1的时候结束Loop
                If yhFlag Then
                    Exit Do
                End If
            End If
        Loop
        findSentence = ""
    End Function
  '解析对象
    Private Function ParseObject(ByVal x As String) As Object
        Dim z, zName As String
        x = Trim(x)
        If x <> "" Then
            ' Each pass reads a key sentence, cuts the remainder at the colon, and then reads the
            ' value sentence. It ends when no text remains, and otherwise drops one separator
            ' character.
            Do
                z = findSentence(x)
                zName = Json2Var(z(0))
                x = jsSlice(z(1),Fun.JsIndexOf(z(1), ":"), 0)
                z = findSentence(x) 'z为值
                If z(1) = "" Then Exit Do '说明没有数据
                x = jsSlice(LTrim(z(1)), 1, 0)
            Loop '只到没有数据为止
        End If
        ParseObject = new TMappingFile
    End Function
   '提取array最外面一层的数据[....]
    Private Function ParseArray(ByVal x As String) As String
        Dim z As String
        ' Empty input returns at once; the loop otherwise consumes sentences one separator apart
        ' until nothing is left.
        If x = "" Then
            ParseArray = ""
             Exit Function
        End If
        Do While True
            z = findSentence(x)
            If z(1) = "" Then Exit Do '说明没有数据
            x = jsSlice(LTrim(z(1)), 1, 0)
        Loop '只到没有数据为止
        ParseArray = ""
    End Function
    '将json字符串解析为asp中的变量外面的
    Public Function Json2Var(ByVal x As String) As String
        Init
        Json2Var = x
    End Function
   '将asp中的变量x转化为json字符串
    Public Function Var2Json(ByVal x As Object) As String
        Init
        On Error Resume Next
        Dim i As Integer, sKey, sItem As String
        Dim iTmp As Object()
        ' Only an object whose TypeName is "Dictionary" lists its entries; any other IDictionary
        ' becomes "{}". Keys go through EnJsonString and then Var2Json, so {a:1} gives "{", a tab
        ' with 'a': 1, then "}" on separate lines.
        If TypeOf x Is IDictionary Then
            If UCase(TypeName(x)) = "DICTIONARY" Then
                iTmp = x.keys()
                For i = 0 To UBound(iTmp)
                    sKey = Var2Json(EnJsonString(iTmp(i)))
                    sItem = Var2Json(x.item(iTmp(i)))
                    '发现如果value为空字符串，会导致item为vbempty，所以要加以判断，为空的时候就加上空字符串
                    iTmp(i) = vbTab & sKey & ": " & IIf(sItem<>"", sItem, """""")
                Next
                Var2Json = "{" & vbNewLine & Join(iTmp, "," & vbNewLine) & vbNewLine & "}"
            Else
                 Var2Json =  "{}"
            End If
        ElseIf isArray(x) Then
            ' (1, True, "x") becomes [1,true,'x'], joined with no spaces.
            ReDim iTmp(UBound(x))
            For i = 0 To UBound(x)
                iTmp(i) = Var2Json(x(i))
            Next
            Var2Json = "[" & Join(iTmp,",") & "]"
        ElseIf isBool(x) Then
            Var2Json = IIf(x=true,"true","false")
        ElseIf IsNumeric(x) Then
            Var2Json = x
        Else
            Var2Json = "'" & EnJsonString(x) & "'"
        End If
    End Function
  Public Function isBool(ByVal Val As Object) As Boolean
        isBool = TypeName(Val)="Boolean" 
   End Function
  '将字符串转化为json字串
 Public Function EnJsonString(ByVal txt As String) As String
        ' Backslashes are doubled first so the backslashes added by the later replacements stay
        ' single: a'b becomes a\'b.
        If Fun.isNul(txt) Or Len(txt) = 0 Then EnJsonString = "" : Exit Function
        If Fun.JsIndexOf(txt, "\") <> -1 Then txt = Replace(txt, "\", "\\")
        If Fun.JsIndexOf(txt, "'") <> -1 Then txt = Replace(txt, "'", "\'")
        If Fun.JsIndexOf(txt, ControlChars.Cr) <> -1 Then txt = Replace(txt, vbCr, "\r")
        If Fun.JsIndexOf(txt, ControlChars.Lf) <> -1 Then txt = Replace(txt, vbLf, "\n")
        If Fun.JsIndexOf(txt, ControlChars.Tab) <> -1 Then txt = Replace(txt, vbTab, "\t")
        EnJsonString = txt
    End Function
  Public Function StrSliceB(ByVal Str As String, ByVal sStr As String, ByVal eStr As String) As String
        Dim sLen, p1, lStr As String
        ' The matching is case-insensitive because both texts are lowered. An empty sStr and eStr
        ' returns Str unchanged, and no match returns "". The end length comes from InStrRev, so
        ' the last eStr is used.
        If (sStr & eStr) = "" Then StrSliceB = Str: Exit Function
        lStr = LCase(Str)
        p1 = Fun.JsIndexOf(lStr, LCase(sStr))
        sLen = Len(sStr)
        StrSliceB = ""
        If p1 = -1 Then Exit Function
        p1 = IIf((sLen > 0), CDbl(p1) + CDbl(sLen), 1)
        If eStr = "" Then
            StrSliceB = jsSlice(Str, p1 - 1, 0)
        Else
            lStr = jsSlice(lStr, p1, 0)
            StrSliceB = jsSubstr(Str, p1 - 1, InStrRev(lStr, LCase(eStr)))
        End If
    End Function
 Public Function jsCharAt(ByVal Str As String, ByVal iIndex As Integer) As String
        jsCharAt = jsSubstr(Str, iIndex, 1)
    End Function
 ''' <summary>
 ''' A negative Start counts back from the end, and iEnd below 1 is relative to the end.
 ''' jsSlice("abcdef", 2, 0) gives "cdef", and jsSlice("abcdef", -2, 0) gives "ef".
 ''' </summary>
 Public Function jsSlice(ByVal Str As String, ByVal Start As Integer, ByVal iEnd As Integer) As String
        If Start < 0 Then Start = Len(Str) + Start
        If iEnd < 1 Then iEnd = Len(Str) + iEnd
        jsSlice = jsSubstr(Str, Start, iEnd - Start)
    End Function
 ''' <summary>
 ''' A 0-based Start becomes Mid's 1-based start, and a negative Length yields "".
 ''' jsSubstr("abcdef", 1, 3) gives "bcd".
 ''' </summary>
 Public Function jsSubstr(ByVal Str As String, ByVal Start As Integer, ByVal Length As Integer) As String
        If Length < 0 Then Length = 0
        jsSubstr = Mid(Str, Start + 1, Length)
    End Function
'将Json字符串转换为普通字符串
    Public Function DeJsonString(ByVal txt As String) As String
        If Fun.isNul(txt) Or Len(txt) = 0 Then DeJsonString = "" : Exit Function
        If Fun.JsIndexOf(txt, "\\") <> -1 Then txt = Replace(txt, "\\", "\u005c")
        If Fun.JsIndexOf(txt, "\'") <> -1 Then txt = Replace(txt, "\'", "'")
        If Fun.JsIndexOf(txt, "\""") <> -1 Then txt = Replace(txt, "\""", """")
        If Fun.JsIndexOf(txt, "\r") <> -1 Then txt = Replace(txt, "\r", vbCr)
        If Fun.JsIndexOf(txt, "\n") <> -1 Then txt = Replace(txt, "\n", vbLf)
        If Fun.JsIndexOf(txt, "\t") <> -1 Then txt = Replace(txt, "\t", vbTab)
        If Fun.JsIndexOf(txt, "\u") <> -1 Then txt = QUnEscape(txt)
        DeJsonString = txt
    End Function
 '针对asp的quote 须unQuote转码的字符串，将\u转化为%u
    Public Function QUnEscape(ByVal txt As String) As String
        If Fun.isNul(txt) Or Len(txt) = 0 Then QUnEscape = "" : Exit Function
        QUnEscape = Replace(txt, "\u", "%u")
    End Function
      ''' <summary>
      ''' Pattern is not read; every call returns a new TMappingFile.
      ''' </summary>
      Public Function jsRegExp(ByVal Pattern As String) As Object
        jsRegExp = New TMappingFile
    End Function
    End Class
