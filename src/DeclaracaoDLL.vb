''' <summary>
''' Binds these Visual Basic names to functions exported by the unmanaged Wtechlpt.dll. The library
''' loads at first call, so a missing file or export only surfaces then, as an exception.
''' </summary>
Module DeclaracaoDLL
    Public Declare Function ConfigLpt Lib "Wtechlpt.dll" (ByVal Porta As Short, ByVal TimeOut As Short) As Boolean
    Public Declare Sub Dll_Close Lib "Wtechlpt.dll" ()
    Public Declare Sub Dll_Echo Lib "Wtechlpt.dll" (ByVal Terminal As Byte, ByVal Dado As Char)
    ''' <summary>
    ''' Declare with no Ansi or Unicode modifier marshals this String as ANSI, so characters outside
    ''' the system code page may be altered.
    ''' </summary>
    Public Declare Sub Dll_Display Lib "Wtechlpt.dll" (ByVal Terminal As Short, ByVal Dado As String)
    Public Declare Function Dll_Get Lib "Wtechlpt.dll" (ByVal Terminal As Byte) As Char
    Public Declare Function Dll_Print Lib "Wtechlpt.dll" (ByVal Terminal As Byte, ByVal Dado As Char) As Byte
    Public Declare Function Dll_Serial Lib "Wtechlpt.dll" (ByVal Terminal As Byte, ByVal Dado As Char) As Byte
    Public Declare Sub Dll_Clear Lib "Wtechlpt.dll" (ByVal Terminal As Byte)
    Public Declare Sub Dll_PosCur Lib "Wtechlpt.dll" (ByVal Terminal As Byte, ByVal Lin As Byte, ByVal Col As Byte)
End Module
