' Turns a fetched list page into queued article links by slicing the list region, extracting
' links, making them absolute and unique, and optionally mapping each link to an image URL and
' keywords. It then prints the links with their count and passes them to TK2.
Partial Public Class gathersoft
	Sub TK1Success(ByVal txt As String, ByVal url As String)
		Dim i, MaxNUM As Integer
		Dim mapping As Object, toURL() As String
		Dim listHtml, itemCount As String
		Dim lists() As String
		Dim lastIndex As String
		listHtml=Collect.StrSliceB(txt,gES("listA"),gES("listB"))
		lists=Collect.StrSplits(listHtml,gES("mlinkA"),gES("mlinkB"))
		
		If gES("isspecialmlink")=True Then lists=Collect.SpecialLinks(lists,gES("mlinkRF"),gES("mlinkRR"))
		
		lists=Collect.paseAbsURI(lists,url)
		lists=Collect.array_unique(lists)
		lastIndex=UBound(lists)
		If gES("picmode")=1 And gES.Exists("picA") Then
			mapping=Collect.CreateMappingFile(GP.ID)
			toURL=ProImage(listHtml)
			toURL=Collect.paseAbsURI(toURL,url)
			MaxNUM=UBound(toURL)
			' Caps the loop at the shorter array so both lists(i) and toURL(i) exist; with 5
			' images and 8 links, only the first 5 links get an image.
			MaxNUM=IIf(MaxNUM<lastIndex,MaxNUM,lastIndex)
			
			For i=0 To MaxNUM
				mapping(lists(i))=toURL(i)
			Next
			mapping=Nothing
		End If
				
		If gES("keysmode")=1 And gES.Exists("keysA") Then
			mapping=Collect.CreateMappingFile(GP.ID)
			toURL=Collect.StrSplits(listHtml,gES("keysA"),gES("keysB"))
			MaxNUM=UBound(toURL)
			MaxNUM=IIf(MaxNUM<lastIndex,MaxNUM,lastIndex)
				
			For i=0 To MaxNUM		
				' The "keys_" prefix keeps keyword entries apart from the image entries, which are
				' keyed by the bare link.
				mapping("keys_"&lists(i))=toURL(i)
			Next
			mapping=Nothing	
		End If
		
		itemCount=lastIndex +1
		GP.itemsize=itemCount
		
		Fun.echo("<pre>")
		Fun.echo("添加待采集文章："&"("&itemCount &"篇)"&vbCrLf)
		Fun.echo(System.Web.HttpUtility.HtmlEncode(Join(lists,vbCrLf)))
		Fun.echo("</pre>")
		
		' Reversing happens after the printout, so the printed list keeps page order while TK2
		' receives the reversed order.
		If gES("reverse")=True Then
			lists=Collect.array_reverse(lists)		
		End If
	
		TK2.add(lists)		
	End Sub
	 
End Class
