Option Strict On
Option Explicit On


Partial Public Class Global_WebMail
End Class
