' Declares an assembly-internal callback signature that receives a pointer-sized value and an
' integer.
Namespace Core
	Friend Delegate Sub TimerWaitCallback(lpParameter As IntPtr, TimerOrWaitFired As Integer)
End Namespace
