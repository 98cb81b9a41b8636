Imports System.Diagnostics
Imports System.IO
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the user of Paracon 3. Each test runs on the UI thread and its forms are disposed at its
''' end, so the program's default forms start fresh; the boxes and dialogs that open are answered,
''' and the stand-ins of stubs/ are started beside it and ended with the test.
''' </summary>
Module User
    Public Const Port = "/dev/ttyUSB9"
    Public Said As New List(Of String)
    Private Steps As New List(Of KeyValuePair(Of String, Action(Of Form)))
    Private Started As New List(Of Process), Server As Process
    Private WithEvents Clock As Windows.Forms.Timer

    Function Here(name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)
    End Function

    ''' <summary>
    ''' The one UI thread of all tests, where every form is made: Mono posts the program's async
    ''' continuations to the thread that made the first control.
    ''' </summary>
    Private Work As New Concurrent.BlockingCollection(Of Action)
    Private UI As Thread = StartUI()

    Private Function StartUI() As Thread
        Dim t As New Thread(Sub()
                                For Each act In Work.GetConsumingEnumerable
                                    act()
                                Next
                            End Sub) With {.IsBackground = True}
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        Return t
    End Function

    Sub Run(body As Action)
        Dim failure As Exception = Nothing
        Dim done As New ManualResetEventSlim
        Work.Add(Sub()
                     Try
                         File.Delete(Path.ChangeExtension(Application.ExecutablePath, ".ini"))
                         If Directory.Exists(Here("driver")) Then Directory.Delete(Here("driver"), True)
                         Ini.SetVal("DRIVER", "URL", "http://127.0.0.1:8650/driver/", "")
                         Clock = New Windows.Forms.Timer With {.Interval = 150}
                         Clock.Start()
                         body()
                         If Steps.Count > 0 Then Throw New Exception("never opened: " & Steps(0).Key)
                     Catch ex As Exception
                         failure = ex
                     Finally
                         Clock.Dispose()
                         For Each f In Application.OpenForms.Cast(Of Form).ToArray
                             f.Dispose()
                         Next
                         Global.Paracon3.My.MyProject.Forms.frmMain = Nothing
                         Global.Paracon3.My.MyProject.Forms.frmSettings = Nothing
                         Global.Paracon3.My.MyProject.Forms.SplashScreen1 = Nothing
                         For Each p In Started
                             p.Kill()
                             p.WaitForExit()
                         Next
                         File.Delete(Port)
                         Started.Clear()
                         Steps.Clear()
                         Said.Clear()
                         done.Set()
                     End Try
                 End Sub)
        done.Wait()
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>Starts a stand-in from stubs/ and waits for its first line, which says it is ready.</summary>
    Function Start(exe As String, args As String) As Process
        Dim info As New ProcessStartInfo("mono", Here(exe) & " " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        info.EnvironmentVariables.Remove("LD_PRELOAD")
        Dim p = Process.Start(info)
        p.StandardOutput.ReadLine()
        Return p
    End Function

    ''' <summary>
    ''' The stand-in driver server, one for all tests: Mono keeps the program's connections to it
    ''' open from one test to the next.
    ''' </summary>
    Sub Serve()
        If Server IsNot Nothing Then Return
        Server = Start("DriverServer.exe", "port=8650")
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() Server.Kill()
    End Sub

    ''' <summary>
    ''' A stand-in controller on Port and the program started against it as a user starts it: the
    ''' saved port chosen in Settings, then Start. Without the driver server the AZ1346 driver is in
    ''' the driver folder already.
    ''' </summary>
    Function Connect(Optional args As String = "", Optional server As Boolean = False) As frmMain
        Device(args)
        If server Then
            Serve()
        Else
            Directory.CreateDirectory(Here("driver"))
            File.Copy(Here("drivers/az1346.drv"), Here("driver/az1346.drv"))
        End If
        Ini.SetVal("SERIAL", "COMPORT", Port, "")
        Expect("Settings", Press("Start"))
        Return Launch()
    End Function

    ''' <summary>A stand-in controller on Port, ended with the test.</summary>
    Sub Device(args As String)
        Started.Add(Start("FE3Controller.exe", args & " port=" & Port & " zones=4"))
    End Sub

    Function Launch() As frmMain
        Dim main = Global.Paracon3.My.MyProject.Forms.frmMain
        main.Show()
        Return main
    End Function

    ''' <summary>
    ''' The next open form with this caption gets act, once it is shown (steps of one caption in turn).
    ''' act runs apart from the tick, which does not come again while it runs, so that a box that act
    ''' opens is answered too.
    ''' </summary>
    Sub Expect(caption As String, act As Action(Of Form))
        Steps.Add(New KeyValuePair(Of String, Action(Of Form))(caption, act))
    End Sub

    Private Sub Clock_Tick(sender As Object, e As EventArgs) Handles Clock.Tick
        For Each s In Steps
            For Each f In Application.OpenForms.Cast(Of Form)
                If f.Visible AndAlso f.Text = s.Key Then
                    Steps.Remove(s)
                    f.BeginInvoke(s.Value, f)
                    Return
                End If
            Next
        Next
    End Sub

    Function Find(Of T As Control)(parent As Control, test As Func(Of T, Boolean)) As T
        For Each c As Control In parent.Controls
            If TypeOf c Is T AndAlso test(c) Then Return c
            Dim inner = Find(c, test)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ''' <summary>Chooses "[OFFLINE]" in Settings as its drop-down does, then presses Start.</summary>
    Function StartOffline() As Action(Of Form)
        Return Sub(f)
                   Dim settings As frmSettings = f
                   settings.cmb_ComPort.SelectedIndex = 0
                   settings.SetOnline(False)
                   settings.SaveSettings()
                   Press("Start")(f)
               End Sub
    End Function

    ''' <summary>Notes what the box says in Said, then presses one of its buttons.</summary>
    Function Press(button As String) As Action(Of Form)
        Return Sub(f)
                   Dim text = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                   If text IsNot Nothing Then Said.Add(text.GetValue(f))
                   If Find(Of TextBox)(f, Function(t) True) IsNot Nothing Then Said.Add(Find(Of Label)(f, Function(l) True).Text)
                   Find(Of Button)(f, Function(b) b.Text.Replace("&", "") = button).PerformClick()
               End Sub
    End Function

    ''' <summary>Types into an input box, or a file name into a file dialog, then presses button.</summary>
    Function Type(text As String, button As String) As Action(Of Form)
        Return Sub(f)
                   Dim box = If(CType(Find(Of TextBox)(f, Function(t) True), Control),
                                Find(Of ComboBox)(f, Function(c) c.DropDownStyle = ComboBoxStyle.DropDown))
                   box.Text = text
                   Press(button)(f)
               End Sub
    End Function

    Sub Wait(milliseconds As Integer)
        Dim t = Now.AddMilliseconds(milliseconds)
        While Now < t
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub
End Module
