Imports System.Data.OleDb


Partial Class system


    ''' <summary>
    ''' Nothing is written unless the posted runmode is "forgedStatic"; in that case each
    ''' placeholder in inc/RewriteRule.config is filled and the result overwrites httpd.ini two
    ''' levels up.
    ''' </summary>
    Sub setforgeStatic()

        Dim content   As String = ""

                    Template.load("/" & Fun.getconfig("sitePath") & "inc/RewriteRule.config")


                    if (Fun.getForm("runmode","post") = "forgedStatic") then

                        ' Template.load fills template.Content, which is the text every
                        ' replacement below works on.
                        content = template.Content
                        	content = Fun.replaceStr(content,"{newsDirName}",getRuleFormValue("newsdirname"))

		'----playdirname1----
		content = Fun.replaceStr(content,"{playdirname1}",getRuleFormValue("playdirname1"))
		'----channeldirname1----
		content = Fun.replaceStr(content,"{channeldirname1}",getRuleFormValue("channeldirname1"))
		'----topicDirName----
		content = Fun.replaceStr(content,"{topicDirName}",getRuleFormValue("topicdirname"))
		'----fileSuffix----
		content = Fun.replaceStr(content,"{fileSuffix}",getRuleFormValue("fileSuffix"))

		'----ModelID4----
		content = Fun.replaceStr(content,"{channelDirName4}",getRuleFormValue("channelDirName4"))
		content = Fun.replaceStr(content,"{contentdirname4}",getRuleFormValue("contentDirName4"))

		'----ModelID1----
		content = Fun.replaceStr(content,"{contentdirname1}",getRuleFormValue("contentdirname1"))
		content = Fun.replaceStr(content,"{playdirname4}",getRuleFormValue("playdirname4"))

		'----ModelID4----
		content = Fun.replaceStr(content,"{channelpagename4}",getRuleFormValue("channelpagename4"))
		content = Fun.replaceStr(content,"{contentpagename4}",getRuleFormValue("contentpagename4"))
		content = Fun.replaceStr(content,"{playPageName4}",getRuleFormValue("playPageName4"))

		'----ModelID1----
		content = Fun.replaceStr(content,"{channelDirName1}",getRuleFormValue("channeldirname1"))
		content = Fun.replaceStr(content,"{contentDirName1}",getRuleFormValue("contentdirname1"))
		content = Fun.replaceStr(content,"{playDirName1}",getRuleFormValue("playdirname1"))

		' sitePath comes from the stored config, so it is the value from before the save that
		' called this.
		content = Fun.replaceStr(content,"{sitePath}",Fun.getconfig("sitePath"))

                        Template.createTextFile(content,"../../httpd.ini")

                    end if

    End Sub

    Private Function getRuleFormValue(ByVal name As String) As String
        ' Appending "" turns a missing value into an empty string, and removing CR and LF keeps
        ' each value on a single line of the rule file.
        Dim value As String = Fun.getForm(name,"post") & ""
        Return value.Replace(vbCr, "").Replace(vbLf, "")
    End Function


End Class
