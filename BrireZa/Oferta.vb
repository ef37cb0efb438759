' Shared routines behind the quote (Oferta) screens of a CRM that sits on an ERP database:
' deleting, copying, changing state, saving and annulling lines, quick creation, synchronizing a
' quote with its opportunity, a customer credit-risk check and acceptance after signature. Each
' routine takes an EntityObject or a FormSender plus a ProcessHelper and reports its outcome
' through Ret.Success, WarningMessage, SuccessMessage, LastException and JSCode, besides its
' return value. The form handlers return lists of FormAction that set field values or run browser
' script. RiesgoClienteBloquea is used by the customer-change handler and by
' CambiarEstadoOportunidad, and AceptarOfertaFirmada sends a mail before calling
' CambiarEstadoOportunidad. Multi-step writes run inside one DataManager transaction and are
' rolled back when an exception escapes.
Imports OBRIVIA.Data
Imports OBRIVIA.Localization
Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Reports
Imports OBRIVIA.Processing
Imports OBRIVIA.Processing.ProcessManager
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Exceptions
Imports System.Data.Common
Imports System.Data.SqlClient
Imports OBRIVIA.Mails
Imports OBRIVIA.Utilities

''' <summary>
''' Holds no fields, and every member is Shared, so no state is carried between calls. Each call
''' builds its own Translator and either uses the entity's DataManager or opens a new one from the
''' "DataConnectionString" connection string of the current user.
''' </summary>
Public Class Oferta

    ''' <summary>
    ''' Deletes a quote through the ERP stored-procedure path. This only happens when the user has
    ''' delete rights and the quote's IdEstado is 0. The Boolean result tells whether the row was
    ''' deleted, and Ret tells the caller whether to show a warning or an error.
    ''' </summary>
    Public Shared Function Delete(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean
        Dim DM As DataManager = Nothing
        Dim Translator As New Translator
        Try

            If Not Entity.CanDelete Then
                Ret.Success = False
                Ret.WarningMessage = Translator.Translate("No se pudo borrar la oferta. Usted no tiene permisos.", eTranslation_Areas.ERPTools)
                Return False
            End If

            ' Only state 0 may be deleted. Any other state returns False but leaves Ret.Success
            ' True, so the caller shows the translated text as a warning and does not treat it as
            ' a failed process.
            If Entity("IdEstado") <> 0 Then
                Ret.Success = True
                Ret.WarningMessage = Translator.Translate("Solamente puede borrar la oferta si el estado es generada o visada", eTranslation_Areas.ERPTools)
                Return False
            End If

            ' The entity's DataManager is kept here so the catch block can roll back its
            ' transaction. An exception raised before this point leaves DM as Nothing, and nothing
            ' is rolled back.
            DM = Entity.DataManager

            ' DeleteProcess works on the table from the entity's configuration. When it reports
            ' False, the entity's own LastException is copied to Ret so the caller sees the
            ' underlying database error next to the warning.
            If Entity.DeleteProcess(Entity.Configuration.TableName, ObjectSettings.eUpdateType.ERPStoredProcedure, Nothing) Then
                Ret.Success = True
                Return True
            Else
                Ret.Success = False
                Ret.WarningMessage = Translator.Translate("No se pudo borrar la oferta", eTranslation_Areas.ERPTools)
                Ret.LastException = Entity.LastException
                Return False
            End If
        Catch ex As Exception
            ' Rolls back only when all three hold: a DataManager was captured, it is still inside
            ' a transaction, and the entity manages its own transactions. When the entity does not
            ' manage its own transactions, the transaction belongs to the caller, so it is left
            ' open.
            If Not DM Is Nothing AndAlso DM.InTrans AndAlso Entity.UseTransactions Then DM.RollbackTrans()
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a copy of the quote and opens it in a popup. The path depends on the database. If
    ''' both assistant procedures exist, the source document is loaded into the assistant temp
    ''' tables and a new document is generated from them. Otherwise PCRM_Oportunidad_GenerarOferta
    ''' copies it from IdOferta and Revision. Every write runs on one dedicated DataManager inside a
    ''' single transaction, and the transaction is committed only after the last step.
    ''' </summary>
    Public Shared Function CopiarOferta(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean

        ' A dedicated connection rather than the entity's own, so the copy has its own
        ' transaction. The Finally block closes it on every exit.
        Dim DM As New DataManager(Ret.ConfToken.UserSecurity.ConnectionStrings.Item("DataConnectionString"))
        Dim Translator As New Translator
        Dim Collection As OBRIVIA.Utilities.General.BaseCollection = Nothing
        Dim Sql As String = ""
        Try
            ' Without insert rights, no transaction is begun and the else branch is skipped. The
            ' method then reaches the shared commit and returns Ret.Success, so the result is
            ' False either way.
            If Entity.CanInsert = False Then
                Ret.Success = False
                Ret.WarningMessage = Translator.Translate("No se puede crear la oferta. Usted no tiene permisos.", eTranslation_Areas.ERPTools)
            Else

                ' From here on, every failure is turned into a thrown exception. The catch block
                ' then rolls back all statements issued so far in this transaction.
                DM.BeginTrans()
                ' The count must be exactly 2, meaning both pAsistente_GeneraDocumento and
                ' pAsistente_CargaDocumento exist. If only one of them exists, the copy falls back
                ' to PCRM_Oportunidad_GenerarOferta.
                If DM.GetValue("select count(1) from sys.procedures where name = 'pAsistente_GeneraDocumento' or name = 'pAsistente_CargaDocumento'") = 2 Then
                    Dim IdAsistente As Integer = 0

                    ' Parameters for loading the source document: object name "Ofertas", the
                    ' source IdDoc, and IdAsistente set to 0 as the slot the procedure fills.
                    Collection = New OBRIVIA.Utilities.General.BaseCollection
                    Collection.Add("Objeto", "Ofertas")
                    Collection.Add("IdDocObjeto", Entity("IdDoc"))
                    Collection.Add("IdAsistente", 0)

                    If DM.ExecuteStored("pAsistente_CargaDocumento", Collection) = False Then
                        Ret.Success = False
                        Throw New Exception(DM.LastException.ToString)
                    End If

                    ' The assistant run id is read back from the same collection after the call.
                    ' It is the key of the temp rows the following statements edit.
                    IdAsistente = Collection("IdAsistente")

                    ' A fresh collection for generation. IdDocObjeto starts at 0 and is read back
                    ' later as the IdDoc of the newly generated quote. That value is used both to
                    ' look up the new quote and to build the popup script.
                    Collection = New OBRIVIA.Utilities.General.BaseCollection
                    Collection.Add("IdAsistente", IdAsistente)
                    Collection.Add("IdDocObjeto", 0)


                    ' Points the temp header of this assistant run at the "Ofertas" destination
                    ' and copies the source quote's SerieOferta into Serie. The inner join on
                    ' Clientes_Datos_Economicos means a header whose IdClienteNew has no
                    ' economic-data row is left unchanged.
                    DM.ExecuteSql(String.Format("update c 
                                        set ObjetoCliDstno='Ofertas', Serie=occ.SerieOferta
                                        from TempAsistente_Cabecera c 
                                        inner join Clientes_Datos_Economicos cde on cde.IdCliente=c.IdClienteNew 
                                        inner join ofertas_cli_cabecera occ on occ.IdDoc=c.IdDocObjeto
                                        WHERE IdAsistente='{0}'", IdAsistente))

                    ' ExecuteSql's return value is not used. A failure is detected through
                    ' DM.LastException after each statement and rethrown, which sends control to
                    ' the rollback.
                    If DM.LastException IsNot Nothing Then
                        Throw New Exception(DM.LastException.ToString)
                    End If

                    ' Sets Marca to 1 on every temp line row of this assistant run before the
                    ' document is generated.
                    DM.ExecuteSql("UPDATE TempAsistente_Lineas SET Marca=1 WHERE IdAsistente=" & IdAsistente)
                    If DM.LastException IsNot Nothing Then
                        Throw New Exception(DM.LastException.ToString)
                    End If

                    If DM.ExecuteStored("pAsistente_GeneraDocumento", Collection) = False Then
                        Ret.Success = False

                        ' A procedure error that contains the text "moneda diferente" gets a
                        ' translated explanation about the currency not matching the customer's
                        ' economic conditions, followed by the original message. Any other error
                        ' is rethrown with only its message.
                        If InStr(DM.LastException.ToString(), "moneda diferente") > 0 Then
                            Throw New Exception(Translator.Translate("El sistema ERP no permite generar copias si la moneda de la oferta no coincide con las condiciones económicas del cliente. ", eTranslation_Areas.ERPTools) & vbNewLine & DM.LastException.Message)
                        End If
                        Throw New Exception(DM.LastException.Message)
                    End If
                    ' Kept as the literal text "null" because it is formatted straight into the
                    ' SQL below. A blank opportunity on the source quote therefore stores SQL NULL
                    ' in CRM_IdOportunidad, and a filled one stores the id itself.
                    Dim IdOportunidad As String = "null"

                    'Crear la línea CRM de la nueva oferta:
                    If Not Util.IsBlank(Entity("crm_IdOportunidad")) Then
                        IdOportunidad = Entity("crm_IdOportunidad")
                    End If

                    ' Reads the new quote's IdOferta, Revision and NumOferta using the IdDoc
                    ' returned by generation. No row means the generated document cannot be found,
                    ' and the copy is aborted and rolled back.
                    Dim dtOfertaCrear As DataTable = DM.DataTable("Select IdOferta, Revision, NumOferta from Ofertas_Cli_Cabecera where IdDoc=" & Collection("IdDocObjeto"))

                    If dtOfertaCrear Is Nothing OrElse dtOfertaCrear.Rows.Count = 0 Then
                        Ret.Success = False
                        Throw New Exception(DM.LastException.ToString)
                    End If

                    ' Creates or resets the CRM row of the new quote. If no crm_Ofertas row exists
                    ' for its IdOferta and Revision, one is inserted, linked to the opportunity,
                    ' unsynchronized, with the current user as creator and modifier and the
                    ' current time for both dates. If a row exists, it is marked unsynchronized
                    ' and its modifier and date are updated. Finally the new quote's Descrip is
                    ' set to the source description, a space, "#" and the new number.
                    Sql = "If Not exists(select top 1 IdOFerta from crm_Ofertas where IdOferta = {0} And Revision = {1}) begin 
                                        insert into crm_Ofertas (IdOferta, Revision, CRM_IdOportunidad, CRM_Sincronizada, CRM_CreadoPorId, CRM_ModificadoPorId, CRM_FechaCreacion, CRM_FechaModificacion)
				                        values({0},{1},{2},0,{3},{3},getdate(),getdate())
                                    End Else begin
				                        update crm_Ofertas Set CRM_Sincronizada=0, CRM_ModificadoPorId ={3}, CRM_FechaModificacion = getdate() where IdOferta = {0} And Revision ={1}
                                    End;
                                    UPDATE Ofertas_Cli_Cabecera Set Descrip= '{4} #{5}' where IdOferta = {0} and Revision= {1}"

                    ' Placeholders: {0} IdOferta, {1} Revision, {2} the opportunity id or null,
                    ' {3} the user reference, {4} the source Descrip with single quotes doubled so
                    ' it stays inside the SQL literal, and {5} NumOferta. For example, "Obra
                    ' O'Brien" with number 57 becomes the text 'Obra O''Brien #57', which is
                    ' stored as "Obra O'Brien #57".
                    Sql = String.Format(Sql, dtOfertaCrear.Rows(0).Item("IdOferta"), dtOfertaCrear.Rows(0).Item("Revision"), IdOportunidad, Entity.ConfToken.UserSecurity.Reference,
                   Convert.ToString(Entity("Descrip")).Replace("'", "''"), dtOfertaCrear.Rows(0).Item("NumOferta"))

                    DM.ExecuteSql(Sql)
                    If DM.LastException IsNot Nothing Then
                        Throw New Exception(DM.LastException.ToString)
                    End If

                    ' Removes the temp header rows loaded for this source document. They are
                    ' matched by object "Ofertas" and the source IdDoc, not by IdAsistente.
                    DM.ExecuteSql(String.Format("delete from TempAsistente_Cabecera where Objeto = 'Ofertas' and IdDocObjeto={0}", Convert.ToInt64(Entity.Item("IdDoc"))))
                    If DM.LastException IsNot Nothing Then
                        Throw New Exception(DM.LastException.ToString)
                    End If

                    Ret.Success = True
                    Ret.SuccessMessage = Translator.Translate("Oferta copiada con éxito", eTranslation_Areas.ERPTools)
                    ' Browser script that opens the edit page of the new quote in a popup,
                    ' filtered by the IdDoc that generation returned.
                    Ret.JSCode = String.Format("obrivia.nav.openPage('edit','crm_Oferta','(Ofertas_Cli_Cabecera.IdDoc= {0})',null,'popup',true);", Collection("IdDocObjeto"))

                Else
                    ' Fallback copy through the opportunity procedure. IdOferta and Revision start
                    ' at 0 and are read back as the keys of the new quote. IdOfertaCopia and
                    ' RevOfertaCopia name the source quote.
                    Collection = New OBRIVIA.Utilities.General.BaseCollection
                    Collection.Add("IdOportunidad", Entity.Item("crm_IdOportunidad"))
                    Collection.Add("IdOferta", 0)
                    Collection.Add("Revision", 0)
                    Collection.Add("IdOfertaCopia", Entity.Item("IdOferta"))
                    Collection.Add("RevOfertaCopia", Entity.Item("Revision"))

                    If DM.ExecuteStored("PCRM_Oportunidad_GenerarOferta", Collection) = False Then
                        Ret.Success = False
                        Throw New Exception(DM.LastException.ToString)
                    End If

                    Ret.Success = True
                    Ret.SuccessMessage = Translator.Translate("Oferta copiada con éxito", eTranslation_Areas.ERPTools)

                    ' In this path the popup is filtered by IdOferta and Revision, because no
                    ' IdDoc is returned here.
                    Ret.JSCode = String.Format("obrivia.nav.openPage('edit','crm_Oferta','(Ofertas_Cli_Cabecera.IdOferta= {0} AND Ofertas_Cli_Cabecera.Revision={1})',null,'popup',true);", Collection("IdOferta"), Collection("Revision"))

                End If

            End If
            ' A single commit covers both copy paths, so a copy is never left half written when
            ' either path throws before this point.
            DM.CommitTrans()
            Return Ret.Success
        Catch ex As Exception
            ' Undoes every statement in the transaction, including the temp-table edits and the
            ' crm_Ofertas insert or update, before the exception is stored in Ret.
            If DM.InTrans Then DM.RollbackTrans()
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            ' Closes the dedicated connection on success, on failure and after the permission
            ' early-out.
            If DM IsNot Nothing Then
                DM.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Runs when the customer field of the quote form changes. It always returns exactly one
    ''' FormAction, on the "Descrip" property. That action carries an alert script when the
    ''' customer's credit risk is exceeded and blocking applies, and an empty script otherwise. On
    ''' an exception it returns Nothing with Ret.Success False.
    ''' </summary>
    Public Shared Function ClienteChangeProcess(aSender As FormSender, ByRef Ret As ProcessHelper) As List(Of FormAction)
        Dim actions As New List(Of FormAction)
        Dim Translator As New Translator
        Dim FAction As FormAction
        Try

            ' AndAlso short-circuits, so a blank customer skips the risk query entirely and gets
            ' the empty action. The 0 passed as riesgo is only an input.
            If Not Util.IsBlank(aSender.FormValues("IdCliente")) AndAlso RiesgoClienteBloquea(aSender.FormValues("IdCliente"), 0, Ret) Then
                Dim sMsgAlert = "<h1>¡Cliente con riesgo superado!</h1><br/><p>No podrá aceptar esta oferta mientras continúe sobrepasando el riesgo.</p>"
                ' The HTML message is placed inside a JavaScript template literal (backticks).
                ' Because of that, the text cannot contain a backtick without breaking the script.
                FAction = New FormAction() With {
                    .PropertyName = "Descrip",
                    .JSCode = String.Format("obrivia.msg.alert(`{0}`);", sMsgAlert)
                }
            Else
                ' An action with empty JSCode is still sent, so the client receives the same
                ' single "Descrip" action whether or not the risk blocks.
                FAction = New FormAction() With {
                    .PropertyName = "Descrip",
                    .JSCode = ""
                }
            End If

            actions.Add(FAction)

            Ret.Success = True

            Return actions

        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs when an article is chosen on a quote line. It reads the article's warehouse and
    ''' description, and the quote header's customer, price list, currency, exchange rate, IdDoc and
    ''' delegation. It then resolves the VAT id through whichever VAT function signature the
    ''' database has and fetches price, discounts, commission and cost. The result is one FormAction
    ''' per form field to overwrite. Any exception returns Nothing with Ret.Success False.
    ''' </summary>
    Public Shared Function ArticuloLoadProcess(aSender As FormSender, ByRef Ret As ProcessHelper) As List(Of FormAction)
        Dim FAction As FormAction

        Try
            Dim actions As New List(Of FormAction)
            Dim DM As New DataManager(Ret.ConfToken.UserSecurity.ConnectionStrings("DataConnectionString"))
            Dim DTcargo As New System.Data.DataTable
            Dim Collection As New OBRIVIA.Utilities.General.BaseCollection
            Dim Cliente As String = ""
            Dim IdLista As Integer = 0
            Dim IdDelegacion As Integer = 0
            Dim Precio As Decimal = 0
            Dim Descuento As Decimal = 0
            Dim Comision As Decimal = 0
            Dim Unidades As Decimal = 0
            Dim IdAlmacen As Integer = 0
            Dim IdIVA As Integer = 0
            Dim PrecioEur As Decimal = 0
            Dim PrecioMon As Decimal = 0
            Dim Precio_EURO As Decimal = 0
            Dim IdMoneda As Integer = 0
            Dim Cambio_EURO As Decimal = 0
            Dim WhereOferta As String = ""
            Dim PrecioCosteEuros As Decimal = 0
            Dim CambioEuro As Decimal = 0
            Dim dtOferta As DataTable


            Const DESCRIP = "Descrip"

            Dim DtoLP1 As Decimal = 0
            Dim DtoLP2 As Decimal = 0
            Dim DtoLP3 As Decimal = 0
            Dim DtoLP4 As Decimal = 0
            Dim DtoLP5 As Decimal = 0

            Dim descripALmacen As String = ""
            Dim PrecioCoste As Decimal = 0

            Dim Cantidad As Decimal = 1

            Dim IdTipoCliente As Integer = 0
            Dim IdImpuestoCliente As Integer = 0
            Dim IdOferta As Integer = 0

            ' The quantity is converted to Decimal with the invariant culture. A missing or
            ' non-numeric value throws, so the whole handler returns Nothing.
            Cantidad = Convert.ChangeType(aSender.FormValues("Cantidad"), Cantidad.GetType, Globalization.CultureInfo.InvariantCulture)


            ' The warehouse is the article's IdAlmacenPref. When that is NULL, the ALMACEN_VENTAS
            ' parameter for the SQL login is used instead.
            dtOferta = DM.DataTable("Select isnull(IdAlmacenPref, dbo.Valor_Parametro ('ALMACEN_VENTAS',SYSTEM_USER)) AS IdAlmacen, Descrip from articulos where IdArticulo =@IdArticulo",
                                    New List(Of DbParameter) From {New SqlParameter("@IdArticulo", Util.ObjectToStr(aSender.FormValues("IdArticulo")))})

            ' Keeps the values of the last row. If the article is not found, the warehouse stays 0
            ' and the description stays empty, and both are still sent to the form. Despite its
            ' name, descripALmacen holds the article's description.
            For Each row As DataRow In dtOferta.Rows
                IdAlmacen = row("IdAlmacen")
                descripALmacen = row(DESCRIP)
            Next

            dtOferta = Nothing
            ' Quote header by IdOferta and Revision, inner-joined to Series_Facturacion through
            ' its series to obtain the delegation. If the series has no row, nothing is loaded and
            ' the defaults remain: empty customer, list 0, exchange rate 0 and IdDoc 0.
            dtOferta = DM.DataTable("Select occ.IdCliente, occ.IdLista, occ.IdMoneda, occ.Cambio, occ.CambioEuros, occ.SerieOferta, occ.IdDoc, s.IdDelegacion from Ofertas_Cli_Cabecera occ inner join Series_Facturacion s on s.SerieFactura=SerieOferta Where occ.IdOferta=@IdOferta and occ.Revision=@Revision",
                                    New List(Of DbParameter) From {New SqlParameter("@IdOferta", Util.ObjectToStr(aSender.FormValues("IdOferta"))),
                                                                   New SqlParameter("@Revision", Util.ObjectToStr(aSender.FormValues("Revision")))})
            For Each row As DataRow In dtOferta.Rows
                Cliente = row("IdCliente")

                IdLista = row("IdLista")
                IdMoneda = row("IdMoneda")
                Cambio_EURO = row("Cambio")
                ' CambioEuro, taken from CambioEuros, is the divisor used later to turn the
                ' currency price into euros.
                CambioEuro = row("CambioEuros")
                Dim Serie As Integer = row("SerieOferta")
                ' IdOferta here holds the header's IdDoc, not the form's IdOferta. It is passed as
                ' the parent document to the price routines and to the tax-regime function.
                IdOferta = row("IdDoc")
                IdDelegacion = row("IdDelegacion")
            Next
            dtOferta = Nothing

            ' Checks whether funDameIVA_Articulo_Ventas declares an @IdImpuesto parameter. If it
            ' does not, the VAT id comes from the scalar function with article and customer. If it
            ' does, the table-valued variant is used, which also needs the customer type and the
            ' tax regime.
            If DM.GetValue("Select count(1) ParametroTipoCli from sys.parameters where object_id=OBJECT_ID('funDameIVA_Articulo_Ventas') and name = '@IdImpuesto'") = 0 Then
                IdIVA = DM.GetValue("select dbo.funDameIVA_Articulo_Ventas(@IdArticulo, IdCliente) from Ofertas_Cli_Cabecera where IdOferta=@IdOferta and Revision=@Revision",
                                    New List(Of DbParameter) From {New SqlParameter("@IdArticulo", Util.ObjectToStr(aSender.FormValues("IdArticulo"))),
                                                                   New SqlParameter("@IdOferta", Util.ObjectToStr(aSender.FormValues("IdOferta"))),
                                                                   New SqlParameter("@Revision", Util.ObjectToStr(aSender.FormValues("Revision")))})
            Else
                ' The customer type is the header's IdTipoCli. When that is NULL, it falls back to
                ' the IdTipo returned by funDameTipoCli for the same customer.
                IdTipoCliente = DM.GetValue("SELECT COALESCE(OCC.IdTipoCli,F.IdTipo) FROM Ofertas_Cli_Cabecera OCC CROSS APPLY dbo.funDameTipoCli(OCC.IdCliente) F WHERE OCC.IdCliente = @IdCliente AND OCC.IdOferta = @IdOferta AND OCC.Revision=@Revision",
                                            New List(Of DbParameter) From {New SqlParameter("@IdCliente", If(Cliente, "")),
                                                                           New SqlParameter("@IdOferta", Util.ObjectToStr(aSender.FormValues("IdOferta"))),
                                                                           New SqlParameter("@Revision", Util.ObjectToStr(aSender.FormValues("Revision")))})

                ' The tax regime is the highest IdImpuesto that the community-regime function
                ' returns for object "Ofertas" and the header IdDoc. ISNULL(MAX(...),0) turns "no
                ' rows" into 0.
                IdImpuestoCliente = DM.GetValue(String.Format("SELECT ISNULL(MAX(IdImpuesto),0) FROM Fun_IL_VentaSujetaregimenComunitario('{0}',{1},NULL)",
                                                               "Ofertas",
                                                              IdOferta))

                ' Customer type and tax regime are integers formatted into the SQL text, while
                ' article and customer go as SQL parameters.
                IdIVA = DM.GetValue(String.Format("SELECT IdIva FROM funI_DameIVA_Articulo_Ventas(@IdArticulo,@IdCliente,{0},{1})", IdTipoCliente, IdImpuestoCliente),
                                    New List(Of DbParameter) From {New SqlParameter("@IdArticulo", Util.ObjectToStr(aSender.FormValues("IdArticulo"))),
                                                                   New SqlParameter("@IdCliente", If(Cliente, ""))})
            End If

            '**************************************************************************
            '-- Comprobamos el precio de compra del artículo, si no tiene 
            '**************************************************************************


            Collection.Add("IdArticulo", aSender.FormValues("IdArticulo"))
            ' Parameter set for PDamePrecio_Articulo. Keys set to 0, such as Precio, Descuento,
            ' Comision, PrecioCosteEuros and DtoLP1 to DtoLP5, are read back after the call.
            ' IdMonedaDev is given the quote currency. The parent document is the quote header
            ' IdDoc, and the object is "Oferta_Lineas".
            Collection.Add("IdCliente", Cliente)
            Collection.Add("IdLista", IdLista)
            Collection.Add("Cantidad", Cantidad)
            Collection.Add("IdMoneda", IdMoneda)
            Collection.Add("Precio", 0)
            Collection.Add("IdMonedaDev", IdMoneda)
            Collection.Add("Descuento", 0)
            Collection.Add("Comision", 0)
            Collection.Add("IdListaRet", 0)
            Collection.Add("DtoLP1", 0)
            Collection.Add("DtoLP2", 0)
            Collection.Add("DtoGD", 0)
            Collection.Add("IdAlmacen", IdAlmacen)
            Collection.Add("PrecioCosteEuros", 0)
            Collection.Add("PreciosGenericos", 0)
            Collection.Add("CampoPrecioCoste", 0)
            Collection.Add("IdTipoUnidad", 0)
            Collection.Add("FechaComprobacion", DateTime.Now)
            Collection.Add("IdDelegacion", IdDelegacion)
            Collection.Add("DtoLP3", 0)
            Collection.Add("DtoLP4", 0)
            Collection.Add("DtoLP5", 0)
            Collection.Add("Objeto", "Oferta_Lineas")
            Collection.Add("IdDocObjeto", 0)
            Collection.Add("ObjetoPadre", "Ofertas")
            Collection.Add("IdDocObjetoPadre", IdOferta)

            ' When the procedure PDamePrecio_Articulo is absent, prices come from the table
            ' function Fun_crm_DamePrecio_Articulo. When it exists, the procedure is called with
            ' the collection. If the procedure call returns False, neither branch loads anything,
            ' every price field stays 0, and the zeros are still sent with Ret.Success True.
            If DM.GetValue("select count(1) from sys.procedures where name = 'PDamePrecio_Articulo'") = 0 Then

                ' The quantity is formatted into SQL text with the invariant culture, so 2.5 is
                ' sent as 2.5 whatever the server culture is.
                dtOferta = DM.DataTable(String.Format("select * from dbo.Fun_crm_DamePrecio_Articulo (@IdArticulo,{0},0,null,null,'Oferta',@IdOferta)", Cantidad.ToString(Globalization.CultureInfo.InvariantCulture)),
                                        New List(Of DbParameter) From {New SqlParameter("@IdArticulo", Util.ObjectToStr(aSender.FormValues("IdArticulo"))),
                                                                       New SqlParameter("@IdOferta", Util.ObjectToStr(aSender.FormValues("IdOferta")))})

                For Each row As DataRow In dtOferta.Rows
                    ' A blank price counts as 0. The loop keeps the last row returned, and no rows
                    ' leaves every price value at 0.
                    Dim PrecioVenta As Decimal = IIf(Util.IsBlank(row("Precio")), 0, row("Precio"))
                    ' Converts the currency price to euros by dividing by CambioEuros, with a zero
                    ' rate treated as 1. For example, 120 at a rate of 1.2 gives 100, and 120 at
                    ' rate 0 stays 120.
                    PrecioEur = PrecioVenta / IIf(CambioEuro = 0, 1.0, CambioEuro)
                    PrecioMon = PrecioVenta
                    Precio_EURO = PrecioEur
                    ' Unidades holds the currency price, not a quantity. It is what the
                    ' PrecioMonedaPres field receives further down.
                    Unidades = PrecioMon

                    PrecioCosteEuros = IIf(Util.IsBlank(row("PrecioCosteEuros")), 0, row("PrecioCosteEuros"))
                    Descuento = IIf(Util.IsBlank(row("Descuento")), 0, row("Descuento"))
                    DtoLP1 = IIf(Util.IsBlank(row("DtoLP1")), 0, row("DtoLP1"))
                    DtoLP2 = IIf(Util.IsBlank(row("DtoLP2")), 0, row("DtoLP2"))
                    DtoLP3 = IIf(Util.IsBlank(row("DtoLP3")), 0, row("DtoLP3"))
                    DtoLP4 = IIf(Util.IsBlank(row("DtoLP4")), 0, row("DtoLP4"))
                    DtoLP5 = IIf(Util.IsBlank(row("DtoLP5")), 0, row("DtoLP5"))

                    Comision = IIf(Util.IsBlank(row("Comision")), 0, row("Comision"))

                Next

                dtOferta = Nothing
            ElseIf DM.ExecuteStoredResult("PDamePrecio_Articulo", Collection, dtOferta) = True Then

                Dim PrecioVenta As Decimal = IIf(Util.IsBlank(Collection("Precio")), 0, Collection("Precio"))
                ' Same zero-rate guard as above: a CambioEuros of 0 divides by 1, so the euro
                ' price equals the currency price.
                PrecioEur = PrecioVenta / IIf(CambioEuro = 0, 1, CambioEuro)
                PrecioMon = PrecioVenta
                Precio_EURO = PrecioEur
                Unidades = PrecioMon

                PrecioCosteEuros = IIf(Util.IsBlank(Collection("PrecioCosteEuros")), 0, Collection("PrecioCosteEuros"))
                Descuento = IIf(Util.IsBlank(Collection("Descuento")), 0, Collection("Descuento"))
                DtoLP1 = IIf(Util.IsBlank(Collection("DtoLP1")), 0, Collection("DtoLP1"))
                DtoLP2 = IIf(Util.IsBlank(Collection("DtoLP2")), 0, Collection("DtoLP2"))
                DtoLP3 = IIf(Util.IsBlank(Collection("DtoLP3")), 0, Collection("DtoLP3"))
                DtoLP4 = IIf(Util.IsBlank(Collection("DtoLP4")), 0, Collection("DtoLP4"))
                DtoLP5 = IIf(Util.IsBlank(Collection("DtoLP5")), 0, Collection("DtoLP5"))
                Comision = IIf(Util.IsBlank(Collection("Comision")), 0, Collection("Comision"))

            End If


            '*******************************************************************
            'CARGA LOS PRECIOS 
            '*******************************************************************
            FAction = New FormAction() With {
                    .PropertyName = "Descrip"
                    }
            ' Each FormAction names one form property and sets changeValue True with newValue,
            ' which makes the form overwrite that field. The line description is replaced by the
            ' article's description.
            FAction.changeValue = True
            FAction.newValue = descripALmacen
            actions.Add(FAction)

            FAction = New FormAction() With {
                    .PropertyName = "IdAlmacen"
                    }
            FAction.changeValue = True
            ' The warehouse found for the article is pushed to the line. CantidadLoadProcess later
            ' reads this field back from the form.
            FAction.newValue = IdAlmacen
            actions.Add(FAction)

            FAction = New FormAction() With {
                    .PropertyName = "IdIva"
                    }
            FAction.changeValue = True
            ' The VAT id is 0 when the lookup returned nothing convertible. The exact value
            ' depends on which VAT function branch ran.
            FAction.newValue = IdIVA
            actions.Add(FAction)

            FAction = New FormAction() With {
                    .PropertyName = "PrecioMoneda"
                    }
            FAction.changeValue = True
            ' PrecioMoneda receives the price in the quote currency, and Precio_EURO the same
            ' price divided by the exchange rate.
            FAction.newValue = PrecioMon
            actions.Add(FAction)

            FAction = New FormAction() With {
                    .PropertyName = "Precio_EURO"
                    }
            FAction.changeValue = True
            FAction.newValue = PrecioEur
            actions.Add(FAction)

            FAction = New FormAction() With {
                    .PropertyName = "Descuento"
                    }
            FAction.changeValue = True
            FAction.newValue = Descuento
            actions.Add(FAction)

            FAction = New FormAction() With {
                    .PropertyName = "Comision"
                    }
            FAction.changeValue = True
            FAction.newValue = Comision
            actions.Add(FAction)
            '*******************************************************************
            'CARGA LA cantidad
            '*******************************************************************

            FAction = New FormAction() With {
                    .PropertyName = "Precio_EuroPres"
                    }
            FAction.changeValue = True
            ' The "Pres" fields repeat the values just sent: Precio_EuroPres gets the euro price,
            ' PrecioMonedaPres the currency price, and UnidadesPres the entered quantity.
            FAction.newValue = Precio_EURO
            actions.Add(FAction)

            FAction = New FormAction() With {
                    .PropertyName = "PrecioMonedaPres"
                    }
            FAction.changeValue = True
            FAction.newValue = Unidades
            actions.Add(FAction)

            FAction = New FormAction() With {
                    .PropertyName = "UnidadesPres"
                    }
            FAction.changeValue = True
            FAction.newValue = Cantidad
            actions.Add(FAction)


            FAction = New FormAction() With {
                    .PropertyName = "PrecioCoste"
                    }
            FAction.changeValue = True
            ' The PrecioCoste field receives the cost in euros exactly as the price routine
            ' returned it, with no exchange-rate conversion.
            FAction.newValue = PrecioCosteEuros
            actions.Add(FAction)

            FAction = New FormAction() With {
                    .PropertyName = "DtoLP1"
                    }
            FAction.changeValue = True
            ' The five list-price discounts DtoLP1 to DtoLP5 are pushed one by one, each 0 when
            ' the price routine left it blank.
            FAction.newValue = DtoLP1
            actions.Add(FAction)
            FAction = New FormAction() With {
                    .PropertyName = "DtoLP2"
                    }
            FAction.changeValue = True
            FAction.newValue = DtoLP2
            actions.Add(FAction)
            FAction = New FormAction() With {
                    .PropertyName = "DtoLP3"
                    }
            FAction.changeValue = True
            FAction.newValue = DtoLP3
            actions.Add(FAction)
            FAction = New FormAction() With {
                    .PropertyName = "DtoLP4"
                    }
            FAction.changeValue = True
            FAction.newValue = DtoLP4
            actions.Add(FAction)
            FAction = New FormAction() With {
                    .PropertyName = "DtoLP5"
                    }
            FAction.changeValue = True
            FAction.newValue = DtoLP5
            actions.Add(FAction)


            ' Success is reported even when the article, the header or the price lookup returned
            ' nothing, because those cases only leave default values.
            Ret.Success = True

            Return actions

        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Runs when the quantity of a quote line changes. It repeats the header read and the price
    ''' lookup of ArticuloLoadProcess for the new quantity, but skips the article and VAT lookups.
    ''' The warehouse is taken from the form, and the handler also sets NumBultos. Any exception
    ''' returns Nothing with Ret.Success False.
    ''' </summary>
    Public Shared Function CantidadLoadProcess(aSender As FormSender, ByRef Ret As ProcessHelper) As List(Of FormAction)
        Dim FAction As FormAction

        Try
            Dim actions As New List(Of FormAction)
            Dim DM As New DataManager(Ret.ConfToken.UserSecurity.ConnectionStrings("DataConnectionString"))
            Dim DTcargo As New System.Data.DataTable
            Dim Collection As New OBRIVIA.Utilities.General.BaseCollection
            Dim Cliente As String = ""
            Dim IdLista As Integer = 0
            Dim IdDelegacion As Integer = 0
            Dim Precio As Decimal = 0
            Dim Descuento As Decimal = 0
            Dim Comision As Decimal = 0
            Dim Unidades As Decimal = 0
            Dim IdAlmacen As Integer = 0
            Dim IdIVA As Integer = 0
            Dim PrecioEur As Decimal = 0
            Dim PrecioMon As Decimal = 0
            Dim Precio_EURO As Decimal = 0
            Dim IdMoneda As Integer = 0
            Dim Cambio_EURO As Decimal = 0
            Dim WhereOferta As String = ""
            Dim PrecioCosteEuros As Decimal = 0
            Dim CambioEuro As Decimal = 0
            Dim dtOferta As DataTable


            Const DESCRIP = "Descrip"

            Dim DtoLP1 As Decimal = 0
            Dim DtoLP2 As Decimal = 0
            Dim DtoLP3 As Decimal = 0
            Dim DtoLP4 As Decimal = 0
            Dim DtoLP5 As Decimal = 0

            Dim descripALmacen As String = ""
            Dim PrecioCoste As Decimal = 0

            Dim Cantidad As Decimal = 1

            Dim IdOferta As Integer = 0


            ' The same invariant-culture conversion as in ArticuloLoadProcess. A blank or
            ' non-numeric quantity throws and ends the handler.
            Cantidad = Convert.ChangeType(aSender.FormValues("Cantidad"), Cantidad.GetType, Globalization.CultureInfo.InvariantCulture)



            ' Identical header query. An unmatched series or quote leaves the defaults, so the
            ' prices are looked up with an empty customer and list 0.
            dtOferta = DM.DataTable("Select occ.IdCliente, occ.IdLista, occ.IdMoneda, occ.Cambio, occ.CambioEuros, occ.SerieOferta, occ.IdDoc, s.IdDelegacion from Ofertas_Cli_Cabecera occ inner join Series_Facturacion s on s.SerieFactura=SerieOferta Where occ.IdOferta=@IdOferta and occ.Revision=@Revision",
                                    New List(Of DbParameter) From {New SqlParameter("@IdOferta", Util.ObjectToStr(aSender.FormValues("IdOferta"))),
                                                                   New SqlParameter("@Revision", Util.ObjectToStr(aSender.FormValues("Revision")))})
            For Each row As DataRow In dtOferta.Rows
                Cliente = row("IdCliente")

                IdLista = row("IdLista")
                IdMoneda = row("IdMoneda")
                Cambio_EURO = row("Cambio")
                CambioEuro = row("CambioEuros")

                Dim Serie As Integer = row("SerieOferta")
                IdOferta = row("IdDoc")
                IdDelegacion = row("IdDelegacion")
            Next
            dtOferta = Nothing

            ' Built the same way as in ArticuloLoadProcess, except that IdAlmacen comes from the
            ' warehouse already on the form, so the price reflects the warehouse the user kept or
            ' changed.
            Collection.Add("IdArticulo", aSender.FormValues("IdArticulo"))
            Collection.Add("IdCliente", Cliente)
            Collection.Add("IdLista", IdLista)
            Collection.Add("Cantidad", Cantidad)
            Collection.Add("IdMoneda", IdMoneda)
            Collection.Add("Precio", 0)
            Collection.Add("IdMonedaDev", IdMoneda)
            Collection.Add("Descuento", 0)
            Collection.Add("Comision", 0)
            Collection.Add("IdListaRet", 0)
            Collection.Add("DtoLP1", 0)
            Collection.Add("DtoLP2", 0)
            Collection.Add("DtoGD", 0)
            Collection.Add("IdAlmacen", aSender.FormValues("IdAlmacen"))
            Collection.Add("PrecioCosteEuros", 0)
            Collection.Add("PreciosGenericos", 0)
            Collection.Add("CampoPrecioCoste", 0)
            Collection.Add("IdTipoUnidad", 0)
            Collection.Add("FechaComprobacion", DateTime.Now)
            Collection.Add("IdDelegacion", IdDelegacion)
            Collection.Add("DtoLP3", 0)
            Collection.Add("DtoLP4", 0)
            Collection.Add("DtoLP5", 0)
            Collection.Add("Objeto", "Oferta_Lineas")
            Collection.Add("IdDocObjeto", 0)
            Collection.Add("ObjetoPadre", "Ofertas")
            Collection.Add("IdDocObjetoPadre", IdOferta)

            ' Chooses between the table function and PDamePrecio_Articulo exactly as in
            ' ArticuloLoadProcess. A failed procedure call again leaves every value at 0.
            If DM.GetValue("select count(1) from sys.procedures where name = 'PDamePrecio_Articulo'") = 0 Then

                ' Same culture rule as in ArticuloLoadProcess: the text sent to SQL is built with
                ' the invariant culture.
                dtOferta = DM.DataTable(String.Format("select * from dbo.Fun_crm_DamePrecio_Articulo (@IdArticulo,{0},0,null,null,'Oferta',@IdOferta)", Cantidad.ToString(Globalization.CultureInfo.InvariantCulture)),
                                        New List(Of DbParameter) From {New SqlParameter("@IdArticulo", Util.ObjectToStr(aSender.FormValues("IdArticulo"))),
                                                                       New SqlParameter("@IdOferta", Util.ObjectToStr(aSender.FormValues("IdOferta")))})

                For Each row As DataRow In dtOferta.Rows
                    Dim PrecioVenta As Decimal = IIf(Util.IsBlank(row("Precio")), 0, row("Precio"))
                    ' Price in euros is the currency price divided by CambioEuros, or by 1 when
                    ' the rate is 0.
                    PrecioEur = PrecioVenta / IIf(CambioEuro = 0, 1.0, CambioEuro)
                    PrecioMon = PrecioVenta
                    Precio_EURO = PrecioEur
                    Unidades = PrecioMon

                    PrecioCosteEuros = IIf(Util.IsBlank(row("PrecioCosteEuros")), 0, row("PrecioCosteEuros"))
                    Descuento = IIf(Util.IsBlank(row("Descuento")), 0, row("Descuento"))
                    DtoLP1 = IIf(Util.IsBlank(row("DtoLP1")), 0, row("DtoLP1"))
                    DtoLP2 = IIf(Util.IsBlank(row("DtoLP2")), 0, row("DtoLP2"))
                    DtoLP3 = IIf(Util.IsBlank(row("DtoLP3")), 0, row("DtoLP3"))
                    DtoLP4 = IIf(Util.IsBlank(row("DtoLP4")), 0, row("DtoLP4"))
                    DtoLP5 = IIf(Util.IsBlank(row("DtoLP5")), 0, row("DtoLP5"))

                    Comision = IIf(Util.IsBlank(row("Comision")), 0, row("Comision"))

                Next

                dtOferta = Nothing
            ElseIf DM.ExecuteStoredResult("PDamePrecio_Articulo", Collection, dtOferta) = True Then

                Dim PrecioVenta As Decimal = IIf(Util.IsBlank(Collection("Precio")), 0, Collection("Precio"))
                ' Zero-rate guard again: with CambioEuros 0 the euro price equals the currency
                ' price.
                PrecioEur = PrecioVenta / IIf(CambioEuro = 0, 1, CambioEuro)
                PrecioMon = PrecioVenta
                Precio_EURO = PrecioEur
                Unidades = PrecioMon

                PrecioCosteEuros = IIf(Util.IsBlank(Collection("PrecioCosteEuros")), 0, Collection("PrecioCosteEuros"))
                Descuento = IIf(Util.IsBlank(Collection("Descuento")), 0, Collection("Descuento"))
                DtoLP1 = IIf(Util.IsBlank(Collection("DtoLP1")), 0, Collection("DtoLP1"))
                DtoLP2 = IIf(Util.IsBlank(Collection("DtoLP2")), 0, Collection("DtoLP2"))
                DtoLP3 = IIf(Util.IsBlank(Collection("DtoLP3")), 0, Collection("DtoLP3"))
                DtoLP4 = IIf(Util.IsBlank(Collection("DtoLP4")), 0, Collection("DtoLP4"))
                DtoLP5 = IIf(Util.IsBlank(Collection("DtoLP5")), 0, Collection("DtoLP5"))
                Comision = IIf(Util.IsBlank(Collection("Comision")), 0, Collection("Comision"))

            End If



            '*******************************************************************
            'CARGA LOS PRECIOS 
            '*******************************************************************

            FAction = New FormAction() With {
                    .PropertyName = "PrecioMoneda"
                    }
            FAction.changeValue = True
            ' Unlike the article handler, the description, warehouse and VAT fields are left as
            ' they are. Only prices, discounts, commission, cost, quantity and packages are
            ' overwritten.
            FAction.newValue = PrecioMon
            actions.Add(FAction)

            FAction = New FormAction() With {
                    .PropertyName = "Precio_EURO"
                    }
            FAction.changeValue = True
            FAction.newValue = PrecioEur
            actions.Add(FAction)

            FAction = New FormAction() With {
                    .PropertyName = "Descuento"
                    }
            FAction.changeValue = True
            FAction.newValue = Descuento
            actions.Add(FAction)

            FAction = New FormAction() With {
                    .PropertyName = "Comision"
                    }
            FAction.changeValue = True
            FAction.newValue = Comision
            actions.Add(FAction)

            '*******************************************************************
            'CARGA LA cantidad
            '*******************************************************************

            FAction = New FormAction() With {
                    .PropertyName = "Precio_EuroPres"
                    }
            FAction.changeValue = True
            FAction.newValue = Precio_EURO
            actions.Add(FAction)

            FAction = New FormAction() With {
                    .PropertyName = "PrecioMonedaPres"
                    }
            FAction.changeValue = True
            FAction.newValue = Unidades
            actions.Add(FAction)

            FAction = New FormAction() With {
                    .PropertyName = "UnidadesPres"
                    }
            FAction.changeValue = True
            FAction.newValue = Cantidad
            actions.Add(FAction)


            FAction = New FormAction() With {
                    .PropertyName = "PrecioCoste"
                    }
            FAction.changeValue = True
            FAction.newValue = PrecioCosteEuros
            actions.Add(FAction)


            'BULTOS

            FAction = New FormAction() With {
                    .PropertyName = "NumBultos"
                    }
            FAction.changeValue = True
            ' The package count is the quantity rounded up to a whole number. For example, 2.3
            ' gives 3, 4 stays 4, and -2.5 gives -2.
            FAction.newValue = Math.Ceiling(Cantidad)
            actions.Add(FAction)

            FAction = New FormAction() With {
                    .PropertyName = "DtoLP1"
                    }
            FAction.changeValue = True
            FAction.newValue = DtoLP1
            actions.Add(FAction)
            FAction = New FormAction() With {
                    .PropertyName = "DtoLP2"
                    }
            FAction.changeValue = True
            FAction.newValue = DtoLP2
            actions.Add(FAction)
            FAction = New FormAction() With {
                    .PropertyName = "DtoLP3"
                    }
            FAction.changeValue = True
            FAction.newValue = DtoLP3
            actions.Add(FAction)
            FAction = New FormAction() With {
                    .PropertyName = "DtoLP4"
                    }
            FAction.changeValue = True
            FAction.newValue = DtoLP4
            actions.Add(FAction)
            FAction = New FormAction() With {
                    .PropertyName = "DtoLP5"
                    }
            FAction.changeValue = True
            FAction.newValue = DtoLP5
            actions.Add(FAction)
            ' Reached only if no step threw. Empty lookups still count as success.
            Ret.Success = True

            Return actions

        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return Nothing
        End Try


    End Function


    ''' <summary>
    ''' Changes the CRM state of a quote through PCRM_Ofertas_CambiaEstado. When the quote is the
    ''' one synchronized with its opportunity, the method also updates the opportunity's state,
    ''' close date, probability and reason, and may store a rejection remark on the quote.
    ''' NuevoIdEstadoCRM selects the branch: 1 accept, -1 reject, 0 or -2 reopen. The opportunity
    ''' entity is loaded on the same DataManager before the Try block, so an exception from that
    ''' load reaches the caller directly.
    ''' </summary>
    Public Shared Function CambiarEstadoOportunidad(Entity As EntityObject, ByVal NuevoEstadoOportunidad As Boolean, ByVal NuevoIdEstadoOportunidad As Integer, ByVal NuevoIdEstadoCRM As Integer, ByVal IdMotivoRechazo As Object, ByVal IdMotivoRechazoOportunidad As Integer, ByVal Comentario As Object, ByVal Ret As ProcessHelper, Optional ByVal ObservacionRechazo As Object = Nothing) As Boolean
        Dim Translator As New Translator
        Dim Collection As OBRIVIA.Utilities.General.BaseCollection
        Dim DM As New DataManager(Ret.ConfToken.UserSecurity.ConnectionStrings.Item("DataConnectionString"))
        Dim Entity_Oportunidad As New EntityObject("CRM_Oportunidad", String.Format("IdOportunidad = {0}", Entity("CRM_IdOportunidad")), Ret.ConfToken, DM)
        Dim Entity_Oferta As Object

        Try

            ' Without update rights, the method stops before any transaction is begun.
            If Entity.CanUpdate = False Then
                Ret.Success = False
                Ret.WarningMessage = Translator.Translate("No se pudo cambiar el estado de la oportunidad. Usted no tiene permisos.", eTranslation_Areas.ERPTools)
                Return False
            End If

            ' Acceptance (state 1) is refused when the customer's risk is exceeded. The method
            ' returns False with Ret.Success True and an alert script, so the caller shows a
            ' warning rather than an error. Because And does not short-circuit, the risk query
            ' runs on every call, whatever the new state.
            If NuevoIdEstadoCRM = 1 And RiesgoClienteBloquea(CStr(Entity("IdCliente")), 0, Ret) Then
                Ret.WarningMessage = Translator.Translate("Riesgo sobrepasado.", eTranslation_Areas.ERPTools)
                Ret.JSCode = String.Format("obrivia.msg.alert(`{0}`);", "<strong>No se puede cambiar el estado de la oferta debido a que el cliente sobrepasa el riesgo</strong>")
                Ret.Success = True
                Return False
            End If

            ' Procedure parameters: the quote's IdOferta and Revision, the new CRM state, and the
            ' rejection reason as a string, with a missing reason converted through ObjectToStr.
            Collection = New OBRIVIA.Utilities.General.BaseCollection
            Collection.Add("IdOferta", Entity("IdOferta"))
            Collection.Add("Revision", Entity("Revision"))
            Collection.Add("NuevoIdEstadoCRM", NuevoIdEstadoCRM)
            Collection.Add("IdMotivoRechazo", Util.ObjectToStr(IdMotivoRechazo))
            ' The quote state is changed first, before the opportunity is touched, inside a
            ' transaction on DM. If the opportunity or quote update below fails, the new quote
            ' state is rolled back with it.
            DM.BeginTrans()
            ' The opportunity entity does not manage its own transaction, so its update runs
            ' inside the transaction just begun on the shared DM.
            Entity_Oportunidad.UseTransactions = False
            If DM.ExecuteStored("PCRM_Ofertas_CambiaEstado", Collection) = False Then
                Throw New Exception(DM.LastException.ToString())
            End If


            ' The opportunity is touched only when this quote is flagged CRM_Sincronizada. A blank
            ' or false flag commits just the quote state change and reports success.
            If Not Util.IsBlank(Entity("CRM_Sincronizada")) AndAlso Entity("CRM_Sincronizada") = True Then

                'cambiar a la oportunidad
                If NuevoIdEstadoCRM = 0 Or NuevoIdEstadoCRM = -2 Then
                    'NO ACEPTADO
                    Entity_Oportunidad("IdEstado") = NuevoIdEstadoOportunidad
                    ' Reopen branch, for states 0 and -2: sets the opportunity state and modifier,
                    ' and clears the reason, probability, close date and status text.
                    Entity_Oportunidad("ModificadoPorId") = Ret.ConfToken.UserSecurity.Reference
                    ' Now.Date stores today's date with the time part cut off, and the same is
                    ' done in the other branches.
                    Entity_Oportunidad("FechaModificacion") = Now.Date
                    Entity_Oportunidad("IdMotivo") = DBNull.Value
                    Entity_Oportunidad("ProbabilidadExito") = DBNull.Value
                    Entity_Oportunidad("FechaCierre") = DBNull.Value
                    Entity_Oportunidad("MotivoEstado") = DBNull.Value
                ElseIf NuevoIdEstadoCRM = 1 And NuevoEstadoOportunidad Then
                    'ACEPTADO
                    Entity_Oportunidad("IdEstado") = NuevoIdEstadoOportunidad
                    ' Accept branch, which needs the Boolean flag: close date today and
                    ' probability 100, with reason and status text cleared.
                    Entity_Oportunidad("FechaCierre") = Now.Date
                    Entity_Oportunidad("ProbabilidadExito") = 100
                    Entity_Oportunidad("ModificadoPorId") = Ret.ConfToken.UserSecurity.Reference
                    Entity_Oportunidad("FechaModificacion") = Now.Date
                    Entity_Oportunidad("IdMotivo") = DBNull.Value
                    Entity_Oportunidad("MotivoEstado") = DBNull.Value
                ElseIf NuevoIdEstadoCRM = -1 And NuevoEstadoOportunidad Then
                    'RECHAZADO
                    Entity_Oportunidad("IdEstado") = NuevoIdEstadoOportunidad
                    ' Reject branch, which needs the Boolean flag: close date today, probability
                    ' 0, the comment as status text, and the opportunity-level rejection reason as
                    ' IdMotivo.
                    Entity_Oportunidad("FechaCierre") = Now.Date
                    Entity_Oportunidad("ProbabilidadExito") = 0
                    Entity_Oportunidad("ModificadoPorId") = Ret.ConfToken.UserSecurity.Reference
                    Entity_Oportunidad("FechaModificacion") = Now.Date
                    Entity_Oportunidad("MotivoEstado") = Util.ObjectToStr(Comentario)
                    Entity_Oportunidad("IdMotivo") = IdMotivoRechazoOportunidad
                End If
                ' Runs even when no branch matched, for example state 1 with the flag False, in
                ' which case the entity is saved with no field changed. On success, the quote is
                ' reloaded on the same DM to compare its stored rejection remark with the one
                ' passed in.
                If Entity_Oportunidad.UpdateProcess(ObjectSettings.eUpdateType.ERPStoredProcedure, Nothing) = True Then
                    Entity_Oferta = New EntityObject("crm_Oferta", Entity.Where, Ret.ConfToken, DM)
                    Entity_Oferta.UseTransactions = False
                    ' ObservacionRechazo.ToString is called with no null check. If the optional
                    ' argument is left at Nothing, this line throws and the process ends with
                    ' Success False, and the quote state change is rolled back. All shown callers
                    ' pass "". A DBNull field reads as "", so DBNull and "" compare equal and no
                    ' update is made.
                    If Entity_Oferta("ObservRechazo").ToString <> ObservacionRechazo.ToString Then
                        ' A blank remark is stored as DBNull rather than as an empty string.
                        If Util.IsBlank(ObservacionRechazo) Then
                            Entity_Oferta("ObservRechazo") = DBNull.Value
                        Else
                            Entity_Oferta("ObservRechazo") = ObservacionRechazo
                        End If

                        ' The commit happens only after the quote update succeeds, so the state
                        ' change, the opportunity and the remark are committed together.
                        If Entity_Oferta.Update Then
                            DM.CommitTrans()
                            Ret.Success = True
                            Ret.SuccessMessage = Translator.Translate("El proceso se ha ejecutado con éxito", eTranslation_Areas.ERPTools)
                            Return True
                        Else
                            ' The quote update failed. Its LastException is passed on and False is
                            ' returned without committing.
                            Ret.LastException = Entity_Oferta.LastException
                            Ret.Success = False
                            Return False
                        End If
                    Else
                        DM.CommitTrans()
                        Ret.Success = True
                        Ret.SuccessMessage = Translator.Translate("El proceso se ha ejecutado con éxito", eTranslation_Areas.ERPTools)
                        Return True
                    End If

                Else
                    ' The opportunity update failed. Its LastException is passed on and the remark
                    ' step is skipped.
                    Ret.LastException = Entity_Oportunidad.LastException
                    Ret.Success = False
                    Return False
                End If

            Else
                DM.CommitTrans()
                Ret.Success = True
                Ret.SuccessMessage = Translator.Translate("El proceso se ha ejecutado con éxito", eTranslation_Areas.ERPTools)
                Return True
            End If



        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            ' Runs on every exit, including the early permission return taken before any
            ' transaction was begun.
            DM.Close()
        End Try

    End Function

    ''' <summary>
    ''' Saves a quote line: it inserts the line when the entity is new and updates it otherwise,
    ''' after checking the matching right. A missing insert right is reported as a high-severity
    ''' LocalizedException, while a missing update right is reported as a warning message. Both
    ''' return False.
    ''' </summary>
    Public Shared Function GuardarLineaYNueva(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean

        Dim DM As DataManager = Nothing
        Dim Translator As New Translator

        Try

            If Entity.IsNew Then
                If Not Entity.CanInsert Then
                    Ret.Success = False
                    Ret.LastException = New LocalizedException(Translator.Translate("No se pudo insertar la línea usted no tiene permisos", eTranslation_Areas.ERPTools), LocalizedException.SeverityTypes.High)
                    Return False
                End If
            Else

                If Entity.CanUpdate = False Then
                    Ret.Success = False
                    Ret.WarningMessage = Translator.Translate("No se puede modificar la línea. Usted no tiene permisos.", eTranslation_Areas.ERPTools)
                    Return False
                End If
            End If

            ' Captured only after the permission checks, so an exception thrown by those checks
            ' leaves DM as Nothing and skips the rollback.
            DM = Entity.DataManager

            If Entity.IsNew Then
                ' When the insert fails, the entity's LastException goes to Ret together with a
                ' translated warning.
                If Entity.Insert(True) = True Then
                    Ret.Success = True
                    Return True
                Else

                    Ret.Success = False
                    Ret.WarningMessage = Translator.Translate("No se pudo insertar la línea", eTranslation_Areas.ERPTools)
                    Ret.LastException = Entity.LastException
                    Return False

                End If
            Else
                If Entity.Update(True) = True Then
                    Ret.Success = True
                    Return True
                Else

                    Ret.Success = False
                    Ret.WarningMessage = Translator.Translate("No se pudo modificar la línea", eTranslation_Areas.ERPTools)
                    Ret.LastException = Entity.LastException
                    Return False

                End If

            End If


        Catch ex As Exception
            ' The rollback follows the same rule as in Delete: only an open transaction owned by
            ' the entity is undone.
            If Not DM Is Nothing AndAlso DM.InTrans AndAlso Entity.UseTransactions Then DM.RollbackTrans()
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Toggles a quote line between states 0 and -1. A line in state 0 becomes -1, and one in state
    ''' -1 goes back to 0. Any other state is refused with a warning before anything is written, and
    ''' the entity is then saved with Update(True).
    ''' </summary>
    Public Shared Function AnularLineaOferta(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean

        Dim DM As DataManager = Nothing
        Dim Translator As New Translator

        Try

            If Entity.CanUpdate = False Then
                Ret.Success = False
                Ret.WarningMessage = Translator.Translate("No se puede modificar la línea. Usted no tiene permisos.", eTranslation_Areas.ERPTools)
                Return False
            End If

            ' Only 0 and -1 can be toggled. For example, a line in state 2 keeps its state, and
            ' the method returns False with a warning.
            If Entity("IdEstado") = 0 OrElse Entity("IdEstado") = -1 Then
                If Entity("IdEstado") = 0 Then
                    Entity("IdEstado") = -1
                Else
                    Entity("IdEstado") = 0
                End If
            Else
                Ret.Success = False
                Ret.WarningMessage = Translator.Translate("No se puede modificar la línea en el estado actual.", eTranslation_Areas.ERPTools)
                Return False
            End If

            ' The new state is saved here. When the save fails, the in-memory state stays toggled
            ' while Ret carries the entity's LastException.
            If Entity.Update(True) = True Then
                Ret.Success = True
                Return True
            Else

                Ret.Success = False
                Ret.WarningMessage = Translator.Translate("No se pudo modificar la línea", eTranslation_Areas.ERPTools)
                Ret.LastException = Entity.LastException
                Return False

            End If

        Catch ex As Exception
            If Not DM Is Nothing AndAlso DM.InTrans AndAlso Entity.UseTransactions Then DM.RollbackTrans()
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Creates a new opportunity for a customer and then a quote for it through
    ''' Oportunidades.CrearOferta. Both steps run inside one transaction begun on the new entity's
    ''' DataManager. The current user becomes assignee, owner, creator and modifier, the opportunity
    ''' starts in state 0 with an expected amount of 0, and the given close date is stored.
    ''' </summary>
    Public Shared Function OfertaRapida(Entity As Object, IdCliente As String, IdTipoOportunidad As Integer, Descrip As String, FechaEstimadaCierre As Date, Ret As ProcessHelper) As Boolean

        Dim Translator As New Translator

        Try

            'Crear nueva oportunidad
            Dim NewEntity = New EntityObject("crm_Oportunidad", Ret.ConfToken)
            NewEntity("IdCliente") = IdCliente
            NewEntity("Descrip") = Descrip
            ' The description "auto" is replaced by the customer name, a space and today's date in
            ' SQL style 103, which is dd/mm/yyyy. If the customer is not found, the value read
            ' back is whatever GetValue returns for an empty result.
            If Descrip = "auto" Then
                NewEntity("Descrip") = NewEntity.DataManager.GetValue("SELECT Cliente + ' ' + CONVERT(varchar(10),GETDATE(),103) FROM Clientes_Datos WHERE IdCliente = @IdCliente",
                                                                      New List(Of DbParameter) From {New SqlParameter("@IdCliente", If(IdCliente, ""))})
            End If
            NewEntity("IdTipoOportunidad") = IdTipoOportunidad
            NewEntity("ImporteProbable") = 0
            NewEntity("IdEstado") = 0
            NewEntity("AssignadoAId") = Ret.ConfToken.UserSecurity.Reference
            NewEntity("PerteneceAId") = Ret.ConfToken.UserSecurity.Reference
            NewEntity("CreadoPorId") = Ret.ConfToken.UserSecurity.Reference
            NewEntity("ModificadoPorId") = Ret.ConfToken.UserSecurity.Reference
            ' The column name FechaEstamadCierre is used exactly as written.
            NewEntity("FechaEstamadCierre") = FechaEstimadaCierre

            ' The insert right is checked only after the fields are filled. The thrown message
            ' appends the message of any exception already in Ret, and an empty string when there
            ' is none.
            If Not NewEntity.CanInsert Then
                Ret.Success = False
                Throw New ArgumentException(Translator.Translate("No se puede crear la oportunidad. Usted no tiene permisos.", eTranslation_Areas.ERPTools) & vbNewLine & Ret.LastException?.Message)
            End If
            ' The entity does not manage its own transaction. The transaction begun next on its
            ' DataManager spans both the opportunity insert and the quote creation that receives
            ' this entity.
            NewEntity.UseTransactions = False

            NewEntity.DataManager.BeginTrans()
            If NewEntity.Insert(True) Then

                ' When the quote cannot be created, the freshly inserted opportunity is rolled
                ' back too, so no opportunity is left without its quote.
                If Not Oportunidades.CrearOferta(NewEntity, Ret) Then
                    If NewEntity.DataManager.InTrans Then
                        NewEntity.DataManager.RollbackTrans()
                    End If
                    Throw New ArgumentException(Translator.Translate("Se ha producido un error al intentar crear la oferta.", eTranslation_Areas.ERPTools) & vbNewLine & Ret.LastException?.Message)
                End If
            Else
                If NewEntity.DataManager.InTrans Then
                    NewEntity.DataManager.RollbackTrans()
                End If
                Throw New ArgumentException(Translator.Translate("Se ha producido un error al intentar crear la oportunidad.", eTranslation_Areas.ERPTools) & vbNewLine & Ret.LastException?.Message)
            End If


            ' Commits only if the transaction is still open. Ret.Success is not set on this path,
            ' so it keeps whatever value CrearOferta or the caller left in it.
            If NewEntity.DataManager.InTrans Then
                NewEntity.DataManager.CommitTrans()
            End If

            Return True

        Catch ex As Exception
            ' The catch does not roll back, because every throw after BeginTrans has already
            ' rolled back, and the permission throw happens before any transaction exists.
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Makes this quote the synchronized quote of its opportunity. All quotes of the opportunity
    ''' are unflagged, this one is flagged, and the opportunity's ImporteProbable is set to the sum
    ''' of this quote revision's euro bases. Everything runs in one transaction on the quote's
    ''' DataManager, and any failure rolls it all back.
    ''' </summary>
    Public Shared Function Sincronizar(Entity As EntityObject, Ret As ProcessHelper) As Boolean

        Dim Translator As New Translator
        ' Sums BaseEuros of the quote revision. The inner joins to crm_Ofertas and
        ' crm_Oportunidades mean a quote with no CRM row or no existing opportunity yields no
        ' rows, so SUM returns NULL.
        Dim Sql As String = "select sum(t.BaseEuros) as Total
		from Ofertas_Cli_Totales_Bases t
		inner join crm_Ofertas o on o.IdOferta=t.IdOferta and t.Revision=o.Revision
		inner join crm_Oportunidades op on op.IdOportunidad=o.CRM_IdOportunidad
		where o.IdOferta = {0} and o.Revision={1}"

        Try

            If Entity.CanUpdate = False Then
                Ret.Success = False
                Throw New ArgumentException(Translator.Translate("No se puede modificar la oferta. Usted no tiene permisos.", eTranslation_Areas.ERPTools) & vbNewLine & Ret.LastException?.Message)
            End If

            'Inicio transaccion:
            Entity.UseTransactions = False
            ' The quote entity does not manage its own transaction, and the opportunity entity is
            ' built on the same DataManager, so both updates share this transaction.
            Entity.DataManager.BeginTrans()

            'Proceso:
            Dim eOpor As New EntityObject("crm_oportunidad", "crm_oportunidades.IdOportunidad=" & Entity("CRM_IdOportunidad"), Ret.ConfToken, Entity.DataManager)

            ' IsNew means no opportunity matched the quote's CRM_IdOportunidad, so the quote is
            ' not linked to any opportunity and the process stops.
            If eOpor.IsNew Then
                Ret.Success = False
                Throw New ArgumentException(Translator.Translate("La oferta no está asignada a una oportunidad. Se cancela el proceso.", eTranslation_Areas.ERPTools) & vbNewLine & Ret.LastException?.Message)
            ElseIf eOpor.CanUpdate = False Then
                Ret.Success = False
                Throw New ArgumentException(Translator.Translate("No se puede modificar la oportunidad. Usted no tiene permisos.", eTranslation_Areas.ERPTools) & vbNewLine & Ret.LastException?.Message)
            Else
                'Si la oportunidad es actualizable:
                'Debemos desmarcar las restantes ofertas en el CRM:
                Entity.DataManager.ExecuteSql("update crm_Ofertas set CRM_Sincronizada = 0 where CRM_IdOportunidad = " & Convert.ToInt64(Entity("CRM_IdOportunidad")).ToString(Globalization.CultureInfo.InvariantCulture))
                ' The bulk reset clears the flag on every quote of the opportunity, this one
                ' included. The opportunity id is formatted with the invariant culture as a whole
                ' number.
                If Not Entity.DataManager.LastException Is Nothing Then
                    Throw New ArgumentException(Translator.Translate("Error al quitar la sincronización de otras ofertas de la oportunidad. ", eTranslation_Areas.ERPTools) & vbNewLine & Entity.DataManager.LastException.Message)
                End If
                ' Set after the bulk reset, so once the transaction commits, this quote is the
                ' only flagged quote of its opportunity.
                Entity("CRM_Sincronizada") = True
                If Not Entity.Update(True) Then
                    Throw New ArgumentException(Translator.Translate("Error al modificar la oferta. ", eTranslation_Areas.ERPTools) & vbNewLine & Entity.DataManager.LastException.Message)
                End If

                'Actualizamos el importe de la oportunidad:
                eOpor("ImporteProbable") = eOpor.DataManager.GetValue(String.Format(Sql, Entity("IdOferta"), Entity("Revision")))
                ' The expected amount was just taken from the BaseEuros sum. For example, bases of
                ' 100 and 50.5 give 150.5, and the user and time of the change are recorded.
                eOpor("ModificadoPorId") = Ret.ConfToken.UserSecurity.Reference
                eOpor("FechaModificacion") = Date.Now
                ' A failed opportunity save rolls back the unflagging and flagging done above, so
                ' the quotes keep their previous flags.
                If eOpor.Update(True) = False Then
                    If Entity.DataManager.InTrans Then
                        Entity.DataManager.RollbackTrans()
                    End If
                    Throw New ArgumentException(Translator.Translate("Se ha producido un error al intentar guardar la oportunidad.", eTranslation_Areas.ERPTools) & vbNewLine & Ret.LastException?.Message)
                End If

            End If

            If Entity.DataManager.InTrans Then
                Entity.DataManager.CommitTrans()
            End If

            Ret.Success = True
            Return True

        Catch ex As Exception
            ' Any exception, including the permission and missing-opportunity throws, ends the
            ' open transaction before Ret is filled.
            If Entity.DataManager.InTrans Then
                Entity.DataManager.RollbackTrans()
            End If
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True when the customer's accumulated risk exceeds its limit and blocking applies.
    ''' Blocking applies when the RIESGO_BLOQUEA parameter of the session user (or of "dbo" when
    ''' there is no session) is true and the customer is not marked NoBloqueaRiesgo. Any exception
    ''' makes the method return False, which callers treat as "not blocked".
    ''' </summary>
    Public Shared Function RiesgoClienteBloquea(ByVal IdCliente As String, riesgo As Decimal, ret As ProcessHelper) As Boolean
        ' The accumulated risk is the sum of the order, delivery, invoice, unpaid, received,
        ' not-received, advance and rental risks in clientes_riesgos, with 0 when there are none.
        ' The excess is that sum minus Riesgo_Euro, rounded to two decimals. For example, a limit
        ' of 10000 and an accumulated 10250.40 give 250.40, and a NULL limit counts as 0.
        Dim Sql As String = "Select cd.IdCliente, cd.Cliente, IsNull(cde.Riesgo_Euro,0) As Riesgo_Euro
                            ,pRiesgoCli.ParamRiesgoCli, pRiesgoBloqueaObligatorio.RiesgoBloquea, cde.NoBloqueaRiesgo, riesgocli.RiesgoAcumulado, round(riesgocli.RiesgoAcumulado - IsNull(cde.Riesgo_Euro,0),2) as RiesgoSobrepasado
                            from Clientes_Datos cd
                            inner join Clientes_Datos_Economicos cde on cde.IdCliente = cd.IdCliente
                            LEFT JOIN Ahora_Sesion ses on ses.IdDoc = dbo.fundameiddocsesion()
                            outer apply (select dbo.StrToBool(dbo.Valor_Parametro ('RIESGO_BLOQUEA',isnull(ses.usuario,'dbo'))) ParamRiesgoCli) pRiesgoCli
                            outer apply (select dbo.StrToBool(dbo.Valor_Parametro ('COMPROBACION_RIESGO_OBLIGATORIA',isnull(ses.usuario,'dbo'))) RiesgoBloquea) pRiesgoBloqueaObligatorio
                            outer apply (SELECT IsNull(SUM(RiesgoPed + RiesgoAlb + RiesgoFact + RiesgoImpagados + RiesgoRecibidos + RiesgoNoRecibidos  + AnticiposFianzas + RiesgoAlquiler),0) AS RiesgoAcumulado FROM clientes_riesgos where IdCliente = cd.IdCliente) as riesgocli                                
                            WHERE cd.IdCliente =@IdCliente"

        Dim DMnew As New DataManager(ret.ConfToken.UserSecurity.ConnectionStrings("DataConnectionString"))
        Dim DT As DataTable = Nothing
        Dim respBloquea As Boolean = False

        Try

            ' The check is skipped entirely, returning False, when Ceesi_configuracion has a
            ' CRMLITE parameter row.
            If DMnew.GetValue("select COUNT(1) Lite from Ceesi_configuracion where Parametro='CRMLITE'") = 0 Then

                DT = DMnew.DataTable(Sql, New List(Of DbParameter) From {New SqlParameter("@IdCliente", If(IdCliente, ""))})

                For Each row As DataRow In DT.Rows
                    ' All three conditions must hold: the blocking parameter is true, the excess
                    ' is above 0, and the customer is not exempt. An excess of exactly 0 does not
                    ' block.
                    If row("ParamRiesgoCli") AndAlso row("RiesgoSobrepasado") > 0 AndAlso Not row("NoBloqueaRiesgo") Then
                        riesgo = row("RiesgoSobrepasado")
                        respBloquea = True
                    End If
                Next
            End If
            Return respBloquea
        Catch ex As Exception
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Called after a quote is signed. It first mails the representative. Then, only for a quote in
    ''' state 0, it moves the CRM state: signature state -2 on an unvised quote reopens it as CRM
    ''' state -2 with opportunity state 2, and state 1 accepts it with opportunity state 4. The
    ''' outcome is read from Ret.Success, which the called routines set.
    ''' </summary>
    Public Shared Function AceptarOfertaFirmada(Entity As EntityObject, Estado As Integer, ByRef Ret As ProcessHelper) As Boolean
        Try

            ' A failed mail stops the process before any state change and returns the Ret.Success
            ' that EnvioMailOfertaFirmada set, which is False.
            If EnvioMailOfertaFirmada(Entity, Ret) = False Then
                Return Ret.Success
            End If

            If Entity("IdEstado") = 0 Then
                Select Case Estado
                    Case -2
                        ' Se ha aceptado la oferta en la firma, pero está sin visar.
                        If Not Entity("Visado") Then
                            ' Applies only when the quote has not been vised. A vised quote with
                            ' signature state -2 is left unchanged.
                            CambiarEstadoOportunidad(Entity, False, 2, -2, "", -1, "", Ret, "")
                        End If

                    Case 1
                        ' La oferta se ha firmado siendo las condiciones visadas por el operador del expediente.
                        CambiarEstadoOportunidad(Entity, True, 4, 1, "", -1, "", Ret, "")
                End Select
            End If

            ' Any other signature state, or a quote not in state 0, changes nothing and returns
            ' the True left by the mail step.
            Return Ret.Success
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Notifies the quote's representative by mail that the quote was signed. The employee is
    ''' looked up by the Representante id, and a mail is sent only when the employee has an E_Mail
    ''' value. A missing representative or address is not an error, and Ret.Success is True unless
    ''' an exception is thrown.
    ''' </summary>
    Private Shared Function EnvioMailOfertaFirmada(Entity As EntityObject, ByRef Ret As ProcessHelper) As Boolean
        Try
            If Not Util.IsBlank(Entity("Representante").ToString()) Then
                ' The representative id is placed inside a SQL string literal, with single quotes
                ' doubled so an id containing a quote does not end the literal early.
                Dim Empleado As EntityObject = New EntityObject("crm_Empleado", "Empleados_Datos.IdEmpleado='" & Entity("Representante").ToString().Replace("'", "''") & "'", Ret.ConfToken)
                If Not Util.IsBlank(Empleado("E_Mail").ToString) Then
                    Dim link As String = ""
                    ' A link to the quote's edit page is added only when the AppPath setting
                    ' exists and is not blank. Otherwise the mail body has no link.
                    If OBRIVIA.Config.AppSettings.ContainsKey("AppPath") AndAlso Not Util.IsBlank(OBRIVIA.Config.AppSettings("AppPath").Value) Then
                        link = "<div><a href=""" & URL.GeObjecttUrlByType(URL.PageType.Edit, Entity.Name, Entity.Where, "", "", "") & """>Ir a la oferta</div>"
                        ' The page address is built relative to "~". Each "~" is replaced by the
                        ' AppPath value so the link in the mail is absolute.
                        link = link.Replace("~", OBRIVIA.Config.AppSettings("AppPath").Value.ToString())
                    End If

                    ' The subject and body both embed the quote's Descrip. The body also mentions
                    ' that the document is in the quote's document management, followed by the
                    ' optional link.
                    Mail.SendTemplateMail(Empleado("E_Mail").ToString, "La oferta " & Entity("Descrip").ToString & " ha sido firmada", "<div>La oferta " & Entity("Descrip").ToString & " ha sido firmada. Puede encontrar el documento asociado en la gestión documental de la oferta.</div>" & link, "", "")
                End If
            End If
            Ret.Success = True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
        End Try

        ' Returns Ret.Success, so the caller receives the same value whether it reads the return
        ' or Ret.
        Return Ret.Success
    End Function

End Class
