' Starts another executable through the coredll CreateProcess function without waiting for it,
' passing only an image name and a command line. Call supplies a zeroed startup buffer and default
' attributes, then closes both returned handles when the launch succeeds. A failed launch is
' ignored silently, and nothing is returned to the caller.
Imports System
Imports System.Runtime.InteropServices

Public Class CreateProcess

  <StructLayout(LayoutKind.Sequential)> _
  Private Class ProcessInformation
    Public hProcess As IntPtr
    Public hThread As IntPtr
    Public ProcessId As Integer
    Public ThreadId As Integer
  End Class

  Private Declare Function CreateProcess Lib "CoreDll.dll" (ByVal imageName As String, ByVal cmdLine As String, _
    ByVal lpProcessAttributes As IntPtr, ByVal lpThreadAttributes As IntPtr, _
    ByVal boolInheritHandles As Integer, ByVal dwCreationFlags As Integer, _
    ByVal lpEnvironment As IntPtr, ByVal lpszCurrentDir As IntPtr, _
    ByVal si() As Byte, ByVal pi As ProcessInformation) As Integer

  Private Declare Function CloseHandle Lib "CoreDll.dll" (ByVal hObject As IntPtr) As Integer

  Public Shared Sub [Call](ByVal ExeName As String, ByVal CmdLine As String)
    Dim pi As New ProcessInformation()
    ' Declared with upper bound 128, so the array holds 129 zeroed bytes.
    Dim si(128) As Byte

    If CreateProcess(ExeName, CmdLine, IntPtr.Zero, IntPtr.Zero, 0, 0, IntPtr.Zero, IntPtr.Zero, si, pi) <> 0 Then
      ' The new process runs on by itself; its process and thread handles are not needed here.
      CloseHandle(pi.hProcess)
      CloseHandle(pi.hThread)
    End If

  End Sub

End Class
