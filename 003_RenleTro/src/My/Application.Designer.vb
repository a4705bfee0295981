Option Strict On
Option Explicit On


Namespace My
    
    Partial Friend NotInheritable Class MyApplication
        Inherits Global.Microsoft.VisualBasic.ApplicationServices.ApplicationBase
        
    End Class
End Namespace
