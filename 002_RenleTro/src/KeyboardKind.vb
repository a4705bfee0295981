Imports System.ComponentModel

''' <summary>
''' Type of keyboard to have
''' </summary>
<Description("Type of keyboard to use")>
<Category("Keyboard Type")>
Public Enum KeyboardKind
    ''' <summary>
    ''' Standard style keyboard (ABCD QWERTY...)
    ''' </summary>
    Standard
    ''' <summary>
    ''' Uses a standard alphabet layout (ABCD...) keyboard
    ''' </summary>
    Alphabetical
    ''' <summary>
    ''' Used for Kids Keyboard
    ''' </summary>
    Kids
End Enum
