Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities.General
Imports Microsoft.VisualStudio.TestTools.UnitTesting

Namespace BrireZaUnitTest
    ''' <summary>
    ''' An account's notes, and MailChimp's contacts (rows of MailChimp_Contacts) turned into CRM contacts or accounts.
    ''' </summary>
    <TestClass()> Public Class Compania
        Inherits Global.BrireZaUnitTest.Testing.UnitTest

        ''' <summary>
        ''' A DataManager on DataConnectionString for setup and checks; it is closed in cleanup
        ''' after each test.
        ''' </summary>
        Dim _datos As New DataManager("DataConnectionString")

        <TestCleanup()> Public Sub LimpiarCompanias()
            ' This clears the notes of account CBR and removes, by the test e-mail, the contact,
            ' the account and the MailChimp row that either conversion test may have made.
            _datos.ExecuteSql("update Clientes_Datos set Notas = null where IdCliente = 'CBR'; delete from Contactos where E_Mail = 'eva.chimp@example.com'; delete from Clientes_Datos where E_Mail = 'eva.chimp@example.com'; delete from MailChimp_Contacts where EmailAddress = 'eva.chimp@example.com'")
            _datos.Close()
        End Sub

        <TestMethod()> Public Sub NotasGuardadas()
            ' The process takes the notes text as its aNotas parameter and stores it on the
            ' account CBR.
            Dim lRet = New ProcessManager("crm_Compania_Notas", Me._conftoken).run(New EntityObject("crm_Cliente", "IdCliente='CBR'", Me._conftoken), {New KeyValuePairs("aNotas", "Llamar en marzo")}, False)
            Assert.IsTrue(lRet.Success, lRet.WarningMessage)
            Assert.AreEqual("Llamar en marzo", CStr(_datos.GetValue("select Notas from Clientes_Datos where IdCliente = 'CBR'")))
        End Sub

        <TestMethod()> Public Sub ContactoDeMailChimpConvertidoEnContacto()
            ' Name and city come from the MailChimp row, and EnvioInformacion comes out 0 on the
            ' new contact.
            Assert.AreEqual("Eva Chimp:Lugo:0", Convertir("crm_MailChimp_ConvertirEnContactos", "select Nombre || ':' || Ciudad || ':' || EnvioInformacion from Contactos"))
        End Sub

        <TestMethod()> Public Sub ContactoDeMailChimpConvertidoEnCuenta()
            ' The new account's key is the e-mail followed by "-1", and its name joins the first
            ' and last names.
            Assert.AreEqual("eva.chimp@example.com-1:Eva Chimp:Lugo", Convertir("crm_MailChimp_ConvertirEnCuentas", "select IdCliente || ':' || Cliente || ':' || Ciudad from Clientes_Datos"))
        End Sub

        ''' <summary>Runs the conversion on a new MailChimp contact and answers the row it made.</summary>
        Private Function Convertir(aProceso As String, aSql As String) As String
            ' A subscribed MailChimp contact is made on each call. Cleanup removes it, so each
            ' test starts without it.
            Assert.IsTrue(_datos.ExecuteSql("insert into MailChimp_Contacts (EmailAddress, Fname, LName, City, Status) values ('eva.chimp@example.com', 'Eva', 'Chimp', 'Lugo', 'subscribed')"))
            ' The conversion runs on a collection of that one MailChimp row, selected by e-mail.
            Dim lRet = New ProcessManager(aProceso, Me._conftoken).run(New EntityCollection("sysMailChimp_Contacts", "EmailAddress = 'eva.chimp@example.com'", Me._conftoken))
            Assert.IsTrue(lRet.Success, lRet.LastException?.ToString())
            ' The filter by e-mail is appended to aSql, so callers pass a query with no where
            ' clause of its own.
            Return CStr(_datos.GetValue(aSql & " where E_Mail = 'eva.chimp@example.com'"))
        End Function
    End Class
End Namespace
