Imports System.IO
Imports Xunit

Public Class WebServerTests
    Private ReadOnly host As LibraryHost = LibraryHost.Instance

    <Fact>
    Public Sub PagesComeFromTheHostAndFilesFromTheHtmlFolder()
        ' Files are served from the HTML folder under the host's app path.
        Directory.CreateDirectory(Path.Combine(host.Folder, "HTML"))
        File.WriteAllText(Path.Combine(host.Folder, "HTML", "plain.css"), "body { color: red; }")
        ' Eight bytes whose last one is 200, above the ASCII range, to check that binary content
        ' passes through unchanged.
        File.WriteAllBytes(Path.Combine(host.Folder, "HTML", "dot.gif"), New Byte() {71, 73, 70, 56, 57, 97, 0, 200})

        ' %20 in the query decodes to a space before the host sees it.
        Dim page = Http(host.HttpPort, "/stat?q=x%20y")
        Assert.Equal(200, page.Status)
        Assert.Equal("page \stat q=x y from 127.0.0.1", page.Body)
        ' A bare flag beside the pairs is no key.
        Assert.Equal("page \stat q=x from 127.0.0.1", Http(host.HttpPort, "/stat?q=x&flag").Body)

        Dim css = Http(host.HttpPort, "/plain.css")
        Assert.Equal("body { color: red; }", css.Body)
        ' The content type follows the file extension.
        Assert.Contains("Content-Type: text/css", css.Headers)

        Dim gif = Http(host.HttpPort, "/dot.gif")
        Assert.Contains("image/gif", gif.Headers)
        ' The body string holds one character per byte, so its length is 8.
        Assert.Equal(8, gif.Body.Length)
        Assert.Equal(200, AscW(gif.Body(7)))

        ' Missing files get a 404, whether the extension is .css or .png.
        Assert.Equal(404, Http(host.HttpPort, "/missing.css").Status)
        Assert.Equal(404, Http(host.HttpPort, "/missing.png").Status)
    End Sub

    <Fact>
    Public Sub ClientsOutsideTheSubnetNeedTheLogin()
        Assert.Equal(401, Http(host.HttpPort, "/stat", sServer:="127.0.0.2").Status)
        Assert.Equal(401, Http(host.HttpPort, "/stat", "user:wrong", "127.0.0.2").Status)
        Assert.Equal(401, Http(host.HttpPort, "/stat", "user:SECRET", "127.0.0.2").Status)
        Assert.Equal("page \stat q= from 127.0.0.1", Http(host.HttpPort, "/stat", "user:secret", "127.0.0.2").Body)
        Assert.Equal(200, Http(host.HttpPort, "/tray", sServer:="127.0.0.2").Status)
        Assert.Equal(200, Http(host.HttpPort, "/stat").Status)
    End Sub
End Class
