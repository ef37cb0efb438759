' Tests three opportunity processes, each on an opportunity freshly inserted by NuevaOportunidad
' with IdEstado 0. AvanzaOportunidad expects crm_oportunidad_avanza to raise the state by exactly
' one. FinalizaOportunidad expects crm_oportunidades_finalizar to set state 4 and a closing date.
' SeguirOportunidad expects crm_oportunidad_Seguir to add a follow row for the current user. Every
' test runs its steps inside a Try and turns an exception into Assert.Fail. In Finally it deletes
' the opportunity and its client when the field was set. Each check reloads data from the database
' rather than relying on the in-memory entity.
Imports OBRIVIA.Configuration
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities.General
Imports Microsoft.VisualStudio.TestTools.UnitTesting

Namespace BrireZaUnitTest
    <TestClass()> Public Class AvanzaOportunidad
        Inherits Global.BrireZaUnitTest.Testing.UnitTest

        ''' <summary>
        ''' The state is read before the process runs and kept so the check can compare against it.
        ''' </summary>
        Dim IdestadoInicial As Short
        Dim NuevaOportunidad As NuevaOportunidad

        <TestCategory("Oportunidad")>
        <TestMethod()> Public Sub OportunidadAvanza()
            Try
                DadoUnaOportunidadEnUnEstado()
                CuandoEjecuteElProcesoDeAvanzarOportunidad()
                EntoncesObtendreUnaOportunidadEnElEstadoSiguiente()
            Catch ex As Exception
                Assert.Fail(Me.FormatException(ex))
            Finally
                LimpiarEscenario()
            End Try
        End Sub

        Private Sub DadoUnaOportunidadEnUnEstado()
            Me.NuevaOportunidad = New NuevaOportunidad(Me._Conftoken)
            Me.IdestadoInicial = Me.NuevaOportunidad.Oportunidad("IdEstado")
        End Sub
        Private Sub CuandoEjecuteElProcesoDeAvanzarOportunidad()
            Dim lProcess As New ProcessManager("crm_oportunidad_avanza", Me._Conftoken)
            Dim lRet = lProcess.run(Me.NuevaOportunidad.Oportunidad)
            If lRet.Success = False Then
                Throw lRet.LastException
            End If
        End Sub
        Private Sub EntoncesObtendreUnaOportunidadEnElEstadoSiguiente()
            Dim lOportunidad As New EntityObject("crm_Oportunidad", Me.NuevaOportunidad.Oportunidad.KeyWhereString, Me._Conftoken)
            ' The expected value is the starting state plus one; with the IdEstado 0 that
            ' NuevaOportunidad inserts, the reloaded row must show 1.
            If lOportunidad("IdEstado") <> Me.IdestadoInicial + 1 Then
                Throw New Exception("La oportunidad no ha avanzado")
            End If
        End Sub
        Private Sub LimpiarEscenario()
            If Me.NuevaOportunidad IsNot Nothing Then Me.NuevaOportunidad.Delete()
        End Sub

    End Class
    <TestClass()> Public Class FinalizaOportunidad
        Inherits Global.BrireZaUnitTest.Testing.UnitTest

        Dim NuevaOportunidad As NuevaOportunidad

        <TestCategory("Oportunidad")>
        <TestMethod()> Public Sub FinalizarOportunidad()
            Try
                DadoUnaOportunidadSinFinalizar()
                CuandoEjecuteElProcesoDeFinalizar()
                EntoncesObtendrEUnaOportunidadFinalizada()
            Catch ex As Exception
                Assert.Fail(Me.FormatException(ex))
            Finally
                LimpiarEscenario()
            End Try
        End Sub

        Private Sub DadoUnaOportunidadSinFinalizar()
            Me.NuevaOportunidad = New NuevaOportunidad(Me._Conftoken)
        End Sub
        Private Sub CuandoEjecuteElProcesoDeFinalizar()
            Dim lProcess As New ProcessManager("crm_oportunidades_finalizar", Me._Conftoken)
            ' The target state 4 passed here is the same value the check below demands.
            Dim lParameters() As KeyValuePairs = {
                New KeyValuePairs With {.Key = "IdEstado", .Value = "4"},
                New KeyValuePairs With {.Key = "IdMotivo", .Value = "0"},
                New KeyValuePairs With {.Key = "MotivoEstado", .Value = "prueba"}
            }
            Dim lRet = lProcess.run(Me.NuevaOportunidad.Oportunidad, lParameters, False)
            If lRet.Success = False Then
                Throw lRet.LastException
            End If
        End Sub
        Private Sub EntoncesObtendrEUnaOportunidadFinalizada()
            Dim lOportunidad As New EntityObject("crm_Oportunidad", Me.NuevaOportunidad.Oportunidad.KeyWhereString, Me._Conftoken)
            ' Both conditions must hold: state 4 alone fails the test if FechaCierre is still
            ' blank.
            If lOportunidad("IdEstado") <> 4 Then Throw New Exception("La oportunidad no se ha finalizado")
            If Util.IsBlank(lOportunidad("FechaCierre")) Then Throw New Exception("La oportunidad no se ha finalizado")
        End Sub
        Private Sub LimpiarEscenario()
            If Me.NuevaOportunidad IsNot Nothing Then Me.NuevaOportunidad.Delete()
        End Sub
    End Class
    <TestClass()> Public Class SeguirOportunidad
        Inherits Global.BrireZaUnitTest.Testing.UnitTest
        Dim NuevaOportunidad As NuevaOportunidad

        <TestCategory("Oportunidad")>
        <TestMethod()> Public Sub OportunidadSeguir()
            Try
                DadoUnoportunidad()
                CuandoEjecuteElProcesoDeSeguirUnaOportunidad()
                EntoncesGeneraraUnaEntradaEnLaTablaOportunidadesASeguirParaEsaOportunidadYElUsuarioActual()
            Catch ex As Exception
                Assert.Fail(Me.FormatException(ex))
            Finally
                LimpiarEscenario()
            End Try
        End Sub
        Public Sub DadoUnoportunidad()
            Me.NuevaOportunidad = New NuevaOportunidad(Me._Conftoken)
        End Sub
        Private Sub CuandoEjecuteElProcesoDeSeguirUnaOportunidad()
            Dim lProcess As New ProcessManager("crm_oportunidad_Seguir", Me._Conftoken)
            Dim lRet = lProcess.run(Me.NuevaOportunidad.Oportunidad)
            If lRet.Success = False Then
                Throw lRet.LastException
            End If

        End Sub
        Private Sub EntoncesGeneraraUnaEntradaEnLaTablaOportunidadesASeguirParaEsaOportunidadYElUsuarioActual()
            With Me.NuevaOportunidad.Oportunidad
                Dim lIdOportunidad = .Item("Idoportunidad").ToString
                ' The follower is identified by the Reference of the token's user security, which
                ' the row stores as IdEmpleado.
                Dim lIdEmpleado = .ConfToken.UserSecurity.Reference
                ' Both values are placed directly into the where text. IsNew means no follow row
                ' exists for this user and opportunity.
                Dim lOportunidadASeguir As New EntityObject("crm_oportunidad_a_seguir", $"IdEmpleado={lIdEmpleado} and Idoportunidad={lIdOportunidad}", .ConfToken)
                If lOportunidadASeguir.IsNew = True Then Throw New Exception("La oportunidad no se ha podido seguir")
                'Borramos lo que hemos generado:
                lOportunidadASeguir.Delete()
            End With
        End Sub
        Private Sub LimpiarEscenario()
            ' The follow row, if found, was already deleted during the check, so only the
            ' opportunity and its client remain here.
            If Me.NuevaOportunidad IsNot Nothing Then Me.NuevaOportunidad.Delete()
        End Sub
    End Class
End Namespace
