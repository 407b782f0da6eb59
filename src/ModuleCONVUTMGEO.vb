' Public module fields share two registry key paths, two RegistryKey variables and several values
' across the program.
Imports Microsoft.Win32
Module ModuleCONVUTMGEO

    Public MICREG As String = "Software\Valnero"
    ''' <summary>
    ''' This path is nested one level beneath the MICREG path.
    ''' </summary>
    Public CONREG As String = "Software\Valnero\CONVUTMGEO"
    Public K_MICREG As RegistryKey
    Public K_CONREG As RegistryKey
    Public XTIPO As Integer
    Public XPT As String
    Public XUTMX As String
    Public XUTMY As String
    Public ICONV As Short
End Module
