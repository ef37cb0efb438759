Imports System.IO
Imports System.Net
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities.General
Imports Microsoft.VisualStudio.TestTools.UnitTesting

Namespace BrireZaUnitTest
    ''' <summary>
    ''' The CSV import of accounts: a file in the documents folder loaded into staging lines, their
    ''' checks and import, and the CSV templates served by the web application.
    ''' </summary>
    <TestClass()> Public Class ImportacionCuentas
        Inherits Global.BrireZaUnitTest.Testing.UnitTest

        ''' <summary>
        ''' MSTest builds a new instance of the class for each test method, so every test gets its
        ''' own random description. The loads, Lineas() and the cleanup all find that test's import
        ''' header and lines through it.
        ''' </summary>
        Dim Descripcion As String = "Importación de prueba " & Guid.NewGuid().ToString("N")

        <TestCleanup()> Public Sub LimpiarEscenario()
            ' The import header is removed by its description. The second statement removes every
            ' Clientes_Datos row whose id starts with "IMP-", which covers each id written in the
            ' CSVs below, such as IMP-3 once it is imported.
            Call New DataManager("DataConnectionString").ExecuteSql("delete from Crm_importaciones where Descrip = @Descrip", New BaseCollection From {{"@Descrip", Descripcion}})
            Call New DataManager("DataConnectionString").ExecuteSql("delete from Clientes_Datos where IdCliente like 'IMP-%'")
        End Sub

        ''' <summary>Writes the lines to a file in the documents folder and runs the load on it.</summary>
        Private Function Cargar(ParamArray aLineas() As String) As ProcessManager.ProcessHelper
            ' The load receives only this bare file name, as the Archivo parameter, and resolves
            ' it against the documents folder. A fresh GUID per call keeps two loads in one test
            ' from sharing a file.
            Dim lArchivo = Guid.NewGuid().ToString("N") & ".csv"
            ' MapDocumentPath("") is the documents folder itself. CreateDirectory does nothing if
            ' the folder is already there.
            Directory.CreateDirectory(Me._conftoken.MapDocumentPath(""))
            ' Each argument becomes one line of the file. The first is the header, with ';'
            ' between the column names.
            File.WriteAllLines(Me._conftoken.MapDocumentPath(lArchivo), aLineas)
            Dim lParams() As KeyValuePairs = {New KeyValuePairs("Descripcion", Descripcion), New KeyValuePairs("Archivo", lArchivo)}
            ' The load runs with no entity, only the description and file name as parameters.
            Dim lRet = New ProcessManager("crm_Importacion_Cuenta_CargarCsv", Me._conftoken).run(Nothing, lParams, False)
            ' Cargar checks this on every call, failed loads included, so the load must delete the
            ' file it read even when it stops on a bad column.
            Assert.IsFalse(File.Exists(Me._conftoken.MapDocumentPath(lArchivo)))
            Return lRet
        End Function

        ''' <summary>
        ''' The lines of every import with this test's description, ordered by IdLinea. After two
        ''' loads in one test, index 0 is the first load's line and index 1 the second's.
        ''' </summary>
        Private Function Lineas() As EntityCollection
            Return New EntityCollection("crm_Importacion_Cuenta_Lineas", $"IdImportacion in (select IdImportacion from Crm_importaciones where Descrip = '{Descripcion}') order by IdLinea", Me._conftoken)
        End Function

        <TestMethod()> Public Sub CsvDeCuentasSeCargaEnLineas()
            ' The header row is not stored as a line, so three file rows give two lines. IMP-1 has
            ' an empty RazonSocial and type 3; IMP-2 has type 2.
            Dim lRet = Cargar("IdCliente;Nombre;RazonSocial;TipoCliente", "IMP-1;Uno;;3", "IMP-2;Dos;Dos SL;2")
            ' On failure the exception text becomes the assertion message.
            Assert.IsTrue(lRet.Success, lRet.LastException?.ToString())
            Dim lLineas = Lineas()
            Assert.AreEqual(2, lLineas.Count)
            ' A blank RazonSocial takes Nombre; a type out of range becomes -1.
            Assert.AreEqual("Uno", lLineas(0)("RazonSocial"))
            ' Column values come back as text, so the types are compared as strings.
            Assert.AreEqual("-1", lLineas(0)("TipoCliente"))
            Assert.AreEqual("2", lLineas(1)("TipoCliente"))
            ' The load checks the lines: both pass and are ready to import.
            Assert.AreEqual(1, CInt(lLineas(0)("Estado")))
            Assert.AreEqual(1, CInt(lLineas(1)("Estado")))
        End Sub

        <TestMethod()> Public Sub SeImportanLasCuentasYSeMarcanLasQueYaExisten()
            Assert.IsTrue(Cargar("IdCliente;Nombre;NIF", "IMP-3;Tres;B333").Success)
            ' The import runs over the whole collection of this import's lines.
            Dim lRet = New ProcessManager("crm_Importacion_Cuenta_Importar", Me._conftoken).run(Lineas())
            Assert.IsTrue(lRet.Success, lRet.LastException?.ToString())
            ' No warning means no line failed to import.
            Assert.IsNull(lRet.WarningMessage)
            Dim lCliente As New EntityObject("crm_Cliente", "IdCliente = 'IMP-3'", Me._conftoken)
            Assert.AreEqual("Tres", lCliente("Cliente"))
            ' After the import, the line's state moves from 1 to 2.
            Assert.AreEqual(2, CInt(Lineas()(0)("Estado")))
            ' A later line with the same NIF matches the imported account (4) and is not imported.
            Assert.IsTrue(Cargar("IdCliente;Nombre;NIF", "IMP-4;Cuatro;B333").Success)
            ' With both loads sharing one description, this is the line of the second load, IMP-4.
            Dim lLinea = Lineas()(1)
            Assert.AreEqual(4, CInt(lLinea("Estado")))
            ' MatchCuentas holds the matched account ids in quotes, 'IMP-3' here.
            Assert.AreEqual("'IMP-3'", lLinea("MatchCuentas"))
            ' The import runs again over both lines. The line in state 4 is refused, which gives
            ' the warning below.
            lRet = New ProcessManager("crm_Importacion_Cuenta_Importar", Me._conftoken).run(Lineas())
            Assert.AreEqual("Se encontraron errores en la importación", lRet.WarningMessage)
            ' IsNew means no account row was found for IMP-4.
            Assert.IsTrue(New EntityObject("crm_Cliente", "IdCliente = 'IMP-4'", Me._conftoken).IsNew)
        End Sub

        <TestMethod()> Public Sub SeBorraLaImportacion()
            Assert.IsTrue(Cargar("Nombre", "Cinco").Success)
            ' The import header is looked up by the test's description.
            Dim lImportacion As New EntityObject("crm_Importacion_Cuenta", $"Descrip = '{Descripcion}'", Me._conftoken)
            Assert.IsTrue(New ProcessManager("crm_Importacion_Cuenta_Borrar", Me._conftoken).run(lImportacion).Success)
            ' After the delete, the same lookup finds nothing.
            Assert.IsTrue(New EntityObject("crm_Importacion_Cuenta", $"Descrip = '{Descripcion}'", Me._conftoken).IsNew)
        End Sub

        <TestMethod()> Public Sub SeBorranLasLineasSeleccionadas()
            Assert.IsTrue(Cargar("Nombre", "Seis", "Siete").Success)
            ' Only the first of the two lines is selected, by its IdLinea, so the delete gets a
            ' one-line collection.
            Dim lSeleccion As New EntityCollection("crm_Importacion_Cuenta_Lineas", $"IdLinea = {Lineas()(0)("IdLinea")}", Me._conftoken)
            Assert.IsTrue(New ProcessManager("crm_Importacion_Cuenta_BorrarLineas", Me._conftoken).run(lSeleccion).Success)
            ' Single() throws unless exactly one line is left.
            Assert.AreEqual("Siete", Lineas().Single()("Nombre"))
        End Sub

        <TestMethod()> Public Sub CambiaElTipoDeCliente()
            Assert.IsTrue(Cargar("Nombre", "Ocho").Success)
            Dim lParams() As KeyValuePairs = {New KeyValuePairs("IdTipo", "2")}
            Assert.IsTrue(New ProcessManager("crm_Importacion_Cuenta_CambiarTipoCliente", Me._conftoken).run(Lineas(), lParams, False).Success)
            ' The new type is read back as the string "2" on the only line.
            Assert.AreEqual("2", Lineas()(0)("TipoCliente"))
        End Sub

        <TestMethod()> Public Sub SeVenLasCuentasImportadas()
            Assert.IsTrue(Cargar("Nombre", "Nueve").Success)
            Dim lRet = New ProcessManager("crm_Importacion_Cuenta_VerCuentas", Me._conftoken).run(Lineas())
            ' The process does not list the accounts itself. Its JSCode carries a where clause
            ' with the ids of the lines it got: here a single id, e.g. "where IdLinea in (57)".
            StringAssert.Contains(lRet.JSCode, $"where IdLinea in ({Lineas()(0)("IdLinea")})")
        End Sub

        <TestMethod()> Public Sub UnaColumnaDesconocidaDetieneLaCarga()
            ' "Apodo" is not a column the load knows, so the load stops at the header.
            Dim lRet = Cargar("Nombre;Apodo", "Cuatro;Cuatri")
            Assert.IsFalse(lRet.Success)
            Assert.AreEqual("Nombre de columna Apodo no válido. Revise el archivo", lRet.LastException.Message)
            Assert.AreEqual(0, Lineas().Count)
            ' The saved header goes too.
            Assert.IsTrue(New EntityObject("crm_Importacion_Cuenta", $"Descrip = '{Descripcion}'", Me._conftoken).IsNew)
        End Sub

        ''' <summary>A line without a customer id (CLIAUTONUM is OFF) and two lines of one import that share a NIF are not ready.</summary>
        <TestMethod()> Public Sub LasLineasSinIdentificadorORepetidasNoQuedanListas()
            ' The first line has no IdCliente and gets state 6. The other two share NIF B11 within
            ' one import, so each gets state 3.
            Assert.IsTrue(Cargar("IdCliente;Nombre;NIF", ";Diez;B10", "IMP-11;Once;B11", "IMP-12;Doce;B11").Success)
            ' The states are joined in IdLinea order, giving the text "6,3,3".
            Assert.AreEqual("6,3,3", String.Join(",", Lineas().Cast(Of EntityObject)().Select(Function(x) CInt(x("Estado")))))
        End Sub

        ''' <summary>Through the web application (the IIS stand-in): each template's link serves its header row.</summary>
        <TestMethod()> Public Sub SeDescarganLasPlantillas()
            ' The repository root is taken as two levels above the folder the test binaries run
            ' from.
            Dim lRoot = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../.."))
            ' Binding to port 0 lets the system pick a free port. The port is read and the
            ' listener stopped so the web host can bind it.
            Dim lFree As New Sockets.TcpListener(IPAddress.Loopback, 0)
            lFree.Start()
            Dim lPort = CType(lFree.LocalEndpoint, IPEndPoint).Port
            lFree.Stop()
            ' The host runs under mono with the Web folder and the port as arguments. Its standard
            ' output is redirected so the test can wait for it to be ready.
            Dim lHost = Process.Start(New ProcessStartInfo("mono", $"""{lRoot}/bin/WebHost/OBRIVIA.WebHost.exe"" ""{lRoot}/Web"" {lPort}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Try
                Dim lLine As String
                Do
                    lLine = lHost.StandardOutput.ReadLine()
                Loop Until lLine Is Nothing OrElse lLine.StartsWith("Listening on")
                Dim lBase = lLine.Substring("Listening on ".Length).TrimEnd("/"c)
                ' One cookie container is shared by every request, so the session from the login
                ' goes with the later calls.
                Dim lCookies As New CookieContainer()
                ' The helper sends a GET when aJson is Nothing, otherwise a POST with the JSON
                ' body, and returns the response body as text.
                Dim lHttp = Function(aPath As String, aJson As String) As String
                                Dim lRequest = CType(WebRequest.Create(lBase & aPath), HttpWebRequest)
                                lRequest.CookieContainer = lCookies
                                If aJson IsNot Nothing Then
                                    lRequest.Method = "POST"
                                    lRequest.ContentType = "application/json"
                                    Using lWriter As New StreamWriter(lRequest.GetRequestStream()) : lWriter.Write(aJson) : End Using
                                End If
                                Using lReader As New StreamReader(lRequest.GetResponse().GetResponseStream()) : Return lReader.ReadToEnd() : End Using
                            End Function
                lHttp("/api/login", "{""UserName"": ""admin""}")
                ' Each entry is "process suffix|download path|start of the expected header row",
                ' split on '|'.
                For Each lTemplate In {"Cuentas|/download/cuentas.csv|IdCliente;Nombre;RazonSocial", "Contactos|/download/contactos.csv|IdCliente;Nombre;Cargo"}
                    Dim lParts = lTemplate.Split("|"c)
                    ' The process name is the suffix added to crm_Importacion_DescargarCsv, e.g.
                    ' crm_Importacion_DescargarCsvCuentas.
                    Dim lRet = Newtonsoft.Json.Linq.JObject.Parse(lHttp("/api/Process/ExecProcessChain", $"{{""processName"": ""crm_Importacion_DescargarCsv{lParts(0)}"", ""objectName"": """", ""objectWhere"": """", ""processParams"": []}}"))
                    Assert.AreEqual($"window.open('{lParts(1)}')", CStr(lRet("JSCode")))
                    StringAssert.StartsWith(lHttp(lParts(1), Nothing), lParts(2))
                Next
            Finally
                ' The Finally makes sure the host process is killed whether the checks pass or
                ' fail.
                lHost.Kill()
            End Try
        End Sub
    End Class
End Namespace
