' Reports asset bundle versions and stores preset scene files, both under the web server's
' directory. GetBundleVersions scans numbered version folders and reports, for each bundle file
' name, the highest folder number that contains it. UploadPresetScene writes one scene as an XML
' file named after its id and never replaces an existing file.
Imports System.IO
Imports TORTERIO.BLL
Imports TORTERIO.LogHandler
Imports TORTERIO.XMLStructure
Imports Secure.Interface

Namespace WebFunctions
	Public Class AR

		Private Const BundlePath As String = "AssetBundles/Bundles"
		Private Const PresetScenesPath As String = "AssetBundles/PresetScenes"

		<WebApiBase.WebFunction("ar", requestType:=WebApiBase.WebFunction.RequestTypes.GET, securityType:=WebApiBase.WebFunction.WebSecurityType.None)>
		Public Shared Function GetBundleVersions() As Dictionary(Of String, Integer)
			Dim retVal As New Dictionary(Of String, Integer)

			Dim taskPath As String = Path.Combine(WebServerInteractions.WebServerPath, BundlePath)
			If Directory.Exists(taskPath) Then
				For Each versionFolder As String In Directory.GetDirectories(taskPath)
					Dim version As Integer
					' Folders whose names don't parse as integers are skipped, so only numbered
					' version folders count.
					If Integer.TryParse(Path.GetFileName(versionFolder), version) Then
						For Each fi As String In Directory.GetFiles(versionFolder)
							If Not Path.GetExtension(fi).EndsWith("manifest") Then
								Dim p As String = Path.GetFileName(fi)
								' Keys are bare file names. A bundle found in folders 3 and 7 ends
								' with 7, whatever order the folders come back in.
								If retVal.ContainsKey(p) Then
									If retVal.Item(p) < version Then
										retVal.Item(p) = version
									End If
								Else
									retVal.Add(p, version)
								End If
							End If
						Next
					End If
				Next
			End If

			Return retVal
		End Function

		<WebApiBase.WebFunction("ar", requestType:=WebApiBase.WebFunction.RequestTypes.POST, securityType:=WebApiBase.WebFunction.WebSecurityType.None)>
		Public Shared Function UploadPresetScene(ds As TORTERIODataSource, token As String, id As Guid, content As String) As Boolean
			Dim usrRow As DataRow = FMWebLayer.GetUserRowFromKey(ds, token)
			' An unknown token gives Nothing, so the function returns False. Only the user row
			' with Id 1033 gets past this check.
			If Not usrRow Is Nothing AndAlso usrRow.Item("Id") = 1033 Then
				Dim taskPath As String = Path.Combine(WebServerInteractions.WebServerPath, PresetScenesPath)
				Dim sceneFile = Path.Combine(taskPath, id.ToString & ".xml")
				' The target directory must already exist. Writing happens only when no scene with
				' this id is stored yet, so a repeated upload returns False.
				If Directory.Exists(taskPath) AndAlso Not File.Exists(sceneFile) Then
					File.WriteAllText(sceneFile, content)
					Return True
				End If
			End If
			Return False
		End Function

	End Class
End Namespace
