' Launches an external label-printing executable, whose path is fixed at construction, to print
' one file with a copy count and a single named prompt value. PrintWithParam rejects unsafe prompt
' names and builds the argument string. QuoteArgument escapes the two free-text values. The
' process is then started minimized.
Imports System.Diagnostics
Imports PlantControlSystem.Service.DataContracts

Public Class PluginBarTenderService
  Implements IPluginBarTenderService

  Private m_strBarTenderPath As String

  Public Sub New(strBarTenderPath As String)
    m_strBarTenderPath = strBarTenderPath
  End Sub

  Public Sub PrintWithParam(strFileName As String, intQty As Integer, strPromptName As String, strPromptValue As String) Implements IPluginBarTenderService.PrintWithParam
    ' The prompt name goes into the command line unquoted right after "/?", so a space or quote
    ' would split or corrupt that argument; Nothing passes the check and concatenates as an empty
    ' name.
    If strPromptName IsNot Nothing AndAlso strPromptName.Any(Function(chr) Char.IsWhiteSpace(chr) OrElse chr = """"c) Then
      Throw New ArgumentException("Prompt name must not contain whitespace or quotes.", NameOf(strPromptName))
    End If
    ' Example: file C:\a b.btw, quantity 2, prompt Lot, value 7 gives /F="C:\a b.btw" /P /S /MAX
    ' /C=2 /?Lot="7".
    Dim strCommLineParams = "/F=" + QuoteArgument(strFileName) + " /P /S /MAX /C=" + CStr(intQty) + " /?" + strPromptName + "=" + QuoteArgument(strPromptValue)
    Dim psiCurrent As New ProcessStartInfo(m_strBarTenderPath, strCommLineParams)
    psiCurrent.WindowStyle = ProcessWindowStyle.Minimized
    ' Starts one process per call and does not wait for it; only the handle is released.
    Process.Start(psiCurrent)?.Dispose()
  End Sub

  ''' <summary>
  ''' Wraps the value in double quotes using the Windows argument-parsing rules. A backslash run
  ''' before an embedded quote is doubled plus one. A run before the closing quote is doubled.
  ''' Elsewhere it stays literal. Nothing gives "". Examples: a\"b becomes "a\\\"b"; C:\dir\ becomes
  ''' "C:\dir\\".
  ''' </summary>
  Private Shared Function QuoteArgument(strValue As String) As String
    Dim sbResult As New System.Text.StringBuilder("""")
    Dim intBackslashes As Integer = 0
    For Each chr As Char In If(strValue, String.Empty)
      If chr = "\"c Then
        intBackslashes += 1
        Continue For
      End If
      If chr = """"c Then
        sbResult.Append("\"c, intBackslashes * 2 + 1)
      Else
        sbResult.Append("\"c, intBackslashes)
      End If
      sbResult.Append(chr)
      intBackslashes = 0
    Next
    sbResult.Append("\"c, intBackslashes * 2)
    sbResult.Append(""""c)
    Return sbResult.ToString()
  End Function

End Class
