' Stand-in for the LCA web service, written from the add-on's calls: a small HTTP server on 127.0.0.1
' that logs its one user in, keeps uploaded material sheets, calculates their carbon results from the
' emission factors in factors.csv beside it and hands the results back as an .xls file.
' Start: LcaService.exe PORT USER PASSWORD [SECONDS_TO_CALCULATE]
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Threading
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

Module Service

    <DataContract>
    Public Class Credentials
        <DataMember> Public username As String
        <DataMember> Public password As String
    End Class

    <DataContract>
    Public Class Token
        <DataMember> Public username As String
        <DataMember> Public token_type As String
        <DataMember> Public access_token As String
        <DataMember> Public expires_in As String
    End Class

    Private Class Factor
        Public Name, Unit, Id As String
        Public PerUnit As Double
    End Class

    Private ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly _tokens As New HashSet(Of String)
    ''' <summary>Results by file token; Nothing while the calculation runs.</summary>
    Private ReadOnly _results As New Dictionary(Of String, Byte())
    Private _factors As List(Of Factor)
    Private _user, _password, _folder As String
    Private _calculationTime As TimeSpan

    Function Main(args As String()) As Integer
        _user = args(1)
        _password = args(2)
        _calculationTime = TimeSpan.FromSeconds(If(args.Length > 3, Double.Parse(args(3), Invariant), 2))
        _factors = (From line In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "factors.csv"))
                    Where Not line.StartsWith("#") Let fields = line.Split(";"c)
                    Select New Factor With {.Name = fields(0), .Unit = fields(1), .PerUnit = Double.Parse(fields(2), Invariant), .Id = fields(3)}).ToList()
        _folder = Path.Combine(Path.GetTempPath(), "lca-service", Path.GetRandomFileName())
        Directory.CreateDirectory(_folder)

        Dim listener As New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{args(0)}/")
        listener.Start()
        Console.WriteLine($"LCA service on http://127.0.0.1:{args(0)}/ for {_user}")
        Do
            Dim context = listener.GetContext()
            ThreadPool.QueueUserWorkItem(Sub() Handle(context))
        Loop
    End Function

    Private Sub Handle(context As HttpListenerContext)
        Try
            Console.WriteLine($"{context.Request.HttpMethod} {context.Request.Url.PathAndQuery}")
            Select Case context.Request.Url.AbsolutePath
                Case "/api/login" : Login(context)
                Case "/api/upload" : Upload(context)
                Case "/api/results" : Results(context)
                Case Else : Reply(context, 404, "Not found")
            End Select
        Catch ex As Exception
            Reply(context, 500, ex.Message)
        End Try
    End Sub

    Private Sub Reply(context As HttpListenerContext, status As Integer, body As String, Optional contentType As String = "text/plain")
        Reply(context, status, Encoding.UTF8.GetBytes(body), contentType)
    End Sub

    Private Sub Reply(context As HttpListenerContext, status As Integer, body As Byte(), contentType As String)
        context.Response.StatusCode = status
        context.Response.KeepAlive = False
        context.Response.ContentType = contentType
        context.Response.ContentLength64 = body.Length
        context.Response.OutputStream.Write(body, 0, body.Length)
        context.Response.Close()
    End Sub

    Private Function IsAuthorized(request As HttpListenerRequest) As Boolean
        Dim header = If(request.Headers("Authorization"), String.Empty)
        SyncLock _tokens
            Return header.StartsWith("Bearer ") AndAlso _tokens.Contains(header.Substring(7))
        End SyncLock
    End Function

    Private Sub Login(context As HttpListenerContext)
        Dim credentials = DirectCast(New DataContractJsonSerializer(GetType(Credentials)).ReadObject(context.Request.InputStream), Credentials)
        If credentials.username <> _user OrElse credentials.password <> _password Then
            Reply(context, 403, "Invalid user name or password")
            Return
        End If
        Dim token As New Token With {.username = _user, .token_type = "Bearer", .access_token = Guid.NewGuid().ToString("N"), .expires_in = "3600"}
        SyncLock _tokens
            _tokens.Add(token.access_token)
        End SyncLock
        Using json As New MemoryStream
            Dim serializer As New DataContractJsonSerializer(GetType(Token))
            serializer.WriteObject(json, token)
            Reply(context, 200, json.ToArray(), "application/json")
        End Using
    End Sub

    ''' <summary>Keeps the uploaded file; with APICalculation TRUE it calculates the results for the file token.</summary>
    Private Sub Upload(context As HttpListenerContext)
        Dim body As New MemoryStream
        context.Request.InputStream.CopyTo(body)
        Dim boundary = context.Request.ContentType.Split({"boundary="}, StringSplitOptions.None)(1)
        Dim fields As New Dictionary(Of String, String)
        Dim file As Byte() = Nothing
        Dim fileName As String = Nothing
        For Each part In SplitParts(body.ToArray(), boundary)
            Dim headerEnd = IndexOf(part, Encoding.ASCII.GetBytes(vbCrLf & vbCrLf), 0)
            Dim header = Encoding.UTF8.GetString(part, 0, headerEnd)
            Dim content = part.Skip(headerEnd + 4).ToArray()
            Dim name = header.Split(""""c)(1)
            If header.Contains("filename=") Then
                file = content
                fileName = header.Split(""""c)(3)
            Else
                fields(name) = Encoding.UTF8.GetString(content)
            End If
        Next

        Dim calculating = fields("APICalculation") = "TRUE"
        If calculating AndAlso Not IsAuthorized(context.Request) Then
            Reply(context, 401, "Unauthorized")
            Return
        End If
        Dim stored = Path.Combine(_folder, $"{Path.GetRandomFileName()}_{fileName}")
        IO.File.WriteAllBytes(stored, file)
        Console.WriteLine($"stored {stored}{If(calculating, $" to calculate for {fields("fileToken")}", "")}")
        If calculating Then
            Dim fileToken = fields("fileToken")
            SyncLock _results
                _results(fileToken) = Nothing
            End SyncLock
            ThreadPool.QueueUserWorkItem(
                Sub()
                    Thread.Sleep(_calculationTime)
                    Dim results = Calculate(file)
                    SyncLock _results
                        _results(fileToken) = results
                    End SyncLock
                End Sub)
        End If
        Reply(context, 200, stored)
    End Sub

    ''' <summary>The parts of a multipart body: each between a CRLF, two dashes and the boundary and the next.</summary>
    Private Iterator Function SplitParts(body As Byte(), boundary As String) As IEnumerable(Of Byte())
        Dim delimiter = Encoding.ASCII.GetBytes($"{vbCrLf}--{boundary}")
        Dim start = IndexOf(body, delimiter, 0)
        While start >= 0
            Dim partStart = start + delimiter.Length + 2
            Dim nextStart = IndexOf(body, delimiter, partStart)
            If nextStart < 0 Then Exit While
            Yield body.Skip(partStart).Take(nextStart - partStart).ToArray()
            start = nextStart
        End While
    End Function

    Private Function IndexOf(data As Byte(), pattern As Byte(), start As Integer) As Integer
        For i = start To data.Length - pattern.Length
            Dim j = 0
            While j < pattern.Length AndAlso data(i + j) = pattern(j)
                j += 1
            End While
            If j = pattern.Length Then Return i
        Next
        Return -1
    End Function

    Private Sub Results(context As HttpListenerContext)
        If Not IsAuthorized(context.Request) Then
            Reply(context, 401, "Unauthorized")
            Return
        End If
        Dim results As Byte() = Nothing
        SyncLock _results
            If Not _results.TryGetValue(If(context.Request.QueryString("fileToken"), String.Empty), results) Then
                Reply(context, 410, "No file with this token")
            ElseIf results Is Nothing Then
                Reply(context, 404, "The results are not ready yet")
            Else
                Reply(context, 200, results, "application/vnd.ms-excel")
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' One result row a material row of the sheet DATA: Success with quantity x factor where a factor
    ''' of that material and unit is known, and that per m³ of material where its volume is known.
    ''' </summary>
    Private Function Calculate(upload As Byte()) As Byte()
        Dim data = New HSSFWorkbook(New MemoryStream(upload)).GetSheet("DATA")
        Dim header = data.GetRow(0)
        Dim columns = Enumerable.Range(0, header.LastCellNum).ToDictionary(Function(i) header.GetCell(i).StringCellValue, Function(i) i)
        Dim results As New HSSFWorkbook
        Dim sheet = results.CreateSheet("RESULTS")
        Dim names = {"CLASS", "IFCMATERIAL", "THICKNESS", "FULL_NAME", "EPD_NUMBER", "RESULT_STATUS", "RESULT_ABSOLUTE", "RESULT_BY_VOLUME", "DATA_ID"}
        Dim head = sheet.CreateRow(0)
        For i = 0 To names.Length - 1
            head.CreateCell(i).SetCellValue(names(i))
        Next

        Dim index = 1
        While data.GetRow(index)?.GetCell(columns("CLASS")) IsNot Nothing
            Dim source = data.GetRow(index)
            Dim text = Function(name As String) If(If(columns.ContainsKey(name), source.GetCell(columns(name))?.ToString(), Nothing), String.Empty)
            Dim number = Function(name As String) As Double?
                             Dim value As Double
                             If Double.TryParse(text(name), NumberStyles.Float, Invariant, value) Then Return value
                             Return Nothing
                         End Function
            Dim row = sheet.CreateRow(index)
            row.CreateCell(0).SetCellValue(text("CLASS"))
            row.CreateCell(1).SetCellValue(text("IFCMATERIAL"))
            If number("THICKNESS").HasValue Then row.CreateCell(2).SetCellValue(number("THICKNESS").Value)
            row.CreateCell(3).SetCellValue(text("FULL_NAME"))
            row.CreateCell(4).SetCellValue(text("EPDNUMBER"))
            Dim factor = _factors.FirstOrDefault(Function(item) item.Name.Equals(text("IFCMATERIAL"), StringComparison.OrdinalIgnoreCase) AndAlso item.Unit = text("QTY_TYPE"))
            If factor Is Nothing Then
                row.CreateCell(5).SetCellValue("Unidentified")
            Else
                Dim absolute = number("QUANTITY").GetValueOrDefault() * factor.PerUnit
                Dim volume = If(number("VOLUME_M3"), If(text("QTY_TYPE") = "M2" AndAlso number("THICKNESS").HasValue, number("QUANTITY") * number("THICKNESS") / 1000, Nothing))
                row.CreateCell(5).SetCellValue("Success")
                row.CreateCell(6).SetCellValue(absolute)
                If volume.GetValueOrDefault() > 0 Then row.CreateCell(7).SetCellValue(absolute / volume.Value)
                row.CreateCell(8).SetCellValue(factor.Id)
            End If
            index += 1
        End While

        Using stream As New MemoryStream
            results.Write(stream)
            Return stream.ToArray()
        End Using
    End Function

End Module
