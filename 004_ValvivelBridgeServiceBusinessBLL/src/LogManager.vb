Imports System.Runtime.CompilerServices

''' <summary>
''' Formats each message as "SiteCode,member,message" and passes it to the supplied delegate
''' together with a type tag.
''' </summary>
Public Class LogManager
    Property SiteCode As String
    Delegate Sub LogWriteDelegate(ByVal TypeStr As String, ByVal logstr As String, ByVal logToFileOnly As Boolean)
    ''' <summary>
    ''' Must not be Nothing, because each log method calls Invoke on it without a check.
    ''' </summary>
    Public ReadOnly LogWrite As LogWriteDelegate

    Sub New(ByVal LogWrite As LogWriteDelegate)
        ' The integer 0 is converted to the string "0".
        SiteCode = 0
        Me.LogWrite = LogWrite
    End Sub

    Sub New(ByVal siteCode As String, ByVal LogWrite As LogWriteDelegate)
        Me.SiteCode = siteCode
        Me.LogWrite = LogWrite
    End Sub

    ''' <summary>
    ''' The compiler fills memberName with the caller's name. For example, LoadAppConfig logging
    ''' "Sites Count: 2" with SiteCode "0" writes "0,LoadAppConfig,Sites Count: 2" with the tag
    ''' **I**.
    ''' </summary>
    Sub LogInfo(ByVal logstr As String, Optional logToFileOnly As Boolean = False, <CallerMemberName> Optional memberName As String = Nothing, <CallerFilePath> Optional sourceFilePath As String = Nothing, <CallerLineNumber> Optional sourceLineNumber As Integer = 0)
        Dim logwithInfostr As String = $"{SiteCode},{memberName},{logstr}"
        LogWrite.Invoke("**I**", logwithInfostr, logToFileOnly)
    End Sub

    ''' <summary>
    ''' Same format as LogInfo, tagged **D**.
    ''' </summary>
    Sub LogDebug(ByVal logstr As String, Optional logToFileOnly As Boolean = False, <CallerMemberName> Optional memberName As String = Nothing, <CallerFilePath> Optional sourceFilePath As String = Nothing, <CallerLineNumber> Optional sourceLineNumber As Integer = 0)
        Dim logwithInfostr As String = $"{SiteCode},{memberName},{logstr}"
        LogWrite.Invoke("**D**", logwithInfostr, logToFileOnly)
    End Sub

    ''' <summary>
    ''' Same format as LogInfo, tagged **E**.
    ''' </summary>
    Sub LogError(ByVal logstr As String, Optional logToFileOnly As Boolean = False, <CallerMemberName> Optional memberName As String = Nothing, <CallerFilePath> Optional sourceFilePath As String = Nothing, <CallerLineNumber> Optional sourceLineNumber As Integer = 0)
        Dim logwithInfostr As String = $"{SiteCode},{memberName},{logstr}"
        LogWrite.Invoke("**E**", logwithInfostr, logToFileOnly)
    End Sub
End Class
