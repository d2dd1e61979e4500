Partial Class gathersoft

 Public Sub VideoCollect(sfile As String, Mode As String)
Dim file, oJIEM As String, Gath
Dim tkObj, tk
Dim TkObjDate

  file = ENGINEDIR & ESCDIR
  oJIEM = ENGINEDIR & ESCACHEDIR & sfile
  ' A missing rule exits here, before any cached results are deleted or the rule is loaded.
  If Not conn.isExistFile(file & sfile) Then Fun.alertMsg("规则不存在:\n" & file & sfile, "") : Exit Sub

  ' Mode 0 always resets cached results, whatever the template setting.
  If Template.Arr(2)="true" or Mode=0 Then
   '检查文件在缓存中是否存在，重置缓存中文件
   If conn.isExistFile(oJIEM & ".json") Then
	Fun.delFile(oJIEM & ".json")
   End If
   If conn.isExistFile(oJIEM & ".tmp") Then
	Fun.delFile(oJIEM & ".tmp")
   end if
   If Template.cacheStart=1 Then conn.clearCache("json://"& file & sfile)
  End If

  Gath = Collect.ParseJson(admin.loadFileOnCache("json://", file & sfile))
  TkObjDate=Collect.GatHerProcess(sfile,Mode,Me)
  tkObj = TkObjDate.CreateTask()
  tk = TkObjDate.CreateTask()
  TkObjDate.charset = Gath("charset")
  TkObjDate.onprogress = "GProgress([arguments])"
  TkObjDate.oncomplete = "GComplete([arguments])"
  tkobj.onerror="TKError([arguments])"
  Tkobj.onsuccess="TK1Success([arguments])"
  Tk.onerror="TKError([arguments])"
  Tk.onsuccess="VideoTK2Success([arguments])"
  gES = Gath : GP = TkObjDate : TK1 = tkObj : TK2 = tk
  TkObjDate.init = "GInit([arguments])"

  tk=nothing
  tkObj=nothing
  TkObjDate=nothing
end sub

end Class
