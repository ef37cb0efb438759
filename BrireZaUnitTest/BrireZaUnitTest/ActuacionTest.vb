Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.Stubs.Graph
Imports OBRIVIA.Utilities.General
Imports Microsoft.VisualStudio.TestTools.UnitTesting

Namespace BrireZaUnitTest
    ''' <summary>
    ''' The follow-ups of the account 'ACT' of tests/test_data.sql (its contact -21 and opportunity -21), each test
    ''' making its own; the Office queue against the Graph stand-in and the Google calendar sync, which stops at a
    ''' hidden string.
    ''' </summary>
    <TestClass()> Public Class Actuacion
        Inherits Global.BrireZaUnitTest.Testing.UnitTest

        ''' <summary>
        ''' A DataManager on DataConnectionString, used by the helpers and checks of this class for
        ''' setup SQL and queries. MSTest makes a new instance of the class for each test method, so
        ''' each test gets its own, and Limpiar closes it.
        ''' </summary>
        Dim _datos As New DataManager("DataConnectionString")

        <TestCleanup()> Public Sub Limpiar()
            ' Runs after every test, whether it passed or failed. It removes the queue,
            ' integration and token rows of the running user, then the object links of opportunity
            ' -21 and the follow-ups of account ACT or opportunity -21, so no test sees rows
            ' another one made.
            _datos.ExecuteSql("delete from crm_Office_Eventos where IdUsuario = @Id; delete from crm_Google_Eventos where IdUsuario = @Id; delete from crm_Google_Contactos where IdUsuario = @Id;
                delete from AspNetUsers_Integrations where Id = @Id; delete from AspNetUsers_Tokens where Id = @Id;
                delete from Objetos_Seguimientos where IdDocObjeto = -21; delete from Seguimiento where IdCliente = 'ACT' or IdOportunidad = -21", Params())
            ' The instance is not used again after cleanup, so its connection is closed here.
            _datos.Close()
        End Sub

        Private Function Params() As BaseCollection
            ' A new collection on each call binds @Id to the running user's id. Callers such as
            ' Integrar add their own parameters to it, so one shared instance would carry those
            ' into later calls.
            Return New BaseCollection From {{"@Id", Me._conftoken.UserSecurity.UserId}}
        End Function

        ''' <summary>A pending visit of employee 1 for the account, created by employee 1, on Monday 2030-01-14 at 10:00.</summary>
        Private Function Nueva() As Integer
            ' The returning clause makes GetValue answer the key the database generated, so two
            ' calls give two distinct follow-ups. Pendiente is not set, so it takes the column's
            ' default.
            Return CInt(_datos.GetValue("insert into Seguimiento (Clave, Descrip, IdEmpleado, IdCliente, IdContacto, Fecha, Hora, HoraFin, FechaFin, TiempoReal, CreadoPorId)
                values ('VIS', 'Visita', 1, 'ACT', -21, '2030-01-14', '10:00', '11:00', '2030-01-14', 60, 1) returning IdSeguimiento"))
        End Function

        ''' <summary>A new call of employee 1 about the opportunity -21.</summary>
        Private Function Llamada() As EntityObject
            ' The entity is built unsaved and has neither account nor contact, so any IdCliente or
            ' IdContacto the follow-up ends with must come from the insert process.
            Dim lSeg As New EntityObject("crm_Actuacion", Me._conftoken)
            lSeg("Clave") = "VIS"
            lSeg("Descrip") = "Llamada"
            lSeg("IdEmpleado") = 1
            lSeg("IdOportunidad") = -21
            Return lSeg
        End Function

        Private Function Ejecutar(aProceso As String, aEntidad As IEntity, ParamArray aParametros() As KeyValuePairs) As ProcessManager.ProcessHelper
            ' The process runs as the test's own user, with the given parameters. The helper is
            ' returned so callers can also read JSCode or WarningMessage.
            Dim lRet = New ProcessManager(aProceso, Me._conftoken).run(aEntidad, aParametros, False)
            ' The failure message is the exception text when there is one; otherwise it is the
            ' process's warning.
            Assert.IsTrue(lRet.Success, If(lRet.LastException?.ToString(), lRet.WarningMessage))
            Return lRet
        End Function

        Private Function Valor(aSql As String) As Object
            Return _datos.GetValue(aSql)
        End Function

        ''' <summary>Makes the calendar integration of aServicio active for the user, with a token, and queues follow-up aId in aTabla.</summary>
        Private Sub Integrar(aServicio As String, aTabla As String, aId As Integer, aActualizado As Integer)
            ' The token type is built from the service, so "office" gives "office-calendar".
            Dim lParams = Params()
            lParams.Add("@Type", aServicio & "-calendar")
            lParams.Add("@Seg", aId)
            ' The integration is active, and its token expired an hour before now. Table and
            ' column names cannot be bound as parameters, so the queue table is interpolated and
            ' the update column is picked from the service ("ActualizadoOffice" or
            ' "ActualizadoGoogle"). For example, Integrar("office", "crm_Office_Eventos", -999, 1)
            ' queues a follow-up id that never exists, already marked as synced.
            Assert.IsTrue(_datos.ExecuteSql($"insert into AspNetUsers_Integrations (Id, TokenType, Active) values (@Id, @Type, 1);
                insert into AspNetUsers_Tokens (Id, TokenType, AccessToken, RefreshToken, ExpiryDate) values (@Id, @Type, 'not-issued', 'refresh', now() - interval '1 hour');
                insert into {aTabla} (IdCrmSeguimiento, IdUsuario, Actualizado{If(aServicio = "office", "Office", "Google")}) values (@Seg, @Id, {aActualizado})", lParams), _datos.LastException?.Message)
        End Sub

        <TestMethod()> Public Sub ActuacionCreadaParaOportunidad()
            Ejecutar("crm_Actuacion_Insert", Llamada())
            ' "ACT/-21" proves the insert process copied the opportunity's account and contact
            ' onto a follow-up that had neither.
            Assert.AreEqual("ACT/-21", CStr(Valor("select IdCliente || '/' || IdContacto from Seguimiento where IdOportunidad = -21")))
        End Sub

        ''' <summary>Created for an employee whose Office calendar integration is on: the follow-up is queued for Office.</summary>
        <TestMethod()> Public Sub ActuacionCreadaEnColaParaOffice()
            ' This gives the user an active Office integration. The queue row is for a follow-up
            ' that doesn't exist, and it is marked as synced, so it can't match the join below.
            Integrar("office", "crm_Office_Eventos", -999, 1)
            Ejecutar("crm_Actuacion_Insert", Llamada())
            ' string_agg joins every queue row of the opportunity's follow-ups. A single "0"
            ' therefore means exactly one row was queued, and it is not yet synced; two rows would
            ' give "0,0".
            Assert.AreEqual("0", CStr(Valor("select string_agg(e.ActualizadoOffice::text, ',') from crm_Office_Eventos e join Seguimiento s on s.IdSeguimiento = e.IdCrmSeguimiento where s.IdOportunidad = -21")))
        End Sub

        ''' <summary>Moved as a copy: the copy is pending at the new date, with the follow-up's linked objects; the original is done.</summary>
        <TestMethod()> Public Sub ActuacionCopiadaAOtraFecha()
            Dim lId = Nueva()
            ' The follow-up is linked to opportunity -21 before the move, so the check below can
            ' see whether the link is carried onto the copy.
            _datos.ExecuteSql($"update Seguimiento set Pcrm_Cobro = true where IdSeguimiento = {lId}; insert into Objetos_Seguimientos (Objeto, IdDocObjeto, IdSeguimiento) values ('Oportunidad', -21, {lId})")
            ' Copiar True moves the follow-up by making a copy. Only the time part of NuevaHora
            ' shows in the check, which expects 16:30. Avisar is False.
            Ejecutar("crm_Actuacion_CambiarFechas", New EntityObject("crm_Actuacion", "IdSeguimiento=" & lId, Me._conftoken),
                     New KeyValuePairs("IdEmpleado", 1), New KeyValuePairs("NuevaFecha", #2030-02-04#), New KeyValuePairs("NuevaHora", #2030-02-04 16:30#),
                     New KeyValuePairs("Avisar", False), New KeyValuePairs("NuevaFechaAviso", #2030-02-04#), New KeyValuePairs("NuevaHoraAviso", #2030-02-04 16:00#), New KeyValuePairs("Copiar", True))
            ' After a copy, the original is no longer pending.
            Assert.AreEqual(0, CInt(Valor("select Pendiente from Seguimiento where IdSeguimiento=" & lId)))
            ' The copy is told apart from the original by its different id and a set
            ' FechaCreacion. The joined string checks its date, time, pending flag and linked
            ' object in one query.
            Assert.AreEqual("2030-02-04 16:30 1 Oportunidad", CStr(Valor($"select to_char(s.Fecha, 'YYYY-MM-DD ') || s.Hora || ' ' || s.Pendiente || ' ' || o.Objeto from Seguimiento s join Objetos_Seguimientos o on o.IdSeguimiento = s.IdSeguimiento where s.IdCliente = 'ACT' and s.IdSeguimiento <> {lId} and s.FechaCreacion is not null")))
        End Sub

        ''' <summary>The classification of the selected payments due is changed.</summary>
        <TestMethod()> Public Sub ClasificacionDeCobrosCambiada()
            ' Two payments due of invoice -51 are made, with docs -51 and -52 and effects 1 and 2.
            ' Each gets a row in Conf_Clientes_Efectos, which is where the classification is kept.
            _datos.ExecuteSql("insert into Clientes_Efectos (IdDoc, IdFactura, IdEfecto, IdCliente, Importe) values (-51, -51, 1, 'ACT', 10), (-52, -51, 2, 'ACT', 20);
                insert into Conf_Clientes_Efectos (IdFactura, IdEfecto) values (-51, 1), (-51, 2)")
            Try
                ' The collection selects only doc -52, which is effect 2.
                Ejecutar("crm_Actuacion_CobrosUpdateClasificacion", New EntityCollection("crm_ERP_CobroPdte", "IdDoc = -52", Me._conftoken), New KeyValuePairs("IdClasificacionCobro", 2))
                ' "1:,2:2" means only the selected effect got classification 2. Effect 1 keeps a
                ' null, which coalesce turns into an empty string.
                Assert.AreEqual("1:,2:2", CStr(Valor("select string_agg(IdEfecto || ':' || coalesce(Pcrm_IdClasificacion::text, ''), ',' order by IdEfecto) from Conf_Clientes_Efectos where IdFactura = -51")))
            Finally
                ' Limpiar doesn't touch these tables, so these rows are removed here even when an
                ' assertion fails.
                _datos.ExecuteSql("delete from Conf_Clientes_Efectos where IdFactura = -51; delete from Clientes_Efectos where IdFactura = -51")
            End Try
        End Sub

        <TestMethod()> Public Sub ActuacionRealizada()
            Dim lId = Nueva()
            Ejecutar("crm_Actuacion_Realizada", New EntityObject("crm_Actuacion", "IdSeguimiento=" & lId, Me._conftoken))
            ' Marking the follow-up as done sets Pendiente to 0.
            Assert.AreEqual(0, CInt(Valor("select Pendiente from Seguimiento where IdSeguimiento=" & lId)))
        End Sub

        <TestMethod()> Public Sub ActuacionesPendientes()
            ' The two new ids are joined as "a,b" so they can go inside the SQL in-lists below.
            Dim lIds = Nueva() & "," & Nueva()
            ' Both are forced to not pending first. The sum of 2 then shows the process set each
            ' one back, rather than relying on the default.
            _datos.ExecuteSql("update Seguimiento set Pendiente = 0 where IdCliente = 'ACT'")
            Ejecutar("crm_Actuaciones_Pendiente", New EntityCollection("crm_Actuaciones", $"IdSeguimiento in ({lIds})", Me._conftoken), New KeyValuePairs("Pendiente", True))
            Assert.AreEqual(2, CInt(Valor($"select sum(Pendiente) from Seguimiento where IdSeguimiento in ({lIds})")))
        End Sub

        <TestMethod()> Public Sub ActuacionesEliminadas()
            Dim lIds = Nueva() & "," & Nueva()
            Ejecutar("crm_Actuaciones_Eliminar", New EntityCollection("crm_Actuaciones", $"IdSeguimiento in ({lIds})", Me._conftoken))
            ' Cleanup leaves no other ACT follow-ups, so a count of 0 means both selected ones
            ' were deleted.
            Assert.AreEqual(0, CInt(Valor("select count(*) from Seguimiento where IdCliente = 'ACT'")))
        End Sub

        ''' <summary>Repeated weekly twice: two copies, a week and two weeks later.</summary>
        <TestMethod()> Public Sub ActuacionRepetida()
            Dim lId = Nueva()
            ' The link lets the last check show that the copies take over the follow-up's objects.
            _datos.ExecuteSql($"insert into Objetos_Seguimientos (Objeto, IdDocObjeto, IdSeguimiento) values ('Oportunidad', -21, {lId})")
            ' Modo 1 with Cantidad 2 asks for two weekly repeats. Both copies fall on the same
            ' weekday as the Monday original, so ExcluirFindes False changes nothing here.
            Ejecutar("crm_Actuacion_Repetir", New EntityObject("crm_Actuacion", "IdSeguimiento=" & lId, Me._conftoken),
                     New KeyValuePairs("Modo", 1), New KeyValuePairs("Cantidad", 2), New KeyValuePairs("ExcluirFindes", False))
            ' The expected dates are one and two weeks after the original's. The copies are found
            ' by their Descrip and by an id other than the original's.
            Assert.AreEqual("2030-01-21,2030-01-28", CStr(Valor($"select string_agg(to_char(Fecha, 'YYYY-MM-DD'), ',' order by Fecha) from Seguimiento where IdCliente = 'ACT' and IdSeguimiento <> {lId} and Descrip = 'Visita'")))
            ' Each copy is linked to the follow-up's objects.
            Assert.AreEqual(3, CInt(Valor("select count(*) from Objetos_Seguimientos where IdDocObjeto = -21")))
        End Sub

        <TestMethod()> Public Sub ActuacionMovida()
            Dim lId = Nueva()
            ' Same parameters as the copy test, but Copiar is False, so the original row itself is
            ' moved.
            Ejecutar("crm_Actuacion_CambiarFechas", New EntityObject("crm_Actuacion", "IdSeguimiento=" & lId, Me._conftoken),
                     New KeyValuePairs("IdEmpleado", 1), New KeyValuePairs("NuevaFecha", #2030-02-04#), New KeyValuePairs("NuevaHora", #2030-02-04 16:30#),
                     New KeyValuePairs("Avisar", False), New KeyValuePairs("NuevaFechaAviso", #2030-02-04#), New KeyValuePairs("NuevaHoraAviso", #2030-02-04 16:00#), New KeyValuePairs("Copiar", False))
            ' The one-hour length of the visit (10:00 to 11:00) is kept: a start of 16:30 gives an
            ' end of 17:30.
            Assert.AreEqual("2030-02-04 16:30-17:30", CStr(Valor("select to_char(Fecha, 'YYYY-MM-DD ') || Hora || '-' || HoraFin from Seguimiento where IdSeguimiento=" & lId)))
        End Sub

        ''' <summary>A follow-up queued for Office (synced before) is changed: it is queued again and its event reaches the Graph stand-in.</summary>
        <TestMethod()> Public Sub ActuacionCambiadaLlegaAOffice()
            Dim lId = Nueva()
            ' The queue row starts as synced (1), so the later check can only find it after a new
            ' sync has run.
            Integrar("office", "crm_Office_Eventos", lId, 1)
            Dim lSeg As New EntityObject("crm_Actuacion", "IdSeguimiento=" & lId, Me._conftoken)
            lSeg("Descrip") = "Visita cambiada"
            ' Updating the follow-up queues it again for Office.
            Ejecutar("crm_Actuacion_Update", lSeg)
            ' GetLeftPart(UriPartial.Authority) keeps only the scheme, host and port of the
            ' configured Graph URL, and the trailing "/" makes that the server's base address.
            ' Using disposes the GraphStandIn server after the checks.
            Using lGraph As New GraphStandIn(New Uri(OBRIVIA.Config.AppSettings("OfficeGraphUrl").Value).GetLeftPart(UriPartial.Authority) & "/")
                ' The Office sync process takes no entity; it works through the queue.
                Ejecutar("crm_office_actuaciones", Nothing)
                ' The row is found only once the sync has put ActualizadoOffice back to 1, and its
                ' IdOfficeEvento is the key the event got on the GraphStandIn server.
                Dim lEvento = Valor("select IdOfficeEvento from crm_Office_Eventos where ActualizadoOffice = 1 and IdCrmSeguimiento=" & lId)
                ' The event subject ends with the account's name and the changed description.
                StringAssert.EndsWith(CStr(lGraph.Item("events", lEvento)("subject")), ": Actuaciones SL - Visita cambiada")
            End Using
        End Sub

        <TestMethod()> Public Sub ActuacionEliminadaSeBorraDeOffice()
            Dim lId = Nueva()
            Integrar("office", "crm_Office_Eventos", lId, 1)
            Ejecutar("crm_Actuacion_Delete", New EntityObject("crm_Actuacion", "IdSeguimiento=" & lId, Me._conftoken))
            ' The left join keeps the queue row even after its follow-up is gone. "0/1" means the
            ' follow-up was deleted while its queue row stayed, with BorrarOffice 1, so a later
            ' sync can delete the Office event.
            Assert.AreEqual("0/1", CStr(Valor("select count(s.IdSeguimiento) || '/' || max(e.BorrarOffice) from crm_Office_Eventos e left join Seguimiento s on s.IdSeguimiento = e.IdCrmSeguimiento where e.IdCrmSeguimiento=" & lId)))
        End Sub

        ''' <summary>Deleted by a user without the integration: the Office event of the owner (employee 7, user empleado) is still marked for deletion.</summary>
        <TestMethod()> Public Sub ActuacionDeOtroEmpleadoEliminadaSeBorraDeOffice()
            Dim lId = Nueva()
            ' The owner here is another user, so @Id is bound to that user's id rather than the
            ' running user's.
            Dim lParams As New BaseCollection From {{"@Id", CStr(Valor("select Id from AspNetUsers where UserName = 'empleado'"))}, {"@Seg", lId}}
            ' The follow-up is given to employee 7. That user, not the one running the test, gets
            ' the integration and a synced queue row.
            Assert.IsTrue(_datos.ExecuteSql("update Seguimiento set IdEmpleado = 7 where IdSeguimiento = @Seg;
                insert into AspNetUsers_Integrations (Id, TokenType, Active) values (@Id, 'office-calendar', 1);
                insert into crm_Office_Eventos (IdCrmSeguimiento, IdUsuario, ActualizadoOffice) values (@Seg, @Id, 1)", lParams), _datos.LastException?.Message)
            Try
                ' The delete is run by the test's user, who has no integration.
                Ejecutar("crm_Actuacion_Delete", New EntityObject("crm_Actuacion", "IdSeguimiento=" & lId, Me._conftoken))
                Assert.AreEqual(1, CInt(Valor("select BorrarOffice from crm_Office_Eventos where IdCrmSeguimiento=" & lId)))
            Finally
                ' Limpiar only cleans rows of the running user, so the other user's integration
                ' and queue row are removed here.
                _datos.ExecuteSql("delete from AspNetUsers_Integrations where Id = @Id; delete from crm_Office_Eventos where IdUsuario = @Id", lParams)
            End Try
        End Sub

        <TestMethod()> Public Sub CuentaGoogleYaConectada()
            ' Both Google integrations are already active before connecting.
            _datos.ExecuteSql("insert into AspNetUsers_Integrations (Id, TokenType, Active) values (@Id, 'google-calendar', 1), (@Id, 'google-contacts', 1)", Params())
            Dim lRet = Ejecutar("crm_Google_Conectar", Nothing)
            ' The connect process answers with the same script call whether or not the account was
            ' connected before; only the warning tells the two cases apart.
            Assert.AreEqual("obrivia.crm.getGoogleTokens();", lRet.JSCode)
            Assert.IsNotNull(lRet.WarningMessage)
        End Sub

        ''' <summary>The first connection to Google activates both integrations, also one that was switched off.</summary>
        <TestMethod()> Public Sub CuentaGoogleConectada()
            ' Contacts exists but is switched off, and calendar is missing entirely.
            Assert.IsTrue(_datos.ExecuteSql("insert into AspNetUsers_Integrations (Id, TokenType, Active) values (@Id, 'google-contacts', 0)", Params()))
            Dim lRet = Ejecutar("crm_Google_Conectar", Nothing)
            Assert.AreEqual("obrivia.crm.getGoogleTokens();", lRet.JSCode)
            ' Both types must come out active for this user: the calendar row is added and the
            ' contacts row is switched back on.
            Assert.AreEqual("google-calendar,google-contacts", CStr(Valor($"select string_agg(TokenType, ',' order by TokenType) from AspNetUsers_Integrations where Active = 1 and Id = '{Me._conftoken.UserSecurity.UserId}'")))
        End Sub

        ''' <summary>Turning Google on switches the setting on, adds its token types, the contacts for this user only, and enables their sync job.</summary>
        <TestMethod()> Public Sub GoogleActivado()
            ' The contacts sync job is inserted disabled (objkey false) and the GoogleIntegration
            ' setting is turned off, so each check below shows a change made by the process.
            _datos.ExecuteSql("insert into QUARTZ_SCHEDULER_JOBS (objidr, objgroup, objProcessName, objUser, objcronexpression, objkey) values ('crm_google_contacts', 'crm', 'crm_google_contacts', 'admin', '0 0/5 * * * ?', false); update Settings set SettingValue = 'False' where SettingName = 'GoogleIntegration'")
            Try
                ' Only contacts is turned on, and only for the running user.
                Ejecutar("crm_Google_Configuracion", Nothing, New KeyValuePairs("ActiveGoogleCalendar", False), New KeyValuePairs("ActiveGoogleContacts", True), New KeyValuePairs("GoogleCalendarAllUsers", False), New KeyValuePairs("GoogleContactsAllUsers", False))
                ' Assert.AreEqual on objects also compares types, so SettingValue must come back
                ' as the text "True".
                Assert.AreEqual("True", Valor("select SettingValue from Settings where SettingName = 'GoogleIntegration'"))
                ' Both token types exist afterwards, even though calendar was left off.
                Assert.AreEqual("google-calendar,google-contacts", Valor("select string_agg(TokenType, ',' order by TokenType) from AspNetUsers_TokenTypes"))
                ' "Only for this user": a single id in the aggregate means no other user got an
                ' active contacts integration.
                Assert.AreEqual(Me._conftoken.UserSecurity.UserId, Valor("select string_agg(Id, ',') from AspNetUsers_Integrations where TokenType = 'google-contacts' and Active = 1"))
                ' Compared with a Boolean, so objkey is read as a database boolean that the
                ' process set to true.
                Assert.AreEqual(True, Valor("select objkey from QUARTZ_SCHEDULER_JOBS where objidr = 'crm_google_contacts'"))
            Finally
                ' This puts GoogleIntegration back to True and removes every Google integration
                ' and every token type, not just this user's.
                _datos.ExecuteSql("delete from QUARTZ_SCHEDULER_JOBS where objidr = 'crm_google_contacts'; delete from AspNetUsers_Integrations where TokenType like 'google-%'; delete from AspNetUsers_TokenTypes; update Settings set SettingValue = 'True' where SettingName = 'GoogleIntegration'")
            End Try
        End Sub

        ''' <summary>A contact added to Google is queued for the next sync; adding it again queues the same row again.</summary>
        <TestMethod()> Public Sub ContactoEnColaParaGoogle()
            Assert.IsTrue(_datos.ExecuteSql("insert into AspNetUsers_Integrations (Id, TokenType, Active) values (@Id, 'google-contacts', 1)", Params()))
            Dim lContacto As New EntityObject("crm_Contacto", "IdContacto = -21", Me._conftoken)
            Ejecutar("crm_Google_AnadirContacto", lContacto)
            ' The queued row is marked as synced before the second add.
            _datos.ExecuteSql("update crm_Google_Contactos set ActualizadoGoogle = 1 where IdUsuario = @Id", Params())
            Ejecutar("crm_Google_AnadirContacto", lContacto)
            ' A single "-21:0" means the second add queued the same row again, back to 0, instead
            ' of adding a duplicate.
            Assert.AreEqual("-21:0", CStr(Valor($"select string_agg(IdCrmContacto || ':' || ActualizadoGoogle, ',') from crm_Google_Contactos where IdUsuario = '{Me._conftoken.UserSecurity.UserId}'")))
        End Sub

        ''' <summary>
        ''' The Google calendar sync (which reads dates day-first, as a Spanish server does) stops at the first hidden
        ''' string of OBRIVIA.Processes' Google: the follow-up stays queued.
        ''' </summary>
        <TestMethod()> Public Sub ActuacionParaGoogleSeDetiene()
            Dim lId = Nueva()
            ' The queue row starts as pending (0).
            Integrar("google", "crm_Google_Eventos", lId, 0)
            Dim lCultura = Threading.Thread.CurrentThread.CurrentCulture
            ' The culture is switched to es-ES only for the run. Finally restores it, so later
            ' tests on this thread keep their own culture.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
            Dim lRet As ProcessManager.ProcessHelper
            Try
                ' The run is made directly rather than through Ejecutar, because Ejecutar would
                ' fail the test on the expected failure.
                lRet = New ProcessManager("crm_google_calendar", Me._conftoken).run(Nothing)
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = lCultura
            End Try
            Assert.IsFalse(lRet.Success)
            StringAssert.StartsWith(lRet.LastException.Message, "hidden string oi.")
            ' The failed sync leaves the follow-up queued and not synced.
            Assert.AreEqual(0, CInt(Valor("select ActualizadoGoogle from crm_Google_Eventos where IdCrmSeguimiento=" & lId)))
        End Sub

        <TestMethod()> Public Sub PMANoSeInserta()
            Dim lSeg As New EntityObject("crm_Actuacion", Me._conftoken)
            lSeg("Clave") = "PMA"
            ' Run directly with no parameters, since the insert is expected to fail.
            Dim lRet = New ProcessManager("crm_Actuacion_Insert", Me._conftoken).run(lSeg, New KeyValuePairs() {}, False)
            Assert.IsFalse(lRet.Success)
            ' The count covers every row with Clave PMA, so the failed insert must leave no row
            ' behind.
            Assert.AreEqual(0, CInt(Valor("select count(*) from Seguimiento where Clave = 'PMA'")))
        End Sub
    End Class
End Namespace
