' Stand-in for the SimBrief server, reached as an HTTP proxy on 127.0.0.1.
' Usage: SimBrief PORT FOLDER. A request for .../xml.fetcher.php?username=NAME gets the plan
' FOLDER/NAME.xml, or an HTTP error with a short XML body when that user has no plan.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Public Module Program
    Public Sub Main(args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                Dim reader As New StreamReader(stream)
                Dim url = reader.ReadLine().Split(" "c)(1)
                Do While reader.ReadLine() <> ""
                Loop
                Dim plan = Path.Combine(args(1), url.Substring(url.IndexOf("username=") + 9) & ".xml")
                Dim found = File.Exists(plan)
                Dim writer As New StreamWriter(stream)
                writer.Write(If(found, "HTTP/1.1 200 OK", "HTTP/1.1 400 Bad Request") & vbCrLf & "Connection: close" & vbCrLf & vbCrLf &
                             If(found, File.ReadAllText(plan), "<OFP><fetch><status>Error: Unknown UserID</status></fetch></OFP>"))
                writer.Flush()
            End Using
        Loop
    End Sub
End Module
