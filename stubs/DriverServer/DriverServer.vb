' Stand-in for the maker's driver server, from which Paracon 3 downloads a missing AZ driver. A small
' HTTP server on 127.0.0.1 that serves each az<N>.drv file of its folder under /driver/, and
' "not found" for anything else.
' Arguments (all optional): port=8642 drivers=<folder of .drv files>
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

Module DriverServer
    Sub Main(args As String())
        Dim port = "8642", folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "drivers")
        For Each a In args
            If a.StartsWith("port=") Then port = a.Substring(5)
            If a.StartsWith("drivers=") Then folder = a.Substring(8)
        Next
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("driver server on http://127.0.0.1:" & port & "/driver/ serving " & folder)
        Do
            Dim context = listener.GetContext()
            Dim m = Regex.Match(context.Request.Url.AbsolutePath, "^/driver/(az\d+\.drv)$")
            Dim file = If(m.Success, Path.Combine(folder, m.Groups(1).Value), "")
            Dim body As Byte()
            If file <> "" AndAlso IO.File.Exists(file) Then
                body = IO.File.ReadAllBytes(file)
            Else
                context.Response.StatusCode = 404
                body = Text.Encoding.ASCII.GetBytes("not found")
            End If
            context.Response.ContentLength64 = body.Length
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
