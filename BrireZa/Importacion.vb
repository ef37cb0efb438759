' Loads a semicolon-delimited account file into staging lines, checks them, and turns the valid
' ones into client records. LoadCsvCuentas reads the file, saves one import header with a new
' IdImportacion and one line per data row, then runs Cuentas_ComprobarDatos on those lines. The
' remaining shared functions act on a selected set of lines. They delete lines, change their
' client type, list the clients created from them, or import them, and Cuentas_ImportarCuentas
' runs the same checks again first. A line's progress is held in its Estado column: 0 pending, 1
' ready, 2 imported, and 3 to 6 flagged with LastError. Each function reports back through the
' ProcessHelper it is given, setting Success, a message or exception, and sometimes JSCode for the
' page to run.
Imports OBRIVIA.UI
Imports OBRIVIA.Configuration
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Exceptions
Imports System
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web.UI
Imports System.IO

Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing.ProcessManager


''' <summary>
''' Holds only shared functions, so no state is kept between calls; everything they need arrives
''' through their parameters or is read from the database.
''' </summary>
Public Class Importacion

#Region "Importar cuentas"

    ''' <summary>
    ''' Checks delete permission first, then removes the record through DeleteProcess on the
    ''' entity's own table. A failed delete is reported through the entity's LastException rather
    ''' than thrown, and the result is copied to Ret.
    ''' </summary>
    Public Shared Function DeleteImportacionCuenta(Entity As EntityObject, ByVal Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim tr As OBRIVIA.Localization.Translator = New OBRIVIA.Localization.Translator()
        Try
            If (Not Entity.CanDelete) Then
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException(tr.Translate("No tiene suficientes permisos para eliminar la importación", 8), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Exception)
                Return False
            End If

            If (Entity.DeleteProcess(Entity.TableName, Settings.ObjectSettings.eUpdateType.Standard, "")) Then
                ' On success, clears the page's selection in the line grid so no deleted rows stay
                ' selected.
                Ret.JSCode = "obrivia.selection.clear('crm_Importacion_Cuenta_Linea')"
                Ret.Success = True
                Return True
            Else
                Ret.Success = False
                Ret.LastException = Entity.LastException
                Return False
            End If
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Archivo is mapped to a physical path, and that file is deleted in the Finally block on every
    ''' exit path. The Entity parameter is not read.
    ''' </summary>
    Public Shared Function LoadCsvCuentas(ByVal Descripcion As String, ByVal Archivo As Object, ByVal Entity As EntityCollection, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim dtCsv As DataTable = New DataTable()
        ' Runs before the Try, so a failure while mapping the path goes to the caller instead of
        ' being turned into a Ret error.
        Dim pahAux As String = Ret.ConfToken.MapDocumentPath(Archivo)
        Dim Head As Boolean = True
        Dim eImportCuenta As EntityObject = New EntityObject("crm_Importacion_Cuenta", Ret.ConfToken)
        Dim eCuentaLin As EntityObject
        Dim ecSeg As EntityCollection = Nothing
        Dim im As OBRIVIA.Security.Impersonate = New OBRIVIA.Security.Impersonate()
        Dim tr As OBRIVIA.Localization.Translator = New OBRIVIA.Localization.Translator()

        Try
            ' Returning here still runs the Finally block, so the uploaded file is removed and
            ' undoImpersonation is called even though impersonation was never started.
            If (Not eImportCuenta.CanUpdate) Then
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException(tr.Translate("Usted no tiene suficientes permisos para realizar una importacion de Cuentas", 8), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Exception)
                Return False
            End If

            ' Impersonation covers reading the file, the database writes and the file deletion,
            ' and it is undone in the Finally block.
            im.startImpersonation()

            ' ISO-8859-1 is used so that accented Latin characters in the file are read correctly.
            ' TextFieldParser splits each record on semicolons and handles quoted fields.
            Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(pahAux, System.Text.Encoding.GetEncoding("ISO-8859-1"))
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.SetDelimiters(";")
                While Not MyReader.EndOfData
                    Try
                        Dim currentRow As String() = MyReader.ReadFields()
                        ' The first record is the header. Each trimmed name becomes a String
                        ' column, and the names must match field names of the line entity because
                        ' values are later copied by column name. A repeated header name makes
                        ' Columns.Add throw, which the outer Catch reports as a read error.
                        If (Head) Then
                            Head = False
                            For Each colName As String In currentRow
                                dtCsv.Columns.Add(New DataColumn(colName.ToString.Trim(), Type.GetType("System.String")))
                            Next
                        Else
                            ' A data row with more fields than there are header columns throws
                            ' ArgumentException, which goes to the outer Catch. A shorter row
                            ' leaves its trailing columns null.
                            dtCsv.Rows.Add(currentRow.ToArray())
                        End If
                    Catch ex As FileIO.MalformedLineException
                        ' A malformed record ends the whole load with False. Nothing has been
                        ' saved yet, because the header record is only written after the whole
                        ' file has been read.
                        Ret.LastException = New OBRIVIA.Exceptions.LocalizedException(tr.Translate("Línea ", 8) & ex.Message & tr.Translate(" no es válida y se omitirá", 8), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Exception)
                        Return False
                    End Try
                End While
            End Using


            eImportCuenta("Descrip") = Descripcion
            eImportCuenta("Tipo") = "Cuentas"
            eImportCuenta("Fecha") = DateTime.Now
            eImportCuenta("CreadoPorId") = Ret.ConfToken.UserSecurity.Reference
            eImportCuenta("FilePath") = pahAux
            ' The next import id is max(IdImportacion)+1, or 1 when the table is empty. For
            ' example, an existing maximum of 41 gives 42. All lines of this file share the id,
            ' which links them to the header.
            eImportCuenta("IdImportacion") = eImportCuenta.DataManager.GetValue("Select isnull(max (IdImportacion),0) +1 FROM Crm_importaciones")

            If (eImportCuenta.Update()) Then

                ' Each CSV row becomes one line record. TipoCliente is preset to -1 so it has a
                ' value even when the file has no TipoCliente column.
                For Each row As DataRow In dtCsv.Rows
                    eCuentaLin = New EntityObject("crm_Importacion_Cuenta_Linea", Ret.ConfToken)
                    eCuentaLin("TipoCliente") = -1
                    For Each Col As DataColumn In dtCsv.Columns
                        Try
                            ' A header name that is not a field of the line entity raises an error
                            ' naming that column. The outer Catch then deletes the header record.
                            eCuentaLin(Col.ColumnName) = row(Col.ColumnName).ToString.Trim()
                        Catch ex As Exception
                            Throw New OBRIVIA.Exceptions.LocalizedException(tr.Translate($"Nombre de columna {Col.ColumnName} no válido. Revise el archivo", 8), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Exception)
                        End Try
                    Next
                    eCuentaLin("Estado") = "0"
                    eCuentaLin("IdImportacion") = eImportCuenta("IdImportacion")
                    eCuentaLin("IdLinea") = 0

                    ' Normalises the client type to the range -1..2. A blank, non-numeric or
                    ' out-of-range value becomes -1; for example, "5" becomes -1 and "2" stays.
                    ' OrElse stops the test before the numeric comparisons whenever the value is
                    ' blank or not numeric.
                    If Util.IsBlank(eCuentaLin("TipoCliente")) OrElse Not IsNumeric(eCuentaLin("TipoCliente")) OrElse Not (eCuentaLin("TipoCliente") >= -1 And eCuentaLin("TipoCliente") <= 2) Then
                        eCuentaLin("TipoCliente") = -1
                    End If

                    ' RazonSocial falls back to Nombre. This matters because the duplicate checks
                    ' in Cuentas_ComprobarDatos compare RazonSocial.
                    If Util.IsBlank(eCuentaLin("RazonSocial")) Then eCuentaLin("RazonSocial") = eCuentaLin("Nombre")

                    ' Throws the entity's own exception when there is one, otherwise a generic
                    ' one. The outer Catch then removes the header record.
                    If Not eCuentaLin.Insert Then
                        Throw If(eCuentaLin.LastException, New Exception(tr.Translate("Error al guardar los datos de importación", 8)))
                    End If
                Next
            Else
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException(tr.Translate("Error al guardar los datos de importación", 8), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Exception)
                Return False
            End If

            ' Reloads the lines just inserted, filtered by this import's id, and checks them so
            ' they show their states straight away. The result is not used: Ret.Success is set to
            ' True just below, so check failures appear only as line states.
            ecSeg = New EntityCollection("crm_Importacion_Cuenta_Lineas", "(crm_Importaciones_Cuentas.IdImportacion=" & eImportCuenta("IdImportacion") & ")", Ret.ConfToken)
            If ecSeg IsNot Nothing Then Cuentas_ComprobarDatos(ecSeg, Ret)

            Ret.Success = True
            Ret.SuccessMessage = tr.Translate("Archivo volcado con éxito", 8)
            ' Opens the import header view filtered by the new IdImportacion and clears any
            ' selection left in the line grid.
            Ret.JSCode = String.Format("obrivia.nav.openPage('view', 'crm_Importacion_Cuenta', '(IdImportacion = {0})', null, 'current', false, null);obrivia.selection.clear('crm_Importacion_Cuenta_Linea');", eImportCuenta("IdImportacion"))
            Return True

        Catch ex As Exception
            Ret.Success = False
            Ret.WarningMessage = tr.Translate("Error de lectura", 8)
            Ret.LastException = ex

            ' After a successful Update the header is no longer new, so a failure after saving it
            ' deletes that header record.
            If Not eImportCuenta.IsNew Then eImportCuenta.Delete()
            Return False
        Finally
            eImportCuenta = Nothing
            eCuentaLin = Nothing
            Try
                ' If deleting the file or undoing impersonation fails, Ret.Success becomes False
                ' and the warning is replaced. The function's return value has already been
                ' decided by then and does not change.
                If IO.File.Exists(pahAux) Then IO.File.Delete(pahAux)
                im.undoImpersonation()
            Catch ex As Exception
                Ret.Success = False
                Ret.WarningMessage = tr.Translate("Error al borrar el archivo temporal", 8)
                Ret.LastException = ex
            End Try

        End Try
    End Function

    ''' <summary>
    ''' Builds a download link for the fixed contact template under ~\download and returns
    ''' JavaScript that opens it in a new window. Entity is not read, and any failure is reduced to
    ''' a translated warning without the exception.
    ''' </summary>
    Public Shared Function DownloadCSVContactos(ByVal Entity As EntityObject, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim DL As OBRIVIA.Utilities.Download = New OBRIVIA.Utilities.Download()
        Dim tr As OBRIVIA.Localization.Translator = New OBRIVIA.Localization.Translator()

        Try
            DL.Path = OBRIVIA.Web.HttpContextManager.Current.Request.MapPath("~\download\contactos.csv")

            Ret.JSCode = String.Format("window.open('{0}')", Ret.ConfToken.ResolveUrl(DL.GetLink(False)))
            Ret.Success = True
            Return True
        Catch
            Ret.Success = False
            Ret.WarningMessage = tr.Translate("Error al descargar los contactos", 8)
            Return False
        Finally
            DL = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Does the same as DownloadCSVContactos but points to the account template file, with its own
    ''' warning text on failure.
    ''' </summary>
    Public Shared Function DownloadCSVCuentas(ByVal Entity As EntityObject, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim DL As OBRIVIA.Utilities.Download = New OBRIVIA.Utilities.Download()
        Dim tr As OBRIVIA.Localization.Translator = New OBRIVIA.Localization.Translator()

        Try
            DL.Path = OBRIVIA.Web.HttpContextManager.Current.Request.MapPath("~\download\cuentas.csv")

            Ret.JSCode = String.Format("window.open('{0}')", Ret.ConfToken.ResolveUrl(DL.GetLink(False)))
            Ret.Success = True
            Return True
        Catch
            Ret.Success = False
            Ret.WarningMessage = tr.Translate("Error al descargar archivo de importación de cuentas", 8)
            Return False
        Finally
            DL = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Deletes the selected staging lines by joining their IdLinea values into an IN list. For
    ''' example, ids 7 and 9 give "7,9" and "...IdLinea in (7,9)". An empty selection runs no SQL
    ''' and still reports success.
    ''' </summary>
    Public Shared Function Cuentas_BorrarRegistros(Entity As EntityCollection, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim tr As OBRIVIA.Localization.Translator = New OBRIVIA.Localization.Translator()

        Dim sql = "Delete crm_Importaciones_Cuentas where IdLinea in ({0})"
        Dim Ids = ""
        Try
            If Entity.Count > 0 Then
                For Each ent As EntityObject In Entity
                    Ids = Ids & ent("IdLinea") & ","
                Next

                ' Count > 0 guarantees at least one id, so there is always a trailing comma to cut
                ' off here.
                Ids = Ids.Substring(0, Ids.Length - 1)
                sql = String.Format(sql, Ids)

                ' ExecuteSql reports errors through DataManager.LastException instead of throwing.
                ' The check turns such an error into an exception whose message becomes
                ' Ret.WarningMessage.
                Entity.DataManager.ExecuteSql(sql)
                If Entity.DataManager.LastException IsNot Nothing Then Throw New ArgumentException(tr.Translate("Error al eliminar las líneas. ", 8) & vbNewLine & Entity.DataManager.LastException.Message)
            End If

            Ret.JSCode = "obrivia.selection.clear('crm_Importacion_Cuenta_Linea')"
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.WarningMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets TipoCliente to IdTipo on the selected lines, leaving lines already imported (Estado 2)
    ''' unchanged. For example, IdTipo 1 with ids 3 and 4 updates both unless they are imported. The
    ''' checks are not run again here, so line states reflect the old type until the next check.
    ''' </summary>
    Public Shared Function Cuentas_CambiarTipoCliente(ByVal IdTipo As Integer, ByVal Entity As EntityCollection, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim tr As OBRIVIA.Localization.Translator = New OBRIVIA.Localization.Translator()

        Dim sql = "UPDATE crm_Importaciones_Cuentas SET TipoCliente='" & CStr(IdTipo) & "' where Estado<>'2' AND IdLinea in ({0})"
        Dim Ids = ""
        Try
            If Entity.Count > 0 Then
                For Each ent As EntityObject In Entity
                    Ids = Ids & ent("IdLinea") & ","
                Next

                Ids = Ids.Substring(0, Ids.Length - 1)
                sql = String.Format(sql, Ids)

                Entity.DataManager.ExecuteSql(sql)
                If Entity.DataManager.LastException IsNot Nothing Then Throw New ArgumentException(tr.Translate("Error al eliminar las líneas. ", 8) & vbNewLine & Entity.DataManager.LastException.Message)
            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.WarningMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds a crm_Clientes list filter that shows the clients created from the selected lines,
    ''' using the IdDocCliente stored at import. With no selection the filter becomes "in (NULL)",
    ''' which matches no rows, so the list opens empty.
    ''' </summary>
    Public Shared Function Cuentas_VerCuentasImportadas(Entity As EntityCollection, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim sql = "(Clientes_Datos.IdDoc in (Select IdDocCliente FROM crm_Importaciones_Cuentas where IdLinea in ({0})))"
        Dim Ids = ""
        Try
            If Entity.Count > 0 Then
                For Each ent As EntityObject In Entity
                    Ids = Ids & ent("IdLinea") & ","
                Next

                Ids = Ids.Substring(0, Ids.Length - 1)
                sql = String.Format(sql, Ids)
            Else
                sql = String.Format(sql, "NULL")
            End If

            ' The filter is placed inside a single-quoted JavaScript string argument of openPage.
            Ret.JSCode = "obrivia.nav.openPage('list', 'crm_Clientes', '" & sql & "', null, 'current', false, null);"
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.WarningMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs the checks again, then creates a crm_Cliente for each line whose current Estado is 1.
    ''' Lines that fail are marked with Estado 5 and a LastError. Ret.Success is True whenever no
    ''' exception occurs, even if some lines failed.
    ''' </summary>
    Public Shared Function Cuentas_ImportarCuentas(ByVal Entity As EntityCollection, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim cliente As EntityObject
        Dim AutoNumClie As Boolean = True
        Dim Errores As Integer = 0
        Dim tr As OBRIVIA.Localization.Translator = New OBRIVIA.Localization.Translator()

        ' When CLIAUTONUM is OFF, the client id is taken from the line. Otherwise it is left for
        ' the client entity to assign.
        If Generales._GetGlobalParameter(Entity.DataManager, "CLIAUTONUM") = "OFF" Then AutoNumClie = False

        Try
            ' If any selected line ends the checks in an error state, Errores is 1 and no line is
            ' imported at all. The method still returns True, with the warning message.
            If Not Cuentas_ComprobarDatos(Entity, Ret) Then Errores = 1

            If Errores = 0 And Entity.Count > 0 Then
                For Each ent As EntityObject In Entity
                    ' Estado is read again from the database because the checks updated rows
                    ' through SQL, not the in-memory entities.
                    ent("Estado") = Entity.DataManager.GetValue("Select Estado from crm_Importaciones_Cuentas where IdLinea=@IdLinea", New List(Of DbParameter) From {New SqlParameter("@IdLinea", ent("IdLinea"))})
                    If ent("Estado") = 1 Then
                        Dim Campos As New List(Of String)
                        Dim CamposSuperados As Integer = 0

                        cliente = New EntityObject("crm_Cliente", Ret.ConfToken)
                        If Not AutoNumClie Then cliente("IdCliente") = ent("IdCliente")

                        ' Resolves the town id by postcode plus town name first, or by town name
                        ' alone when there is no postcode. Both searches use LIKE, so % or _ in
                        ' the input act as wildcards. A match overwrites IdPoblacion on the line,
                        ' and ent.Update later saves it.
                        If Not Util.IsBlank(ent("CodPostal")) AndAlso Not Util.IsBlank(ent("Poblacion")) Then
                            Dim res = Entity.DataManager.GetValue("SELECT TOP 1 Geo_Poblaciones.IdPoblacion FROM Geo_Poblaciones INNER JOIN Geo_CodigosPostales ON Geo_Poblaciones.IdPoblacion = Geo_CodigosPostales.IdPoblacion WHERE Geo_CodigosPostales.CP = @CodPostal and Geo_Poblaciones.Poblacion like @Poblacion", New List(Of DbParameter) From {New SqlParameter("@CodPostal", ent("CodPostal")), New SqlParameter("@Poblacion", ent("Poblacion"))})
                            If Not Util.IsBlank(res) Then ent("IdPoblacion") = res
                        ElseIf Not Util.IsBlank(ent("Poblacion")) Then
                            Dim res = Entity.DataManager.GetValue("SELECT TOP 1 Geo_Poblaciones.IdPoblacion FROM Geo_Poblaciones  WHERE Geo_Poblaciones.Poblacion like @Poblacion", New List(Of DbParameter) From {New SqlParameter("@Poblacion", ent("Poblacion"))})
                            If Not Util.IsBlank(res) Then ent("IdPoblacion") = res
                        End If

                        cliente("Nivel") = 0 'Siempre nivel 0 a la hora de importar cuentas
                        cliente("IdTipo") = ent("TipoCliente")
                        cliente("RazonSocial") = ent("RazonSocial")
                        cliente("Direccion") = ent("Direccion")
                        cliente("E_Mail") = ent("Email")
                        cliente("Web") = ent("Web")
                        cliente("NombreContacto") = ent("NombreContacto")
                        cliente("EmailContacto") = ent("EmailContacto")
                        cliente("IdPais") = ent("IdPais")
                        cliente("IdProvincia") = ent("IdProvincia")
                        cliente("IdPoblacion") = ent("IdPoblacion")
                        cliente("ObservacionesCom") = ent("Observaciones")

                        ' Each text field is copied only if it fits the client column's length.
                        ' Otherwise its label is added to Campos and CamposSuperados is increased.
                        ' For example, a 130-character Nombre is not copied, adds "Nombre", and
                        ' the line ends with Estado 5. Both phone fields add the same label.
                        If ent("Nombre").ToString.Length <= 120 Then cliente("Cliente") = ent("Nombre") Else CamposSuperados = CamposSuperados + 1 : Campos.Add(tr.Translate("Nombre", 0))
                        If ent("NIF").ToString.Length <= 20 Then cliente("NIF") = ent("NIF") Else CamposSuperados = CamposSuperados + 1 : Campos.Add(tr.Translate("NIF", 0))
                        If ent("Telefono").ToString.Length <= 100 Then cliente("NumTelefono") = ent("Telefono") Else CamposSuperados = CamposSuperados + 1 : Campos.Add(tr.Translate("Teléfono", 0))
                        If ent("TelContacto").ToString.Length <= 100 Then cliente("TelMovilContacto") = ent("TelContacto") Else CamposSuperados = CamposSuperados + 1 : Campos.Add(tr.Translate("Teléfono", 0))
                        If ent("CargoContacto").ToString.Length <= 50 Then cliente("CargoContacto") = ent("CargoContacto") Else CamposSuperados = CamposSuperados + 1 : Campos.Add(tr.Translate("Cargo", 0))
                        If ent("Pais").ToString.Length <= 50 Then cliente("Pais") = ent("Pais") Else CamposSuperados = CamposSuperados + 1 : Campos.Add(tr.Translate("País", 0))
                        If ent("Provincia").ToString.Length <= 50 Then cliente("Provincia") = ent("Provincia") Else CamposSuperados = CamposSuperados + 1 : Campos.Add(tr.Translate("Provincia", 0))
                        If ent("Poblacion").ToString.Length <= 50 Then cliente("Ciudad") = ent("Poblacion") Else CamposSuperados = CamposSuperados + 1 : Campos.Add(tr.Translate("Ciudad", 0))
                        If ent("CodPostal").ToString.Length <= 50 Then cliente("CodPostal") = ent("CodPostal") Else CamposSuperados = CamposSuperados + 1 : Campos.Add(tr.Translate("Código Postal", 0))

                        ' Non-numeric employee, turnover and capital values are stored as 0 rather
                        ' than rejected.
                        If IsNumeric(ent("Empleados")) Then cliente("Empleados") = ent("Empleados") Else cliente("Empleados") = 0
                        If IsNumeric(ent("Facturacion")) Then cliente("Facturacion") = ent("Facturacion") Else cliente("Facturacion") = 0
                        If IsNumeric(ent("CapitalSocial")) Then cliente("CapitalSocial") = ent("CapitalSocial") Else cliente("CapitalSocial") = 0

                        ' A sector is kept only if it already exists in Clientes_Sectores; an
                        ' unknown sector is stored as null.
                        Dim SectorCount = CInt(Entity.DataManager.GetValue("SELECT count(*) FROM Clientes_Sectores WHERE Sector = @Sector", New List(Of DbParameter) From {New SqlParameter("@Sector", ent("Sector"))}))
                        If SectorCount = 0 Then cliente("Sector") = DBNull.Value Else cliente("Sector") = ent("Sector")

                        ' The client is saved only when no field is too long, so a client is never
                        ' created with some fields left out.
                        If CamposSuperados = 0 Then
                            If cliente.Update() Then
                                ' After a successful save, the line is marked imported and keeps
                                ' the new client's IdCliente and its IdDoc.
                                ' Cuentas_VerCuentasImportadas uses that IdDoc to list the
                                ' clients.
                                ent("Estado") = 2
                                ent("LastError") = DBNull.Value
                                ent("IdCliente") = cliente("IdCliente")
                                ent("IdDocCliente") = cliente.DataManager.GetValue("Select IdDoc from Clientes_Datos where IdCliente=@IdCliente", New List(Of DbParameter) From {New SqlParameter("@IdCliente", cliente("IdCliente"))})
                                ' Etiquetas is split on commas without trimming, so "A, B" gives
                                ' "A" and " B". A label already in Filtros_Tipos (matched with
                                ' LIKE) is attached directly. Any other label is first inserted as
                                ' a crm_Cliente type with its quotes doubled, and attached only if
                                ' that insert reported no error.
                                If Not Util.IsBlank(ent("Etiquetas")) Then
                                    For Each Etiqueta As String In CType(ent("Etiquetas").Split(New Char() {","c}), String())
                                        If Entity.DataManager.GetValue("SELECT COUNT(*) FROM Filtros_Tipos WHERE Valor like @Valor", New List(Of DbParameter) From {New SqlParameter("@Valor", Etiqueta)}) <> 0 Then
                                            If Not Clientes.AñadeNuevoFiltro(cliente, Etiqueta, Ret, True) Then Errores += 1
                                        Else
                                            Entity.DataManager.ExecuteSql("INSERT INTO Filtros_Tipos (Objeto, Valor) VALUES('crm_Cliente', '" & Etiqueta.Replace("'", "''") & "')")
                                            If Entity.DataManager.LastException Is Nothing Then
                                                If Not Clientes.AñadeNuevoFiltro(cliente, Etiqueta, Ret, True) Then Errores += 1
                                            End If
                                        End If
                                    Next
                                End If
                            Else
                                ' A failed client save marks the line with Estado 5 and stores the
                                ' exception text as LastError.
                                ent("Estado") = 5
                                ent("LastError") = cliente.LastException.ToString()
                                Errores += 1
                            End If
                            ' The line is saved in every branch for a ready line, so its state,
                            ' error text and client ids are stored.
                            ent.Update()

                        Else
                            ent("Estado") = 5
                            ent("LastError") = tr.Translate("Campos que superan el número máximo de carácteres: ", 8) & String.Join(", ", Campos)
                            Errores += 1
                            ent.Update()
                        End If
                    End If
                Next
            End If

            ' Errores counts lines that failed and labels that could not be attached. It decides
            ' only which message is shown.
            If Errores > 0 Then
                Ret.WarningMessage = tr.Translate("Se encontraron errores en la importación", 8)
            Else
                Ret.SuccessMessage = tr.Translate("La información seleccionada se ha importado con éxito", 8)
            End If
            Ret.Success = True
            Return True

        Catch
            Ret.Success = False
            Ret.WarningMessage = tr.Translate("Error al crear las cuentas", 8)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Entity is late-bound, so any object with Count, DataManager and IdLinea items works here. A
    ''' set of UPDATE statements runs in a fixed order, and each one after the reset only changes
    ''' lines still at Estado 0. The first check a line fails therefore sets its state, and later
    ''' checks skip it. Lines still at 0 at the end become 1. The method returns False when any
    ''' selected line ends above 2.
    ''' </summary>
    Public Shared Function Cuentas_ComprobarDatos(ByVal Entity As Object, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim tr As OBRIVIA.Localization.Translator = New OBRIVIA.Localization.Translator()
        Dim RetVal As Boolean = True
        Dim AutoNumClie As Boolean = True

        ' The reset puts every selected line except imported ones back to 0 and clears the old
        ' match and error. Earlier failures, including Estado 5, are therefore checked again from
        ' scratch.
        Dim CheckCuentas As String = "Update crm_Importaciones_Cuentas set Estado='0', MatchCuentas=null, LastError=null where Estado<>2 AND IdLinea in ({0})"
        ' Marks lines whose RazonSocial or NIF appears more than once in the same import with
        ' Estado 3. The count covers the whole import, not just the selection. For example, two
        ' lines with the same NIF both get 3, even when only one of them is selected.
        Dim CheckDatos As String = "update c
                            set Estado = case when rs.cant>1 OR nif.cant>1 then 3 else 0 end, 
                            LastError = case when rs.cant>1 OR nif.cant>1 then 'Existen registros con el mismo nif o la misma razón social' else NULL end
                            from crm_Importaciones_Cuentas c
                            outer apply (Select count(1) As cant from crm_Importaciones_Cuentas where IdImportacion=c.IdImportacion and RazonSocial is not null and RazonSocial=c.RazonSocial) rs
                            outer apply (Select count(1) As cant from crm_Importaciones_Cuentas where IdImportacion=c.IdImportacion and NIF is not null AND NIF=c.NIF) nif
                            Where c.Estado='0' AND c.IdLinea in ({0})"
        ' Marks lines matching an existing client by RazonSocial or NIF with Estado 4.
        ' MatchCuentas receives the matching ids quoted and comma-joined, such as '12','15'. FOR
        ' XML PATH joins them and STUFF removes the leading comma. With no match, cuentalist is
        ' null and the line stays 0.
        Dim CheckRepeCuentas As String = "update i
                set MatchCuentas=listacuentasrepe.cuentalist
                ,Estado= case when listacuentasrepe.cuentalist is null then 0 else 4 end
                ,LastError= case when listacuentasrepe.cuentalist is null then null else 'Existen cuentas creadas con el mismo NIF o Razón social' end
                From Crm_Importaciones_Cuentas i
                outer apply(select top 1 IdCliente from Clientes_Datos c where c.RazonSocial = i.RazonSocial Or c.Nif = i.Nif) c
                outer apply(select 
			                    distinct
                        stuff((
                                    select ',''' + cast(c.IdCliente as varchar) + ''''
					                From clientes_datos c
					                Where c.RazonSocial = i.RazonSocial Or c.Nif = i.Nif
                                    Order By c.IdCliente
                        For Xml path('')
				                ),1,1,'') as cuentalist
			                ) listacuentasrepe
                WHERE i.Estado='0' AND i.IdLinea in ({0})"
        ' Applies only when Lornevan_configuracion has clientes_cif_obligatorio set to 'On'.
        ' Without that row the inner join updates nothing. Typed lines (TipoCliente other than -1)
        ' with a blank NIF get Estado 6.
        Dim CheckTipo As String = "update crm_Importaciones_Cuentas
                                set Estado = case when TipoCliente<>-1 and len(ltrim(rtrim((isnull(NIF,'')))))=0 then 6 else 0 end, 
                                LastError = case when TipoCliente<>-1 and len(ltrim(rtrim((isnull(NIF,'')))))=0 then 'Para generar cuentas de tipo cliente, debe informar NIF' else NULL end
                                from crm_Importaciones_Cuentas
                                inner join  Lornevan_configuracion on  parametro='clientes_cif_obligatorio'  
                                where Estado ='0' AND IdLinea in ({0}) and valor='On'"
        ' Used only when client numbers are entered by hand: a line with a blank IdCliente gets
        ' Estado 6.
        Dim CheckID As String = "Update crm_importaciones_Cuentas set Estado=6, LastError='Debe informar el identificador de cliente' from crm_Importaciones_Cuentas where Estado ='0' AND ltrim(rtrim(isnull(IdCliente,'')))='' AND IdLinea in ({0})"
        ' Used only when client numbers are entered by hand: an IdCliente already used in
        ' Clientes_Datos gives Estado 4, with the id written into LastError.
        Dim CheckIDCliente As String = "Update i set i.Estado=4, i.LastError='Ya existe un cliente con Identificador = ' + i.IdCliente from crm_Importaciones_Cuentas i inner join clientes_Datos cd on cd.idcliente=i.idcliente where i.Estado='0' and i.IdLinea IN ({0})"
        ' Any line that passed every earlier check is now ready for import (Estado 1).
        Dim OK As String = "Update crm_Importaciones_Cuentas set Estado='1' where Estado=0 AND IdLinea in ({0})"
        Dim Ids = ""

        If Generales._GetGlobalParameter(Entity.DataManager, "CLIAUTONUM") = "OFF" Then AutoNumClie = False

        Try
            ' With an empty collection no SQL runs and the method reports success.
            If Entity.Count > 0 Then

                For Each ent As EntityObject In Entity
                    Ids = Ids & ent("IdLinea") & ","
                Next
                Ids = Ids.Substring(0, Ids.Length - 1)
                CheckCuentas = String.Format(CheckCuentas, Ids)
                Entity.DataManager.ExecuteSql(CheckCuentas)
                If Entity.DataManager.LastException IsNot Nothing Then Throw New ArgumentException(tr.Translate("Error al analizar las líneas. ", 8) & vbNewLine & Entity.DataManager.LastException.Message)

                CheckDatos = String.Format(CheckDatos, Ids)
                Entity.DataManager.ExecuteSql(CheckDatos)
                If Entity.DataManager.LastException IsNot Nothing Then Throw New ArgumentException(tr.Translate("Error al analizar las líneas. ", 8) & vbNewLine & Entity.DataManager.LastException.Message)

                CheckRepeCuentas = String.Format(CheckRepeCuentas, Ids)
                Entity.DataManager.ExecuteSql(CheckRepeCuentas)
                If Entity.DataManager.LastException IsNot Nothing Then Throw New ArgumentException(tr.Translate("Error al analizar las líneas. ", 8) & vbNewLine & Entity.DataManager.LastException.Message)

                CheckTipo = String.Format(CheckTipo, Ids)
                Entity.DataManager.ExecuteSql(CheckTipo)
                If Entity.DataManager.LastException IsNot Nothing Then Throw New ArgumentException(tr.Translate("Error al analizar las líneas. ", 8) & vbNewLine & Entity.DataManager.LastException.Message)

                ' The two id checks apply only when CLIAUTONUM is OFF, because only then is the id
                ' taken from the file.
                If Not AutoNumClie Then
                    CheckID = String.Format(CheckID, Ids)
                    Entity.DataManager.ExecuteSql(CheckID)
                    If Entity.DataManager.LastException IsNot Nothing Then Throw New ArgumentException(tr.Translate("Error al analizar las líneas. ", 8) & vbNewLine & Entity.DataManager.LastException.Message)

                    CheckIDCliente = String.Format(CheckIDCliente, Ids)
                    Entity.DataManager.ExecuteSql(CheckIDCliente)
                    If Entity.DataManager.LastException IsNot Nothing Then Throw New ArgumentException(tr.Translate("Error al analizar las líneas. ", 8) & vbNewLine & Entity.DataManager.LastException.Message)

                End If

                OK = String.Format(OK, Ids)
                Entity.DataManager.ExecuteSql(OK)
                If Entity.DataManager.LastException IsNot Nothing Then Throw New ArgumentException(tr.Translate("Error al analizar las líneas. ", 8) & vbNewLine & Entity.DataManager.LastException.Message)

                ' Any state above 2 (3, 4, 5 or 6) among the selected lines makes the result
                ' False, and Cuentas_ImportarCuentas then imports nothing.
                If Entity.DataManager.GetValue(String.Format("Select count (1) Cant FROM crm_Importaciones_Cuentas where Estado>2 AND IdLinea in ({0})", Ids)) > 0 Then RetVal = False
            End If

            Ret.Success = RetVal
            Return RetVal
        Catch ex As Exception
            Ret.Success = False
            Ret.WarningMessage = ex.Message
            Return False
        End Try
    End Function


#End Region

End Class
