' Declares a StdCall entry point into a native estuary library whose seven Single arguments all
' pass by reference, so the routine can write results back.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices

Public Module FortranInterop

    <DllImport("CLUESestuary2016.dll", EntryPoint:="CLUESestuary", CallingConvention:=CallingConvention.StdCall)> Public Sub CLUESestuary(ByRef EstN As Single, ByRef Qflo As Single, ByRef Vol As Single, ByRef Prism As Single, ByRef bret As Single, ByRef D As Single, ByRef Tr As Single)

    End Sub

End Module
