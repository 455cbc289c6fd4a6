Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.IO
Imports System.Text
Imports System.Threading

Public Class SingleAppDetector

    '
    ' Mutex to capture single application instance.
    '
    Private Shared m_mMutex As Mutex
    '
    ' Single application instance detector. Try to grab single application lice.
    ' If the application already run return False. Return True in other case, it means
    ' the application in unique.
    '
    Public Shared Function TryGrabSingleInstance() As Boolean
        ' try grab single instance
        '
        ' Actually we need to be sure the application main assembly has Guid attribute.
        ' So find the type but which assembly include current class type rather than
        ' Entry assembly.
        '
        Dim asm As Reflection.Assembly = GetType(SingleAppDetector).Assembly
        Dim aGuid As GuidAttribute = _
          TryCast(asm.GetCustomAttributes(GetType(GuidAttribute), True).FirstOrDefault(), _
            GuidAttribute)
        ' get Guid attirubte value (unique instance identifier)
        Dim strGuid As String = If(aGuid Is Nothing, Nothing, aGuid.Value)
        If String.IsNullOrEmpty(strGuid) Then
            strGuid = IO.Path.GetFileNameWithoutExtension(asm.Location)
        End If
        If String.IsNullOrEmpty(strGuid) Then
            strGuid = "ValtatiaSingleInstanceApplicaitonMutex"
        End If
        ' sanitize the Guid
        strGuid = SanitizeName(strGuid)
        Try
            ' create mutex, taken only by the WaitOne below
            m_mMutex = New Mutex(False, String.Format("Global\{0}", strGuid))
        Catch
            Return False
        End Try
        ' grab single application mutex
        Return m_mMutex.WaitOne(0)
    End Function

    '
    ' Reales the single instance itstance. 
    '
    Public Shared Sub ReleaseSingleInstance()
        If (Not m_mMutex Is Nothing) Then
            m_mMutex.ReleaseMutex()
            m_mMutex.Dispose()
            m_mMutex = Nothing
        End If
    End Sub

    '
    ' Trim the name. Remove invalid symbols.
    '
    Private Shared Function SanitizeName(ByVal strName As String) As String
        Dim lst As Char() = System.IO.Path.GetInvalidFileNameChars()
        Dim sbResult As New StringBuilder()
        For Each ch As Char In strName
            If (Not lst.Contains(ch)) Then sbResult.Append(ch)
        Next
        Return sbResult.ToString()
    End Function

End Class
