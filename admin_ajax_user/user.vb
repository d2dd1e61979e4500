' Handles admin AJAX actions on members and clients. init runs MG.checkPower and then dispatches
' on the first entry of Template.Arr to a handler sub. The handlers read their input from posted
' form fields or from later Template.Arr entries. They build SQL that uses the {pre} table-prefix
' placeholder and run it through conn.db. Most of them finish with Fun.alertMsg, pointing back at
' Fun.getRefer.
Imports MainClass
Imports System.Web
Imports System.Text.RegularExpressions
Partial Public Class user
    ''' <summary>
    ''' Each page instance creates its own helper objects, and every handler in the class shares
    ''' them.
    ''' </summary>
    Dim Template = New MainClass.MainClass_Template
    Dim Fun = New MainClass.MainClass_Fun
    Dim conn = New MainClass.MainClass_DB
    Dim MG = New MainClass_Global.MainClass_Global
    Dim admin = New admin_fun.admin_Global
    Dim cacheObj = New MainClass.MainClass_Cache

    Public Sub init()
        ' The power check comes before the Select, so every action name passes through it first.
        MG.checkPower()
        ' An action name that matches no Case runs nothing.
        Select Case Template.Arr(0).ToString
        '管理员设置
            Case "UserSave"
                UserSave()
            Case "RenewSave"
                RenewSave()
            Case "DoAddMore"
                DoAddMore()
            Case "UserCardDel"
                UserCardDel()
            '会员管理
            Case "UnLock"
                Unlocked()
            Case "Lock"
                locked()
            Case "DelUser"
                DelUser()
            Case "TemplateUserAdd"
                TemplateUserAdd()
            Case "TemplateUserEdit"
                TemplateUserEdit()
            Case "TemplateUserHide"
                TemplateUserHide()
            Case "TemplateUserNoHide"
                TemplateUserNoHide()
            Case "TemplateUserMove"
                TemplateUserMove()
            Case "TemplateUserDelAll"
                TemplateUserDelAll()
            Case "UserGroupSave"
                UserGroupSave()
            Case "UserGroupDel"
                UserGroupDel()
            Case "SendMailSave"
                SendMailSave()
            Case "ClientDelAll"
                ClientDelAll()
            Case "SaveAddScore"
                SaveAddScore()
            Case "SaveAddMoney"
                SaveAddMoney()
            Case "ClientSave"
                ClientSave()
        End Select
    End Sub


    Sub ClientSave()
        Dim SQL As String
        ' The declaration gives seven slots, indexes 0 through 6, which matches both the loop
        ' bound and the seven Client columns.
        Dim DoType, ContactArr(6) As String
        ContactArr(0) = Fun.getForm("contact", "post")
        ContactArr(1) = Fun.getForm("email", "post")
        ContactArr(2) = Fun.getForm("Fixed", "post")
        ContactArr(3) = Fun.getForm("mobile", "post")
        ContactArr(4) = Fun.getForm("CompanyWeb", "post")
        ContactArr(5) = Fun.getForm("fromurl", "post")
        ContactArr(6) = Fun.getForm("address", "post")
        For i As Integer = 0 To 6
            ' Doubling single quotes keeps each value inside its quoted SQL literal, so O'Neil is
            ' stored through the literal 'O''Neil'.
            ContactArr(i) = Replace(ContactArr(i), "'", "''")
        Next

        ' Template.Arr(1) chooses add or edit. Any other value runs no statement and shows no
        ' message.
        DoType = Template.Arr(1)
        Select Case DoType
            '添加
            Case "add"
                SQL = "insert into {pre}Client({pre}contact,{pre}email,{pre}Fixed,{pre}mobile,{pre}CompanyWeb,{pre}fromurl,{pre}address) values ('" & ContactArr(0) & "','" & ContactArr(1) & "','" & ContactArr(2) & "','" & ContactArr(3) & "','" & ContactArr(4) & "','" & ContactArr(5) & "','" & ContactArr(6) & "')"
                conn.db(SQL, "execute")
                ' The success message shows the CompanyWeb field, at index 4, rather than the
                ' contact name.
                Fun.alertMsg("恭喜," & ContactArr(4) & "客户添加成功!", Fun.getRefer)
                '修改
            Case "edit"
                SQL = "{pre}contact='" & ContactArr(0) & "',{pre}Email='" & ContactArr(1) & "',{pre}Fixed='" & ContactArr(2) & "',{pre}mobile='" & ContactArr(3) & "',{pre}CompanyWeb='" & ContactArr(4) & "',{pre}fromurl='" & ContactArr(5) & "',{pre}address='" & ContactArr(6) & "'"

                ' Non-digits are stripped from Template.Arr(2), so "12a" becomes 12.
                conn.db(("update {pre}Client set " & SQL) & " where {pre}id=" & Regex.Replace(CStr(Template.Arr(2) & ""), "[^0-9]", ""), "execute")
                Fun.alertMsg("恭喜," & ContactArr(4) & "客户修改成功!", Fun.getRefer)
        End Select

    End Sub

    Sub ClientDelAll()
        ' Spaces are removed before the check, so "3, 5" is tested as "3,5".
        Dim IDs As String = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
        ' The delete runs only if the posted id list passes isNum, as for the cards.
        If Fun.isNum(IDs) Then
            ' Each id becomes a Long boxed as Object so that it can be passed as a query
            ' parameter.
            Dim ID() As Object = Array.ConvertAll(Split(IDs, ","), Function(x) CObj(CLng(x)))
            ' Builds one placeholder per id. For three ids, Space(3) becomes ",?,?,?", and Mid
            ' from position 2 drops the leading comma to give "?,?,?".
            conn.db("delete from {pre}Client where {pre}id in(" & Mid(Replace(Space(ID.Length), " ", ",?"), 2) & ")", "execute", ID)
        End If
        ' The redirect runs whether or not the delete did.
        Fun.alertMsg("", Fun.getRefer())
    End Sub

    Sub DelUser()
        Dim SQL, ID As String
        ID = Template.Arr(1)
        ' Only digits and commas survive, so "1,2x,3" becomes "1,2,3". A comma selects the IN
        ' form, otherwise a single-id equality is used.
        ID = Regex.Replace(ID & "", "[^0-9,]", "")
        If InStr(ID, ",") > 0 Then
            SQL = "delete from {pre}User where {pre}ID in (" & ID & ")"
        Else
            SQL = "delete from {pre}User where {pre}ID=" & ID
        End If
        conn.db(SQL, "execute")
        Fun.alertMsg("", Fun.getRefer)
    End Sub


    Sub locked()
        Dim SQL, ID As String
        ID = Template.Arr(1)
        ' Spaces are kept by this filter but are removed only in the comma branch that follows.
        ID = Regex.Replace(ID & "", "[^0-9, ]", "")
        If InStr(ID, ",") > 0 Then
            ID = Replace(ID, " ", "")
            SQL = "Update {pre}User set {pre}locked=1 where {pre}ID in (" & ID & ")"
        Else
            SQL = "Update {pre}User set {pre}locked=1 where {pre}ID=" & ID
        End If
        conn.db(SQL, "execute")
        Fun.alertMsg("", Fun.getRefer)
    End Sub

    Sub Unlocked()
        Dim SQL, ID As String
        ID = Template.Arr(1)
        ' Same steps as locked, except that the flag is set to 0.
        ID = Regex.Replace(ID & "", "[^0-9, ]", "")
        If InStr(ID, ",") > 0 Then
            ID = Replace(ID, " ", "")
            SQL = "Update {pre}User set {pre}locked=0 where {pre}ID in (" & ID & ")"
        Else
            SQL = "Update {pre}User set {pre}locked=0 where {pre}ID=" & ID
        End If
        conn.db(SQL, "execute")
        Fun.alertMsg("", Fun.getRefer)
    End Sub

End Class
