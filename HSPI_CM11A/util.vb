' Shared globals: a late-bound object reference, capability bit flags, error codes, interface-kind
' codes and a status value.
Option Strict Off
Option Explicit On


Module util
    Public hs As Object
    ''' <summary>
    ''' Each flag is a distinct bit, so flags combine with Or, for example CA_X10 Or CA_IO gives 5.
    ''' </summary>
    Public Const CA_X10 As Integer = &H1
    Public Const CA_IR As Integer = &H2
    Public Const CA_IO As Integer = &H4
    Public Const CA_SEC As Integer = &H8
    Public Const ERR_NONE As Integer = 0
    Public Const ERR_SEND As Integer = 1
    Public Const ERR_INIT As Integer = 2
    Public Const IRC_SERIAL As Integer = 1
    Public Const IRC_LPT As Integer = 2
    Public Const IRC_OTHER As Integer = 3
    Public gInterfaceStatus As Integer
End Module
