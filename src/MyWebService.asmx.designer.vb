Option Strict On
Option Explicit On


Partial Public Class MyWebService

    
End Class
