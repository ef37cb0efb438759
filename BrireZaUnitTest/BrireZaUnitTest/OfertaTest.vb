' Tests two offer processes against the database. VisarOferta builds an offer, runs
' crm_Oferta_CambiaEstado_Visar with its IdOferta and Revision, then reloads it and expects Visado
' to be true. CrearOfertaDesdeOportunidad inserts an opportunity, runs
' CRM_Oportunidad_Generar_Oferta_DLL on it and looks up the offer whose CRM_Ofertas row points
' back at that opportunity. A second test in that class first switches on series per client and
' then checks the offer's series and number. Each test keeps its objects in fields, so its Finally
' cleanup can delete whatever was created before a failure.
Imports OBRIVIA.Data
Imports OBRIVIA.Configuration
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities.General
Imports Microsoft.VisualStudio.TestTools.UnitTesting

Namespace BrireZaUnitTest

    <TestClass()> Public Class VisarOferta
        Inherits Global.BrireZaUnitTest.Testing.UnitTest

        Dim NuevaOferta As NuevaOferta

        <TestCategory("Oferta")>
        <TestMethod()> Public Sub VisarUnaOferta()
            Try
                DadaUnaOferta()
                CuandoEjecuteElProcesoDeVisarOferta()
                EntoncesObtendreUnaOfertaEnElEstadoVisada()
            Catch ex As Exception
                Assert.Fail(Me.FormatException(ex))
            Finally
                LimpiarEscenario()
            End Try
        End Sub
        Private Sub DadaUnaOferta()
            Me.NuevaOferta = New NuevaOferta(Me._Conftoken)
        End Sub

        Private Sub CuandoEjecuteElProcesoDeVisarOferta()
            Dim lProcess As New ProcessManager("crm_Oferta_CambiaEstado_Visar", Me._Conftoken)
            ' IdOferta and Revision come from the inserted offer. The new state is passed as -2,
            ' with an empty rejection reason and a database null for the observation.
            Dim lParameters() As KeyValuePairs = {
                New KeyValuePairs With {.Key = "IdOferta", .Value = Me.NuevaOferta.Oferta("IdOferta")},
                New KeyValuePairs With {.Key = "Revision", .Value = Me.NuevaOferta.Oferta("Revision")},
                New KeyValuePairs With {.Key = "NuevoIdEstadoCRM", .Value = "-2"},
                New KeyValuePairs With {.Key = "IdMotivoRechazo", .Value = ""},
                New KeyValuePairs With {.Key = "ObservacionRechazo", .Value = DBNull.Value}
            }
            Dim lRet = lProcess.run(Me.NuevaOferta.Oferta, lParameters, False)
            If lRet.Success = False Then
                Throw lRet.LastException
            End If
        End Sub
        Private Sub EntoncesObtendreUnaOfertaEnElEstadoVisada()
            ' Reloading through KeyWhereString reads Visado as the process left it in the
            ' database. The reloaded entity also replaces the field, so cleanup deletes that
            ' instance.
            Me.NuevaOferta.Oferta = New EntityObject("crm_Oferta", Me.NuevaOferta.Oferta.KeyWhereString, Me._Conftoken)
            If CBool(Me.NuevaOferta.Oferta("Visado")) = False Then
                Throw New Exception("La oferta no ha sido visada")
            End If
        End Sub
        Private Sub LimpiarEscenario()
            ' The empty Then branch means the offer is deleted only when it was built, and is
            ' skipped when the NuevaOferta constructor threw.
            If Me.NuevaOferta Is Nothing Then
            Else
                Me.NuevaOferta.Delete()
            End If
        End Sub
    End Class
    <TestClass()> Public Class CrearOfertaDesdeOportunidad
        Inherits Global.BrireZaUnitTest.Testing.UnitTest

        Dim NuevaOportunidad As NuevaOportunidad
        Dim NuevaOferta As EntityObject
        <TestCategory("Oportunidad")>
        <TestMethod()> Public Sub OportunidadGeneraOferta()
            Try
                DadoQuePuedoCrearUnaOferta()
                DadoUnaOportunidadEnUnEstado()
                CuandoEjecuteElProcesoDeCrearOfertaDesdeOportunidad()
                EntoncesObtendreUnaOfertaAsociada()
            Catch ex As Exception
                Assert.Fail(Me.FormatException(ex))
            Finally
                LimpiarEscenario()
            End Try
        End Sub
        ''' <summary>
        ''' With series per client on, the quote takes the client's own series; the number the database gives the
        ''' quote is read back into its description.
        ''' </summary>
        <TestCategory("Oportunidad")>
        <TestMethod()> Public Sub OfertaConLaSerieDelCliente()
            ' There is no Catch here, so a failed Assert propagates unchanged. The Finally still
            ' resets the parameter, empties Clientes_Series and closes the connection.
            Dim lDatos As New DataManager("DataConnectionString")
            Try
                DadoUnaOportunidadEnUnEstado()
                Dim lCliente As New BaseCollection From {{"@IdCliente", Me.NuevaOportunidad.Cliente.Item("IdCliente")}}
                ' Both statements run as one batch with @IdCliente bound from the collection. When
                ' ExecuteSql returns False, the LastException message, or Nothing, becomes the
                ' assertion text.
                Assert.IsTrue(lDatos.ExecuteSql("update Parametros set Valor = '1' where Parametro = 'SERIE_PEDIDOxCLIENTE' and Usuario = 'dbo';
                    insert into Clientes_Series (IdCliente, Objeto, Serie) values (@IdCliente, 'Oferta', 'B')", lCliente), lDatos.LastException?.Message)
                CuandoEjecuteElProcesoDeCrearOfertaDesdeOportunidad()
                EntoncesObtendreUnaOfertaAsociada()
                Assert.AreEqual("B", Me.NuevaOferta("SerieOferta"))
                ' The description must end with the assigned number; for example, NumOferta 57
                ' requires Descrip to end in " #57".
                StringAssert.EndsWith(Me.NuevaOferta("Descrip"), " #" & Me.NuevaOferta("NumOferta").ToString())
            Finally
                ' This deletes every row of Clientes_Series, not only the one inserted above, and
                ' writes '0' whatever the parameter held before.
                lDatos.ExecuteSql("update Parametros set Valor = '0' where Parametro = 'SERIE_PEDIDOxCLIENTE' and Usuario = 'dbo'; delete from Clientes_Series")
                lDatos.Close()
                LimpiarEscenario()
            End Try
        End Sub
        Private Sub DadoQuePuedoCrearUnaOferta()
            Dim lOferta As New NuevaOferta(Me._Conftoken)
            ' Builds and immediately deletes a throwaway offer, so a failure to create or remove
            ' offers surfaces before the opportunity exists.
            If Not lOferta Is Nothing Then
                Call lOferta.Delete()
            End If
        End Sub
        Private Sub DadoUnaOportunidadEnUnEstado()
            Me.NuevaOportunidad = New NuevaOportunidad(Me._Conftoken)
        End Sub

        Private Sub CuandoEjecuteElProcesoDeCrearOfertaDesdeOportunidad()
            Dim lProcess As New ProcessManager("CRM_Oportunidad_Generar_Oferta_DLL", Me._Conftoken)
            Dim lRet = lProcess.run(Me.NuevaOportunidad.Oportunidad)
            If lRet.Success = False Then
                Throw lRet.LastException
            End If
        End Sub
        Private Sub EntoncesObtendreUnaOfertaAsociada()
            ' The subquery maps the opportunity's IdOportunidad to the IdOferta in CRM_Ofertas.
            ' IsNew afterwards means no offer row matched.
            Me.NuevaOferta = New EntityObject("crm_Oferta", $"Ofertas_Cli_Cabecera.IdOferta=(Select IdOferta from CRM_Ofertas where CRM_IdOportunidad={Me.NuevaOportunidad.Oportunidad.Item("IdOportunidad")})", Me._Conftoken)
            If Me.NuevaOferta.IsNew Then
                Throw New Exception("No se ha generado una oferta asociada a la oportunidad")
            End If
        End Sub
        Private Sub LimpiarEscenario()
            ' The offer is deleted before the opportunity, since its CRM_Ofertas row refers to
            ' that opportunity.
            If Me.NuevaOferta IsNot Nothing Then
                Me.NuevaOferta.Delete()
            End If
            If Me.NuevaOportunidad IsNot Nothing Then
                Me.NuevaOportunidad.Delete()
            End If
        End Sub
    End Class
End Namespace
