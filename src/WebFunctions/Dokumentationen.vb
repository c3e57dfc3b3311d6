Imports System.IO
Imports System.Net.Http
Imports System.Web
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Documents
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Imports Secure.Interface

Namespace WebFunctions
Public Class Dokumentationen

    ''' <summary>
    ''' Resolves the requested name under the Help folder and returns its whole text under the "doc"
    ''' key; Path.Combine returns the name unchanged when it is rooted, so absolute paths are also
    ''' caught by the folder check below.
    ''' </summary>
    <WebFunction("dokumentationen", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function GetDoc(ds As TORTERIODataSource, security As SecurityProviderBase, file As String) As Dictionary(Of String, String)
        Dim retval As New Dictionary(Of String, String)
        Dim sFile As String = IO.Path.Combine(GetMarkdownRootFolder, file)
        ' Runs before any read, so names such as "..\web.config" or "C:\x.md" that resolve outside
        ' the Help folder raise UnauthorizedAccessException instead of being read.
        If Not IsInMarkdownRootFolder(sFile) Then
            Throw New UnauthorizedAccessException()
        End If
        Dim filecnt As String = IO.File.ReadAllText(sFile)
        retval.Add("doc", filecnt)

        Return retval

    End Function

    <WebFunction("dokumentationen", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function GetFileList(ds As TORTERIODataSource, security As SecurityProviderBase) As Dictionary(Of String, List(Of String))
        Dim retval As New Dictionary(Of String, List(Of String))
        ' Lists every .md file in all subfolders; removing the root prefix leaves names like
        ' "\guide\start.md", which keep their leading separator.
        Dim files As String() = Directory.GetFiles(GetMarkdownRootFolder, "*.md", SearchOption.AllDirectories)
        files = Array.ConvertAll(files, Function(x As String) x.Replace(GetMarkdownRootFolder, ""))
        retval.Add("markdowns", files.ToList)

        Return retval
    End Function

    <WebFunction("dokumentationen", requestType:=WebFunction.RequestTypes.Post)>
    Public Shared Function PostFile(ds As TORTERIODataSource, security As SecurityProviderBase, filename As String, filecontent As String) As TORTERIOWebResponse
        ' Plain concatenation with no separator relies on the name starting with one, as the names
        ' from GetFileList do; for example root "C:\web\Help" and "\a.md" give "C:\web\Help\a.md".
        Dim sFile As String = GetMarkdownRootFolder() & filename
        Dim sCopy As String = sFile + ".bak"

        If Not IsInMarkdownRootFolder(sFile) Then
            Return New TORTERIOWebResponse(Net.HttpStatusCode.Forbidden)
        End If

        ' Only existing files are overwritten; an unknown name returns 500 and no file is created.
        If File.Exists(sFile) Then
            ' Keeps the previous content as "<name>.bak", replacing any earlier backup, so only
            ' one prior version is kept.
            File.Copy(sFile, sCopy, True)
            Using Stream As StreamWriter = New StreamWriter(sFile)
                Stream.Write(filecontent)
            End Using

            Return New TORTERIOWebResponse(Net.HttpStatusCode.OK)
        Else
            Return New TORTERIOWebResponse(Net.HttpStatusCode.InternalServerError)
        End If

    End Function

    Private Shared Function GetMarkdownRootFolder()
        Return IO.Path.Combine(TORTERIO.BLL.WebServerInteractions.WebServerPath, "Help")
    End Function

    Private Shared Function IsInMarkdownRootFolder(sPath As String) As Boolean
        ' Normalises the root to exactly one trailing separator, so a sibling folder such as
        ' "HelpOld" does not pass the case-insensitive prefix test against "...\Help\".
        Dim sRoot As String = IO.Path.GetFullPath(CStr(GetMarkdownRootFolder())).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Return IO.Path.GetFullPath(sPath).StartsWith(sRoot, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
End Namespace
