Imports ISH.BL
Imports ISH.BLL
Imports ISH.XMLStructure
Imports System.Net.Http

Namespace WebFunctions
	Public Class Auftrag

		<WebApiBase.WebFunction("auftrag", securityType:=WebApiBase.WebFunction.WebSecurityType.None, exportType:=WebApiBase.WebFunction.JSExportType.None)>
		Public Shared Function GetCalender(ds As ISHDataSource, request As WebApiBase.ISHWebRequest, atvBereich As Integer, token As String) As WebApiBase.ISHWebResponse

			Dim args As New WebServerInteractions.UserForTokenArgs(token)
			WebServerInteractions.RaiseUserForToken(Nothing, args)
			' A token that resolves to no user gets Nothing rather than a calendar.
			If Not args.User Is Nothing Then
				ISH.LogHandler.LogInfo(GetType(Auftrag), "Auftragskalender für Bereich " & atvBereich & " abgerufen auf " & request.GetUserAgent())
				' The work area number reaches the stored procedure as the @atvberid parameter.
				Dim cal = CalenderTermin.GetCalenderForProcedure(ds, "Fahrtaufträge", "spATVToCalendar", {ds.GetNewParameter("@atvberid", atvBereich)})
				Dim serializer As New Ical.Net.Serialization.CalendarSerializer(New Ical.Net.Serialization.SerializationContext())
				Dim calString As String = serializer.SerializeToString(cal)
				' The text/calendar type with UTF-8 lets clients read the body as an iCalendar
				' feed.
				Return New WebApiBase.ISHWebResponse("text/calendar", System.Text.Encoding.UTF8, calString, System.Net.HttpStatusCode.OK)
			End If
			Return Nothing
		End Function

	End Class
End Namespace
