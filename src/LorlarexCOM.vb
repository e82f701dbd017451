' Sends XML requests to SQL Server stored procedures and returns the results as XML wrapped in a
' dataroot element. ReturnXML calls the export procedure and joins the first column of every row
' it returns. ImportXML calls the import procedure on the shared connection in oConn, then has
' ExecImportResponse fetch the response document over that same connection. If the import raises a
' SqlException, the error is passed to the response procedure and ClearImportChache runs. The
' public methods return 1 on success and 0 on failure, and on failure strXML holds a tjError
' document instead of a result.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

Public Class LorlarexCOM
	''' <summary>
	''' ExecImportResponse and ClearImportChache run their commands on this connection without
	''' opening it, so they rely on ImportXML having opened it first.
	''' </summary>
	Private oConn As SqlConnection
	''' <summary>
	''' strXML is both the request going in and the XML document coming out.
	''' </summary>
	Public Function ReturnXML(ByRef strUsr As String, ByRef strPass As String, ByRef strDbName As String, ByVal strServer As String, ByRef strXML As String) As Short
		Try
			Dim dsGet As DataSet
			Dim adpStatus As SqlDataAdapter
			Dim cmdStatus As SqlCommand
			Dim prmTemp As SqlParameter
			Dim i As Integer
			Dim b As Integer
			Dim strQ As String
			Dim SqlResults As String
			SqlResults = ""
			strQ = ""
			strQ = "Data Source=" & strServer & ";Initial Catalog=" & strDbName & ";User Id=" & strUsr & ";Password=" & strPass & "; "
			' Only CR+LF pairs are removed, so a lone CR or LF stays in the request; for example
			' "<a>" & vbCrLf & "<b/>" is sent as "<a><b/>".
			strXML = Replace(strXML, vbCrLf, "")
			oConn = New SqlConnection(strQ)
			'Create the command object
			cmdStatus = New SqlCommand("spj_XmlEngine_Export", oConn)
			'We'll tell it to load a stored procedure
			cmdStatus.CommandType = CommandType.StoredProcedure
			prmTemp = cmdStatus.Parameters.Add("@strRequest", SqlDbType.NText)
			prmTemp.Direction = ParameterDirection.Input
			'Set th input parameter
			prmTemp.Value = strXML

			dsGet = New DataSet
			adpStatus = New SqlDataAdapter
			'Open the connection

			oConn.Open()
			adpStatus.SelectCommand = cmdStatus
			dsGet = New DataSet("dXML")

			adpStatus.Fill(dsGet)
			'Do some fun stuff with the results!
			SqlResults = ""
			' The result XML can be split across several rows and tables, and only column 0 of
			' each row is used; rows "<r id=""1""/>" and "<r id=""2""/>" join into "<r
			' id=""1""/><r id=""2""/>".
			For i = 0 To dsGet.Tables.Count - 1
				For b = 0 To dsGet.Tables(i).Rows.Count - 1
					SqlResults = SqlResults & dsGet.Tables(i).Rows(b).Item(0).ToString()
				Next
			Next
			'Cleanup
			dsGet.Clear()
			dsGet.Dispose()
			adpStatus.Dispose()
			cmdStatus.Dispose()
			'Close the connection
			oConn.Dispose()
			oConn.Close()
			' If the procedure returns no rows, the result is an empty dataroot element.
			strXML = "<?xml version=""1.0"" encoding=""utf-8"" ?><dataroot>" & SqlResults & "</dataroot>"
		Catch ex As SqlException
			' Here ID is the SQL error number, and the message is escaped so it can sit inside the
			' attribute quotes.
			strXML = "<?xml version=""1.0"" encoding=""utf-8"" ?><dataroot><tjError ID=""" & ex.Number.ToString & """" & " Description=" & """" & Security.SecurityElement.Escape(ex.Message) & """" & "/></dataroot>"
			oConn.Dispose()
			Return 0
		Catch ex As Exception
			' Here ID holds the escaped message and Description holds the stack trace; ?. covers
			' the case where oConn was never assigned.
			strXML = "<?xml version=""1.0"" encoding=""utf-8"" ?><dataroot><tjError ID=""" & Security.SecurityElement.Escape(ex.Message) & """" & " Description=" & """" & Security.SecurityElement.Escape(ex.StackTrace) & """" & "/></dataroot>"
			oConn?.Dispose()
			Return 0
		End Try
		Return 1
	End Function

	''' <summary>
	''' The import procedure's own rows are discarded, and the response text comes from a second
	''' procedure on the same open connection.
	''' </summary>
	Public Function ImportXML(ByRef strUsr As String, ByRef strPass As String, ByRef strDbName As String, ByVal strServer As String, ByRef strXML As String) As Short
		Try
			Dim cmdStatus As SqlCommand
			Dim prmTemp As SqlParameter
			Dim strQ As String
			Dim SqlResults As String
			SqlResults = ""
			strQ = ""
			strQ = "Data Source=" & strServer & ";Initial Catalog=" & strDbName & ";User Id=" & strUsr & ";Password=" & strPass & "; "
			strXML = Replace(strXML, vbCrLf, "")
			oConn = New SqlConnection(strQ)
			'Create the command object
			cmdStatus = New SqlCommand("spj_XmlEngine_Import", oConn)
			'We'll tell it to load a stored procedure
			cmdStatus.CommandType = CommandType.StoredProcedure
			prmTemp = cmdStatus.Parameters.Add("@strRequest", SqlDbType.NText)
			prmTemp.Direction = ParameterDirection.Input
			'Set th input parameter
			prmTemp.Value = strXML

			'Open the connection
			oConn.Open()
			Dim drTemp As SqlDataReader
			'Execute import, select affected rows number
			drTemp = cmdStatus.ExecuteReader()
			' The reader must be closed before ExecImportResponse runs, because a connection
			' cannot run another command while a reader is still open on it.
			drTemp.Close()

			cmdStatus.Dispose()
			'Execute response module; when it fails, its error document is the result
			If ExecImportResponse(strXML) = 0 Then
				oConn.Dispose()
				Return 0
			End If
			strXML = "<?xml version=""1.0"" encoding=""utf-8"" ?><dataroot>" & strXML & "</dataroot>"
		Catch ex As SqlException
			' After a SQL failure, strXML becomes whatever the response procedure returns, with no
			' dataroot wrapper added. The method still returns 0.
			ExecImportResponse(strXML, ex.Number, ex.Message)
			ClearImportChache()
			'Close the connection
			oConn.Dispose()
			oConn.Close()
			Return 0
		Catch ex As Exception
			strXML = "<?xml version=""1.0"" encoding=""utf-8"" ?><dataroot><tjError ID=""" & Security.SecurityElement.Escape(ex.Message) & """" & " Description=" & """" & Security.SecurityElement.Escape(ex.StackTrace) & """" & "/></dataroot>"
			'Close the connection
			oConn?.Dispose()
			oConn?.Close()
			Return 0
		End Try
		'Close the connection
		oConn.Dispose()
		oConn.Close()
		Return 1
	End Function
	''' <summary>
	''' When iErrCode is 0, no parameters are added and the procedure runs with its own defaults. A
	''' non-zero code sends the ID, plus the message cut to at most 1000 characters by the parameter
	''' Size.
	''' </summary>
	Private Function ExecImportResponse(ByRef strResult As String, Optional ByVal iErrCode As Integer = 0, Optional ByVal strErrText As String = "") As Short
		Try
			Dim dsGet As DataSet
			Dim adpStatus As SqlDataAdapter
			Dim cmdStatus As SqlCommand
			Dim prmTemp, prmTemp1 As SqlParameter
			Dim i As Integer
			Dim b As Integer

			cmdStatus = New SqlCommand("spj_XmlEngine_ImportResponse", oConn)
			'We'll tell it to load a stored procedure
			cmdStatus.CommandType = CommandType.StoredProcedure
			If iErrCode <> 0 Then

				prmTemp = cmdStatus.Parameters.Add("@int4ErrorID", SqlDbType.Int)
				prmTemp.Direction = ParameterDirection.Input
				prmTemp1 = cmdStatus.Parameters.Add("@strErrorMessage", SqlDbType.VarChar)
				prmTemp1.Direction = ParameterDirection.Input
				prmTemp1.Size = 1000

				prmTemp.Value = iErrCode
				prmTemp1.Value = strErrText
			End If
			dsGet = New DataSet
			adpStatus = New SqlDataAdapter

			adpStatus.SelectCommand = cmdStatus
			dsGet = New DataSet("dXML")

			' Because oConn is already open, Fill leaves it open for the caller to close.
			adpStatus.Fill(dsGet)
			' The result is replaced, not appended to, and it is not wrapped here; ImportXML adds
			' the dataroot element on success.
			strResult = ""
			For i = 0 To dsGet.Tables.Count - 1
				For b = 0 To dsGet.Tables(i).Rows.Count - 1
					strResult = strResult & dsGet.Tables(i).Rows(b).Item(0).ToString()
				Next
			Next
			'Cleanup
			dsGet.Clear()
			dsGet.Dispose()
			adpStatus.Dispose()
		Catch ex As SqlException
			strResult = "<?xml version=""1.0"" encoding=""utf-8"" ?><dataroot><tjError ID=""" & Security.SecurityElement.Escape(ex.Message) & """" & " Description=" & """" & Security.SecurityElement.Escape(ex.StackTrace) & """" & "/></dataroot>"
			Return 0
		Catch ex As Exception
			strResult = "<?xml version=""1.0"" encoding=""utf-8"" ?><dataroot><tjError ID=""" & Security.SecurityElement.Escape(ex.Message) & """" & " Description=" & """" & Security.SecurityElement.Escape(ex.StackTrace) & """" & "/></dataroot>"
			Return 0
		End Try
		Return 1
	End Function
	''' <summary>
	''' Every exception is swallowed, so this returns True whatever the procedure does.
	''' </summary>
	Private Function ClearImportChache() As Boolean
		Try
			Dim cmdStatus As SqlCommand = New SqlCommand("spj_XmlEngine_ImportRemoveDoc", oConn)
			cmdStatus.CommandType = CommandType.StoredProcedure
			cmdStatus.ExecuteNonQuery()
		Catch ex As SqlException
		Catch ex As Exception
		End Try
		Return True
	End Function

	Private Function StripNewLine(ByRef strXML As String) As Boolean

	End Function
End Class

Friend Class LorlarexErrCath

	''' <summary>
	''' Shows a critical message box with the exception message, then appends the full exception
	''' text to the log file.
	''' </summary>
	Public Sub ErrMsg(ByVal oExc As Exception)
		Dim oLog As New LorlarexEventLog
		AlarmMsg(oExc.Message)
		oLog.WriteLog(oExc.ToString)
	End Sub

	Private Sub AlarmMsg(ByVal strMsg As String, Optional ByVal strTitle As String = "Kļūda")
		MsgBox("Kļūda sistēmas operācijās: " & strMsg, MsgBoxStyle.Critical, strTitle)
	End Sub

	Private Sub InfoMsg(ByVal strMsg As String, Optional ByVal strTitle As String = "Kļūda")
		MsgBox("Kļūda sistēmas operācijās: " & strMsg, MsgBoxStyle.Information, strTitle)
	End Sub
End Class

Public Class LorlarexEventLog
	Public Sub WriteLog(ByVal strText As String)
		Dim wEnty As IO.TextWriter
		' The file is tjLog.log in the current working directory. AppendText creates it if it is
		' absent, and each call opens and closes it again.
		wEnty = System.IO.File.AppendText(System.IO.Directory.GetCurrentDirectory & "\tjLog.log")
		wEnty.WriteLine(strText)
		wEnty.Flush()
		wEnty.Close()
	End Sub
End Class
