Option Strict On
Option Explicit On


Partial Public Class eeprom_condition_entry
End Class
