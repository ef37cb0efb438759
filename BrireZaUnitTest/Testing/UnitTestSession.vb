Imports System.Web
Imports Microsoft.VisualStudio.TestTools.UnitTesting

Namespace Testing
    ' Under Mono the runner runs every test on one thread, where HttpContext.Current survives the test;
    ' each test starts without a context, as UnitTest's constructor expects.
    Partial Class UnitTest
        <TestCleanup()> Public Sub EndSession()
            HttpContext.Current = Nothing
        End Sub
    End Class
End Namespace
