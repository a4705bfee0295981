' Defines an integer enumeration with two page modes, valued zero and one.
Namespace Core
	Public Enum PageMode As Integer
		First = 0
		Second = 1
	End Enum
End Namespace
