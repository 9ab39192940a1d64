' Stand-in for the vendor's web site, not the site itself: it serves on http://localhost:<port>/ the files
' under site/ beside this program, at the same paths as the site (update.dat, firmware, tool), and
' site/index.html at "/". Anything else is 404.
' Usage: VendorSite <port>
Module VendorSite

    Sub Main(args As String())
        Dim siteFolder As String = Path.Combine(AppContext.BaseDirectory, "site")
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://localhost:" + args(0) + "/")
        listener.Start()
        Console.WriteLine("Vendor site stand-in on http://localhost:" + args(0) + "/")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim fileName As String = context.Request.Url.AbsolutePath.TrimStart("/"c)
            If fileName = "" Then
                fileName = "index.html"
            End If
            Dim filePath As String = Path.Combine(siteFolder, fileName)
            If File.Exists(filePath) Then
                Dim data() As Byte = File.ReadAllBytes(filePath)
                context.Response.OutputStream.Write(data, 0, data.Length)
            Else
                context.Response.StatusCode = 404
            End If
            Console.WriteLine(context.Request.Url.AbsolutePath + " " & context.Response.StatusCode)
            context.Response.Close()
        Loop
    End Sub

End Module
