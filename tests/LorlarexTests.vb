' Tests of the library's jobs, against the SQL Server stand-in (stubs/SqlServer) started in this process.
Public Class LorlarexTests
	Shared ReadOnly strServer As String = "127.0.0.1," & SqlServer.Server.Start(0)
	Const Head As String = "<?xml version=""1.0"" encoding=""utf-8"" ?><dataroot>"

	Private Function Import(ByVal strXML As String, ByRef iResult As Short) As String
		iResult = New LorlarexCOM().ImportXML("sa", "pw", "db", strServer, strXML)
		Return strXML
	End Function

	Private Function Export(ByVal strXML As String, ByRef iResult As Short) As String
		iResult = New LorlarexCOM().ReturnXML("sa", "pw", "db", strServer, strXML)
		Return strXML
	End Function

	<Fact>
	Public Sub WriteLogAppendsLinesToTheLogInTheCurrentDirectory()
		Dim strDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
		Directory.CreateDirectory(strDir)
		Directory.SetCurrentDirectory(strDir)
		Dim oLog As New LorlarexEventLog
		oLog.WriteLog("first")
		oLog.WriteLog("second")
		Assert.Equal({"first", "second"}, File.ReadAllLines(Path.Combine(strDir, "tjLog.log")))
	End Sub

	<Fact>
	Public Sub ImportXMLCountsTheImportedRecords()
		Dim iResult As Short
		Assert.Equal(Head & "<tjImport Rows=""2""/></dataroot>", Import("<Doc><Order No=""1""/><Order No=""2""/></Doc>", iResult))
		Assert.Equal(1, iResult)
		Dim strXML = "<Doc/>" ' a password with a semicolon: the connection string is rejected
		Assert.Equal(0, New LorlarexCOM().ImportXML("sa", "p;w", "db", strServer, strXML))
		Assert.StartsWith("Format of the initialization string", XDocument.Parse(strXML).Root.Element("tjError").@ID)
	End Sub

	<Fact>
	Public Sub ReturnXMLExportsTheMatchingRecordsWhole()
		Dim iResult As Short
		Dim strLong = "<Book Shelf=""7"" Title=""" & New String("x"c, 3000) & """ />"
		Import("<Doc>" & strLong & "<Book Shelf=""8""/><Book Shelf=""7"">short</Book></Doc>", iResult)
		Assert.Equal(Head & strLong & "<Book Shelf=""7"">short</Book></dataroot>", Export("<Book Shelf=""7""/>", iResult))
		Assert.Equal(1, iResult)
		Assert.Equal(Head & "</dataroot>", Export("<Book Shelf=""9""/>", iResult))
	End Sub

	<Fact>
	Public Sub RequestsThatAreNotWellFormedGiveXmlParsingErrors()
		Dim iResult As Short
		Assert.StartsWith("<tjError ID=""6603"" Description=""XML parsing: ", Import("<Doc><Order>", iResult))
		Assert.Equal(0, iResult)
		Dim oCom As New LorlarexCOM, strXML = "<Book<"
		Assert.Equal(0, oCom.ReturnXML("sa", "pw", "db", strServer, strXML))
		Assert.StartsWith(Head & "<tjError ID=""6603"" Description=""XML parsing: ", strXML)
		Assert.StartsWith("XML parsing: The '<' character", XDocument.Parse(strXML).Root.Element("tjError").@Description)
		Dim oConn As SqlClient.SqlConnection = GetType(LorlarexCOM).GetField("oConn", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oCom)
		Assert.Equal(ConnectionState.Closed, oConn.State)
	End Sub
End Class
