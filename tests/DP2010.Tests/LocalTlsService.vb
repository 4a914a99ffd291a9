Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

''' <summary>
''' A web service on this machine reached as the caller's proxy: it takes the CONNECT for the
''' service's host, speaks TLS with the test certificate (localhost.pfx) and answers each request
''' with the JSON the test gives for its path and query, one request a connection.
''' </summary>
Friend Class LocalTlsService
    Implements IDisposable

    Private ReadOnly _Listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly _Certificate As X509Certificate2
    Private ReadOnly _Answer As Func(Of String, String)

    Public Sub New(Answer As Func(Of String, String))
        _Answer = Answer
        _Certificate = New X509Certificate2(Path.Combine(Path.GetDirectoryName(GetType(LocalTlsService).Assembly.Location), "localhost.pfx"), "test")
        _Listener.Start()
        Dim Worker As New Threading.Thread(AddressOf Serve)
        Worker.IsBackground = True
        Worker.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(_Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub Serve()
        Try
            While True
                Using Client As TcpClient = _Listener.AcceptTcpClient()
                    Try
                        Dim Network As NetworkStream = Client.GetStream()
                        ReadHead(Network)
                        Dim Established As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                        Network.Write(Established, 0, Established.Length)
                        Using Tls As New SslStream(Network, False)
                            Tls.AuthenticateAsServer(_Certificate, False, SslProtocols.Tls12, False)
                            Dim Body As Byte() = Encoding.UTF8.GetBytes(_Answer(ReadHead(Tls).Split(" "c)(1)))
                            Dim Head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: application/json; charset=utf-8" & vbCrLf &
                                                                         "Content-Length: " & Body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                            Tls.Write(Head, 0, Head.Length)
                            Tls.Write(Body, 0, Body.Length)
                            Tls.Flush()
                        End Using
                    Catch ex As IOException
                    End Try
                End Using
            End While
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    ''' <summary>Reads a request's head up to its empty line and returns its first line.</summary>
    Private Shared Function ReadHead(ByVal s As Stream) As String
        Dim Lines As New List(Of String)
        Dim Line As New StringBuilder
        Dim c As Integer = s.ReadByte()
        While c >= 0
            If c = 10 Then
                If Line.ToString.TrimEnd(ChrW(13)) = "" Then Exit While
                Lines.Add(Line.ToString.TrimEnd(ChrW(13)))
                Line.Clear()
            Else
                Line.Append(ChrW(c))
            End If
            c = s.ReadByte()
        End While
        Return If(Lines.Count > 0, Lines(0), "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Listener.Stop()
    End Sub
End Class
