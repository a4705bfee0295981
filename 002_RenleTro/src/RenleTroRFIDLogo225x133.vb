''' <summary>
''' Declares a user control that adds no members to UserControl.
''' </summary>
Public Class RenleTroRFIDLogo225x133
  Inherits UserControl

End Class
