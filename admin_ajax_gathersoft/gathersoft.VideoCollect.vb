Partial Class gathersoft

 ''' <summary>
 ''' sfile is the rule file name relative to ESdir. ESCDIR and ESCACHEDIR must already be set by the
 ''' calling action, because both paths are built from them.
 ''' </summary>
 Public Sub VideoCollect(sfile As String, Mode As String)
Dim ESdir, cacheFile As String, Gath
Dim tkObj, tk
Dim gatherProc

  ESdir = ENGINEDIR & ESCDIR
  cacheFile = ENGINEDIR & ESCACHEDIR & sfile
  ' A missing rule exits here, before any cached results are deleted or the rule is loaded.
  If Not conn.isExistFile(ESdir & sfile) Then Fun.alertMsg("规则不存在:\n" & ESdir & sfile, "") : Exit Sub

  ' Mode 0 always resets cached results, whatever the template setting.
  If Template.Arr(2)="true" or Mode=0 Then
   '检查文件在缓存中是否存在，重置缓存中文件
   If conn.isExistFile(cacheFile & ".json") Then
	Fun.delFile(cacheFile & ".json")
   End If
   If conn.isExistFile(cacheFile & ".tmp") Then
	Fun.delFile(cacheFile & ".tmp")
   end if
   If Template.cacheStart=1 Then conn.clearCache("json://"& ESdir & sfile)
  End If

  Gath = Collect.ParseJson(admin.loadFileOnCache("json://", ESdir & sfile))
  ' Two tasks are created. The first reports to TK1Success and the second to VideoTK2Success.
  gatherProc=Collect.GatHerProcess(sfile,Mode,Me)
  tkObj = gatherProc.CreateTask()
  tk = gatherProc.CreateTask()
  gatherProc.charset = Gath("charset")
  gatherProc.onprogress = "GProgress([arguments])"
  gatherProc.oncomplete = "GComplete([arguments])"
  tkobj.onerror="TKError([arguments])"
  Tkobj.onsuccess="TK1Success([arguments])"
  Tk.onerror="TKError([arguments])"
  Tk.onsuccess="VideoTK2Success([arguments])"
  ' The rule, the process and both tasks are kept in shared fields so that the callbacks can reach
  ' them. init is assigned only after every handler is in place.
  gES = Gath : GP = gatherProc : TK1 = tkObj : TK2 = tk
  gatherProc.init = "GInit([arguments])"

  ' Only the local references are released. The shared fields still hold the objects.
  tk=nothing
  tkObj=nothing
  gatherProc=nothing
end sub

end Class
