' Watches one Windows service on a worker loop and raises StatusChanged only when the status
' differs from the last one seen. ThreadMain opens a ServiceController and waits on ShutdownEvent
' and mThreadTrigger, polling the status whenever five seconds pass with neither signalled.
' Setting ServiceName signals the trigger, so the loop disposes the controller and opens one for
' the new name. Int32.MinValue cast to a status marks a service that could not be opened or read.
Imports System.ServiceProcess
Imports System.Threading

Namespace Utility
Public Class ServiceMonitor
	Inherits RenleTro.Threading.ThreadManager

	Public Delegate Sub StatusChangedDelegate(ByVal ServiceName As String, ByVal Status As ServiceControllerStatus)

	Public Event StatusChanged As StatusChangedDelegate

	Private Const cMaxServiceControlInterval As Integer = 5000

	Private mController As ServiceController
	''' <summary>
	''' Starts at the unreachable marker, so the first status that is read always raises
	''' StatusChanged.
	''' </summary>
	Private mLast As ServiceControllerStatus = CType(Int32.MinValue, ServiceControllerStatus)
	Private mServiceName As String = ""
	''' <summary>
	''' Created signalled, so the first wait returns 1 and the controller is reopened once straight
	''' away.
	''' </summary>
	Private mThreadTrigger As ManualResetEvent = New ManualResetEvent(True)

	Public Sub New(ByVal ServiceName As String)
		mServiceName = ServiceName
	End Sub

	Public Overrides ReadOnly Property Name As String
		Get
			Return "Service Monitor"
		End Get
	End Property

	Public Property ServiceName As String
		Get
			Return mServiceName
		End Get
		Set(ByVal value As String)
			Dim Changed As Boolean = (value <> mServiceName)
			' The name is stored before the trigger is set, so the thread reopens with the new name.
			mServiceName = value
			If Changed Then mThreadTrigger.Set()
		End Set
	End Property

	Public ReadOnly Property CurrentStatus As ServiceControllerStatus
		Get
			Return mLast
		End Get
	End Property

	Protected Overrides Sub ThreadMain()
		InitControl()
		Dim WaitHandles As WaitHandle() = New WaitHandle() {ShutdownEvent, mThreadTrigger}
		Dim SignalledIndex = 0
		Do Until ShutdownEvent.WaitOne(0, False)
			' WaitAny reports the lowest signalled index, so shutdown wins over a pending name
			' change; case 0 does nothing, and the loop condition then ends the loop.
			SignalledIndex = WaitHandle.WaitAny(WaitHandles, cMaxServiceControlInterval)
			Select Case SignalledIndex
				Case 0
				Case 1
					mThreadTrigger.Reset()
					ShutdownControl()
					InitControl()
				Case WaitHandle.WaitTimeout
					If mController Is Nothing Then
						InitControl()
					Else
						Try
							' ServiceController caches Status, so Refresh is needed before each
							' read to see changes.
							mController.Refresh()
							SetStatus(mController.Status)
						Catch ex As Exception
							' The service was deleted or cannot be reached: mark it as InitControl
							' does, and reopen it at the next interval.
							ShutdownControl()
							mController = Nothing
							SetStatus(CType(Int32.MinValue, ServiceControllerStatus))
						End Try
					End If
			End Select
		Loop
		ShutdownControl()
	End Sub

	Protected Sub InitControl()
		Try
			mController = New ServiceController(mServiceName)
			SetStatus(mController.Status)
		Catch ex As Exception
			mController = Nothing
			SetStatus(CType(Int32.MinValue, ServiceControllerStatus))
		End Try
	End Sub

	Protected Sub ShutdownControl()
		If mController IsNot Nothing Then
			mController.Dispose()
		End If
	End Sub

	Private Sub SetStatus(ByVal Status As ServiceControllerStatus)
		If mLast <> Status Then
			mLast = Status
			RaiseEvent StatusChanged(mServiceName, mLast)
		End If
	End Sub
End Class
End Namespace
