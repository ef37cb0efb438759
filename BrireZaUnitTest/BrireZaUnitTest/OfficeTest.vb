Imports OBRIVIA.Data
Imports OBRIVIA.Processing
Imports OBRIVIA.Stubs.Graph
Imports OBRIVIA.Utilities.General
Imports Microsoft.VisualStudio.TestTools.UnitTesting

Namespace BrireZaUnitTest
    ''' <summary>
    ''' The Office sync jobs against the Graph stand-in (stubs/Graph, at the address of OfficeGraphUrl): a
    ''' contact or follow-up queued for the user reaches the stand-in and its queue row is marked synced
    ''' with the stand-in's id.
    ''' </summary>
    <TestClass()> Public Class OfficeSync
        Inherits Global.BrireZaUnitTest.Testing.UnitTest

        Shared Graph As GraphStandIn

        <ClassInitialize()> Public Shared Sub StartGraph(context As TestContext)
            Graph = New GraphStandIn(New Uri(OBRIVIA.Config.AppSettings("OfficeGraphUrl").Value).GetLeftPart(UriPartial.Authority) & "/")
        End Sub

        <ClassCleanup()> Public Shared Sub StopGraph()
            Graph.Dispose()
        End Sub

        <TestMethod()> Public Sub ContactoLlegaAOffice()
            Dim lRow = Sync("contacts", "crm_Office_Contactos", "IdCrmContacto", DateTime.Now.AddHours(-1), "crm_office_contactos", True)
            Assert.AreEqual(1, CInt(lRow("ActualizadoOffice")))
            Assert.AreEqual("Ana Office", CStr(Graph.Item("contacts", lRow("IdOfficeContacto"))("givenName")))
            ' The token had expired: the one the stand-in issued in its place is saved.
            Assert.IsTrue(lRow("ExpiryDate") > DateTime.Now)
        End Sub

        <TestMethod()> Public Sub ActuacionLlegaAOffice()
            Dim lRow = Sync("calendar", "crm_Office_Eventos", "IdCrmSeguimiento", DateTime.Now.AddHours(-1), "crm_office_actuaciones", True)
            Assert.AreEqual(1, CInt(lRow("ActualizadoOffice")))
            Assert.AreEqual("CRM Visit: Demo", CStr(Graph.Item("events", lRow("IdOfficeEvento"))("subject")))
        End Sub

        ''' <summary>Two contacts sent in one batch: each queue row gets the id that Office gave its own contact.</summary>
        <TestMethod()> Public Sub DosContactosLleganAOfficeEnUnLote()
            _datos.ExecuteSql("insert into crm_Office_Contactos (IdCrmContacto, IdUsuario) values (-1, @Id), (-11, @Id);
                insert into AspNetUsers_Integrations (Id, TokenType, Active) values (@Id, 'office-contacts', 1);
                insert into AspNetUsers_Tokens (Id, TokenType, AccessToken, RefreshToken, ExpiryDate) values (@Id, 'office-contacts', 'not-issued', 'refresh', now() - interval '1 hour')", Params())
            Dim lRet = New ProcessManager("crm_office_contactos", Me._conftoken).run(Nothing)
            Assert.IsTrue(lRet.Success, lRet.LastException?.ToString())
            Dim lFilas = _datos.DataTable("select q.ActualizadoOffice, q.IdOfficeContacto, c.Nombre from crm_Office_Contactos q join Contactos c on c.IdContacto = q.IdCrmContacto where q.IdUsuario = @Id", Params()).Rows
            Assert.AreEqual(2, lFilas.Count)
            For Each lFila As DataRow In lFilas
                Assert.AreEqual(1, CInt(lFila("ActualizadoOffice")))
                Assert.AreEqual(lFila("Nombre"), CStr(Graph.Item("contacts", lFila("IdOfficeContacto"))("givenName")))
            Next
        End Sub

        ''' <summary>A token that the service refuses: the job fails and the contact stays queued.</summary>
        <TestMethod()> Public Sub TokenRechazadoNoSincroniza()
            Dim lRow = Sync("contacts", "crm_Office_Contactos", "IdCrmContacto", DateTime.Now.AddHours(1), "crm_office_contactos", False)
            Assert.AreEqual(0, CInt(lRow("ActualizadoOffice")))
        End Sub

        Dim _datos As New DataManager("ConfConnectionString")

        ''' <summary>Takes away the user's tokens, integrations and queued contacts that a test left.</summary>
        <TestCleanup()> Public Sub Limpiar()
            _datos.ExecuteSql("delete from AspNetUsers_Tokens where Id = @Id; delete from AspNetUsers_Integrations where Id = @Id; delete from crm_Office_Contactos where IdUsuario = @Id", Params())
            _datos.Close()
        End Sub

        Private Function Params() As BaseCollection
            Return New BaseCollection From {{"@Id", Me._conftoken.UserSecurity.UserId}}
        End Function

        ''' <summary>The user's Office contacts (one synced first) are counted, read and handed to the page.</summary>
        <TestMethod()> Public Sub ContactosDeOfficeLeidos()
            Sync("contacts", "crm_Office_Contactos", "IdCrmContacto", DateTime.Now.AddHours(-1), "crm_office_contactos", True)
            _datos.ExecuteSql("insert into AspNetUsers_Integrations (Id, TokenType, Active) values (@Id, 'office-contacts', 1);
                insert into AspNetUsers_Tokens (Id, TokenType, AccessToken, RefreshToken, ExpiryDate) values (@Id, 'office-contacts', 'not-issued', 'refresh', now() - interval '1 hour')", Params())
            Dim lRet = New ProcessManager("sysOffice_GetContacts", Me._conftoken).run(Nothing)
            Assert.IsTrue(lRet.Success, lRet.LastException?.ToString())
            StringAssert.StartsWith(lRet.JSCode, "obrivia.crm.showOfficeContacts(")
            StringAssert.Contains(lRet.JSCode, "Ana Office")
        End Sub

        ''' <summary>Connecting the account activates both integrations, also one that was switched off.</summary>
        <TestMethod()> Public Sub CuentaConectada()
            _datos.ExecuteSql("delete from AspNetUsers_Integrations where Id = @Id; insert into AspNetUsers_Integrations (Id, TokenType, Active) values (@Id, 'office-calendar', 0)", Params())
            Dim lRet = New ProcessManager("crm_Office_Conectar", Me._conftoken).run(Nothing)
            Assert.IsTrue(lRet.Success, lRet.LastException?.ToString())
            Assert.AreEqual("office-calendar,office-contacts", CStr(_datos.GetValue("select string_agg(TokenType, ',' order by TokenType) from AspNetUsers_Integrations where Id = @Id and Active = 1", Params())))
        End Sub

        ''' <summary>A contact added to Office is queued once; adding it again queues the same row for the next sync.</summary>
        <TestMethod()> Public Sub ContactoEnColaParaOffice()
            _datos.ExecuteSql("delete from crm_Office_Contactos where IdUsuario = @Id; insert into AspNetUsers_Integrations (Id, TokenType, Active) values (@Id, 'office-contacts', 1)", Params())
            Dim lContacto As New OBRIVIA.Objects.EntityObject("crm_Contacto", "IdContacto = -1", Me._conftoken)
            Assert.IsTrue(New ProcessManager("crm_Office_AnadirContacto", Me._conftoken).run(lContacto).Success)
            _datos.ExecuteSql("update crm_Office_Contactos set ActualizadoOffice = 1 where IdUsuario = @Id", Params())
            Dim lRet = New ProcessManager("crm_Office_AnadirContacto", Me._conftoken).run(lContacto)
            Assert.IsTrue(lRet.Success, lRet.LastException?.ToString())
            Assert.AreEqual("-1:0", CStr(_datos.GetValue("select string_agg(IdCrmContacto || ':' || ActualizadoOffice, ',') from crm_Office_Contactos where IdUsuario = @Id", Params())))
        End Sub

        ''' <summary>Consent for a service whose token the user lacks sends the page to the stand-in's sign-in page (here for a redirect URI set in the settings).</summary>
        <TestMethod()> Public Sub ConsentimientoLlevaAlInicioDeSesion()
            OBRIVIA.Config.AppSettings("OfficeRedirectionURI") = New System.Configuration.KeyValueConfigurationElement("OfficeRedirectionURI", "http://127.0.0.1/OfficeReturn.aspx")
            Try
                Dim lRet = New ProcessManager("sysOffice_GetConsent", Me._conftoken).run(Nothing, {New KeyValuePairs("Service", "contacts")}, False)
                Assert.IsTrue(lRet.Success, lRet.LastException?.ToString())
                StringAssert.StartsWith(lRet.JSCode, "location.href = 'http://127.0.0.1:5081/obrivia/oauth2/v2.0/authorize?client_id=obrivia-crm&response_type=code&redirect_uri=http:%2f%2f127.0.0.1%2fOfficeReturn.aspx&scope=offline_access")
            Finally
                OBRIVIA.Config.AppSettings.Remove("OfficeRedirectionURI")
            End Try
        End Sub

        ''' <summary>
        ''' Turning Office on registers the application's redirect URI (registering it again only warns), switches the
        ''' setting on, the calendar for all users and the contacts for this one, and enables the contacts' sync job;
        ''' a contact is then queued without a restart (the setting, off before, is read again after MyCache.Clear).
        ''' </summary>
        <TestMethod()> Public Sub IntegracionActivada()
            _datos.ExecuteSql("insert into QUARTZ_SCHEDULER_JOBS (objidr, objgroup, objProcessName, objUser, objcronexpression, objkey) values ('crm_office_contactos', 'crm', 'crm_office_contactos', 'admin', '0 0/5 * * * ?', false); update Settings set SettingValue = 'False' where SettingName = 'OfficeIntegration'")
            OBRIVIA.Caching.MyCache.Clear()
            Dim lContacto As New OBRIVIA.Objects.EntityObject("crm_Contacto", "IdContacto = -1", Me._conftoken)
            Try
                StringAssert.StartsWith(New ProcessManager("crm_Office_AnadirContacto", Me._conftoken).run(lContacto).WarningMessage, "Solicita")
                Dim lRet = New ProcessManager("crm_Office_Configuracion", Me._conftoken).run(Nothing, {New KeyValuePairs("ActiveCalendar", True), New KeyValuePairs("ActiveContacts", True), New KeyValuePairs("CalendarAllUsers", True), New KeyValuePairs("ContactsAllUsers", False)}, False)
                Assert.IsTrue(lRet.Success, lRet.LastException?.ToString())
                Assert.AreEqual(ConfGeneral.Office_Url_Already_Exists, New ProcessManager("sysOffice_AddRedirectURIs", Me._conftoken).run(Nothing).WarningMessage)
                Assert.AreEqual("True", _datos.GetValue("select SettingValue from Settings where SettingName = 'OfficeIntegration'"))
                Assert.AreEqual(CLng(_datos.GetValue("select count(*) from AspNetUsers")), CLng(_datos.GetValue("select sum(Active) from AspNetUsers_Integrations where TokenType = 'office-calendar'")))
                Assert.AreEqual(Me._conftoken.UserSecurity.UserId, _datos.GetValue("select string_agg(Id, ',') from AspNetUsers_Integrations where TokenType = 'office-contacts' and Active = 1"))
                Assert.AreEqual(True, _datos.GetValue("select objkey from QUARTZ_SCHEDULER_JOBS where objidr = 'crm_office_contactos'"))
                Assert.IsNull(New ProcessManager("crm_Office_AnadirContacto", Me._conftoken).run(lContacto).WarningMessage)
                Assert.AreEqual(-1, CInt(_datos.GetValue("select IdCrmContacto from crm_Office_Contactos where IdUsuario = @Id", Params())))
            Finally
                _datos.ExecuteSql("delete from QUARTZ_SCHEDULER_JOBS where objidr = 'crm_office_contactos'; delete from AspNetUsers_Integrations where TokenType like 'office-%'; update Settings set SettingValue = 'True' where SettingName = 'OfficeIntegration'")
            End Try
        End Sub

        ''' <summary>
        ''' Queues CRM row -1 in the table for the user, with an active integration and a token that
        ''' expires at pExpiry, runs the job's process and returns the queue row with the token's expiry.
        ''' </summary>
        Private Function Sync(pService As String, pTable As String, pCrmColumn As String, pExpiry As DateTime, pProcess As String, pSuccess As Boolean) As DataRow
            Dim lData As New DataManager("ConfConnectionString")
            Dim lParams As New BaseCollection From {{"@Id", Me._conftoken.UserSecurity.UserId}, {"@Type", "office-" & pService}, {"@Expiry", pExpiry}}
            Dim lClean = $"delete from AspNetUsers_Tokens where Id = @Id; delete from AspNetUsers_Integrations where Id = @Id; delete from {pTable} where IdUsuario = @Id;"
            Try
                lData.ExecuteSql(lClean & $"insert into {pTable} ({pCrmColumn}, IdUsuario) values (-1, @Id);
                    insert into AspNetUsers_Integrations (Id, TokenType, Active) values (@Id, @Type, 1);
                    insert into AspNetUsers_Tokens (Id, TokenType, AccessToken, RefreshToken, ExpiryDate) values (@Id, @Type, 'not-issued', 'refresh', @Expiry)", lParams)
                Assert.IsNull(lData.LastException)
                Dim lRet = New ProcessManager(pProcess, Me._conftoken).run(Nothing)
                Assert.AreEqual(pSuccess, lRet.Success, If(lRet.LastException?.ToString(), lRet.WarningMessage))
                Return lData.DataTable($"select q.*, t.ExpiryDate from {pTable} q join AspNetUsers_Tokens t on t.Id = q.IdUsuario and t.TokenType = @Type where q.IdUsuario = @Id", lParams).Rows(0)
            Finally
                lData.ExecuteSql(lClean, lParams)
                lData.Close()
            End Try
        End Function
    End Class
End Namespace
