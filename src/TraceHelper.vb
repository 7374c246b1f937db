' Captures the calling member's name, source file and line through compiler-filled caller
' attributes. Callers pass no arguments, so the compiler supplies the values at each call site.
Imports System.Runtime.CompilerServices

Friend Module TraceHelper
  ''' <summary>
  ''' Copies the three caller values into a new TraceInfo.
  ''' </summary>
  Public Function GetTraceInfo(<CallerMemberName> Optional memberName As String = "",
      <CallerFilePath> Optional sourcefilePath As String = "",
      <CallerLineNumber> Optional sourceLineNumber As Integer = 0) As TraceInfo
    Dim ti As New TraceInfo
    ti.CallerName = memberName
    ti.CallerSourceFile = sourcefilePath
    ti.CallerSourceLine = sourceLineNumber
    Return ti
  End Function

  Public Function GetMemberName(<CallerMemberName> Optional memberName As String = "") As String
    Return memberName
  End Function

  Public Class TraceInfo
    Public CallerName As String
    Public CallerSourceFile As String
    Public CallerSourceLine As Integer
  End Class
End Module
