Option Strict On
Option Explicit On


Partial Public Class BackusPlayground
End Class
