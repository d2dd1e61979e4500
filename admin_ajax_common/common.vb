' Handles an admin AJAX request whose action comes from the first token of the parsed request;
' only "modifyMenu" does any work. The constructor runs init, which parses the request and calls
' admin.checkPower before dispatching. modifyMenu rebuilds the template's selfmenu.xml from posted
' form data, writes a log entry and echoes True.
Imports System.Data.OleDb
Imports Microsoft.VisualBasic

Public Class common
    Dim Template = New MainClass.MainClass_Template()
    Dim Fun = New MainClass.MainClass_Fun
    Dim conn = New MainClass.MainClass_DB()
    Dim admin = New MainClass_Global.MainClass_Global()
    Dim adminFun = New admin_fun.admin_Global()

    Public Sub New()
        init()
    End Sub

    '初始化
    Public Sub init()
        Template.requestArrey("")
        admin.checkPower()
        '-------------------------------------------
        Dim ActionStr As String
        ActionStr = Template.Arr(0).ToString()
        '-------------------------------------------
        Select Case ActionStr
            Case "modifyMenu"
                modifyMenu()
            ' Any other action does nothing beyond the parse and checkPower.
            Case Else

        End Select
    End Sub

    '修改快捷菜单
    Sub modifyMenu()
        Dim menuStrList As String()
        Dim menuStr As String
        Dim curMenu As String
        Dim menuConfigFile As String
        Dim strTempArry As String()
        Dim menuConfigPath As String
        '------------------------
        menuConfigPath = "/" & Fun.getconfig("sitePath") & "template/" & Fun.getconfig("defaultTemplate") & "/config/selfmenu.xml"
        menuStr = Fun.getForm("menustr", "post")
        ' For example, "Home,/index||News,/news" yields three entries, and each one becomes one
        ' menu element.
        menuStrList = Split(menuStr, "|")
        curMenu = ""

        '循环生成菜单配置文件
        For Each menuStr In menuStrList
            curMenu = curMenu & "<menu>" & vbCrLf
            ' An empty entry still produces a menu element with an empty name and link, so the
            ' entry keeps its position.
            If Not Fun.isNul(menuStr) Then
                ' Each non-empty entry needs a comma. Text after a second comma is dropped.
                strTempArry = Split(menuStr, ",")
                curMenu = curMenu & "<name><![CDATA[" & strTempArry(0) & "]]></name>" & vbCrLf
                curMenu = curMenu & "<link><![CDATA[" & strTempArry(1) & "]]></link>" & vbCrLf
            Else
                curMenu = curMenu & "<name></name>" & vbCrLf
                curMenu = curMenu & "<link></link>" & vbCrLf
            End If
            curMenu = curMenu & "</menu>" & vbCrLf
        Next

        menuConfigFile = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf
        menuConfigFile = menuConfigFile & "<taldebex>" & vbCrLf
        menuConfigFile = menuConfigFile & "<menulist>" & vbCrLf
        menuConfigFile = menuConfigFile & curMenu
        menuConfigFile = menuConfigFile & "</menulist>" & vbCrLf
        menuConfigFile = menuConfigFile & "</taldebex>" & vbCrLf

        ' The whole file is rewritten, not merged with existing entries.
        Template.createTextFile(menuConfigFile, menuConfigPath)

        admin.InsertLog(1, "首页→快捷菜单→修改")
        Fun.echo(True)
    End Sub


End Class
