' Stand-in for the catalog web service (a SOAP 1.1 web service in the namespace
' http://www.cyvebex.com/webservices/), which can't be had here. It answers the five operations that
' ValreTro's DradaNiaCatSvcSoapClient calls from a data folder, and serves that folder's files at
' the URLs it hands out, so that downloads come from it too.
'
' Usage: mono CatalogService.exe PORT DATAFOLDER   (listens on http://127.0.0.1:PORT/)
' DATAFOLDER holds, one entry a line (lines starting with # are skipped):
'   programs.txt   ProgramName|LatestVersion|SetupFileName
'   catalogs.txt   ManufacturerName|IniFileName|LatestVersion|PartFileName;PartFileName...
' File names are files of DATAFOLDER, handed out as http://HOST:PORT/files/NAME.
Imports System.IO
Imports System.Net
Imports System.Xml.Linq

Module CatalogService

    Private ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly Service As XNamespace = "http://www.cyvebex.com/webservices/"
    Private _dataFolder As String

    Sub Main(ByVal args() As String)
        _dataFolder = args(1)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Catalog web service stand-in listening on http://127.0.0.1:" & args(0) & "/")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                If context.Request.HttpMethod = "GET" AndAlso context.Request.Url.AbsolutePath.StartsWith("/files/") Then
                    ServeFile(context)
                Else
                    Answer(context)
                End If
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Sub

    Private Sub ServeFile(ByVal context As HttpListenerContext)
        Dim filePath As String = Path.Combine(_dataFolder, Path.GetFileName(Uri.UnescapeDataString(context.Request.Url.AbsolutePath)))
        If Not File.Exists(filePath) Then
            context.Response.StatusCode = 404
            Exit Sub
        End If
        Dim data() As Byte = File.ReadAllBytes(filePath)
        context.Response.ContentLength64 = data.Length
        context.Response.OutputStream.Write(data, 0, data.Length)
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim request As XElement = XDocument.Load(context.Request.InputStream).Root.Element(Soap + "Body").Elements().First()
        Dim operation As String = request.Name.LocalName
        Dim param = Function(name As String) CStr(request.Elements().FirstOrDefault(Function(e) e.Name.LocalName = name))
        Dim fileUrl = Function(name As String) "http://" & context.Request.Url.Authority & "/files/" & Uri.EscapeDataString(name)
        Dim result As Object
        Select Case operation
            Case "LatestProgramVersion"
                result = Field("programs.txt", 1, param("programName"))
            Case "LatestProgramUpdater"
                Dim setupName As String = Field("programs.txt", 2, param("programName"))
                result = If(setupName.Length = 0, "", fileUrl(setupName))
            Case "LatestCatalogVersion"
                result = Field("catalogs.txt", 2, param("manufacturerName"), param("iniFileName"))
            Case "LatestCatalogInstaller"
                Dim parts As String = Field("catalogs.txt", 3, param("manufacturerName"), param("iniFileName"))
                result = If(parts.Length = 0, New String() {""}, parts.Split(";"c).Select(fileUrl).ToArray())
            Case "Test"
                result = True
            Case Else
                Throw New InvalidOperationException("Unknown operation " & operation)
        End Select
        Console.WriteLine(operation & " " & String.Join(", ", request.Elements().Select(Function(e) e.Value)))

        Dim resultElement As New XElement(Service + (operation & "Result"))
        If TypeOf result Is String() Then
            resultElement.Add(CType(result, String()).Select(Function(s) New XElement(Service + "string", s)))
        ElseIf TypeOf result Is Boolean Then
            resultElement.Value = If(CBool(result), "true", "false")
        Else
            resultElement.Value = CStr(result)
        End If
        Dim envelope As New XDocument(New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap),
            New XElement(Soap + "Body", New XElement(Service + (operation & "Response"), resultElement))))
        Dim data() As Byte = Text.Encoding.UTF8.GetBytes(envelope.ToString(SaveOptions.DisableFormatting))
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.ContentLength64 = data.Length
        context.Response.OutputStream.Write(data, 0, data.Length)
    End Sub

    ''' <summary>
    ''' The field at index of the first line of the data file whose leading fields match keys,
    ''' without regard to case; "" when no line matches.
    ''' </summary>
    Private Function Field(ByVal fileName As String, ByVal index As Integer, ByVal ParamArray keys() As String) As String
        Dim filePath As String = Path.Combine(_dataFolder, fileName)
        If Not File.Exists(filePath) Then Return ""
        For Each line As String In File.ReadAllLines(filePath)
            If line.Trim().Length = 0 OrElse line.StartsWith("#") Then Continue For
            Dim fields() As String = line.Split("|"c).Select(Function(f) f.Trim()).ToArray()
            If fields.Length > index AndAlso keys.Select(Function(k, i) String.Equals(fields(i), k, StringComparison.OrdinalIgnoreCase)).All(Function(m) m) Then
                Return fields(index)
            End If
        Next
        Return ""
    End Function

End Module
