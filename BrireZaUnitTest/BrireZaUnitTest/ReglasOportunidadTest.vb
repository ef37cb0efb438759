Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities.General
Imports Microsoft.VisualStudio.TestTools.UnitTesting

Namespace BrireZaUnitTest
    ''' <summary>
    ''' Rules the opportunity processes rest on: a closed opportunity is not finished again nor
    ''' advanced, and following an opportunity a second time stops following it.
    ''' </summary>
    <TestClass()> Public Class ReglasOportunidad
        Inherits Global.BrireZaUnitTest.Testing.UnitTest

        ''' <summary>
        ''' Each test gets a new opportunity here, deleted in cleanup, so tests don't share an
        ''' opportunity.
        ''' </summary>
        Dim NuevaOportunidad As NuevaOportunidad

        <TestInitialize()> Public Sub DadaUnaOportunidad()
            Me.NuevaOportunidad = New NuevaOportunidad(Me._conftoken)
        End Sub

        <TestCleanup()> Public Sub LimpiarEscenario()
            ' The check keeps cleanup from throwing when building the opportunity failed before
            ' the field was set.
            If Me.NuevaOportunidad IsNot Nothing Then Me.NuevaOportunidad.Delete()
        End Sub

        Private Function Ejecutar(aProceso As String, ParamArray aParametros() As KeyValuePairs) As ProcessManager.ProcessHelper
            ' A new ProcessManager runs the named process against the current opportunity; callers
            ' read Success, LastException and WarningMessage from the returned helper.
            Return New ProcessManager(aProceso, Me._conftoken).run(Me.NuevaOportunidad.Oportunidad, aParametros, False)
        End Function

        <TestMethod()> Public Sub UnaOportunidadCerradaNoSeFinaliza()
            Assert.IsTrue(Ejecutar("crm_oportunidades_finalizar", New KeyValuePairs("IdEstado", "4")).Success)
            ' After closing with IdEstado 4, a second finish with -1 must fail, and the message is
            ' compared verbatim.
            Dim lRet = Ejecutar("crm_oportunidades_finalizar", New KeyValuePairs("IdEstado", "-1"))
            Assert.IsFalse(lRet.Success)
            Assert.AreEqual("No se puede finalizar una oportunidad cerrada", lRet.LastException.Message)
        End Sub

        <TestMethod()> Public Sub UnaOportunidadPerdidaNoAvanza()
            Assert.IsTrue(Ejecutar("crm_oportunidades_finalizar", New KeyValuePairs("IdEstado", "-1")).Success)
            ' Advancing a finished opportunity is not an error: the process succeeds and only
            ' warns.
            Dim lRet = Ejecutar("crm_oportunidad_avanza")
            Assert.IsTrue(lRet.Success)
            Assert.AreEqual("La oportunidad ya está finalizada", lRet.WarningMessage)
            ' Reloads the record by key so the assertion checks stored data, which must still be
            ' the lost state -1.
            Dim lOportunidad As New EntityObject("crm_Oportunidad", Me.NuevaOportunidad.Oportunidad.KeyWhereString, Me._conftoken)
            Assert.AreEqual(-1, lOportunidad("IdEstado"))
        End Sub

        <TestMethod()> Public Sub SeguirDosVecesDejaDeSeguir()
            Assert.IsTrue(Ejecutar("crm_oportunidad_Seguir").Success)
            Assert.IsTrue(Ejecutar("crm_oportunidad_Seguir").Success)
            Dim lFiltro = $"IdEmpleado={Me._conftoken.UserSecurity.Reference} and IdOportunidad={Me.NuevaOportunidad.Oportunidad("IdOportunidad")}"
            ' IsNew means no follow row matched this user and opportunity, so the second call
            ' removed the one the first added.
            Assert.IsTrue(New EntityObject("crm_oportunidad_a_seguir", lFiltro, Me._conftoken).IsNew)
        End Sub
    End Class
End Namespace
