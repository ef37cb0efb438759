' Base test class that makes a web-like environment available to tests. When no HttpContext exists
' it installs a mocked one, and when the session lacks a ConfToken it builds one for the
' configured user, runs the optional AfterLoginProcess and publishes the token globally. It also
' flattens exception chains into text or HTML.
Imports OBRIVIA.Data
Imports OBRIVIA.Configuration
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Web
Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities
Imports OBRIVIA.Mocks
Imports System.Web
Imports OBRIVIA.Processing
Imports OBRIVIA.Config
Imports OBRIVIA.Utilities.General

Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports OBRIVIA.Web.MySession

Namespace Testing
<TestClass()> Public Class UnitTest

    Friend _conftoken As OBRIVIA.Configuration.Tokens.ConfToken
    Public FormatedExceptions As Boolean = False

    Public Sub New()
        ' A mocked context is installed only when none exists, so code running under a real host
        ' keeps its own.
        If HttpContext.Current Is Nothing Then
            HttpContextManager.SetCurrentContext(MockHelper.GetMockedHttpContext(), My.Settings.UserName)
        End If

        ' When the session already holds a ConfToken, _conftoken stays Nothing until SetConfToken
        ' assigns it.
        If Not MySession.Contains("ConfToken") Then
            _conftoken = New ConfToken(New UserConnectionCollection("ConfConnectionString", "DataConnectionString"), My.Settings.UserName)
            If OBRIVIA.Config.AppSettings.ContainsKey("AfterLoginProcess") AndAlso Not Util.IsBlank(OBRIVIA.Config.AppSettings("AfterLoginProcess").Value) Then
                Dim lProcmgr As ProcessManager, lres As ProcessManager.ProcessHelper
                lProcmgr = New ProcessManager(OBRIVIA.Config.AppSettings("AfterLoginProcess").Value, _conftoken)
                ' The process runs against the sysUser row for the configured user name. A failed
                ' result rethrows its exception and aborts construction.
                lres = lProcmgr.run(New EntityObject("sysUser", $"UserName='{Replace(My.Settings.UserName, "'", "''")}'", _conftoken), Nothing, True)
                If Not lres.Success Then
                    Throw lres.LastException
                End If
            End If
            OBRIVIA.Web.GlobalVars.SetConfToken(_conftoken)
        End If
    End Sub

    ''' <summary>
    ''' HTMLFormat makes later exception formatting use &lt;br/&gt; instead of line breaks.
    ''' </summary>
    Public Sub SetConfToken(lConfToken As ConfToken, Optional ByVal HTMLFormat As Boolean = False)
        _conftoken = lConfToken
        FormatedExceptions = HTMLFormat
    End Sub

    Public Function FormatException(ex As Exception) As String
        Return ReadInnerExceptions(ex)
    End Function

    ''' <summary>
    ''' Recurses through InnerException, e.g. outer "A" with inner "B" yields "A", break,
    ''' "---------", break, "B".
    ''' </summary>
    Private Function ReadInnerExceptions(ex As Exception) As String
        Dim msgexcepetions As String = ex.Message
        If Not ex.InnerException Is Nothing Then
            msgexcepetions &= CStr(IIf(FormatedExceptions, "<br/>", vbCrLf)) & "---------" & CStr(IIf(FormatedExceptions, "<br/>", vbCrLf)) & ReadInnerExceptions(ex.InnerException)
        End If
        Return msgexcepetions
    End Function
End Class
End Namespace
