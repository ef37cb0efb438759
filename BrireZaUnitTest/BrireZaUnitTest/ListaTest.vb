Imports MailChimp.Net
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.Stubs.MailChimp
Imports OBRIVIA.Stubs.Routing
Imports OBRIVIA.Utilities.General
Imports Microsoft.VisualStudio.TestTools.UnitTesting

Namespace BrireZaUnitTest
    ''' <summary>
    ''' The contact lists and their MailChimp account (the MailChimp.Net stand-in, stubs/MailChimp, routed to the
    ''' MailChimp stand-in at the address of its StandIn setting), on the contacts and lists -11 and -12 of
    ''' tests/test_data.sql; each test that connects an account makes its own.
    ''' </summary>
    <TestClass()> Public Class Lista
        Inherits Global.BrireZaUnitTest.Testing.UnitTest

        Shared MailChimpApi As MailChimpStandIn

        <ClassInitialize()> Public Shared Sub ArrancarMailChimp(context As TestContext)
            MailChimpApi = New MailChimpStandIn(OBRIVIA.Config.AppSettings("StandIn:https://us1.api.mailchimp.com").Value & "/")
            StandInRoute.Register()
        End Sub

        <ClassCleanup()> Public Shared Sub PararMailChimp()
            MailChimpApi.Dispose()
        End Sub

        ''' <summary>
        ''' A new DataManager per test instance, closed by the cleanup after each test.
        ''' </summary>
        Dim _datos As New DataManager("DataConnectionString")

        <TestCleanup()> Public Sub LimpiarListas()
            ' Each test starts from the same state: no opt-outs for contacts -11 and -12, no
            ' memberships in lists -11 and -12, list -12 not linked, and every MailChimp setting
            ' value, the saved API key included, set to null.
            _datos.ExecuteSql("delete from crm_Listas_Bajas where IdContacto in (-11, -12); delete from crm_Listas_Contactos where IdLista in (-11, -12); update crm_Listas set MailChimpListId = null where IdLista = -12; update MailChimp_Settings set Value = null")
            _datos.Close()
        End Sub

        Private Function Ejecutar(aProceso As String, aEntidad As EntityObject, ParamArray aParametros() As KeyValuePairs) As ProcessManager.ProcessHelper
            ' Every call passes False as the run's third argument, as the other process calls here
            ' do.
            Return New ProcessManager(aProceso, Me._conftoken).run(aEntidad, aParametros, False)
        End Function

        Private Function Anadir(aIdContacto As Integer, aIdLista As Integer) As ProcessManager.ProcessHelper
            ' The contact is loaded by its id, and the target list goes as the IdLista parameter.
            Return Ejecutar("crm_Lista_AnadirContacto", New EntityObject("crm_Contacto", "IdContacto=" & aIdContacto, Me._conftoken), New KeyValuePairs("IdLista", aIdLista))
        End Function

        Private Function GuardarClave(aClave As String) As ProcessManager.ProcessHelper
            ' The key is saved through the process on the 'apikey' setting row, not by a direct
            ' update. The process can refuse a key, as ClaveIncorrectaRechazada shows.
            Return Ejecutar("sysMailChimp_Settings", New EntityObject("sysMailChimp_Setting", "SettingName='apikey'", Me._conftoken), New KeyValuePairs("Apikey", aClave))
        End Function

        ''' <summary>Connects a new account that has one list, and links list -12 to it.</summary>
        Private Function ConectarMailChimp(ByRef aListId As String) As MailChimpManager
            ' A random key ending in "-us1". MailChimp keys end in a dash and their data center,
            ' which points the client at the us1 address, the same address the StandIn setting is
            ' keyed on.
            Dim lClave = Guid.NewGuid().ToString("N") & "-us1"
            Dim lCuenta As New MailChimpManager(lClave)
            aListId = lCuenta.Lists.AddOrUpdateAsync(New Global.MailChimp.Net.Models.List With {.Name = "Boletín"}).Result.Id
            Dim lRet = GuardarClave(lClave)
            Assert.IsTrue(lRet.Success, lRet.LastException?.ToString())
            ' List -12 is linked by a direct update. The cleanup sets the link back to null.
            Assert.IsTrue(_datos.ExecuteSql("update crm_Listas set MailChimpListId = @Id where IdLista = -12", New BaseCollection From {{"@Id", aListId}}))
            Return lCuenta
        End Function

        <TestMethod()> Public Sub ContactoAnadidoALista()
            ' List -11 is never linked to MailChimp, so this covers the plain add.
            Dim lRet = Anadir(-11, -11)
            Assert.IsTrue(lRet.Success, If(lRet.LastException?.Message, lRet.WarningMessage))
            Assert.AreEqual(1, CInt(_datos.GetValue("select count(*) from crm_Listas_Contactos where IdLista = -11 and IdContacto = -11")))
            ' List -99 does not exist, so the add fails with an exception rather than a warning.
            Assert.AreEqual("La lista seleccionada ya no existe", Anadir(-11, -99).LastException.Message)
        End Sub

        <TestMethod()> Public Sub ContactosAnadidosALista()
            ' Both contacts of the collection are added to list -11 in one run.
            Dim lRet = New ProcessManager("crm_Lista_AnadirContactos", Me._conftoken).run(New EntityCollection("crm_Contactos", "IdContacto in (-11, -12)", Me._conftoken), {New KeyValuePairs("IdLista", -11)}, False)
            Assert.IsTrue(lRet.Success, lRet.WarningMessage)
            Assert.AreEqual(2, CInt(_datos.GetValue("select count(*) from crm_Listas_Contactos where IdLista = -11")))
        End Sub

        <TestMethod()> Public Sub ContactosQuitadosDeLista()
            Dim lContactos As New EntityCollection("crm_Contactos", "IdContacto in (-11, -12)", Me._conftoken)
            Assert.IsTrue(New ProcessManager("crm_Lista_AnadirContactos", Me._conftoken).run(lContactos, {New KeyValuePairs("IdLista", -11)}, False).Success)
            ' Contact -11 is also put in list -12, which is not linked at this point.
            Assert.IsTrue(Anadir(-11, -12).Success)
            ' With Todas set to False, only the list named by IdLista is affected.
            Dim lRet = New ProcessManager("crm_Lista_QuitarContactos", Me._conftoken).run(lContactos, {New KeyValuePairs("IdLista", -11), New KeyValuePairs("Todas", False)}, False)
            Assert.IsTrue(lRet.Success, lRet.WarningMessage)
            ' Only list -11 loses them.
            Assert.AreEqual("-12:-11", CStr(_datos.GetValue("select string_agg(IdLista || ':' || IdContacto, ',') from crm_Listas_Contactos where IdLista in (-11, -12)")))
        End Sub

        <TestMethod()> Public Sub ContactosDadosDeBajaYReadmitidos()
            Dim lContactos As New EntityCollection("crm_Contactos", "IdContacto in (-11, -12)", Me._conftoken)
            ' Both contacts are put on the opt-out table with a null IdMotivo.
            Assert.IsTrue(New ProcessManager("crm_Lista_AnadirABajas", Me._conftoken).run(lContactos, {New KeyValuePairs("IdMotivo", Nothing)}, False).Success)
            Assert.AreEqual(2, CInt(_datos.GetValue("select count(*) from crm_Listas_Bajas where IdContacto in (-11, -12)")))
            ' Only contact -11 is taken off the opt-out table.
            Dim lRet = Ejecutar("crm_Lista_QuitarObjDeBajas", New EntityObject("crm_Contacto", "IdContacto=-11", Me._conftoken))
            Assert.IsTrue(lRet.Success, lRet.WarningMessage)
            Assert.AreEqual("-12", CStr(_datos.GetValue("select string_agg(IdContacto::text, ',') from crm_Listas_Bajas where IdContacto in (-11, -12)")))
        End Sub

        ''' <summary>Linking a list to a MailChimp list sends all of the list's contacts to it.</summary>
        <TestMethod()> Public Sub ListaVinculadaAMailChimp()
            Dim lListId As String = Nothing
            Dim lCuenta = ConectarMailChimp(lListId)
            ' The link set by ConectarMailChimp is cleared so that the process itself does the
            ' linking. Two memberships of list -12 are added directly, with IdDoc -901 and -902;
            ' the cleanup removes them.
            Assert.IsTrue(_datos.ExecuteSql("update crm_Listas set MailChimpListId = null where IdLista = -12; insert into crm_Listas_Contactos (IdDoc, IdLista, IdContacto) values (-901, -12, -11), (-902, -12, -12)"))
            Dim lRet = Ejecutar("crm_Lista_VincularMailChimp", New EntityObject("crm_Lista", "IdLista=-12", Me._conftoken), New KeyValuePairs("MailChimpListId", lListId))
            Assert.IsTrue(lRet.Success, If(lRet.LastException?.ToString(), lRet.WarningMessage))
            ' The emails checked here are those of contacts -11 and -12.
            Assert.IsTrue(lCuenta.Members.ExistsAsync(lListId, "ana.lista@example.com").Result)
            Assert.IsTrue(lCuenta.Members.ExistsAsync(lListId, "blas.lista@example.com").Result)
        End Sub

        <TestMethod()> Public Sub ContactoLlegaAMailChimp()
            Dim lListId As String = Nothing
            Dim lCuenta = ConectarMailChimp(lListId)
            ' List -12 is linked, so adding the contact to it also sends the contact to the
            ' MailChimp list.
            Dim lRet = Anadir(-11, -12)
            Assert.IsTrue(lRet.Success, If(lRet.LastException?.Message, lRet.WarningMessage))
            Assert.IsTrue(lCuenta.Members.ExistsAsync(lListId, "ana.lista@example.com").Result)
        End Sub

        <TestMethod()> Public Sub ContactoQuitadoDeMailChimp()
            Dim lListId As String = Nothing
            Dim lCuenta = ConectarMailChimp(lListId)
            Assert.IsTrue(Anadir(-11, -12).Success)
            ' The membership row of contact -11 in list -12 is the entity the process runs on.
            Dim lRet = Ejecutar("crm_Lista_QuitarContacto", New EntityObject("crm_Lista_Contacto", "IdLista=-12 and IdContacto=-11", Me._conftoken))
            Assert.IsTrue(lRet.Success, lRet.WarningMessage)
            Assert.IsNull(lRet.LastException, "the contact's potential-contact row is made again")
            Assert.IsFalse(lCuenta.Members.ExistsAsync(lListId, "ana.lista@example.com").Result)
            Assert.AreEqual(0, CInt(_datos.GetValue("select count(*) from crm_Listas_Contactos where IdLista = -12")))
        End Sub

        ''' <summary>The campaign goes to the list's contacts only, not to every member of the MailChimp list.</summary>
        <TestMethod()> Public Sub CampanaEnviadaALista()
            Dim lListId As String = Nothing
            Dim lCuenta = ConectarMailChimp(lListId)
            Assert.IsTrue(Anadir(-11, -12).Success)
            ' blas is subscribed straight on the MailChimp list but is not a contact of list -12.
            ' That gives the MailChimp list two members against one contact in the CRM list.
            lCuenta.Members.AddOrUpdateAsync(lListId, New Global.MailChimp.Net.Models.Member With {.EmailAddress = "blas.lista@example.com", .Status = "subscribed"}).Wait()
            Dim lRet = EnviarCampana(lListId, "Novedades")
            Assert.IsTrue(lRet.Success, If(lRet.LastException?.Message, lRet.WarningMessage))
            ' Single() holds because each test connects a fresh account, so this account has only
            ' this campaign.
            Dim lCampana = lCuenta.Campaigns.GetAllAsync().Result.Single()
            Assert.AreEqual("sent", lCampana.Status)
            ' Exactly one email sent shows the campaign reached only ana, the one contact of list
            ' -12.
            Assert.AreEqual(1, lCampana.EmailsSent)
        End Sub

        ''' <summary>A campaign that MailChimp refuses: the warning names the field and the service's message.</summary>
        <TestMethod()> Public Sub CampanaSinAsuntoRechazada()
            Dim lListId As String = Nothing
            ConectarMailChimp(lListId)
            Dim lRet = EnviarCampana(lListId, "")
            Assert.IsFalse(lRet.Success)
            ' The warning follows the pattern "Field: … -- Message: …" for the field the service
            ' refused.
            Assert.AreEqual("Field: settings.subject_line -- Message: This value should not be blank.. ", lRet.WarningMessage)
        End Sub

        <TestMethod()> Public Sub ClaveIncorrectaRechazada()
            Dim lRet = GuardarClave("claveincorrecta")
            Assert.IsFalse(lRet.Success)
            Assert.AreEqual("La integración ha fallado", lRet.LastException.Message)
        End Sub

        Private Function EnviarCampana(aListId As String, aAsunto As String) As ProcessManager.ProcessHelper
            ' Only the subject and the MailChimp list id vary between calls. The campaign always
            ' runs on list -12, with a fixed title, type, sender, reply address and HTML body.
            Return Ejecutar("crm_Lista_EnviarCampana", New EntityObject("crm_Lista", "IdLista=-12", Me._conftoken),
                New KeyValuePairs("Subject", aAsunto), New KeyValuePairs("Title", "Novedades"), New KeyValuePairs("Type", "regular"), New KeyValuePairs("ListId", aListId),
                New KeyValuePairs("FromName", "CRM"), New KeyValuePairs("ReplyTo", "crm@example.com"), New KeyValuePairs("Html", "<p>Novedades</p>"))
        End Function
    End Class
End Namespace
