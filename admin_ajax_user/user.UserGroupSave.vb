' Saves a user group from posted form values, either updating an existing row or adding a new one
' depending on the action in the route array. It reads and normalises each field and packs thirty
' numbered settings into one delimited string. It then validates the name and charge type, opens
' the group row by id through conn.db, and writes the fields by position. The column order in the
' select must match the rs indexes used in both branches.
Partial Public Class user

    Public Sub UserGroupSave()
        Dim ChargeType, Descript, FormID, GroupID, GroupName, GroupPoint, GroupSetting As String
        Dim i As Integer
        Dim PowerList As String
        Dim rs As Object
        Dim ShowOnReg, SpaceSize, SQL, TemplateFile, UserType, ValidDays, ValidEmail, ValidType As String
        ' GroupID comes from the third route segment and passes through Str2Num before being
        ' concatenated into the query.
        GroupID = Fun.Str2Num(Template.Arr(2))
        GroupName = Trim(Fun.getForm("GroupName", "post"))
        ChargeType = Fun.Str2Num(Fun.getForm("ChargeType", "post"))
        PowerList = Replace(Fun.getForm("PowerList", "post"), " ", "")
        ValidDays = Fun.Str2Num(Fun.getForm("ValidDays", "post"))
        GroupPoint = Fun.Str2Num(Fun.getForm("GroupPoint", "post"))
        FormID = Fun.Str2Num(Fun.getForm("FormID", "post"))
        ShowOnReg = Fun.Str2Num(Fun.getForm("ShowOnReg", "post"))
        Descript = Fun.getForm("Descript", "post")
        UserType = Fun.Str2Num(Fun.getForm("UserType", "post"))
        TemplateFile = Fun.getForm("TemplateFile", "post")
        SpaceSize = Fun.Str2Num(Fun.getForm("SpaceSize", "post"))
        ValidType = Fun.Str2Num(Fun.getForm("ValidType", "post"))
        ValidEmail = Fun.getForm("ValidEmail", "post")

        ' Setting 1 starts the string, and settings 2 to 30 each append "[tag]" plus a value,
        ' giving 30 fields and 29 separators. Setting 18 is kept as raw text, while every other
        ' setting passes through Str2Num.
        GroupSetting = ""
        For i = 1 To 30
            If i = 1 Then
                GroupSetting = Fun.Str2Num(Fun.getForm("GroupSetting" & i, "post"))
            ElseIf i = 18 Then
                GroupSetting = GroupSetting & "[tag]" & Fun.getForm("GroupSetting" & i, "post")
            Else
                GroupSetting = GroupSetting & "[tag]" & Fun.Str2Num(Fun.getForm("GroupSetting" & i, "post"))
            End If
        Next

        If GroupName = "" Then Fun.die("<br><li>用户组名称不能为空！</li>")
        ' Any charge type other than 1, 2 or 3 falls back to 1, including the value Str2Num gives
        ' for a missing field.
        If ChargeType <> 1 And ChargeType <> 2 And ChargeType <> 3 Then ChargeType = 1

        ' The select's column order defines the rs indexes below: 0 is Name, 13 is GroupSetting
        ' and 14 is Type.
        SQL = "Select {pre}Name,{pre}ChargeType,{pre}ValidDays,{pre}GroupPoint,{pre}PowerList,{pre}FormID,{pre}ShowOnReg,{pre}Descript,{pre}UserType,{pre}TemplateFile,{pre}SpaceSize,{pre}ValidType,{pre}ValidEmail,{pre}GroupSetting,{pre}Type from {pre}UserGroup where {pre}id=" & GroupID
        rs = conn.db(SQL, "records3")
        ' An Arr(1) value of "edit" updates the row, and any other value takes the add path.
        If Template.Arr(1) = "edit" Then
            ' The recordset being at both bof and EOF means no row has this id.
            If Not (rs.bof And rs.EOF) Then
                rs(0) = GroupName
                rs(1) = ChargeType
                rs(2) = ValidDays
                rs(3) = GroupPoint
                rs(4) = PowerList
                rs(5) = FormID
                rs(6) = ShowOnReg
                rs(7) = Descript
                rs(8) = UserType
                rs(9) = TemplateFile
                rs(10) = SpaceSize
                rs(11) = ValidType
                rs(12) = ValidEmail
                rs(13) = GroupSetting
                rs.update
            Else
                Fun.die("<br><li>无此用户组，参数传递出错！</li>")
            End If
            rs.Close : rs = Nothing
            Fun.alertMsg("用户组权限修改成功！", Fun.getRefer())
        Else
            ' Add mode stops when a row with the given id already exists; otherwise addnew appends
            ' a record to the empty recordset.
            If Not (rs.bof And rs.EOF) Then
                rs.close : rs = Nothing
                Fun.die("<br><li>数据库中已经存在此用户组名称！</li>")
            End If
            rs.addnew
            rs(0) = GroupName
            rs(1) = ChargeType
            rs(2) = ValidDays
            rs(3) = GroupPoint
            rs(4) = PowerList
            rs(5) = FormID
            rs(6) = ShowOnReg
            rs(7) = Descript
            rs(8) = UserType
            rs(9) = TemplateFile
            rs(10) = SpaceSize
            rs(11) = ValidType
            rs(12) = ValidEmail
            rs(13) = GroupSetting
            ' Type is written as 1 only for new groups, and edits leave it unchanged.
            rs(14) = 1
            rs.update
            rs.Close : rs = Nothing
            Fun.alertMsg("添加新用户组成功", Fun.getRefer())
        End If
    End Sub

End Class
