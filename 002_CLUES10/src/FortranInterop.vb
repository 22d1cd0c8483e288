' Declares one stdcall native routine that takes seven single-precision values by reference, so
' the routine can read and overwrite each.
Imports System
Imports System.Runtime.InteropServices
Public Module FortranInterop

    <DllImport("CLUESestuary2016.dll", EntryPoint:="CLUESestuary", CallingConvention:=CallingConvention.StdCall)>
    Public Sub CLUESestuary(ByRef EstN As Single, ByRef Qflo As Single, ByRef Vol As Single, ByRef Prism As Single, ByRef bret As Single, ByRef D As Single, ByRef Tr As Single)
    End Sub

End Module
