Imports System.Runtime.InteropServices
Imports RenleTro
Imports RenleTro.Data
Imports RenleTro.Logger

''' <summary>
''' The screens the library offers its callers (on-screen keyboard and its button, about box, logo) under Xvfb,
''' and its ODBC (PostgreSQL through unixODBC) and OLE DB data managers.
''' </summary>
Public Class LibraryScreensTests

#Region "Helpers"
    ''' <summary>The database .ci/run creates: role renletro, database renletro_test, through psqlODBC.</summary>
    Private Const PostgresOdbc As String = "Driver={PostgreSQL Unicode};Server=127.0.0.1;Port=5432;Database=renletro_test;Uid=renletro;Pwd=renletro;"

    ''' <summary>
    ''' Adds no members; the ODBC tests create and use this instance exactly as they would the base
    ''' manager.
    ''' </summary>
    Private Class ReaderStore
        Inherits ODBCConnectionManager
    End Class

    ''' <summary>
    ''' Adds no members; the OLE test reaches the base class's shared formatting helpers through
    ''' this name.
    ''' </summary>
    Private Class OleStore
        Inherits OleConnectionManager
    End Class

    ''' <summary>
    ''' Xlib entry points, used only by ShowActive to give the host window the input focus on the X
    ''' server.
    ''' </summary>
    <DllImport("libX11.so.6")>
    Private Shared Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XSetInputFocus(ByVal display As IntPtr, ByVal window As IntPtr, ByVal revertTo As Integer, ByVal time As IntPtr) As Integer
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XCloseDisplay(ByVal display As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Runs the WinForms message loop on the calling thread for at least ms milliseconds, so
    ''' pending paint, focus, timer and click messages are handled before the next assertion; the
    ''' Do...Loop While body runs once even when ms is 0.
    ''' </summary>
    Private Shared Sub Pump(ByVal ms As Integer)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        Loop While sw.ElapsedMilliseconds < ms
    End Sub

    ''' <summary>
    ''' Shows the host and gives its window the X input focus, as a window manager does when the user clicks
    ''' it (Xvfb runs none); Mono then counts it as the active form, where SendKeys delivers.
    ''' </summary>
    Private Shared Sub ShowActive(ByVal host As Form)
        ' Showing and pumping first puts the window on the X server before the focus request names
        ' it.
        host.Show()
        Pump(200)
        ' A zero pointer makes Xlib open the display named by the DISPLAY environment variable,
        ' the Xvfb server the tests run under.
        Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
        XSetInputFocus(display, host.Handle, 2, IntPtr.Zero)   ' RevertToParent, CurrentTime
        ' Closing the connection flushes the queued focus request to the server.
        XCloseDisplay(display)
        ' The second pump lets Mono handle the resulting focus event, so Form.ActiveForm is
        ' updated before the check.
        Pump(200)
        ' Failing here, rather than at a later text comparison, shows that keystrokes could not
        ' have reached the form.
        Assert.Same(host, Form.ActiveForm)
    End Sub

    Private Shared Sub Click(ByVal button As OnScreenKeyboardButton)
        ' Single throws unless the keyboard button holds exactly one inner Button; the pump lets
        ' the keyboard window open or hide before the caller inspects it.
        button.Controls.OfType(Of Button)().Single().PerformClick()
        Pump(200)
    End Sub

    Private Shared Function ShownKeyboard() As OnScreenKeyboard
        ' Nothing when no keyboard is open; SingleOrDefault throws if two are open, which catches
        ' a test that left one behind.
        Return Application.OpenForms.OfType(Of OnScreenKeyboard)().SingleOrDefault()
    End Function

    Private Shared Function NewTempDir() As String
        ' Only builds a unique path under the temp folder, using a GUID in "N" form (32 hex
        ' digits); the loggers given this path write their files there.
        Return System.IO.Path.Combine(System.IO.Path.GetTempPath(), "LibraryScreensTests_" & Guid.NewGuid().ToString("N"))
    End Function
#End Region

#Region "On-screen keyboard"
    <Fact>
    Public Sub OnScreenKeyboard_AKeyPressedOnItReachesTheFocusedTextBox()
        Using host As New Form With {.Text = "Host"}
            Dim box As New TextBox
            ' Top 30 keeps the button below the text box at the form's top; FocusControl names the
            ' box the typed keys go to.
            Dim button As New OnScreenKeyboardButton With {.Top = 30, .FocusControl = box}
            host.Controls.AddRange({box, button})
            ShowActive(host)
            Try
                Click(button)
                Dim keys As Keyboard = ShownKeyboard().Controls.OfType(Of Keyboard)().Single()
                ' Expected text traced: r, then Shift makes the next key F, Space adds a blank, 1
                ' and 2 follow, and Back deletes the 2, leaving "rF 1".
                For Each key As String In {"r", "Shift", "f", "Space", "1", "2", "Back"}
                    ' Keys are found by caption; First throws if no key carries that text.
                    keys.Controls.OfType(Of Button)().First(Function(b) b.Text = key).PerformClick()
                    ' A short pump after each key lets the keystroke reach the box before the next
                    ' one is pressed.
                    Pump(50)
                Next
                Assert.Equal("rF 1", box.Text)
                ' The keyboard window does not keep the focus: the box holds it again after all
                ' the presses.
                Assert.True(box.Focused)
            Finally
                ' Closing in Finally keeps a failed assertion from leaving a keyboard open, which
                ' would make ShownKeyboard throw in the next test.
                button.CloseKeyboard()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub OnScreenKeyboardButton_OpensAndClosesTheKeyboard()
        Using host As New Form
            Dim box As New TextBox
            Dim button As New OnScreenKeyboardButton With {.Top = 30, .FocusControl = box}
            host.Controls.AddRange({box, button})
            ShowActive(host)
            Try
                Click(button)
                Dim osk As OnScreenKeyboard = ShownKeyboard()
                ' The button toggles: the first click shows the keyboard, the second hides the
                ' same window, the third shows it again.
                Assert.True(osk.IsActive)
                Click(button)
                Assert.False(osk.IsActive)
                Click(button)
                Assert.True(osk.IsActive)
                ' Closing (its close label, or CloseKeyboard) disposes the window; the next click opens a new one.
                button.CloseKeyboard()
                ' Pumping lets the close and the disposal finish before IsDisposed is read.
                Pump(100)
                Assert.True(osk.IsDisposed)
                Click(button)
                ' A disposed keyboard is not reused; the click builds a fresh window.
                Assert.NotSame(osk, ShownKeyboard())
                Assert.True(ShownKeyboard().IsActive)
                ' ShowKeyboard after a close shows a new one too.
                button.CloseKeyboard()
                Pump(100)
                button.ShowKeyboard()
                Assert.True(ShownKeyboard().Visible)
            Finally
                button.CloseKeyboard()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub OnScreenKeyboardButton_WithoutAFocusControl_OpensTheKeyboardAndLogsTheError()
        Dim dir As String = NewTempDir()
        ' A Critical-level file logger receives the null-reference report the button logs when it
        ' has no FocusControl.
        Dim log As New FileLogger(LogLevel.Critical, dir, "Osk")
        Using host As New Form
            Dim button As New OnScreenKeyboardButton
            host.Controls.Add(button)
            ShowActive(host)
            AppLogger.Add(log)
            Try
                ' With no FocusControl the button still opens the keyboard; the failure shows only
                ' in the log.
                Click(button)
                Assert.True(ShownKeyboard().IsActive)
            Finally
                ' AppLogger is shared across tests, so this logger is removed even on failure,
                ' before its folder is deleted below.
                AppLogger.Remove(log)
                button.CloseKeyboard()
            End Try
        End Using
        Try
            ' Read after the form is disposed; the pattern needs the level field and the text of a
            ' NullReferenceException message.
            Assert.Matches("~Critical~.*Object reference not set", System.IO.File.ReadAllText(log.CurrentLogFileName))
        Finally
            System.IO.Directory.Delete(dir, True)
        End Try
    End Sub
#End Region

#Region "About box, logo"
    <Fact>
    Public Sub AboutBox_OpensTheAboutFormWithTheProgramsNameAndVersion()
        ' Title and Version come from the entry assembly, or from the keyboard's assembly when the
        ' test host has none; the about form must show the same values.
        Dim program As New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(If(System.Reflection.Assembly.GetEntryAssembly(), GetType(Keyboard).Assembly))
        Dim seen As String = Nothing
        ' A Windows Forms timer ticks on this thread's message loop, which the modal dialog keeps
        ' running, so the handler fires while Show is blocked.
        Using closer As New Timer With {.Interval = 300}
            AddHandler closer.Tick, Sub()
                                        ' Stopped first so the handler runs only once.
                                        closer.Stop()
                                        ' ToList takes a snapshot, since closing forms changes
                                        ' OpenForms during the loop; every open form is closed,
                                        ' not only the about form.
                                        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                            ' Records the caption, then each label's text, joined
                                            ' with "|"; the expected value implies two labels, the
                                            ' title and then the version line.
                                            If f.Name = "AboutForm" Then seen = f.Text & "|" & String.Join("|", f.Controls.OfType(Of Label)().Select(Function(l) l.Text))
                                            f.Close()
                                        Next
                                    End Sub
            closer.Start()
            RenleTro.Windows.Forms.AboutBox.Show()   ' modal: returns once the timer has closed it
        End Using
        Assert.Equal("About " & program.Title & "|" & program.Title & "|Version " & program.Version.ToString(), seen)
    End Sub

    <Fact>
    Public Sub RenleTroRFIDLogo_ShowsTheLogoPicture()
        Using host As New Form
            Dim logo As New RenleTroRFIDLogo225x133
            host.Controls.Add(logo)
            ' Shown and pumped so the user control builds and lays out its children before they
            ' are inspected.
            host.Show()
            Pump(200)
            ' Single fails unless the logo holds exactly one PictureBox.
            Dim picture As PictureBox = logo.Controls.OfType(Of PictureBox)().Single()
            Assert.True(logo.Visible AndAlso picture.Visible)
            Assert.Equal(New Size(200, 120), picture.Image.Size)   ' the blank placeholder
        End Using
    End Sub
#End Region

#Region "ODBCConnectionManager, OleConnectionManager"
    <Fact>
    Public Sub ODBCConnectionManager_OpensPostgresRunsANonQueryAQueryAndACount_AndLogsABadStatement()
        Dim dir As String = NewTempDir()
        Dim log As New FileLogger(LogLevel.Error, dir, "Odbc")
        Dim db As New ReaderStore
        AppLogger.Add(log)
        Try
            ' OpenDatabase reports failure through IsOpen and the log rather than by throwing, so
            ' the log text goes into the failure message.
            db.OpenDatabase(PostgresOdbc)
            If Not db.IsOpen Then
                Assert.Fail("PostgreSQL is not reachable through ODBC at 127.0.0.1:5432 (database renletro_test, role renletro): " &
                            "run .ci/run's PostgreSQL lines (service postgresql start, then the role and database). Log: " &
                            System.IO.File.ReadAllText(log.CurrentLogFileName))
            End If
            ' A temporary table lives only in this connection's session, so reruns never meet a
            ' leftover table.
            db.ExecuteNonQuery("CREATE TEMP TABLE readers (name varchar(40), antennas integer)")
            ' The return value is the affected row count; 'Dock ''2''' is SQL's doubled-quote form
            ' and stores Dock '2'.
            Assert.Equal(2, db.ExecuteNonQuery("INSERT INTO readers VALUES ('Dock 1', 4), ('Dock ''2''', 2)"))
            Dim rows As New List(Of String)
            Using reader As System.Data.Odbc.OdbcDataReader = db.ExecuteQuery("SELECT name, antennas FROM readers ORDER BY antennas DESC")
                While reader.Read()
                    ' Each column goes through the shared helpers with a fallback default, "" for
                    ' the name and -1 for the count.
                    rows.Add(ODBCConnectionManager.GetStringValue(reader(0), "") & "=" & ODBCConnectionManager.GetIntegerValue(reader(1), -1))
                End While
            End Using
            ' Sorted by antennas descending, so 4 comes before 2.
            Assert.Equal({"Dock 1=4", "Dock '2'=2"}, rows)
            ' AsValueString quotes the text and doubles its inner quote, giving 'Dock ''2''',
            ' after limiting it to 40 characters; exactly one row matches.
            Assert.Equal(1, db.ExecuteCountQuery("SELECT COUNT(*) FROM readers WHERE name = " & ODBCConnectionManager.AsValueString("Dock '2'", 40, False)))
            ' The Char overload writes a lone quote as a literal with the quote doubled, so the
            ' inserted row stores a single quote character.
            Assert.Equal(1, db.ExecuteNonQuery("INSERT INTO readers VALUES (" & ODBCConnectionManager.AsValueString("'"c, False) & ", 1)"))

            ' A failing statement returns 0 instead of throwing; its details go to the Error log.
            Assert.Equal(0, db.ExecuteNonQuery("INSERT INTO no_such_table VALUES (1)"))
            Dim logged As String = System.IO.File.ReadAllText(log.CurrentLogFileName)
            Assert.Contains("~Error~System.Data.Odbc.OdbcException was thrown by", logged)
            ' The log line carries the ODBC error fields, including the SQLSTATE and the driver's
            ' message naming the missing table.
            Assert.Matches("~Error~ODBC Error \d+ 0 \d+ 42P01 .*no_such_table", logged)
            ' The failing SQL text is logged as well, after the driver's error.
            Assert.Contains("~Error~The command was: INSERT INTO no_such_table VALUES (1)", logged)
        Finally
            AppLogger.Remove(log)
            ' Called even when the open failed.
            db.CloseDatabase()
            System.IO.Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub ODBCConnectionManager_AFailedOpenLeavesItClosedAndLogsTheDriversError()
        Dim dir As String = NewTempDir()
        Dim log As New FileLogger(LogLevel.Error, dir, "Odbc")
        Dim db As New ReaderStore
        AppLogger.Add(log)
        Try
            ' Only the password changes, so the server is reached and refuses the login.
            db.OpenDatabase(PostgresOdbc.Replace("Pwd=renletro", "Pwd=wrong"))
            Assert.False(db.IsOpen)
            ' The logged driver message holds the connection SQLSTATE and the role name.
            Assert.Matches("~Error~ODBC Error \d+ 0 \d+ 08001 .*renletro", System.IO.File.ReadAllText(log.CurrentLogFileName))
        Finally
            AppLogger.Remove(log)
            System.IO.Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>OLE DB is not implemented in Mono, so only the value formatting runs here (never OpenDatabase).</summary>
    <Fact>
    Public Sub OleConnectionManager_FormatsValuesForItsSqlText()
        Assert.Equal("'O''B'", OleStore.AsValueString("O'Brien", 3, False))   ' cut to MaxLength, then quotes doubled
        Assert.Equal("NULL", OleStore.AsValueString(CStr(Nothing), 5, True))
        ' Unlike SqlConnectionManager, which returns an empty string here, the OLE form returns an
        ' empty quoted literal.
        Assert.Equal("''", OleStore.AsValueString(CStr(Nothing), 5, False))
        Assert.Equal("''''", OleStore.AsValueString("'"c, False))
        ' A NUL char acts as the null marker when AllowNull is set.
        Assert.Equal("NULL", OleStore.AsValueString(Chr(0), True))
        ' True is written as 1.
        Assert.Equal("1", OleStore.AsValueString(True))
        Assert.Equal("-7", OleStore.AsValueString(-7L))
        ' Dates are written as a quoted ISO 8601 timestamp with milliseconds.
        Assert.Equal("'2024-05-06T07:08:09.010'", OleStore.AsValueString(New Date(2024, 5, 6, 7, 8, 9, 10)))
        ' DBNull gives back the supplied default, here "none" and below -1.
        Assert.Equal("none", OleStore.GetStringValue(DBNull.Value, "none"))
        Assert.Equal(2, OleStore.GetIntegerValue(2.5, -1))   ' CInt rounds half to even
        Assert.Equal(-1, OleStore.GetIntegerValue(DBNull.Value, -1))
    End Sub
#End Region

End Class
