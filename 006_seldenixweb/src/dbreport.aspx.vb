Option Strict Off
Option Explicit On 
Imports System.Data.SqlClient
Imports System.Web
Imports excelplan

''' <summary>
''' Web page that connects to a SQL Server database with the posted credentials and renders the
''' schema of its tables and columns, together with their MS_DESCRIPTION texts, as HTML kept in
''' Session("Report").
''' </summary>
Public Class dbreport
	Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	
	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

	''' <summary>
	''' Values posted with the current request. Page_Load fills them, and the Write methods echo
	''' them back into the input and hidden forms.
	''' </summary>
	Protected sServer, sDbName, sUser, sPwd, sType, sSubType As String
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'在此处放置初始化页的用户代码
		sServer= Request.Form("server")
		sDbName= Request.Form("dbname")
		sUser= Request.Form("user")
		sPwd= Request.Form("pwd")
		sType= Request.Form("type")
		sSubType= Request.Form("subtype")
		' Only non-blank values overwrite the session, so a post that leaves a field empty keeps
		' the value from an earlier request. The Make methods read connection settings from the
		' session, not from these fields.
		If Len(Trim(sServer))>0 Then Session("sServer")=sServer
		If Len(Trim(sDbName))>0 Then Session("sDbName")=sDbName
		If Len(Trim(sUser))>0 Then Session("sUser")=sUser
		If Len(Trim(sPwd))>0 Then Session("sPwd")=sPwd
		' Concatenating with "" turns a missing form value (Nothing) into an empty string, so a
		' request without a type falls back to "input".
		If sType & ""="" Then sType="input"
	End Sub

	''' <summary>
	''' Builds a report of every listed table in one pass and stores it in Session("Report"). It
	''' returns False, after writing the driver's error text, when the connection cannot be opened.
	''' </summary>
	Public Function MakeReportToSession
		MakeReportToSession= True
		Dim sConn, conn, rs, rsc
		' Late-bound ADO over the ODBC SQL Server driver. Option Strict Off is what allows the
		' untyped CreateObject calls and member access that follow.
		sConn= "driver={sql server};server=" & Session("sServer") & _
			";database=" & Session("sDbName") & _
			";uid=" & Session("sUser") & _
			";pwd=" & Session("sPwd") & _
			";"
		conn= CreateObject("ADODB.Connection")
		' Resume Next is limited to the Open call so a connection failure can be reported and the
		' function left early. GoTo 0 then lets later errors raise normally.
		On Error Resume Next
		conn.Open(sConn)
		If Err.number<>0 Then
			Response.Write(Err.description & "<BR>" & vbcrlf)
			MakeReportToSession= False
			conn=Nothing
			Exit Function
		End If
		On Error GoTo 0
		rsc= CreateObject("ADODB.Recordset")
		rs= CreateObject("ADODB.Recordset")
		' Lists base tables whose names neither end in '*' nor start with 'dt', sorted by name.
		' Cursor type 3 is a static cursor.
		rs.Open("select * from INFORMATION_SCHEMA.TABLES where table_type='BASE TABLE' and not (table_name like '%*' or table_name like 'dt%') order by TABLE_NAME",conn, 3)
		Dim sDbDesc, sRet, sRet1,idx
		sDbDesc=""
		sRet="<A name='top'></A><TABLE border=1 cellpadding=0 cellspacing=0>" & vbcrlf
		' idx numbers the tables from 1 and ends one past the count. For example, 3 tables leave
		' idx at 4, and the header shows 3.
		idx=1
		Do Until rs.EOF
			sDbDesc= me.GetDbDesc(conn, rs("TABLE_NAME").value,"")
			sDbDesc= HtmlAttr(sDbDesc)
			sRet= sRet & "<TR><TD>" & idx & _
				".</TD><TD><A href='#" & HtmlAttr(rs("TABLE_NAME").value) & "'><B>" & _
				HtmlAttr(rs("TABLE_NAME").value) & "</B></A></TD><TD colspan=4>" & sDbDesc & "</TD></TR>" & vbcrlf
			' The index row links to '#name' and this heading carries the matching name anchor, so
			' each index entry jumps to its section. The heading links back to the 'top' anchor
			' placed at the start of the index table.
			sRet1= sRet1 & "<H2><A href='#top' name='" & HtmlAttr(rs("TABLE_NAME").value) & "'>" & _
				idx & "." & HtmlAttr(rs("TABLE_NAME").value) & "</A></H2>" & vbcrlf
			If sDbDesc<>"" Then
				sRet1= sRet1 & "备注：<B>" & sDbDesc & "</B><BR>" & vbcrlf
			End If
			' The column recordset is reused for every table. It is closed first when State is 1
			' (open), because an open recordset cannot be opened again.
			If rsc.State = 1 Then
				rsc.Close()
			End If
			' Doubling single quotes keeps a table name that contains a quote inside the SQL
			' string literal.
			rsc.Open("select * from INFORMATION_SCHEMA.COLUMNS where TABLE_NAME='" & Replace(rs("TABLE_NAME").value, "'", "''") & "' order by ORDINAL_POSITION",conn)
			Dim st
			sRet1= sRet1 & "<TABLE border=1 cellpading=0 cellspacing=0>" & vbcrlf
			sRet1= sRet1 & "<TR valign='top'><TH>序号</TH><TH>列名称</TH>" & _
				"<TH>数据类型</TH><TH>可为空</TH><TH>默认值</TH><TH>描述</TH></TR>" & vbcrlf
			Do Until rsc.EOF
				' CHARACTER_OCTET_LENGTH counts bytes, and nvarchar uses two bytes per character,
				' so it is halved. For example, nvarchar(50) reports 100 and shows (50).
				' Non-positive values are left as they are, and a null length becomes 0 through
				' Val("").
				If UCase("" & rsc.fields("DATA_TYPE").Value)="NVARCHAR" Then
					st= CInt(Val("" & rsc.Fields("CHARACTER_OCTET_LENGTH").Value))
					If st>0 Then st= st/2
				Else
					st= CInt(Val("" & rsc.Fields("CHARACTER_OCTET_LENGTH").Value))
				End If
				sRet1= sRet1 & "<TR valign='top'><TD>" & rsc("ORDINAL_POSITION").value & _
					"</TD><TD>" & HtmlAttr(rsc("COLUMN_NAME").value) & _
					"</TD><TD>" & HtmlAttr(rsc("DATA_TYPE").value) & "(" & st & ")</TD><TD>" & _
					rsc("IS_NULLABLE").value & "</TD><TD>" & HtmlAttr(rsc("COLUMN_DEFAULT").value) & _
					"</TD><TD>" & HtmlAttr(Me.GetDbDesc(conn, rsc("TABLE_NAME").value, rsc("COLUMN_NAME").value)) & "</TD></TR>" & vbcrlf
				rsc.MoveNext()
			Loop
			sRet1= sRet1 & "</TABLE>" & vbcrlf
			rs.MoveNext()
			idx= idx+1
		Loop
		sRet= sRet & "</TABLE>" & vbcrlf
		' The header uses the sDbName field posted with this request, not the session value. The
		' final page is header, index table, then the per-table sections.
		sRet1= "<H1><CENTER>Database Report [" & HtmlAttr(sDbName) & ":" & idx-1 & "]</CENTER></H1>" & vbcrlf & _
			"<HR>" & sRet & "<HR>" & sRet1
		Session("Report")=sRet1
		If rsc.State = 1 Then
			rsc.Close()
		End If
		rsc=Nothing
		rs.Close()
		rs=Nothing
		conn.Close()
		conn=Nothing
	End Function
	''' <summary>
	''' Reads the MS_DESCRIPTION extended property of a table (sColumn empty) or of one column,
	''' looking only under the dbo owner. A failure reported in Err, or no matching row, yields an
	''' empty string. It is called once per table and once per column, so a 10-column table costs 11
	''' extra queries.
	''' </summary>
	Public Function GetDbDesc(ByRef conn, sTable, sColumn) As String
		Dim rs : rs= CreateObject("ADODB.Recordset")
		Dim sSql
		If sColumn <> "" Then
			sSql="select * from ::FN_LISTEXTENDEDPROPERTY(default, 'user','dbo','table', '" & Replace(sTable, "'", "''") & _
				"', 'column', '" & Replace(sColumn, "'", "''") & "') where name='MS_DESCRIPTION'"
		Else
			sSql=	"select * from ::FN_LISTEXTENDEDPROPERTY(default, 'user','dbo','table', '" & Replace(sTable, "'", "''") & _
				"', default, default) where name='MS_DESCRIPTION'"
		End If
		Try
			rs.Open(sSql, conn)
		Catch e As Exception
		End Try
		If Err.number<>0 Then
			Err.Clear()
			GetDbDesc=""
		ElseIf rs.EOF Then
			GetDbDesc=""
		Else
			' The property value is decoded as two bytes per character by ByteToString.
			GetDbDesc= ByteToString(rs.fields("value").value)
		End If
		If rs.State = 1 Then
			rs.Close()
		End If
		rs=Nothing	
	End Function
	''' <summary>
	''' Decodes a byte array as little-endian two-byte characters. For example, {65,0,66,0} gives
	''' ChrW(0*256+65) and ChrW(66), which is "AB". An odd trailing byte is skipped, because the
	''' loop stops at UBound-1. A non-array argument returns "".
	''' </summary>
	Public Function ByteToString(arrByte) As String
		Dim Str As String, i As Integer
		Str = ""  ' 存放字符串的变量
		If IsArray(arrByte) = True Then	
			For i = 0 To UBound(arrByte) - 1 Step 2
				Str = Str & ChrW(arrByte(i + 1) * 256 + arrByte(i))
			Next i
		End If
		ByteToString = Str
	End Function	
	''' <summary>
	''' HTML-encodes the value and also encodes single quotes, because every attribute built on this
	''' page is single-quoted. The "" &amp; prefix lets null column values render as empty text.
	''' </summary>
	Private Function HtmlAttr(ByVal value As Object) As String
		Return Replace(HttpUtility.HtmlEncode("" & value), "'", "&#39;")
	End Function
	''' <summary>
	''' Writes the cached report as raw HTML. Its parts were already encoded with HtmlAttr when the
	''' report was built.
	''' </summary>
	Public Function WriteReportHTML()
		If "" & Session("Report")="" Then
			Response.Write("No Report to show")
		Else
			Response.Write(Session("Report"))
		End If
			
	End Function
	Public Function WriteHtmlBegin()
		Dim s As String
		s= "<HTML>" & vbcrlf
		s= s & "<HEAD>" & vbcrlf
		s= s & "<STYLE>" & vbcrlf
		s= s & "A{color: blue}" & vbcrlf
		s= s & "</STYLE>" & vbcrlf
		s= s & "</HEAD>" & vbcrlf
		s= s & "<BODY>" & vbcrlf
		Response.Write(s)
	End Function
	''' <summary>
	''' Emits a hidden form that carries all six current values, so the next post reaches Page_Load
	''' with the same connection settings. Its GoType script changes only type and subtype before
	''' submitting.
	''' </summary>
	Public Function WriteHiddenForm()
		Dim s
		s= s & "<FORM id='HFORM' method='post' action='dbreport.aspx'>" & vbcrlf
		s= s & "<input type='hidden' name='server' value='" & HtmlAttr(sServer) & "'> " & _
			"<input type='hidden' name='dbname' value='" & HtmlAttr(sDbName) & "'>" & vbcrlf
		s= s & "<input type='hidden' name='user' value='" & HtmlAttr(sUser) & "'> " & _
			"<input type='hidden' name='pwd' value='" & HtmlAttr(sPwd) & "'>" & vbcrlf
		s= s & "<input type='hidden' name='type' value='" & HtmlAttr(sType) & "'> " & _
			"<input type='hidden' name='subtype' value='" & HtmlAttr(sSubType) & "'>" & vbcrlf
		s= s & "</FORM>" & vbcrlf
		s= s & "<SCRIPT language='javascript'>" & vbcrlf
		s= s & "function GoType(s1, s2) {" & vbcrlf
		s= s & "HFORM.item('type').value = s1;" & vbcrlf
		s= s & "HFORM.item('subtype').value = s2;" & vbcrlf
		s= s & "HFORM.submit();" & vbcrlf
		s= s & "}" & vbcrlf
		s= s & "</SCRIPT>" & vbcrlf
		Response.Write(s)
	End Function
	Public Function WriteHtmlEnd()
		Dim s
		s= s & "</BODY>" & vbcrlf
		s= s & "</HTML>" & vbcrlf
		Response.Write(s)
	End Function
	''' <summary>
	''' Connection input form. Its hidden type 'make' marks the submit as a request for the table
	''' list.
	''' </summary>
	Public Function WriteInputForm()
		Dim s
		s= s & "<center><div id='idiv'>" & vbcrlf
		s= s & "<table cellpadding='0' cellspacing='0'>" & vbcrlf
		s= s & "<form id='IFORM' method='post' action='dbreport.aspx'>" & vbcrlf
		s= s & vbtab & "<tr>" & vbcrlf
		s= s & vbtab & vbtab & "<td>" & vbcrlf
		s= s & vbtab & vbtab & vbtab & "<label for='server'>Server:</label>" & vbcrlf
		s= s & vbtab & vbtab & "</td>" & vbcrlf
		s= s & vbtab & vbtab & "<td>" & vbcrlf
		s= s & vbtab & vbtab & vbtab & "<input name='server' value='" & HtmlAttr(sServer) & "'>" & vbcrlf
		s= s & vbtab & vbtab & "</td>" & vbcrlf
		s= s & vbtab & "</tr>" & vbcrlf
		s= s & vbtab & "<tr>" & vbcrlf
		s= s & vbtab & vbtab & "<td>" & vbcrlf
		s= s & vbtab & vbtab & vbtab & "<label for='dbname'>DbName:</label>" & vbcrlf
		s= s & vbtab & vbtab & "</td>" & vbcrlf
		s= s & vbtab & vbtab & "<td>" & vbcrlf
		s= s & vbtab & vbtab & vbtab & "<input name='dbname' value='" & HtmlAttr(sDbName) & "'>" & vbcrlf
		s= s & vbtab & vbtab & "</td>" & vbcrlf
		s= s & vbtab & "</tr>" & vbcrlf
		s= s & vbtab & "<tr>" & vbcrlf
		s= s & vbtab & vbtab & "<td>" & vbcrlf
		s= s & vbtab & vbtab & vbtab & "<label for='user'>User:</label>" & vbcrlf
		s= s & vbtab & vbtab & "</td>" & vbcrlf
		s= s & vbtab & vbtab & "<td>" & vbcrlf
		s= s & vbtab & vbtab & vbtab & "<input name='user' value='" & HtmlAttr(sUser) & "'>" & vbcrlf
		s= s & vbtab & vbtab & "</td>" & vbcrlf
		s= s & vbtab & "</tr>" & vbcrlf
		s= s & vbtab & "<tr>" & vbcrlf
		s= s & vbtab & vbtab & "<td>" & vbcrlf
		s= s & vbtab & vbtab & vbtab & "<label for='pwd'>Password:</label>" & vbcrlf
		s= s & vbtab & vbtab & "</td>" & vbcrlf
		s= s & vbtab & vbtab & "<td>" & vbcrlf
		s= s & vbtab & vbtab & vbtab & "<input type='password' name='pwd' value='" & HtmlAttr(sPwd) & "'>" & vbcrlf
		s= s & vbtab & vbtab & "</td>" & vbcrlf
		s= s & vbtab & "</tr>" & vbcrlf
		s= s & vbtab & "<tr>" & vbcrlf
		s= s & vbtab & vbtab & "<td colspan='2'>" & vbcrlf
		s= s & vbtab & vbtab & vbtab & "<input type='hidden' name='type' value='make'> <input type='hidden' name='subtype'>" & vbcrlf
		s= s & vbtab & vbtab & vbtab & "<input type='submit'>&nbsp;&nbsp;<input type='reset'>" & vbcrlf
		s= s & vbtab & vbtab & "</td>" & vbcrlf
		s= s & vbtab & "</tr>" & vbcrlf
		s= s & "</form>" & vbcrlf
		s= s & "</table>" & vbcrlf
		s= s & "</div>" & vbcrlf
		s= s & "</center>" & vbcrlf
		' Puts the cursor in the server box once the window has loaded.
		s= s & "<script language='javascript' for='window' event='onload'>" & vbcrlf
		s= s & "IFORM.server.focus();" & vbcrlf
		s= s & "</script>" & vbcrlf
		Response.Write(s)
	End Function
	''' <summary>
	''' The links call GoType, so this must be written on a page that also contains the output of
	''' WriteHiddenForm.
	''' </summary>
	Public Function WriteReportNavHTML
		Dim s
		s= s & "<TABLE cellpadding='1' cellspacing='1' border='1'>" & vbcrlf
		s= s & "<tr>" & vbcrlf
		s= s & "<td><A href='javascript:{GoType(""input"","""")}'>选择数据库</A></td>" & vbcrlf
		s= s & "<td><A href='javascript:{GoType(""make"","""")}'>重新选择表</A></td>" & vbcrlf
		s= s & "<td><A href='javascript:{GoType(""html"","""")}'>重新显示报表</A></td>" & vbcrlf
		s= s & "<td><A href='javascript:{GoType(""open"",""excel"")}'>以Excel方式打开</A></td>" & vbcrlf
		s= s & "</tr>" & vbcrlf
		s= s & "</TABLE>" & vbcrlf
		Response.Write(s)
	End Function
	''' <summary>
	''' Builds a checkbox list of the same table set, for choosing which tables to report. It also
	''' stores the table count in the session for the later "n Of m" header.
	''' </summary>
	Public Function MakeTablesToSession() As Boolean
		MakeTablesToSession= True
		Dim sConn, conn, rs, rsc
		sConn= "driver={sql server};server=" & Session("sServer") & _
			";database=" & Session("sDbName") & _
			";uid=" & Session("sUser") & _
			";pwd=" & Session("sPwd") & _
			";"
		conn= CreateObject("ADODB.Connection")
		On Error Resume Next
		conn.Open(sConn)
		If Err.number<>0 Then
			Response.Write(Err.description & "<BR>" & vbcrlf)
			MakeTablesToSession= False
			conn=Nothing
			Exit Function
		End If
		On Error GoTo 0
		rsc= CreateObject("ADODB.Recordset")
		rs= CreateObject("ADODB.Recordset")
		' A static cursor is opened so that RecordCount, used below, gives the real row count.
		rs.Open("select * from INFORMATION_SCHEMA.TABLES where table_type='BASE TABLE' and not (table_name like '%*' or table_name like 'dt%') order by TABLE_NAME",conn, 3)
		Dim sDbDesc, sRet, sRet1, idx
		sDbDesc=""
		sRet="<A name='top'></A><TABLE border=1 cellpadding=0 cellspacing=0>" & vbcrlf
		idx= 1
		' The total row count is passed to the client-side checkAll handler. The checkboxes are
		' named chk_1 through chk_N in index order.
		sRet= sRet & "<tr><td><input type='checkbox' name='chkAll' onclick='vbscript:checkAll("& rs.RecordCount &")'>全选</td><td>序号</td><td>表名称</td><td>描述</td></tr>" & vbcrlf
		Do Until rs.EOF
			sDbDesc= HtmlAttr(me.GetDbDesc(conn, rs("TABLE_NAME").value,""))
			sRet= sRet & "<TR><td><input type='checkbox' name='chk_" & idx & "' value='" & HtmlAttr(rs("TABLE_NAME").value) & "'></td><TD>" & idx & ".</TD><TD><A href='#" & _
				HtmlAttr(rs("TABLE_NAME").value) & "'><B>" & _
				HtmlAttr(rs("TABLE_NAME").value) & "</B></A></TD><TD colspan=4>" & sDbDesc & "</TD></TR>" & vbcrlf
			rs.MoveNext()
			idx= idx+1				
		Loop
		sRet= sRet & "</TABLE>" & vbcrlf
		' sRet1 is still empty at this point, so the stored page is the header, the checkbox table
		' and a rule, followed by the selection form.
		sRet1= "<H1><CENTER>Database Report [" & HtmlAttr(Session("sDbName")) & ":" & idx-1 & "]</CENTER></H1>" & vbcrlf & _
			"<HR>" & sRet & "<HR>" & sRet1
		Session("Report")=sRet1 & vbcrlf & SelectedTable(idx-1)
		' Read by MakeSelectedTablesToSession for its "Of" total. It stays empty in a session
		' where this method has not run.
		Session("AllTablesCount")=idx-1
		rsc=Nothing
		rs.Close()
		rs=Nothing
		conn.Close()
		conn=Nothing
	END Function
	''' <summary>
	''' Form that posts type 'makeReports'. TabCount is handed to the client-side getReports
	''' handler, which is expected to fill selectedTables before submitting.
	''' </summary>
	Public Function SelectedTable(TabCount As Integer) As String
		dim ss As String
		ss= ss & "<form id='frmSelect' method='post' action='dbreport.aspx'>" & vbcrlf
		ss= ss & "<input type='hidden' name='type' value='makeReports'>" & vbcrlf
		ss= ss & "<input type='hidden' name='selectedTables' value=''>" & vbcrlf
		ss= ss & "<input type='button' onclick='vbscript:getReports("& TabCount & ")' value='提交'>" & vbcrlf
		ss= ss & "</form>" & vbcrlf

		SelectedTable=ss
	end Function
	''' <summary>
	''' Builds the full report for only the tables posted in selectedtables, in the order they were
	''' posted. It returns False, after writing the error text, if the connection fails.
	''' </summary>
	Public Function MakeSelectedTablesToSession() As Boolean
		MakeSelectedTablesToSession = True
		Dim sConn, conn, rs
		sConn = "driver={sql server};server=" & Session("sServer") & _
			";database=" & Session("sDbName") & _
			";uid=" & Session("sUser") & _
			";pwd=" & Session("sPwd") & _
			";"
		conn = CreateObject("ADODB.Connection")
		On Error Resume Next
		conn.Open(sConn)
		If Err.number<>0 Then
			Response.Write(Err.description & "<BR>" & vbcrlf)
			MakeSelectedTablesToSession = False
			conn=Nothing
			Exit Function
		End If
		On Error GoTo 0

		rs = CreateObject("ADODB.Recordset")
		Dim sDbDesc, sRet, sRet1, idx
		sDbDesc=""
		sRet="<A name='top'></A><TABLE border=1 cellpadding=0 cellspacing=0>" & vbcrlf
		idx = 1
		Dim aTables() As String
		' Request.Form lookups ignore case, so this reads the 'selectedTables' field. Names are
		' separated by '|'; for example, "Orders|Customers" gives two sections. An empty or
		' missing value still splits into one empty entry, so one blank section is produced.
		aTables = Split(Request.Form("selectedtables"), "|")
		Dim i As Integer
		' Duplicate names in the post produce repeated sections with the same anchor.
		for i = 0 to UBound(aTables)
			sDbDesc= HtmlAttr(GetDbDesc(conn, aTables(i),""))
			sRet = sRet & "<TR><TD>" & idx & ".</TD><TD><A href='#" & _
			HtmlAttr(aTables(i)) & "'><B>" & HtmlAttr(aTables(i)) & "</B></A></TD><TD colspan=4>" & sDbDesc & _
			"</TD></TR>" & vbcrlf
			sRet1= sRet1 & "<H2><A href='#top' name='" & HtmlAttr(aTables(i)) & "'>" & _
				idx & "." & HtmlAttr(aTables(i)) & "</A></H2>" & vbcrlf
			If sDbDesc<>"" Then
				sRet1= sRet1 & "备注：<B>" & sDbDesc & "</B><BR>" & vbcrlf
			End If
			' A single recordset is reused for the column query of each selected table, so it is
			' closed before each reopen.
			If rs.State = 1 Then
				rs.Close()
			End If
			Dim sSql
			sSql = "select * from INFORMATION_SCHEMA.COLUMNS where TABLE_NAME='" & Replace(aTables(i), "'", "''") & _
				"' order by ORDINAL_POSITION"
			rs.Open(sSql, conn)
			Dim st
			sRet1 = sRet1 & "<TABLE border=1 cellpading=0 cellspacing=0>" & vbcrlf
			sRet1 = sRet1 & "<TR valign='top'><TH>序号</TH><TH>列名称</TH>" & _
				"<TH>数据类型</TH><TH>可为空</TH><TH>默认值</TH><TH>描述</TH></TR>" & vbcrlf
			Do Until rs.EOF
				If UCase("" & rs.fields("DATA_TYPE").Value) = "NVARCHAR" Then
					st = CInt(Val("" & rs.Fields("CHARACTER_OCTET_LENGTH").Value))
					If st > 0 Then st = st / 2
				Else
					st = CInt(Val("" & rs.Fields("CHARACTER_OCTET_LENGTH").Value))
				End If
				sRet1 = sRet1 & "<TR valign='top'><TD>" & rs("ORDINAL_POSITION").value & _
					"</TD><TD>" & HtmlAttr(rs("COLUMN_NAME").value) & _
					"</TD><TD>" & HtmlAttr(rs("DATA_TYPE").value) & "(" & st & ")</TD><TD>" & _
					rs("IS_NULLABLE").value & "</TD><TD>" & HtmlAttr(rs("COLUMN_DEFAULT").value) & _
					"</TD><TD>" & HtmlAttr(Me.GetDbDesc(conn, rs("TABLE_NAME").value, rs("COLUMN_NAME").value)) & "</TD></TR>" & vbcrlf
				rs.MoveNext()
			loop
			sRet1 = sRet1 & "</TABLE>" & vbcrlf
			idx = idx+1
		next

		sRet= sRet & "</TABLE>" & vbcrlf
		' idx-1 is the number of selected tables. For example, 2 chosen from 15 shows "2 Of 15".
		sRet1= "<H1><CENTER>Database Report [" & HtmlAttr(Session("sDbName")) & ":" & idx-1 & " Of " & Session("AllTablesCount") & "]</CENTER></H1>" & vbcrlf & _
			"<HR>" & sRet & "<HR>" & sRet1
		Session("Report")=sRet1
		If rs.State = 1 Then
			rs.Close()
		End If
		rs=Nothing
		conn.Close()
		conn=Nothing
	End Function
End Class
