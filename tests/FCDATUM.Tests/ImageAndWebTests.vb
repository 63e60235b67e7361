Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

''' <summary>FIMGOLE and FCUMAP on an STA thread under Xvfb; FIMGIMP and FCDECLINA against a loopback server.</summary>
Public Class ImageAndWebTests
    Implements IDisposable

    Private ReadOnly cad As New ClassFCDATUM()
    ''' <summary>
    ''' Each test gets a fresh random folder, because xUnit creates an instance per test and calls
    ''' Dispose after it; Dispose deletes the folder with its contents.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly server As New HttpListener()

    ''' <summary>
    ''' Clipboard and WinForms calls need a single-threaded apartment, so the work runs on a new STA
    ''' thread. Join waits for it, and any exception caught there is rethrown on the test thread, so
    ''' failed asserts still fail the test.
    ''' </summary>
    Private Shared Sub OnSta(work As Action)
        Dim failure As Exception = Nothing
        Dim thread As New Thread(Sub()
                                     Try
                                         work()
                                     Catch ex As Exception
                                         failure = ex
                                     End Try
                                 End Sub)
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        thread.Join()
        If failure IsNot Nothing Then Throw failure
    End Sub

    ''' <summary>Serves body at /found and 404 elsewhere on a free loopback port; returns the base URL.</summary>
    Private Function Serve(body As String) As String
        ' Binding port 0 lets the system pick a free port, which is released so HttpListener can
        ' take it.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        server.Prefixes.Add(url)
        server.Start()
        Dim bytes = System.Text.Encoding.UTF8.GetBytes(body)
        Dim answering As New Thread(Sub()
                           Try
                               ' GetContext throws once Dispose closes the listener; catching
                               ' those two exceptions ends the background thread quietly.
                               While server.IsListening
                                   Dim context = server.GetContext()
                                   Dim found = context.Request.Url.AbsolutePath = "/found"
                                   context.Response.StatusCode = If(found, 200, 404)
                                   context.Response.ContentLength64 = If(found, bytes.Length, 0)
                                   If found Then context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                   context.Response.Close()
                               End While
                           Catch ex As HttpListenerException
                           Catch ex As ObjectDisposedException
                           End Try
                       End Sub) With {.IsBackground = True}
        answering.Start()
        Return url
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Close()
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Sub FIMGOLE_writes_the_rotated_image_beside_the_original_and_puts_it_on_the_clipboard()
        Dim original = Path.Combine(folder, "in.png")
        Using bitmap As New Bitmap(40, 20)
            bitmap.Save(original, Imaging.ImageFormat.Png)
        End Using
        ' Each angle writes myimg.jpg into the original's folder; at 0° the image keeps its 40 ×
        ' 20 size.
        For Each angle In {0.0, 30.0}
            ' These are filled inside the STA lambda and read only after OnSta's Join.
            Dim answer As Object() = Nothing, size As Size, onClipboard As Boolean
            OnSta(Sub()
                      ' The clipboard is cleared first so ContainsImage can only see what FIMGOLE
                      ' put there.
                      Clipboard.Clear()
                      answer = Lisp.Answer(cad.FIMGOLE(Args(original, angle)))
                      ' Image.FromFile holds the file open until disposed, so the Using frees it
                      ' before the next angle rewrites it and before Dispose deletes the folder.
                      Using saved = Image.FromFile(Path.Combine(folder, "myimg.jpg"))
                          size = saved.Size
                      End Using
                      onClipboard = Clipboard.ContainsImage()
                  End Sub)
            Assert.Equal(New Object() {original}, answer)
            Assert.Equal(If(angle = 0, New Size(40, 20), New Size(45, 25)), size)
            Assert.True(onClipboard)
        Next
    End Sub

    <Fact>
    Sub FIMGIMP_saves_what_the_URL_answers_and_no_file_for_a_404()
        Dim url = Serve("image bytes")
        Dim target = Path.Combine(folder, "got.png")
        Assert.Equal(New Object() {target}, Answer(cad.FIMGIMP(Args(url & "found", target))))
        Assert.Equal("image bytes", File.ReadAllText(target))
        Dim missing = Path.Combine(folder, "missing.png")
        ' A 404 still answers the target path but writes no file.
        Assert.Equal(New Object() {missing}, Answer(cad.FIMGIMP(Args(url & "missing", missing))))
        Assert.False(File.Exists(missing))
    End Sub

    <Fact>
    Sub FCDECLINA_returns_the_last_line_and_nothing_for_a_404()
        ' The body has two LF-separated lines; only the last comes back, and a 404 gives an empty
        ' string.
        Dim url = Serve("Declination" & vbLf & "-21.5")
        Assert.Equal("-21.5", cad.FCDECLINA(Args(url & "found")))
        Assert.Equal("", cad.FCDECLINA(Args(url & "missing")))
    End Sub

    <Fact>
    Sub FCUMAP_answers_0_after_its_message_box_when_no_browser_starts()
        Dim answer As Object() = Nothing
        OnSta(Sub()
                  ' A WinForms Timer ticks through this thread's message loop, which a modal
                  ' window keeps running. Every 300 ms it closes each open form, so FCUMAP's call
                  ' can return.
                  Dim closer As New Windows.Forms.Timer With {.Interval = 300}
                  AddHandler closer.Tick, Sub()
                                              For Each form In Application.OpenForms.Cast(Of Form)().ToList()
                                                  form.Close()
                                              Next
                                          End Sub
                  closer.Start()
                  answer = Lisp.Answer(cad.FCUMAP(Args("-47.9", "-23.5")))
                  closer.Dispose()
              End Sub)
        ' The answer is the integer 0, not text.
        Assert.Equal(New Object() {0}, answer)
    End Sub

End Class
