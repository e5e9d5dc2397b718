Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Plays the mailers' web service on its proxy's URL, answering GetBookLink with a link of the
''' test's making, and an SMTP server on port 25 that keeps every mail it receives.
''' </summary>
Public Class MailerServices
    Implements IDisposable

    Public ReadOnly Mails As New List(Of String)
    Public ReadOnly SoapActions As New List(Of String)
    Private m_Web As New HttpListener()
    Private m_Smtp As New TcpListener(IPAddress.Loopback, 25)

    Public Sub New()
        m_Web.Prefixes.Add("http://localhost/FreeEbookExample11/")
        m_Web.Prefixes.Add("http://localhost/FreeEbookExample11_C/")
        m_Web.Start()
        m_Smtp.Start()
        For Each serve As ThreadStart In New ThreadStart() {AddressOf ServeLinks, AddressOf ServeMail}
            Dim worker As New Thread(serve)
            worker.IsBackground = True
            worker.Start()
        Next
    End Sub

    Public Shared Function Link(ByVal number As Integer) As String
        Return "http://localhost/books/link" & number
    End Function

    Private Sub ServeLinks()
        Try
            Do
                Dim context As HttpListenerContext = m_Web.GetContext()
                Dim request As String = New StreamReader(context.Request.InputStream).ReadToEnd()
                Dim serviceNamespace As String = Regex.Match(request, "<GetBookLink xmlns=""([^""]*)""").Groups(1).Value
                SoapActions.Add(context.Request.Headers("SOAPAction"))
                Dim answer As Byte() = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?>" & _
                    "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & _
                    "<GetBookLinkResponse xmlns=""" & serviceNamespace & """><GetBookLinkResult>" & _
                    SecurityElement.Escape(Link(SoapActions.Count)) & "</GetBookLinkResult></GetBookLinkResponse></soap:Body></soap:Envelope>")
                context.Response.ContentType = "text/xml; charset=utf-8"
                context.Response.OutputStream.Write(answer, 0, answer.Length)
                context.Response.Close()
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ServeMail()
        Try
            Do
                Using client As TcpClient = m_Smtp.AcceptTcpClient()
                    Dim reader As New StreamReader(client.GetStream(), Encoding.ASCII)
                    Dim writer As New StreamWriter(client.GetStream(), Encoding.ASCII)
                    writer.NewLine = vbCrLf
                    writer.AutoFlush = True
                    writer.WriteLine("220 localhost")
                    Dim mail As StringBuilder = Nothing
                    Dim line As String = reader.ReadLine()
                    While line IsNot Nothing
                        If mail Is Nothing Then
                            Dim verb As String = line.ToUpperInvariant()
                            If verb.StartsWith("QUIT") Then
                                writer.WriteLine("221 Bye")
                                Exit While
                            End If
                            If verb.StartsWith("DATA") Then mail = New StringBuilder()
                            writer.WriteLine(If(mail Is Nothing, "250 OK", "354 Go ahead"))
                        ElseIf line = "." Then
                            Mails.Add(mail.ToString())
                            mail = Nothing
                            writer.WriteLine("250 OK")
                        Else
                            mail.AppendLine(line)
                        End If
                        line = reader.ReadLine()
                    End While
                End Using
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Web.Close()
        m_Smtp.Stop()
    End Sub

End Class
