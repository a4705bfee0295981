' Declares an assembly-internal integer enumeration whose only member, zero, means unspecified.
Namespace Core
	Friend Enum StoreKind As Integer
		Unspecified = 0
	End Enum
End Namespace
