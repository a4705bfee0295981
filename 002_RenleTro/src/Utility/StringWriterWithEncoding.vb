' Makes a StringWriter report a chosen Encoding instead of its default UTF-16, while the text is
' still collected in memory as a string.
Imports System.IO
Imports System.Text

Namespace Utility
Public Class StringWriterWithEncoding
	Inherits StringWriter

	Private mEncoding As Encoding

	Public Sub New(ByVal Encoding As Encoding)
		MyBase.New()
		Me.mEncoding = Encoding
	End Sub

	Public Sub New(ByVal sb As StringBuilder, ByVal Encoding As Encoding)
		MyBase.New(sb)
		Me.mEncoding = Encoding
	End Sub

	Public Overrides ReadOnly Property Encoding As Encoding
		Get
			Return mEncoding
		End Get
	End Property
End Class
End Namespace
