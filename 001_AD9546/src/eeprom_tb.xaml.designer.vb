Option Strict On
Option Explicit On


Partial Public Class eeprom_tb
End Class
