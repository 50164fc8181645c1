Imports System.IO
Imports System.Web
Imports seldenix.common.utils
Imports seldenix.common.Database

''' <summary>
''' Page subclass that keeps uploaded attachments as rows of prm_files, each keyed by gguid and
''' grouped by the rpttp plus mainguid pair, and builds the HTML to list, add and delete them.
''' </summary>
Public Class upload
       Inherits System.Web.UI.Page

       Public Const fsCompletted As Integer = 0
       Public Const fsSizeLimit As Integer = 13

       ''' <summary>
       ''' Returns the new row's gguid, or "" when the posted file has no name, which lets callers
       ''' tell an empty file input from a stored file; the whole body is held in memory and written
       ''' as one chunk.
       ''' </summary>
       Public Function InsertFileToDb(ByVal sRptTp, ByVal sMainGuid, ByVal sFileCaption, ByRef oFile)
           Dim biContent() As Byte, sSQL, rcdTemp, sGguid
           '没有找到文件
           If oFile.FileName = "" Then
               Return ""
           End If
           ' The buffer is exactly ContentLength bytes, so a 2048-byte upload uses indices 0 to
           ' 2047.
           ReDim biContent(oFile.ContentLength - 1)
           '打开记录集,添加文件
           sSQL = "select * from prm_files where rpttp = " & SqlEncodeUnicode(sRptTp) & ""
           rcdTemp = CreateObject("ADODB.RECORDSET")
           ' ADO mode 3 for the cursor is adOpenStatic and 3 for the lock is adLockOptimistic,
           ' which makes the recordset updatable for AddNew.
           rcdTemp.Open(sSQL, getDbDsn(), 3, 3)
           sGguid = GetGGUID()
           rcdTemp.AddNew()
           rcdTemp.Fields("gguid").Value = sGguid
           rcdTemp.Fields("rpttp").Value = sRptTp
           rcdTemp.Fields("mainguid").Value = sMainGuid
           ' Caption and both name columns are cut to the last path segment and then to 200
           ' characters, so "C:\docs\a.pdf" is stored as "a.pdf"; oriname and filename always get
           ' the same value.
           rcdTemp.Fields("filecaption").Value = Left(GetFileName(sFileCaption), 200)
           rcdTemp.Fields("oriname").Value = Left(GetFileName(oFile.FileName), 200)
           rcdTemp.Fields("filename").Value = Left(GetFileName(oFile.FileName), 200)
           rcdTemp.Fields("filetp").Value = oFile.ContentType
           rcdTemp.Fields("filesize").Value = oFile.ContentLength
           ' Rewinds the stream first, because earlier reads may have moved its position.
           oFile.InputStream.Seek(0, SeekOrigin.Begin)
           oFile.InputStream.read(biContent, 0, oFile.ContentLength)
           ' The bytes go into the binary column through AppendChunk, and this must come before
           ' Update commits the row.
           rcdTemp.Fields("filecontent").AppendChunk(biContent)
           rcdTemp.Fields("btime").Value = Now()
           rcdTemp.Fields("mtime").Value = Now()
           rcdTemp.Update()
           rcdTemp.Close()
           rcdTemp = Nothing
           Return sGguid
       End Function

	''' <summary>
	''' Removes one row by gguid alone, whatever its rpttp or mainguid.
	''' </summary>
	Public Function DeleteFileFormDb(ByVal fguid)
		Dim sSQL
		sSQL = "delete from prm_files where gguid=" & SqlEncode(fguid)
		ExecuteSQL("", sSQL)
	End Function

	''' <summary>
	''' Removes every attachment that belongs to one owner record.
	''' </summary>
	Public Function DeleteAllFileFromDb(ByVal sRptTp, sMainGuid)
		Dim sSQL
		sSQL = "delete from prm_files where rpttp=" & SqlEncodeUnicode(sRptTp) & " and mainguid=" & SqlEncode(sMainGuid)
		ExecuteSQL("", sSQL)
	End Function

	''' <summary>
	''' Returns an open recordset that leaves out filecontent and is sorted by caption and then
	''' upload time; the caller walks it and releases it.
	''' </summary>
	Public Function FileListRst(ByVal sRptTp, sMainGuid)
		'返回附件的记录集
		Dim sSQL, rdsTmp
		sSQL = "select gguid, rpttp, mainguid, filecaption, oriname, filename, filetp, filesize, btime, mtime from prm_files where rpttp=" & SqlEncodeUnicode(sRptTp) & " and mainguid=" & SqlEncode(sMainGuid) & " order by filecaption, btime"
		OpenDbRst("", sSQL, rdsTmp, False)
		FileListRst = rdsTmp
		rdsTmp = Nothing
	End Function

	''' <summary>
	''' Fills the three ByRef outputs from the row that matches fguid; when no row matches they keep
	''' the values passed in, and a nonzero OpenDbRst result ends the response.
	''' </summary>
	Public Function FileGetContent(ByVal fguid, ByRef oFname, ByRef oFiletype, ByRef oFilecontent)
		Dim sSQL, rcdTemp
		sSQL = "SELECT oriname, filetp, filecontent from prm_files where gguid=" & SqlEncode(fguid)
		If OpenDbRst("", sSQL, rcdTemp, False) <> 0 Then
			HttpContext.Current.Response.Write("DataBase Error!")
			HttpContext.Current.Response.End()
		End If
		If Not rcdTemp.EOF Then
			oFname = rcdTemp.Fields("oriname").value.ToString()
			oFilecontent = rcdTemp.Fields("filecontent").value
			oFiletype = rcdTemp.Fields("filetp").value.ToString()
		End If
		rcdTemp.Close()
		rcdTemp = Nothing
	End Function

       ''' <summary>
       ''' Checks each posted file against glUploadLimit(); the first file over the limit writes a
       ''' page with an alert and a back button and then ends the response, so nothing after this
       ''' call runs; when every file fits it writes nothing.
       ''' </summary>
       Function doRequest()
           Dim fileBinary, sMsg
           Dim fileForm
           For Each fileForm In HttpContext.Current.Request.Files
               fileBinary = HttpContext.Current.Request.Files.Get(fileForm)
               If fileBinary.ContentLength > glUploadLimit() Then
                   ' The limit is shown in whole kilobytes with digit grouping, so 2097152 bytes
                   ' appears as "2,048K".
                   sMsg = getRes("pub_res", "gsFileTooLong") & FormatNumber(glUploadLimit() / 1024, 0, , , TriState.True) & "K !"
                   HttpContext.Current.Response.Write("<html>" & vbCrLf)
                   HttpContext.Current.Response.Write("<head>" & vbCrLf)
                   HttpContext.Current.Response.Write("<meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"">" & vbCrLf)
                   HttpContext.Current.Response.Write("<link rel=""stylesheet"" type=""text/css"" href=""../main.css"">" & vbCrLf)
                   HttpContext.Current.Response.Write("<link rel=""stylesheet"" type=""text/css"" href=""../lib/main.css"">" & vbCrLf)
                   HttpContext.Current.Response.Write("</head>" & vbCrLf)
                   HttpContext.Current.Response.Write("<body onload=""alert('" & sMsg & "');"">" & "<br><br>" & "<p align=center>" & vbCrLf)
                   HttpContext.Current.Response.Write(getRes("pub_res", "gsFileTooLong") & "<font color=red>" & FormatNumber(glUploadLimit() / 1024, 0, , , TriState.True) & "K</font>" & "<BR>")
                   HttpContext.Current.Response.Write("<br><br>" & "<input type=button class=""btn"" onclick='javascript:window.history.back();' value='" & getRes("pub_res", "gsBTN_Back") & "'>" & "<BR>" & vbCrLf)
                   HttpContext.Current.Response.Write("</p></body></html>")
                   HttpContext.Current.Response.End()
               End If
           Next
       End Function

       ''' <summary>
       ''' The form value wins, and the query string is read only when the form value is missing or
       ''' empty; appending "" turns Nothing into "".
       ''' </summary>
       Function getForm(ByVal sName)
           getForm = HttpContext.Current.Request.Form.Item(sName) & ""
           If getForm = "" Then
               getForm = HttpContext.Current.Request.QueryString.Item(sName) & ""
           End if
       End Function

       ''' <summary>
       ''' Emits inputs file1 and file2 plus a hidden iFileNum counter set to 2; the script adds
       ''' file3, file4 and so on inside divFiles and raises the counter, and it reaches the form as
       ''' document.sFormName, so sFormName must match the enclosing form's name.
       ''' </summary>
       Function getFileInputHtml(ByVal sFormName)
           Dim s
           s = ""
           s = s & "<SCRIPT language=javascript>" & vbcrlf
           s = s & "function addonefileinput() {" & vbcrlf
           s = s & "var iFileNum = parseInt(document." & sFormName & ".iFileNum.value);" & vbcrlf
           s = s & "var strTemp= '';" & vbcrlf
           s = s & "iFileNum = iFileNum + 1;" & vbcrlf
           s = s & "document."& sFormName &".iFileNum.value = iFileNum;" & vbcrlf
           s = s & "strTemp = strTemp + '<input type=file name=file'+iFileNum+' size=60 class=input><br>';" & vbcrlf
           s = s & "divFiles.insertAdjacentHTML('beforeEnd',strTemp);" & vbcrlf
           s = s & "}" & vbcrlf
           s = s & "</SCRIPT>" & vbcrlf
           s = s & "<hr size=1 width='70%'><table width='70%' border=0>"
           s = s & "<tr><td align=left>" & getRes("pub_res", "gsUploadLimit") & "<font color=red>" & FormatNumber(glUploadLimit() / 1024, 0, , , TriState.True) & "K</font></td>" 
           s = s & "<td align=right><A href='javascript:addonefileinput();'>" & getRes("pub_res", "gsFileInputAdd") & "</A></td></tr>" & vbcrlf
           s = s & "<tr><td colspan=2 valign=top><DIV id='divFiles'>" & vbcrlf
           s = s & "<INPUT type=hidden name=iFileNum id=iFileNum size=40 value=2>" & vbcrlf
           s = s & "<INPUT type=file name=file1 size=60 class=input><BR>" & vbcrlf
           s = s & "<INPUT type=file name=file2 size=60 class=input><BR>" & vbcrlf
           s = s & "</DIV></td></tr></table>" & vbcrlf
           getFileInputHtml = s
       End Function

	''' <summary>
	''' Renders each attachment as a numbered link to fileshow.aspx under sPath; when bCanDel is
	''' set, each one also gets a checkbox named checkboxdelfile1, checkboxdelfile2 and so on,
	''' valued with its gguid, which saveAllFile reads back on post.
	''' </summary>
	Function getFileListHtml(ByVal sRptTp, ByVal sMainGuid, ByVal bCanDel, ByVal sPath)
		Dim rdsTmp, s, i, sCheckBoxName
		s = ""
		rdsTmp = FileListRst(sRptTp, sMainGuid)
		If Not rdsTmp.Eof Then
			s = s & "<OL style=""margin-left:25px; margin-bottom:0px"">" & vbcrlf
			i = 1
			While Not rdsTmp.Eof
				s = s & "<LI>"
				If bCanDel Then
					sCheckBoxName = "checkboxdelfile" & i
					s = s & "<INPUT type='checkbox' id='" & sCheckBoxName & "' name='" & sCheckBoxName & "' value='" & HtmlEncode(rdsTmp("gguid").Value.ToString()) & "'>" & _
					"<LABEL for='" & sCheckBoxName & "'><font color=red>" & getRes("pub_res", "gsFileDelete") & "</font></LABEL></INPUT>&nbsp;&nbsp;&nbsp;" & vbcrlf
				End If
				s = s & "<a href='" & sPath & "fileshow.aspx?fguid=" & rdsTmp("gguid").Value.ToString() & "' target='_blank'>"
				s = s & HtmlEncode(rdsTmp("filecaption").Value.ToString()) & " [" & SFormatFileSize(rdsTmp("filesize").Value.ToString()) & "]"
				s = s & "</a></LI>" & vbCrLf
				rdsTmp.MoveNext()
				i = i + 1
			End While
			s = s & "</OL>" & vbcrlf
		Else
			' With no rows, a localized "none" text replaces the list.
			s = s & "&nbsp;&nbsp;" & getRes("pub_res", "gsN0HAVE") & vbcrlf
		End If
		getFileListHtml = s
	End Function

	Function getFileListCount(ByVal sRptTp, sMainGuid)
		Dim sSQL
		' SFormat2 fills the two %s placeholders in order with the encoded rpttp and mainguid.
		sSQL = "select count(gguid) from prm_files where rpttp=%s and mainguid=%s"
		sSQL = SFormat2(sSQL, SqlEncodeUnicode(sRptTp), SqlEncode(sMainGuid))
		getFileListCount = getSQLCount2("", sSQL)
	End Function

	''' <summary>
	''' Puts the current list above the new-file inputs, so one posted form can carry both deletions
	''' and uploads for saveAllFile.
	''' </summary>
	Function getFileEditHtml(ByVal sFormName, ByVal sRptTp, ByVal sMainGuid, ByVal bCanDel, ByVal sPath)
		Dim s
		s = ""
		s = s & vbCrLf & getFileListHtml(sRptTp, sMainGuid, bCanDel, sPath)
		s = s & vbCrlf & getFileInputHtml(sFormName)
		getFileEditHtml = s & vbCrLf
	End Function

	''' <summary>
	''' Stores one posted file picked by its input name and uses the client file name as its
	''' caption.
	''' </summary>
	Function saveFile(ByVal sName, ByVal sRptTp, ByVal sMainGuid)
		Dim objFile, ret
		objFile = HttpContext.Current.Request.Files.Get(sName)
		ret = InsertFileToDb(sRptTp, sMainGuid, objFile.FileName, objFile)
		objFile = Nothing
		saveFile = ret
	End Function

	''' <summary>
	''' Deletes first, then inserts; the returned count adds deletions and every posted file input,
	''' including empty ones for which InsertFileToDb stores nothing.
	''' </summary>
	Function saveAllFile(ByVal sRptTp, sMainGuid)
		Dim upFile, objFile, iCount
		iCount = 0
		For Each upFile In HttpContext.Current.Request.Form 
			' Any form field whose name starts with checkboxdelfile is a delete request, and its
			' value is the gguid of the row to delete.
			if Left(upFile, len("checkboxdelfile"))="checkboxdelfile" Then 
				' The delete is also limited to this rpttp and mainguid, so a posted gguid from
				' another owner deletes nothing.
				ExecuteSQL("", "delete from prm_files where gguid=" & SqlEncode(HttpContext.Current.Request.Form.Get(upFile)) & " and rpttp=" & SqlEncodeUnicode(sRptTp) & " and mainguid=" & SqlEncode(sMainGuid))
				iCount = iCount + 1
			End if
		Next
		For Each upFile In HttpContext.Current.Request.Files
			objFile = HttpContext.Current.Request.Files.Get(upFile)
			InsertFileToDb(sRptTp, sMainGuid, objFile.FileName, objFile)
			iCount = iCount + 1
           Next
           saveAllFile = iCount
	End Function

	Function delFile(ByVal fguid)
		DeleteFileFormDb(fguid)
	End Function

	Function delAllFile(ByVal sRptTp, sMainGuid)
		DeleteAllFileFromDb(sRptTp, sMainGuid)
	End Function	

	''' <summary>
	''' Reverses the path and cuts at the first backslash to get the last segment, so "C:\a\b.txt"
	''' becomes "txt.b\a\:C", then "txt.b", then "b.txt"; a path with no backslash, including a
	''' forward-slash path, comes back unchanged.
	''' </summary>
	Function GetFileName(ByVal FullPath)
		If FullPath <> "" Then
			FullPath = StrReverse(FullPath)
			If InStr(1, FullPath, "\", 0) > 0 Then
				FullPath = Left(FullPath, InStr(1, FullPath, "\", 0) - 1)
				GetFileName = StrReverse(FullPath)
			Else
				GetFileName = StrReverse(FullPath)
			End If
		Else
			GetFileName = ""
		End If
       End Function

End Class
