' Declares the Win32 SystemParametersInfo import and the action constant for setting the
' foreground lock timeout.
Option Strict Off
Option Explicit On 
Module GlobFuncDef

	Public Declare Function SystemParametersInfo Lib "USER32" Alias "SystemParametersInfoA" (ByVal uAction As Integer, ByVal uParam As Integer, ByRef lpvParam As Integer, ByVal fuWinIni As Integer) As Integer
    
    Public Const SPI_SETFOREGROUNDLOCKTIME As Integer = &H2001 ' 8193
End Module
