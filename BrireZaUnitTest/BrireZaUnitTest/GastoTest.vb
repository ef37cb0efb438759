Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities.General
Imports Microsoft.VisualStudio.TestTools.UnitTesting

Namespace BrireZaUnitTest
    ''' <summary>
    ''' The expense processes (db/74_gastos.sql) run by the employee 'empleado' of tests/test_data.sql, whose
    ''' reference (7) the processes write as the modifier; expenses on the account 'ACT' and its opportunity -21.
    ''' </summary>
    <TestClass()> Public Class GastoTest
        Inherits Global.BrireZaUnitTest.Testing.UnitTest

        ''' <summary>
        ''' A DataManager on DataConnectionString for setup and checks, closed after each test.
        ''' </summary>
        Dim _datos As New DataManager("DataConnectionString")
        ''' <summary>
        ''' The processes run as the user "empleado", which is why the checks expect 7 as the
        ''' modifier of every line.
        ''' </summary>
        Dim _empleado As New ConfToken(New UserConnectionCollection("ConfConnectionString", "DataConnectionString"), "empleado")

        <TestCleanup()> Public Sub LimpiarGastos()
            ' Only the expense headers of account ACT are deleted here.
            _datos.ExecuteSql("delete from crm_Gastos where IdCliente = 'ACT'")
            _datos.Close()
        End Sub

        Private Function Ejecutar(aProceso As String, aEntidad As IEntity, ParamArray aParametros() As KeyValuePairs) As ProcessManager.ProcessHelper
            ' Unlike a helper that asserts success, this returns the helper untouched, so tests
            ' can check failures, warnings and messages themselves.
            Return New ProcessManager(aProceso, _empleado).run(aEntidad, aParametros, False)
        End Function

        ''' <summary>An expense of opportunity -21 with a mileage line (120 km at 0.25) and a meal (18.5); answers its id.</summary>
        Private Function Generar() As Integer
            ' The process takes up to five lines, and the last three are passed as Nothing. The
            ' totals are quantity times price: 120 × 0.25 = 30 for the mileage and 1 × 18.5 = 18.5
            ' for the meal.
            Dim lRet = Ejecutar("crm_Gasto_GenerarDesdeObjeto", New EntityObject("crm_Oportunidad", "IdOportunidad=-21", _empleado),
                New KeyValuePairs("aDescrip", "Visita"), New KeyValuePairs("aFecha", "2030-03-04"), New KeyValuePairs("aIdEmpleado", 7),
                New KeyValuePairs("aIdTipo1", 1), New KeyValuePairs("aCantidad1", 120), New KeyValuePairs("aImporte1", 0.25), New KeyValuePairs("aTipoPago1", 1),
                New KeyValuePairs("aIdTipo2", 2), New KeyValuePairs("aCantidad2", 1), New KeyValuePairs("aImporte2", 18.5), New KeyValuePairs("aTipoPago2", 2),
                New KeyValuePairs("aIdTipo3", Nothing), New KeyValuePairs("aIdTipo4", Nothing), New KeyValuePairs("aIdTipo5", Nothing))
            Assert.IsTrue(lRet.Success, lRet.LastException?.ToString())
            ' The new expense is taken to be the one with the highest IdGasto.
            Return CInt(_datos.GetValue("select max(IdGasto) from crm_Gastos"))
        End Function

        Private Function Linea(aIdGasto As Integer, aLinea As Integer) As EntityObject
            Return New EntityObject("crm_Gasto_Linea", $"IdGasto={aIdGasto} and IdGastoLinea=(select min(IdGastoLinea) from crm_Gastos_Lineas where IdGasto={aIdGasto}) + {aLinea - 1}", _empleado)
        End Function

        Private Function Estados(aIdGasto As Integer) As String
            Return Convert.ToString(_datos.GetValue($"select string_agg(IdEstado::text || ':' || coalesce(MotivoRechazo, '') || ':' || ModificadoPorId, ' ' order by IdGastoLinea) from crm_Gastos_Lineas where IdGasto={aIdGasto}"))
        End Function

        <TestMethod()> Public Sub UnGastoSeGeneraConSusLineasDesdeLaOportunidad()
            Dim lIdGasto = Generar()

            ' Both lines take the opportunity -21 and its account ACT from the expense, with
            ' totals of 30 and 18.5.
            Assert.AreEqual("Kilometraje 30 -21 ACT|Comida 18.5 -21 ACT", Convert.ToString(_datos.GetValue($"select string_agg(Descrip || ' ' || ImporteTotal || ' ' || IdOportunidad || ' ' || IdCliente, '|' order by IdGastoLinea) from crm_Gastos_Lineas where IdGasto={lIdGasto}")))
        End Sub

        <TestMethod()> Public Sub UnGastoRapidoDeUnaCuentaNoTieneOportunidad()
            ' The opportunity entity is passed, but aIdOportunidad is Nothing and the account
            ' comes from aIdCliente.
            Dim lRet = Ejecutar("crm_Gasto_GenerarFast", New EntityObject("crm_Oportunidad", "IdOportunidad=-21", _empleado),
                New KeyValuePairs("aIdCliente", "ACT"), New KeyValuePairs("aIdOportunidad", Nothing), New KeyValuePairs("aDescrip", "Hotel"), New KeyValuePairs("aFecha", "2030-03-05"),
                New KeyValuePairs("aIdEmpleado", 7), New KeyValuePairs("aIdTipo1", 3), New KeyValuePairs("aCantidad1", 2), New KeyValuePairs("aImporte1", 80), New KeyValuePairs("aTipoPago1", 1),
                New KeyValuePairs("aIdTipo2", Nothing), New KeyValuePairs("aIdTipo3", Nothing), New KeyValuePairs("aIdTipo4", Nothing), New KeyValuePairs("aIdTipo5", Nothing))

            Assert.IsTrue(lRet.Success, lRet.LastException?.ToString())
            ' 2 × 80 = 160. The trailing space comes from coalesce turning the missing opportunity
            ' into an empty string.
            Assert.AreEqual("Hotel 160 ", Convert.ToString(_datos.GetValue("select Descrip || ' ' || ImporteTotal || ' ' || coalesce(IdOportunidad::text, '') from crm_Gastos_Lineas where IdGasto = (select max(IdGasto) from crm_Gastos)")))
        End Sub

        <TestMethod()> Public Sub LasLineasDelGastoSeAceptanRechazanYRestablecen()
            Dim lIdGasto = Generar()
            Dim lGasto As New EntityObject("crm_Gasto", "IdGasto=" & lIdGasto, _empleado)

            ' Accepting moves each line to state 2.
            Assert.IsTrue(Ejecutar("crm_Gasto_AceptarLineas", lGasto).Success)
            Assert.AreEqual("2::7 2::7", Estados(lIdGasto))
            ' Confirming moves accepted lines on to state 3.
            Assert.IsTrue(Ejecutar("crm_Gasto_ConfirmarLineas", lGasto).Success)
            Assert.AreEqual("3::7 3::7", Estados(lIdGasto))
            Assert.IsTrue(Ejecutar("crm_Gasto_RestablecerLineas", lGasto).Success)
            Assert.AreEqual("3::7 3::7", Estados(lIdGasto), "confirmed lines are not restored")
            ' All lines are forced back to state 0 through the collection process, so the
            ' rejection below starts from the state it starts from in
            ' UnaLineaAvanzaSeRechazaYSeDeshace.
            Assert.IsTrue(Ejecutar("crm_Gasto_Lineas_ModificarEstado", New EntityCollection("crm_Gasto_Lineas", "IdGasto=" & lIdGasto, _empleado), New KeyValuePairs("IdEstado", 0), New KeyValuePairs("MotivoEstado", Nothing)).Success)
            Assert.IsTrue(Ejecutar("crm_Gasto_RechazarLineas", lGasto, New KeyValuePairs("MotivoRechazo", "Sin ticket")).Success)
            ' The rejection reason is written on every line, together with state -1.
            Assert.AreEqual("-1:Sin ticket:7 -1:Sin ticket:7", Estados(lIdGasto))
        End Sub

        <TestMethod()> Public Sub UnaLineaAvanzaSeRechazaYSeDeshace()
            Dim lIdGasto = Generar()

            ' Advancing a single line takes it to state 2, the same state the bulk accept gives.
            Assert.IsTrue(Ejecutar("crm_Gasto_Linea_Avanzar", Linea(lIdGasto, 1)).Success)
            Assert.IsTrue(Ejecutar("crm_Gasto_Linea_Rechazar", Linea(lIdGasto, 2), New KeyValuePairs("Motivo", "Duplicada")).Success)
            Assert.AreEqual("2::7 -1:Duplicada:7", Estados(lIdGasto))

            Assert.IsTrue(Ejecutar("crm_Gasto_Linea_Confirmar", Linea(lIdGasto, 1)).Success)
            ' A second confirm on the same line fails with a warning, because it is no longer in
            ' the accepted state.
            Dim lOtraVez = Ejecutar("crm_Gasto_Linea_Confirmar", Linea(lIdGasto, 1))
            Assert.AreEqual("Solamente puede confirmar una línea aceptada", lOtraVez.WarningMessage)
            Assert.IsTrue(Ejecutar("crm_Gasto_Linea_Desconfirmar", Linea(lIdGasto, 1)).Success)
            Assert.IsTrue(Ejecutar("crm_Gasto_Linea_Deshacer", Linea(lIdGasto, 2)).Success)
            Assert.AreEqual("2::7 0::7", Estados(lIdGasto))
        End Sub

        <TestMethod()> Public Sub SoloSeBorraYModificaLoQueElEstadoPermite()
            Dim lIdGasto = Generar()
            Assert.IsTrue(Ejecutar("crm_Gasto_Linea_Avanzar", Linea(lIdGasto, 1)).Success)

            ' Deleting and changing go through the objects' own processes, as a form's save does.
            Dim lGasto As New EntityObject("crm_Gasto", "IdGasto=" & lIdGasto, _empleado)
            Assert.IsFalse(lGasto.Delete())
            Assert.AreEqual("No puede eliminar gastos que contengan líneas en estado aceptado, enviado o recibido", lGasto.LastException.Message)
            Dim lAceptada = Linea(lIdGasto, 1)
            lAceptada("ImporteTotal") = 99
            ' On an accepted line, a changed amount is refused.
            Assert.IsFalse(lAceptada.Update())
            Assert.AreEqual("No puede modificar el importe de una línea aceptada o enviada", lAceptada.LastException.Message)
            Dim lSinCambios = Linea(lIdGasto, 1)
            ' An update with no change to the amount still succeeds on the accepted line.
            Assert.IsTrue(lSinCambios.Update(), lSinCambios.LastException?.Message)

            Dim lGenerada = Linea(lIdGasto, 2)
            lGenerada("ImporteTotal") = 20
            Assert.IsTrue(lGenerada.Update(), lGenerada.LastException?.Message)
            Assert.IsTrue(Linea(lIdGasto, 2).Delete())
            Assert.AreEqual("2::7", Estados(lIdGasto))
        End Sub

        <TestMethod()> Public Sub SinPermisoDeEnvioNoSeEnviaAlERP()
            ' "1=1" selects every expense.
            Dim lRet = Ejecutar("crm_Gastos_EnviarAERP", New EntityCollection("crm_Gastos", "1=1", _empleado))

            Assert.IsFalse(lRet.Success)
            ' Sending is refused because of the crm_ExpensesToERP parameter.
            Assert.AreEqual("El parámetro crm_ExpensesToERP no permite el envío de gastos al ERP o no está definido", lRet.LastException.Message)
        End Sub
    End Class
End Namespace
