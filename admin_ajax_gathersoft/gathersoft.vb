' Handles the collection admin's ajax actions: init checks the caller's power, then sends the
' action named in the first route segment to a method here or to the admin_Collect helper. Exec
' and demo actions first set the item and cache folders. They then build a file path from the
' posted form or the second route segment and hand it to the matching collector. Exec actions
' finish by reloading their own route, so a run goes on page after page. Temp library actions
' clear or change staged rows before import.
Imports MainClass
Imports admin_fun
Imports System.Text.RegularExpressions

Partial Public Class gathersoft
	''' <summary>
	''' Builds the shared helpers that every action uses; Template supplies the route segments
	''' through Arr.
	''' </summary>
	Public Sub New()
		Template = new MainClass_Template()
		Fun = new MainClass_Fun()
		conn = new MainClass_DB()
		admin = new admin_Global()
		Collect = new admin_Collect()
		' Collection rule files live under the default template's collect folder; exec actions
		' strip this path plus the item folder to get a relative name.
		ENGINEDIR = "../../template/" & Template.defaultTemplate & "/collect/"
	End Sub
	''' <summary>
	''' Each exec or demo action sets these at its start, so they hold the values from the last
	''' action run on this instance.
	''' </summary>
	Private ESCDIR,ESCACHEDIR,ENGINEDIR As String

	Public Sub init()
		' The power check runs before any dispatch, so every action below needs it to pass.
		Call New MainClass_Global.MainClass_Global().checkPower()
		' Video and news reuse the photo temp methods by passing their own table name, such as
		' "tempvideo" or "tempnews".
		select Case Template.Arr(0).ToString()
		case "CollectGhost"
			Collect.CollectGhost()
		case "CollectRemoveesFile"
			Collect.CollectRemoveesFile()
		case "TempVideoSave"
			TempVideoSave()
		case "TempVideoDel"
			TempPhotoDel("tempvideo")
		case "TempVideoDelAll"
			TempPhotoDelAll("tempvideo")
		case "TempVideoSetType"
			TempPhotoSetType("tempvideo")
		case "TempVideoImport"
			TempVideoImport()
		case "CollectVideoWizard2Save"
			CollectWizard2Save("items/video/")
		case "CollectVideoDemo"
			CollectVideoDemo()
		case "CollectVideoExecesFile"
			CollectVideoExecesFile()
		case "TempNewsSave"
			TempNewsSave()
		case "TempNewsSetType"
			TempNewsSetType()
		case "TempNewsDel"
			TempPhotoDel("tempnews")
		case "TempNewsDelAll"
			TempPhotoDelAll("tempnews")
		case "TempNewsImport"
			TempPhotoImport("tempnews")
		case "CollectNewsDemo"
			CollectNewsDemo()
		case "CollectNewsExecesFile"
			CollectNewsExecesFile()
		case "CollectNewsWizard2Save"
			CollectWizard2Save("items/news/")
		case "TempPhotoSave"
			TempPhotoSave()
		case "TempPhotoSetType"
			TempPhotoSetType()
		case "TempPhotoDel"
			TempPhotoDel()
		case "TempPhotoDelAll"
			TempPhotoDelAll()
		case "TempPhotoImport"
			TempPhotoImport()
		case "CollectPhotoWizard2Save"
			CollectWizard2Save("items/photo/")
		case "CollectPhotoDemo"
			CollectPhotoDemo()
		case "CollectPhotoExecesFile"
			CollectPhotoExecesFile()
		case "DelAllTempPhoto"
			DelAllTempPhoto()
		case "CollectClientDemo"
			CollectClientDemo()
		case "CollectClientWizard2Save"
			CollectWizard2Save("items/client/")
		case "CollectClientExecesFile"
			CollectClientExecesFile()
		case "FreeGather"
			Collect.FreeGather()
		case "TempClientImport"
			Collect.TempClientImport()
		case "TempClientDelAll"
			Collect.TempClientDelAll()
		case "CollectProductWizard2Save"
			CollectWizard2Save("items/product/")
		case "CollectProductDemo"
			CollectProductDemo()
		case "CollectProductExecesFile"
			CollectProductExecesFile()
		case "TempProductImport"
			TempProductImport()
		case "TempProductSave"
			TempProductSave()
		case "TempProductDel"
			TempProductDel()
		case "TempProductDelAll"
			TempProductDelAll()
		End Select
	End Sub

	Public Sub CollectClientExecesFile()
		ESCDIR = "items/client/"
		ESCACHEDIR = "cache/client/"
		Dim filename As String
		filename = Fun.getForm("filename", "post")
		if filename = ""Then
			filename = Template.Arr(1)
		end if
		' A route segment cannot hold a slash, so "*" stands for one: "items*client*a.json"
		' becomes "items/client/a.json".
		filename = Replace(filename, "*","/")
		' Spaces go first, then the full engine path prefix, which leaves a name relative to the
		' item folder.
		filename = Fun.replaceStr(Fun.replaceStr(filename, " ",""), ENGINEDIR & ESCDIR,"")
		Fun.echo("<table><thead><tr><th>正在执行:" & admin.SkipLink(filename) & "</th></tr></thead></table>")
		' Exec mode passes 2 and the id from getCurId, while the demo passes 0 and the file name
		' itself.
		ClientCollect(getCurId(filename),2)
		' Reloads the same three-segment route after Math.max(100,250) = 250 ms; each segment is
		' JavaScript-encoded so a quote in it cannot close the string.
		Fun.echo("<script>setTimeout(function (){location='?" & System.Web.HttpUtility.JavaScriptStringEncode(Template.Arr(0)) & "/" & System.Web.HttpUtility.JavaScriptStringEncode(Template.Arr(1)) & "/" & System.Web.HttpUtility.JavaScriptStringEncode(Template.Arr(2)) & ".html'},Math.max(1*100,250));</" & "script>")
	End Sub

	Public Sub CollectVideoExecesFile()
		ESCDIR = "items/video/"
		ESCACHEDIR = "cache/video/"
		Dim filename As String
		filename = Fun.getForm("filename", "post")
		if filename = ""Then
			filename = Template.Arr(1)
		end if
		filename = Replace(filename, "*","/")
		filename = Fun.replaceStr(Fun.replaceStr(filename, " ",""), ENGINEDIR & ESCDIR,"")
		Fun.echo("<table class=""tb""><thead><tr class=""thead""><th>正在执行:" & admin.SkipLink(filename) & "</th></tr></thead></table>")
		VideoCollect(getCurId(filename),2)
		Fun.echo("<script>setTimeout(function (){location='?" & System.Web.HttpUtility.JavaScriptStringEncode(Template.Arr(0)) & "/" & System.Web.HttpUtility.JavaScriptStringEncode(Template.Arr(1)) & "/" & System.Web.HttpUtility.JavaScriptStringEncode(Template.Arr(2)) & ".html'},Math.max(1*100,250));</" & "script>")
	End Sub
	
	''' <summary>
	''' Runs the video collector in mode 0 on the given files once, with no reload.
	''' </summary>
	Public Sub CollectVideoDemo()
		ESCDIR = "items/video/"
		ESCACHEDIR = "cache/video/"
		Dim filename As String
		filename = Fun.getForm("filename", "post")
		if filename = ""Then
			filename = Replace(Template.Arr(1), "*","/")
		end if
		
		Dim itemlist As Object, i As Integer, jsonitemlist As String
		Dim filearr As String()
		filearr = Split(Fun.replaceStr(filename, " ",""),",")
		' Split always returns an array, so this branch always runs; an empty name gives one empty
		' element.
		If IsArray(filearr) Then
			For i = 0 To UBound(filearr)
				' Parses each comma-separated file as JSON and puts its itemname in that slot.
				itemlist = Collect.ParseJsonFile(filearr(i))
				filearr(i) = itemlist("itemname")
			Next
			jsonitemlist = Join(filearr,",")
		else
			jsonitemlist = filename
		End If
		
		filename = Fun.replaceStr(filename, ENGINEDIR & ESCDIR,"")
		VideoCollect(filename,0)
	End Sub
	'清空图片临时库
	Public Sub DelAllTempPhoto()
		Dim Title As String, pre_id As String, TempPhotoDB
		' Spaces are removed, so "3, 7" becomes "3,7".
		pre_id = Fun.replaceStr(Fun.getForm("pre_id", "post")," ","")
		TempPhotoDB = Collect.ConnectTempDataBase()
		if Template.Arr(1) = "all" Then
			TempPhotoDB.db("delete from {pre}tempphoto", "execute")
			Title = "采集→图片临时库管理→清空临时库"
		Else
			' The ids are joined into the SQL text, so only a digit list like "3,7" passes; "3,,7"
			' or "3;x" deletes nothing.
			if pre_id <> "" AndAlso Regex.IsMatch(pre_id, "^[0-9]+(,[0-9]+)*$") Then
				TempPhotoDB.db("delete from {pre}tempphoto where {pre}id in(" & pre_id & ")","execute")
			End if
			Title = "采集→图片临时库管理→批量删除（ID为：" & pre_id & "）"
		End if
		' The log entry is written even when the id check failed and nothing was deleted.
		admin.InsertLog(1,Title)
		' Shows the alert, then returns to the page that sent the request.
		Fun.alertMsg("",Fun.getRefer())
	End Sub

End Class
