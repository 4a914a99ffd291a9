Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The JSON file provider reads a file, and a document served on this machine (127.0.0.1), into
''' the add-in's table, as the JSON table dialog sets it up.
''' </summary>
Public Class JsonProviderTests

    ''' <summary>
    ''' Each call starts its own PowerPoint application and presentation for the provider to belong
    ''' to. Filename takes a local path or a URL; both are used below. Refresh(True) runs before
    ''' GetData, so the returned table is freshly read from that source.
    ''' </summary>
    Private Shared Function ReadJSON(Filename As String, Table As String) As DataTable
        Dim Presentation As PowerPoint.Presentation = New PowerPoint.Application().Presentations.Add()
        Dim Provider As New DP2010.DataProvider.JSONFile(Presentation, False, Nothing, "")
        Provider.Filename = Filename
        Provider.DataTable = Table
        Provider.Refresh(True)
        Return Provider.GetData()
    End Function

    <Fact>
    Public Sub ArrayInAFileIsReadAsTheItemTable()
        ' The temporary file has a new GUID for its name, so runs cannot collide; the Finally
        ' deletes it even when an assertion fails.
        Dim File As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".json")
        IO.File.WriteAllText(File, "[{""city"":""Oslo"",""temp"":3},{""city"":""Rome"",""temp"":14}]")
        Try
            ' The table name "item" is what these tests use to read a top-level JSON array; the
            ' test expects one column per object key, in the order the keys appear.
            Dim Data As DataTable = ReadJSON(File, "item")

            Assert.Equal({"city", "temp"}, Data.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
            Assert.Equal(2, Data.Rows.Count)
            Assert.Equal("Oslo", Data.Rows(0)("city"))
            ' The number 14 comes back as the string "14", so the test expects the cells to hold
            ' text, not typed numbers.
            Assert.Equal("14", Data.Rows(1)("temp"))
        Finally
            IO.File.Delete(File)
        End Try
    End Sub

    <Fact>
    Public Sub ServedDocumentIsReadIntoTheNamedTable()
        Const Document As String = "{""products"":[{""id"":1,""name"":""Fish &amp; chips""},{""id"":2,""name"":""Milk""}]}"
        ' Port 0 lets the system pick a free loopback port. The probe is stopped at once so that
        ' HttpListener can bind that same port.
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Dim URL As String = "http://127.0.0.1:" & CType(Probe.LocalEndpoint, IPEndPoint).Port & "/shop.json"
        Probe.Stop()
        Using Listener As New HttpListener
            Listener.Prefixes.Add(URL.Substring(0, URL.LastIndexOf("/") + 1))
            Listener.Start()
            ' The worker blocks in GetContext, answers exactly one request and ends. It is a
            ' background thread, so it cannot keep the test process alive.
            Dim Worker As New Thread(
                Sub()
                    Dim Context As HttpListenerContext = Listener.GetContext()
                    Dim Bytes As Byte() = Encoding.UTF8.GetBytes(Document)
                    Context.Response.ContentType = "application/json"
                    Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
                    Context.Response.Close()
                End Sub)
            Worker.IsBackground = True
            Worker.Start()

            ' "products" selects the array held under that key of the top-level object.
            Dim Data As DataTable = ReadJSON(URL, "products")

            Assert.Equal({"id", "name"}, Data.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
            Assert.Equal(2, Data.Rows.Count)
            Assert.Equal("1", Data.Rows(0)("id"))
            ' Character references in the text are decoded.
            Assert.Equal("Fish & chips", Data.Rows(0)("name"))
            Assert.Equal("Milk", Data.Rows(1)("name"))
        End Using
    End Sub

    ''' <summary>
    ''' The post data reaches the server as UTF-8, so accented letters survive; the server here
    ''' answers with what it was sent.
    ''' </summary>
    <Fact>
    Public Sub PostDataKeepsAccentedLetters()
        ' The same probe trick as above picks the port for the echo server.
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Dim URL As String = "http://127.0.0.1:" & CType(Probe.LocalEndpoint, IPEndPoint).Port & "/echo"
        Probe.Stop()
        Using Listener As New HttpListener
            Listener.Prefixes.Add(URL.Substring(0, URL.LastIndexOf("/") + 1))
            Listener.Start()
            Dim Worker As New Thread(
                Sub()
                    ' The request body is copied unchanged into the response, so the table the
                    ' provider reads back is exactly what it posted.
                    Dim Context As HttpListenerContext = Listener.GetContext()
                    Dim Body As New MemoryStream
                    Context.Request.InputStream.CopyTo(Body)
                    Context.Response.ContentType = "application/json"
                    Context.Response.OutputStream.Write(Body.ToArray(), 0, CInt(Body.Length))
                    Context.Response.Close()
                End Sub)
            Worker.IsBackground = True
            Worker.Start()

            Dim Provider As New DP2010.DataProvider.JSONFile(New PowerPoint.Application().Presentations.Add(), False, Nothing, "")
            Provider.Filename = URL
            Provider.DataTable = "item"
            Provider.AuthenticationType = 4
            Provider.PostData = "[{""city"":""Zürich""}]"
            Provider.Refresh(True)

            ' Zürich only comes back intact if the provider posts it as UTF-8 and reads the echoed
            ' bytes the same way.
            Assert.Equal("Zürich", Provider.GetData().Rows(0)("city"))
        End Using
    End Sub

End Class
