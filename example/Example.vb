' The example: the library's start. Example export|import SERVER DATABASE USER PASSWORD REQUEST
Module Example
	Function Main(args As String()) As Integer
		Dim strXML As String = args(5)
		Dim oCom As New ElnoFen.LorlarexCOM
		Dim iResult As Short
		If args(0) = "import" Then
			iResult = oCom.ImportXML(args(3), args(4), args(2), args(1), strXML)
		Else
			iResult = oCom.ReturnXML(args(3), args(4), args(2), args(1), strXML)
		End If
		Dim oLog As New ElnoFen.LorlarexEventLog
		oLog.WriteLog(strXML)
		Console.WriteLine(strXML)
		Return If(iResult = 1, 0, 1)
	End Function
End Module
