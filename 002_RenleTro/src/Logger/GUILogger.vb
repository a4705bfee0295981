Namespace Logger

    ''' <summary>
    ''' A Logger that will output log messages to a Forms.ListView.  Messages
    ''' logged from other threads are added to the list view asynchronously.
    ''' </summary>
    Public Class GUILogger

        Inherits Logger

#Region "Private Members"

        ''' <summary>
        ''' Old items are trimmed before the new one is added, so the list can hold up to 201 items.
        ''' </summary>
        Private Const kMaxLogLines As Integer = 200

        Private mLogListview As ListView
        Private mAutoScroll As Boolean = False

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Get/set the GUILogger behavior setting that determines whether or
        ''' not the GUILogger will automatically scroll to the end of the 
        ''' listview when adding the next log event.
        ''' </summary>
        Public Property AutoScroll() As Boolean
            Get

                Return Me.mAutoScroll

            End Get
            Set(ByVal value As Boolean)

                Me.mAutoScroll = value

            End Set
        End Property

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Any existing columns are replaced with Timestamp, Level and Message, at widths 100, 100
        ''' and 300.
        ''' </summary>
        Public Sub New(ByVal LogLevel As LogLevel, ByVal LogListView As ListView)

            MyBase.New(LogLevel)

            ' Set up the columns in the list view
            Dim ColNames() As String = New String() {"Timestamp", "Level", "Message"}
            Dim ColWidths() As Integer = New Integer() {100, 100, 300}

            Me.mLogListview = LogListView

            LogListView.Columns.Clear()

            Dim i As Integer
            For i = 0 To ColNames.Length - 1
                LogListView.Columns.Add(ColNames(i), ColWidths(i), HorizontalAlignment.Left)
            Next

            LogListView.AllowColumnReorder = False
            LogListView.AutoArrange = True
            ' Details view is needed for the columns to be shown.
            LogListView.View = View.Details

        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' This touches the control directly, so it must be called on the list view's thread.
        ''' </summary>
        Public Sub Clear()

            Me.mLogListview.Items.Clear()

        End Sub

#End Region

#Region "Private LogMessage Methods"

        ''' <summary>
        ''' The signature matches HandleLogMessage so BeginInvoke can call it back with the same
        ''' three arguments.
        ''' </summary>
        Protected Delegate Sub LogMessageDelegate(ByVal Timestamp As DateTime, _
           ByVal Level As LogLevel, ByVal Message As String)

        ''' <summary>
        ''' Try to add a new message to the logger.  When called from a thread
        ''' other than the list view's, the message is added asynchronously on
        ''' the list view's thread.
        ''' </summary>
        ''' <param name="Timestamp">The log event's timestamp.</param>
        ''' <param name="Level">The log event's level.</param>
        ''' <param name="Fmt">The format of the log message.</param>
        ''' <param name="Params">The values to format into the log message.</param>
        ''' <returns>True if the message was logged, false otherwise.</returns>
        Protected Friend Overrides Function LogMessage(ByVal Timestamp As DateTime, _
            ByVal Level As LogLevel, ByVal Fmt As String, _
            ByVal ParamArray Params() As Object) As Boolean

            Try

                ' Formatting runs on the caller's thread, so a bad format string fails here rather
                ' than on the UI thread.
                Dim Message As String = String.Format(Fmt, Params)

                Me.HandleLogMessage(Timestamp, Level, Message)
                ' When marshalled, True is returned before the item has actually been added.
                Return True

            Catch E As Exception

                ' Not logged, so LogTheMessage tries the alternate logger.
                Return False

            End Try

        End Function

        ''' <summary>
        ''' Handle a new log message.  This method should be called only on
        ''' the UI thread.  It adds the new item to the listview control.
        ''' </summary>
        ''' <param name="Timestamp">The log event's timestamp.</param>
        ''' <param name="Level">The log event's level.</param>
        ''' <param name="Message">The log event message.</param>
        Protected Friend Sub HandleLogMessage(ByVal Timestamp As DateTime, _
            ByVal Level As LogLevel, ByVal Message As String)

            Try

                ' Make sure this is running on the UI thread
                If Me.mLogListview.InvokeRequired Then

                    ' We are not running on the thread that this method
                    ' was called on

                    ' Since our primary use case is logging messages from 
                    ' one thread to a Forms.ListView object that lives on
                    ' the GUI thread it is very very common to inadvertantly
                    ' call this method from a thread other than the one
                    ' that the mLogListView belongs to.  So, rather than
                    ' failing here, we invoke ourselves on the correct 
                    ' thread

                    Dim D As New LogMessageDelegate(AddressOf Me.HandleLogMessage)
                    Dim Args() As Object = New Object() {Timestamp, Level, Message}

                    ' BeginInvoke does not wait for the item to be added. The queued call runs
                    ' HandleLogMessage again on the UI thread, where InvokeRequired is False.
                    Me.mLogListview.BeginInvoke(D, Args)

                Else

                    ' We are running on the correct thread

                    ' Has the logger been disposed?
                    If Me.mLogListview.IsDisposed Then

                        ' can't log to a disposed logger
                        Return

                    End If

                    ' BeginUpdate holds off redraws until EndUpdate, so the removals and the add
                    ' are shown as one change.
                    Me.mLogListview.BeginUpdate()

                    ' Do we have excessive lines?
                    While (Me.mLogListview.Items.Count > kMaxLogLines)

                        ' Remove items
                        Me.mLogListview.Items.RemoveAt(0)

                    End While

                    ' Create the ListViewItem
                    Dim LVI As ListViewItem

                    Dim DisplayColor As Color

                    ' Debug and Configuration share the same gray. Levels without a case are drawn
                    ' in black.
                    Select Case Level

                        Case LogLevel.Debug

                            DisplayColor = Color.Gray

                        Case LogLevel.Configuration

                            DisplayColor = Color.Gray

                        Case LogLevel.Information

                            DisplayColor = Color.Black

                        Case LogLevel.Warning

                            DisplayColor = Color.Orange

                        Case LogLevel.Error

                            DisplayColor = Color.Red

                        Case Else

                            ' unknown
                            DisplayColor = Color.Black

                    End Select

                    ' The timestamp uses a 24-hour clock to the second, and the level column shows
                    ' the enum member's name.
                    LVI = New ListViewItem(New String() {Timestamp.ToString("yyyy-MM-dd HH:mm:ss"), Level.ToString(), Message})

                    LVI.ForeColor = DisplayColor

                    ' Add the item
                    Me.mLogListview.Items.Add(LVI)

                    If mAutoScroll Then
                        ' Setting TopItem scrolls the list so the new item is at the top of the
                        ' visible area.
                        Me.mLogListview.TopItem = LVI
                    End If

                    Me.mLogListview.EndUpdate()

                End If

            Catch E As Exception

            End Try

        End Sub

#End Region

    End Class

End Namespace
