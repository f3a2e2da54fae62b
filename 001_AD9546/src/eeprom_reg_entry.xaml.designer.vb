Option Strict On
Option Explicit On


Partial Public Class eeprom_reg_entry
End Class
