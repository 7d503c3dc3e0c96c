' Stands in for the controller that hosts the plug-in (a home-automation server that can't be had here): it
' creates the plug-in HSPI, hands it its host object and calls InitIO as the controller does, frames the plug-in's
' pages (GetPageHeader / GetPageFooter) and serves them on http://127.0.0.1:PORT/<page>.

Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports HomeSeerAPI

''' <summary>
''' The program's own host object (src/hsapi.vb) with the controller's page part added: the frame of a full page;
''' and its log, written to the console. Every other member is hsapi's.
''' </summary>
Public Class PageHost
    Inherits ZUpdate.hsapi
    Implements IHSApplication

    ''' <summary>The pages InitIO registers, linked from each page's head.</summary>
    Public Shared ReadOnly Pages As String() = {"ZWaveControllers", "ZWaveWho", "ZWaveConfig", "ZWaveScenes"}

    ''' <summary>
    ''' The page's head (title, jQuery for the page controls' scripts, extra_meta) and the opening body tag with
    ''' HSOnload, then the links to the plug-in's pages (unless ExcludeNavLinks) and the title (unless NoHeader).
    ''' HeadContentOnly, BodyContentOnly and BodyOnLoadOnly give just that part.
    ''' </summary>
    Public Shadows Function GetPageHeader(pageName As String, title As String, extra_meta As String, HSOnload As String, ExcludeNavLinks As Boolean, NoHeader As Boolean, Optional HeadContentOnly As Boolean = False, Optional BodyContentOnly As Boolean = False, Optional BodyOnLoadOnly As Boolean = False) As String Implements IHSApplication.GetPageHeader
        Dim head As String = "<title>" & HttpUtility.HtmlEncode(title) & "</title>" & vbCrLf &
                             "<script type=""text/javascript"" src=""/js/jquery.js""></script>" & vbCrLf &
                             "<script type=""text/javascript"" src=""/js/jquery-ui.js""></script>" & vbCrLf & extra_meta & vbCrLf
        Dim body As New StringBuilder
        If Not ExcludeNavLinks Then
            For Each p As String In Pages
                body.Append("<a href=""/" & p & """>" & p & "</a> ")
            Next
            body.Append("<hr>" & vbCrLf)
        End If
        If Not NoHeader Then body.Append("<h2>" & HttpUtility.HtmlEncode(title) & "</h2>" & vbCrLf)
        If HeadContentOnly Then Return head
        If BodyContentOnly Then Return body.ToString
        If BodyOnLoadOnly Then Return HSOnload
        Return "<!DOCTYPE html>" & vbCrLf & "<html>" & vbCrLf & "<head>" & vbCrLf & head & "</head>" & vbCrLf &
               "<body onload=""" & HttpUtility.HtmlAttributeEncode(HSOnload) & """>" & vbCrLf & body.ToString
    End Function

    ''' <summary>The controller's log: a line on its console (hsapi's WriteLog would write into FrmMain, which the controller has not).</summary>
    Public Shadows Sub WriteLog(mtype As String, message As String) Implements IHSApplication.WriteLog
        Console.WriteLine(DateTime.Now.ToString("HH:mm:ss") & " " & mtype & ": " & message)
    End Sub

    ''' <summary>A coloured log line: on the console as WriteLog (the colour has no place there).</summary>
    Public Shadows Sub WriteLogEx(mtype As String, message As String, Color As String) Implements IHSApplication.WriteLogEx
        WriteLog(mtype, message)
    End Sub

    ''' <summary>The end of a page: the closing body and html tags, unless NoEndTags.</summary>
    Public Shadows Function GetPageFooter(Optional NoEndTags As Boolean = False) As String Implements IHSApplication.GetPageFooter
        Return If(NoEndTags, "", vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf)
    End Function
End Class

Public Module Program
    Public Const User As String = "admin"
    Public Const Rights As Integer = 2

    ''' <summary>
    ''' Starts the plug-in as the controller does: New HSPI, its host object in place (the plug-in's hs, with its
    ''' settings folder this program's folder: Config/Z-Wave.ini beside it), InitIO. Both are fields of the
    ''' program's Friend module Globals, which its own start (FrmMain_Load) sets; they are set here the same way
    ''' by name. Returns the plug-in, or throws with InitIO's error.
    ''' </summary>
    Public Function StartPlugin() As IPlugInAPI
        Dim plug As New ZUpdate.HSPI
        Dim g As Type = GetType(ZUpdate.HSPI).Assembly.GetType("ZUpdate.Globals")
        Dim flags As BindingFlags = BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
        g.GetField("gExePath", flags).SetValue(Nothing, Path.GetDirectoryName(GetType(PageHost).Assembly.Location))
        g.GetField("hs", flags).SetValue(Nothing, New PageHost)
        Dim err As String = plug.InitIO("")
        If err <> "" Then Throw New Exception(err)
        Return plug
    End Function

    ''' <summary>
    ''' The plug-in to serve: when it asks its controller for a restart (the program's Globals.ForceDisconnect, set after a
    ''' factory reset or a data reset), it is ended (ShutdownIO), the request cleared and a new one started as at the start.
    ''' </summary>
    Public Function Restarted(plug As IPlugInAPI) As IPlugInAPI
        Dim f As FieldInfo = GetType(ZUpdate.HSPI).Assembly.GetType("ZUpdate.Globals").GetField("ForceDisconnect", BindingFlags.Static Or BindingFlags.NonPublic)
        If Not CBool(f.GetValue(Nothing)) Then Return plug
        plug.ShutdownIO()
        f.SetValue(Nothing, False)
        Return StartPlugin()
    End Function

    ''' <summary>Answers one request: GET gives the page, POST its post-back; /js/ files come from the first of jsDir's folders (":" between them) that has them.</summary>
    Public Sub Answer(ctx As HttpListenerContext, plug As IPlugInAPI, jsDir As String)
        Dim page As String = ctx.Request.Url.AbsolutePath.TrimStart("/"c)
        Dim data As Byte()
        Dim js As String = (From d As String In jsDir.Split(":"c) Select Path.Combine(d, Path.GetFileName(page))).FirstOrDefault(AddressOf File.Exists)
        If page.StartsWith("js/") AndAlso js IsNot Nothing Then
            ctx.Response.ContentType = "application/javascript"
            data = File.ReadAllBytes(js)
        Else
            Dim s As String
            Dim post As String = Nothing
            If ctx.Request.HttpMethod = "POST" Then
                Using r As New StreamReader(ctx.Request.InputStream, If(IsUpload(ctx), Latin1, ctx.Request.ContentEncoding))
                    post = r.ReadToEnd
                End Using
            End If
            If page.ToLower = "deviceutility" Then
                s = DevicePage(ctx, plug, post)
            ElseIf post IsNot Nothing Then
                s = plug.PostBackProc(page, post, User, Rights)
            Else
                s = plug.GetPagePlugin(page, User, Rights, ctx.Request.Url.Query.TrimStart("?"c))
            End If
            ctx.Response.ContentType = "text/html; charset=utf-8"
            data = Encoding.UTF8.GetBytes(If(s, ""))
        End If
        ctx.Response.ContentLength64 = data.Length
        ctx.Response.OutputStream.Write(data, 0, data.Length)
        ctx.Response.Close()
    End Sub

    ''' <summary>The device whose page was opened last: the page's controls post to deviceutility without it.</summary>
    Private DeviceRef As Integer

    ''' <summary>
    ''' A post of the device page handed to ConfigDevicePost. While the plug-in answers CallbackTimer (a job of its
    ''' own, such as reading the node's associations, is running) the controller calls it again, with no data, every
    ''' half second; the last answer is returned.
    ''' </summary>
    Public Function PostDevice(plug As IPlugInAPI, ref As Integer, post As String) As Enums.ConfigDevicePostReturn
        Dim r As Enums.ConfigDevicePostReturn = plug.ConfigDevicePost(ref, post, User, Rights)
        Do While r = Enums.ConfigDevicePostReturn.CallbackTimer
            Threading.Thread.Sleep(500)
            r = plug.ConfigDevicePost(ref, "", User, Rights)
        Loop
        Return r
    End Function

    ''' <summary>
    ''' The controller's device page, where the plug-in configures a device (ConfigDevice): GET deviceutility?ref=N
    ''' frames ConfigDevice(N) in a form with the device's ref (its controls post the form's fields); a post goes to
    ''' ConfigDevicePost and the page is built again (after an upload, the uploader's multipart post, the browser is sent
    ''' back to the page), except after a choice in one of its drop lists, which stays for the button that posts it.
    ''' </summary>
    Private Function DevicePage(ctx As HttpListenerContext, plug As IPlugInAPI, post As String) As String
        If IsUpload(ctx) Then
            PostDevice(plug, DeviceRef, Upload(ctx.Request.ContentType, post))
            ctx.Response.Redirect("deviceutility?ref=" & DeviceRef)
            Return ""
        ElseIf post IsNot Nothing Then
            PostDevice(plug, DeviceRef, post)
            Dim list As Boolean = LastDevicePage.Contains("<select id=""" & HttpUtility.ParseQueryString(post)("id") & """")
            Return "{""divs"":{},""commands"":{" & If(list, "", """REFRESH"":""TRUE""") & "},""properties"":{}}"
        End If
        DeviceRef = CInt(Val(HttpUtility.ParseQueryString(ctx.Request.Url.Query)("ref")))
        Dim host As IHSApplication = New PageHost
        LastDevicePage = host.GetPageHeader("deviceutility", "Device " & DeviceRef, "", "", False, False) & "<form id=""deviceutility_form""><input type=""hidden"" name=""ref"" value=""" & DeviceRef & """>" &
                         plug.ConfigDevice(DeviceRef, User, Rights, False) & "</form>" & host.GetPageFooter()
        Return LastDevicePage
    End Function

    ''' <summary>The device page as it was served last.</summary>
    Private LastDevicePage As String = ""

    ''' <summary>Bytes as characters one for one: an upload's file is read and saved unchanged.</summary>
    Private ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

    Private Function IsUpload(ctx As HttpListenerContext) As Boolean
        Return ctx.Request.HttpMethod = "POST" AndAlso If(ctx.Request.ContentType, "").StartsWith("multipart/form-data")
    End Function

    ''' <summary>
    ''' The controller's file uploader (jqFileUploader's form, a multipart post read one character per byte): the file
    ''' is saved to a temporary file, and the post handed to ConfigDevicePost holds the uploader's values with
    ''' uploader_temp_file (that file) and uploader_original_file (the file's name in the browser).
    ''' </summary>
    Public Function Upload(contentType As String, body As String) As String
        Dim post As New List(Of String)
        For Each part As String In body.Split({"--" & contentType.Substring(contentType.IndexOf("boundary=") + 9).Trim(""""c)}, StringSplitOptions.None)
            Dim h As Integer = part.IndexOf(vbCrLf & vbCrLf)
            If h < 0 Then Continue For
            Dim name As Match = Regex.Match(part.Substring(0, h), "name=""([^""]*)""(; filename=""([^""]*)"")?")
            Dim value As String = part.Substring(h + 4, part.Length - h - 6)
            If name.Groups(2).Success Then
                Dim temp As String = Path.GetTempFileName
                File.WriteAllBytes(temp, Latin1.GetBytes(value))
                post.Add("uploader_temp_file=" & HttpUtility.UrlEncode(temp) & "&uploader_original_file=" & HttpUtility.UrlEncode(name.Groups(3).Value))
            ElseIf name.Success Then
                post.Add(HttpUtility.UrlEncode(name.Groups(1).Value) & "=" & HttpUtility.UrlEncode(value))
            End If
        Next
        Return String.Join("&", post)
    End Function

    Public Function Main(args As String()) As Integer
        Dim port As Integer = 8088
        Dim jsDir As String = "/usr/share/javascript/jquery:/usr/share/javascript/jquery-ui"
        For i As Integer = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--js" : jsDir = args(i + 1)
            End Select
        Next
        If args.Length Mod 2 <> 0 Then
            Console.Error.WriteLine("usage: PluginHost.exe [--port N (8088)] [--js DIR:DIR (jquery.js, jquery-ui.js; " & jsDir & ")]")
            Return 2
        End If

        Dim plug As IPlugInAPI = StartPlugin()
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim server As New Threading.Thread(Sub()
                                               Try
                                                   Do
                                                       Dim ctx As HttpListenerContext = listener.GetContext
                                                       Try
                                                           plug = Restarted(plug)
                                                           Answer(ctx, plug, jsDir)
                                                       Catch ex As Exception
                                                           Console.WriteLine("request " & ctx.Request.Url.ToString & ": " & ex.Message)
                                                           ctx.Response.Abort()
                                                       End Try
                                                   Loop
                                               Catch ex As Exception
                                                   ' the listener was stopped
                                               End Try
                                           End Sub) With {.IsBackground = True}
        server.Start()
        For Each p As String In PageHost.Pages
            Console.WriteLine("http://127.0.0.1:" & port & "/" & p)
        Next
        Console.WriteLine("Press Enter to stop.")
        If Console.ReadLine() Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite) ' no console: serve until killed
        listener.Stop()
        plug.ShutdownIO()
        End ' as the program's own FrmMain ends: the library's threads with it
    End Function
End Module
