Imports OBRIVIA.Objects
Imports Newtonsoft.Json
Imports RestSharp
Imports OBRIVIA.Configuration
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Modules.Sessions
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Security
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Data
Imports OBRIVIA.Localization
Imports System.Data.OleDb
Imports System.IO
Imports OBRIVIA.Processing
Imports System.Text
Imports OBRIVIA.Utilities
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.UI

''' <summary>
''' Manages expense headers (crm_Gastos) and their lines (crm_Gastos_Lineas) by moving lines through
''' numeric states, creating expenses with up to five lines, and exporting lines to ERP tables along
''' with their attached files. The state codes are 0 (generated), -1 (rejected), 2 (accepted), 1
''' (sent to ERP and holding a ReferenciaExterna) and 3 (confirmed). The bulk methods rewrite every
''' line of one IdGasto with a single SQL UPDATE, while the per-line methods change one EntityObject
''' and save it with Update(True). Each public method reports its outcome through the ProcessHelper
''' it receives as well as through its Boolean result. Creation runs GenerarGastoFast or
''' GenerarGastoFastCol, then GenerarGastoDesdeObjetoFast, then InitLineaGasto, all inside one
''' transaction on a shared DataManager. The ERP export runs EnviarGastosAERP, then DameSubcuenta,
''' GetPathFromName and SetDocumentERP.
''' </summary>
Public Class Gasto

    ''' <summary>
    ''' Sets one state on every selected line, building an IN list from each row's IdDoc. A
    ''' rejection state (-1) also stores the reason, and any other state clears MotivoRechazo.
    ''' Errors are reported through Ret.WarningMessage rather than LastException.
    ''' </summary>
    Public Shared Function ModificarEstadoLineasSeleccionadas(Entity As EntityCollection, IdEstado As Object, MotivoEstado As Object, ByRef Ret As ProcessManager.ProcessHelper) As Boolean
        Dim trans As Translator = New Translator()
        Try

            ' The {0}/{1} template is used for every state except -1, which swaps in a
            ' three-placeholder template below.
            Dim sql = "Update crm_Gastos_Lineas set IdEstado = {0}, MotivoRechazo=null where IdDoc in ({1})"
            Dim cadena = ""
            ' With IdDoc values 5 and 7 the loop builds "5,7," and the Substring below trims the
            ' trailing comma to give "5,7".
            If Entity.Count > 0 Then
                For Each Fila As EntityObject In Entity
                    cadena = cadena & Fila("IdDoc") & ","
                Next
                ' This only runs when at least one row was appended, so cadena holds at least one
                ' comma and the Substring length is never negative.
                cadena = cadena.Substring(0, cadena.Length - 1)
            Else
                ' An empty selection counts as success with no SQL executed, so the client-side
                ' selection is not cleared either.
                Ret.Success = True
                Return True
            End If
            ' The reason text has its single quotes doubled because it is placed inside a SQL
            ' string literal. For example, "no es válido" stays as it is and "it's" becomes
            ' "it''s".
            If Convert.ToInt32(IdEstado) = -1 Then
                sql = "Update crm_Gastos_Lineas set IdEstado = {0}, MotivoRechazo = '{1}' where IdDoc in ({2})"
                sql = String.Format(sql, Convert.ToInt32(IdEstado), Convert.ToString(MotivoEstado).Replace("'", "''"), cadena)
            Else
                sql = String.Format(sql, Convert.ToInt32(IdEstado), cadena)
            End If
            ' ExecuteSql reports failure through DataManager.LastException rather than by
            ' throwing, so it is checked right after the call.
            Entity.DataManager.ExecuteSql(sql)
            If Not Entity.DataManager.LastException Is Nothing Then
                Throw New ArgumentException(trans.Translate("Error al modificar las líneas de gasto. ") & vbCrLf & Entity.DataManager.LastException.Message)
            Else
                ' On success this script clears the grid selection in the browser, so the updated
                ' lines are no longer marked.
                Ret.JSCode = "obrivia.selection.clear('crm_Gasto_Lineas')"
                Ret.Success = True
            End If
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.WarningMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Bulk-resets every line of the header's IdGasto that is in state 0, -1 or 2 back to 0 and
    ''' clears the rejection reason. Lines in states 1 and 3 are left untouched.
    ''' </summary>
    Public Shared Function RestablecerLineas(Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper)
        Dim trans As Translator = New Translator()
        ' The statement is built before the permission check, but it only runs after CanUpdate
        ' passes. It stamps the current user's Reference and the database server time.
        Dim strSQL As String = String.Format("Update crm_gastos_lineas set FechaModificacion=getdate(), ModificadoPorId={0}, MotivoRechazo=NULL, IdEstado=0 where IdEstado in (0,-1,2) AND IdGasto={1}", Entity.ConfToken.UserSecurity.Reference, Entity("IdGasto"))
        Try
            ' A missing permission is raised as an exception so that the shared Catch sets
            ' Success=False and stores it in LastException.
            If Not Entity.CanUpdate Then Throw New ArgumentException(trans.Translate("No se puede modificar la línea de gasto. Usted no tiene permisos.", eTranslation_Areas.Gastos))
            Entity.DataManager.ExecuteSql(strSQL)
            If Not Entity.DataManager.LastException Is Nothing Then Throw New ArgumentException("Error." & vbCrLf & Entity.DataManager.LastException.Message)
            Ret.Success = True
            Ret.SuccessMessage = trans.Translate("Líneas restablecidas con éxito", eTranslation_Areas.Gastos)
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            trans = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Bulk-confirms the header's lines, moving states 1 and 2 to 3. Lines in 0 or -1 cannot be
    ''' confirmed by this path.
    ''' </summary>
    Public Shared Function ConfirmarLineas(Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper)
        Dim trans As Translator = New Translator()
        ' This is the set-based form of what AvanzaEstadoLinea does per line for the same two
        ' source states.
        Dim strSQL As String = String.Format("Update crm_gastos_lineas Set FechaModificacion=getdate(), ModificadoPorId={0}, MotivoRechazo=NULL, IdEstado=3 where IdEstado in (1,2) And IdGasto={1}", Entity.ConfToken.UserSecurity.Reference, Entity("IdGasto"))
        Try
            If Not Entity.CanUpdate Then Throw New ArgumentException(trans.Translate("No se puede modificar la línea de gasto. Usted no tiene permisos.", eTranslation_Areas.Gastos))
            Entity.DataManager.ExecuteSql(strSQL)
            If Not Entity.DataManager.LastException Is Nothing Then Throw New ArgumentException("Error." & vbCrLf & Entity.DataManager.LastException.Message)
            Ret.Success = True
            Ret.SuccessMessage = trans.Translate("Líneas confirmadas con éxito", eTranslation_Areas.Gastos)
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            trans = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Bulk-accepts the header's lines, moving only state 0 to 2. Rejected lines must be reset
    ''' first through RestablecerLineas.
    ''' </summary>
    Public Shared Function AceptarLineas(Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper)
        Dim trans As Translator = New Translator()
        ' The filter IdEstado=0 makes the call idempotent, because lines that are already accepted
        ' are not stamped again.
        Dim strSQL As String = String.Format("Update crm_gastos_lineas Set FechaModificacion=getdate(), ModificadoPorId={0}, MotivoRechazo=NULL, IdEstado=2 where IdEstado=0 And IdGasto={1}", Entity.ConfToken.UserSecurity.Reference, Entity("IdGasto"))
        Try
            If Not Entity.CanUpdate Then Throw New ArgumentException(trans.Translate("No se puede modificar la línea de gasto. Usted no tiene permisos.", eTranslation_Areas.Gastos))
            Entity.DataManager.ExecuteSql(strSQL)
            If Not Entity.DataManager.LastException Is Nothing Then Throw New ArgumentException("Error." & vbCrLf & Entity.DataManager.LastException.Message)
            Ret.Success = True
            Ret.SuccessMessage = trans.Translate("Líneas aceptadas con éxito", eTranslation_Areas.Gastos)
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            trans = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Bulk-rejects the generated lines (state 0) of a header, setting -1 and storing the same
    ''' reason on each of them.
    ''' </summary>
    Public Shared Function RechazarLineas(Entity As EntityObject, MotivoRechazo As Object, ByVal Ret As ProcessManager.ProcessHelper)
        Dim trans As Translator = New Translator()
        ' The reason is embedded as a SQL literal, so its quotes are doubled. A null MotivoRechazo
        ' becomes an empty string through Convert.ToString.
        Dim strSQL As String = String.Format("Update crm_gastos_lineas Set FechaModificacion=getdate(), ModificadoPorId={0}, MotivoRechazo='{1}', IdEstado=-1 where IdEstado=0 AND IdGasto={2}", Entity.ConfToken.UserSecurity.Reference, Convert.ToString(MotivoRechazo).Replace("'", "''"), Entity("IdGasto"))
        Try
            If Not Entity.CanUpdate Then Throw New ArgumentException(trans.Translate("No se puede modificar la línea de gasto. Usted no tiene permisos.", eTranslation_Areas.Gastos))
            Entity.DataManager.ExecuteSql(strSQL)
            If Not Entity.DataManager.LastException Is Nothing Then Throw New ArgumentException("Error." & vbCrLf & Entity.DataManager.LastException.Message)
            Ret.Success = True
            Ret.SuccessMessage = trans.Translate("Líneas rechazadas correctamente", eTranslation_Areas.Gastos)
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            trans = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Confirms a single line, but only from accepted (2) or sent (1). AvanzaEstadoLinea turns both
    ''' of these into 3.
    ''' </summary>
    Public Shared Function ConfirmarLineaUsuario(Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper)
        Dim trans As Translator = New Translator()
        Try
            If Not Entity.CanUpdate Then
                Ret.Success = False
                Throw New ArgumentException(trans.Translate("No se puede modificar la línea de gasto. Usted no tiene permisos.", eTranslation_Areas.Gastos))
            End If
            Dim currentSupplyStatus = Entity("IdEstado")
            ' From any other state the method returns False while Ret.Success stays True, so the
            ' caller sees a warning and not an error.
            If currentSupplyStatus = 1 OrElse currentSupplyStatus = 2 Then
                Return AvanzaEstadoLinea(Entity, Ret)
            Else
                Ret.Success = True
                Ret.WarningMessage = trans.Translate("Solamente puede confirmar una línea aceptada", eTranslation_Areas.Gastos)
                Return False
            End If
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            trans = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Undoes confirmation of a single line. Only state 3 is allowed, and DeshacerEstadoLinea
    ''' decides whether it returns to 1 or 2.
    ''' </summary>
    Public Shared Function DesconfirmarLineaUsuario(Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper)
        Dim trans As Translator = New Translator()
        If Not Entity.CanUpdate Then
            Ret.Success = False
            Ret.WarningMessage = trans.Translate("No se puede modificar la línea de gasto. Usted no tiene permisos.", eTranslation_Areas.Gastos)
            Return False
        End If
        ' Unlike ConfirmarLineaUsuario, this check sits outside any Try, so an exception from the
        ' entity indexer reaches the caller.
        If Entity("IdEstado") = 3 Then
            Return DeshacerEstadoLinea(Entity, Ret)
        Else
            Ret.Success = False
            Ret.WarningMessage = trans.Translate("Solamente puede deshacer una línea confirmada", eTranslation_Areas.Gastos)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Advances one line to its next state and saves it, clearing the rejection reason and stamping
    ''' the modifier and the time.
    ''' </summary>
    Public Shared Function AvanzaEstadoLinea(ByVal Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper)
        Dim trans As Translator = New Translator()
        Try
            ' The mapping is 0 to 2 and 1 to 3 (adding 2), and -1 to 0 and 2 to 3 (adding 1). A
            ' rejected line therefore returns to generated and is not accepted directly.
            Select Case Entity("IdEstado")
                Case 0, 1
                    Entity("IdEstado") += 2
                Case -1, 2
                    Entity("IdEstado") += 1
                ' State 3 and any unknown value stop here before anything is changed or saved.
                Case Else
                    Throw New InvalidOperationException(trans.Translate("Estado de línea no contemplado en el proceso estándar", eTranslation_Areas.Gastos), Entity.LastException)
            End Select
            ' The reason is cleared on every advance, including -1 to 0, so a line that was
            ' rejected and then reopened carries no stale reason.
            Entity("MotivoRechazo") = DBNull.Value
            Entity("ModificadoPorId") = Entity.ConfToken.UserSecurity.Reference
            Entity("FechaModificacion") = DateTime.Now
            ' Update reports failure through its result and the entity's LastException, which is
            ' copied into Ret for the caller.
            If Entity.Update(True) Then
                Ret.Success = True
                Ret.SuccessMessage = trans.Translate("Línea modificada con éxito", eTranslation_Areas.Gastos)
                Return True
            Else
                Ret.LastException = Entity.LastException
                Ret.Success = False
                Return False
            End If
        Catch ex As Exception
            Ret.Success = False
            Ret.WarningMessage = ex.Message
            Return False
        Finally
            trans = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rejects one line from any state except -1, storing the reason. The reason is assigned as a
    ''' field value, so no quote doubling is needed as in the SQL-based methods.
    ''' </summary>
    Public Shared Function RechazarLinea(Entity As EntityObject, Motivo As String, ByVal Ret As ProcessManager.ProcessHelper)
        Dim trans As Translator = New Translator()
        Try
            If Not Entity.CanUpdate Then
                Ret.Success = False
                Ret.WarningMessage = trans.Translate("No se puede modificar la línea de gasto. Usted no tiene permisos.", eTranslation_Areas.Gastos)
                Return False
            End If
            ' A second rejection is refused so that the original reason and modification stamp are
            ' kept.
            If Entity("IdEstado") = -1 Then
                Throw New InvalidOperationException(trans.Translate("La línea ya ha sido rechazada", eTranslation_Areas.Gastos), Entity.LastException)
            End If

            ' This does not check for states 1 or 3, so a line that was sent or confirmed can also
            ' be rejected here.
            Entity("IdEstado") = -1
            Entity("MotivoRechazo") = Convert.ToString(Motivo)
            Entity("ModificadoPorId") = Entity.ConfToken.UserSecurity.Reference
            Entity("FechaModificacion") = DateTime.Now
            If Entity.Update(True) Then
                Ret.Success = True
                Ret.SuccessMessage = trans.Translate("Línea rechazada con éxito", eTranslation_Areas.Gastos)
                Return True
            Else
                Ret.LastException = Entity.LastException
                Ret.Success = False
                Return False
            End If
        Catch ex As Exception
            Ret.Success = False
            Ret.WarningMessage = ex.Message
            Return False
        Finally
            trans = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Steps one line back. State 1 is locked, 3 returns to 1 or 2 depending on whether it carries
    ''' an ERP reference, and every other state returns to 0.
    ''' </summary>
    Public Shared Function DeshacerEstadoLinea(Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper)
        Dim trans As Translator = New Translator()
        Try
            ' State 1 is set by EnviarGastosAERP once the line exists in the ERP, so it cannot be
            ' moved from here.
            If Entity("IdEstado") = 1 Then
                Throw New InvalidOperationException(trans.Translate("No se puede cambiar el estado de una línea sincronizada con otra aplicación", eTranslation_Areas.Gastos), Entity.LastException)
            End If

            If Entity("IdEstado") = 3 Then 'confirmado
                ' A non-blank ReferenciaExterna means the line was already exported, so undoing a
                ' confirmation restores 1 rather than 2.
                If Not Util.IsBlank(Entity("ReferenciaExterna")) Then
                    Entity("IdEstado") = 1
                Else
                    Entity("IdEstado") = 2
                End If
            Else
                ' This path covers 0, -1 and 2. For example, an accepted line (2) goes back to
                ' generated (0).
                Entity("IdEstado") = 0
            End If

            Entity("MotivoRechazo") = DBNull.Value
            Entity("ModificadoPorId") = Entity.ConfToken.UserSecurity.Reference
            Entity("FechaModificacion") = DateTime.Now
            If Entity.Update(True) Then
                Ret.Success = True
                Ret.SuccessMessage = trans.Translate("Línea modificada con éxito", eTranslation_Areas.Gastos)
                Return True
            Else
                Ret.LastException = Entity.LastException
                Ret.Success = False
                Return False
            End If
        Catch ex As Exception
            Ret.Success = False
            Ret.WarningMessage = ex.Message
            Return False
        Finally
            trans = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Has the same body as GenerarGastoFast. It resolves the source object and delegates all
    ''' creation to GenerarGastoDesdeObjetoFast.
    ''' </summary>
    Public Shared Function GenerarGastoFastCol(ByVal Entity As Object, aIdCliente As String, aIdOportunidad As Object, aDescrip As Object, aFecha As Date, aIdEmpleado As Integer, aIdTipo1 As Object, aCantidad1 As Integer, aImporte1 As Double, aTipoPago1 As Integer, aIdTipo2 As Object, aCantidad2 As Integer, aImporte2 As Object, aTipoPago2 As Object, aIdTipo3 As Object, aCantidad3 As Integer, aImporte3 As Object, aTipoPago3 As Object, aIdTipo4 As Object, aCantidad4 As Integer, aImporte4 As Object, aTipoPago4 As Object, aIdTipo5 As Object, aCantidad5 As Integer, aImporte5 As Object, aTipoPago5 As Object, ByVal Ret As ProcessManager.ProcessHelper) As Boolean
        Dim trans As Translator = New Translator()
        ' The client lookup always runs. A Nothing client id becomes an empty string, and quotes
        ' are doubled for the filter literal.
        Dim ObjCliente As EntityObject = New EntityObject("crm_Cliente", String.Format("Clientes_Datos.IdCliente='{0}'", If(aIdCliente, "").Replace("'", "''")), Entity.ConfToken)
        Try
            ' Only DBNull counts as "no opportunity". When an opportunity is present it replaces
            ' the client object, and GenerarGastoDesdeObjetoFast then takes IdCliente and
            ' IdOportunidad from it.
            If Not IsDBNull(aIdOportunidad) Then
                ObjCliente = New EntityObject("crm_Oportunidad", String.Format("crm_Oportunidades.IdOportunidad={0}", Convert.ToInt64(aIdOportunidad)), Entity.ConfToken)
            End If
            Return GenerarGastoDesdeObjetoFast(ObjCliente, aDescrip, aFecha, aIdEmpleado, aIdTipo1, aCantidad1, aImporte1, aTipoPago1, aIdTipo2, aCantidad2, aImporte2, aTipoPago2, aIdTipo3, aCantidad3, aImporte3, aTipoPago3, aIdTipo4, aCantidad4, aImporte4, aTipoPago4, aIdTipo5, aCantidad5, aImporte5, aTipoPago5, Ret)
        Catch ex As Exception
            Ret.Success = False
            Ret.WarningMessage = trans.Translate("No se pudo añadir el gasto")
            Ret.LastException = ex
            Return False
        Finally
            ObjCliente = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves the client or opportunity in the same way as GenerarGastoFastCol and delegates to
    ''' GenerarGastoDesdeObjetoFast.
    ''' </summary>
    Public Shared Function GenerarGastoFast(ByVal Entity As Object, aIdCliente As String, aIdOportunidad As Object, aDescrip As Object, aFecha As Date, aIdEmpleado As Integer, aIdTipo1 As Object, aCantidad1 As Integer, aImporte1 As Double, aTipoPago1 As Integer, aIdTipo2 As Object, aCantidad2 As Integer, aImporte2 As Object, aTipoPago2 As Object, aIdTipo3 As Object, aCantidad3 As Integer, aImporte3 As Object, aTipoPago3 As Object, aIdTipo4 As Object, aCantidad4 As Integer, aImporte4 As Object, aTipoPago4 As Object, aIdTipo5 As Object, aCantidad5 As Integer, aImporte5 As Object, aTipoPago5 As Object, ByVal Ret As ProcessManager.ProcessHelper) As Boolean
        Dim trans As Translator = New Translator()
        Dim ObjCliente As EntityObject = New EntityObject("crm_Cliente", String.Format("Clientes_Datos.IdCliente='{0}'", If(aIdCliente, "").Replace("'", "''")), Entity.ConfToken)
        Try
            If Not IsDBNull(aIdOportunidad) Then
                ObjCliente = New EntityObject("crm_Oportunidad", String.Format("crm_Oportunidades.IdOportunidad={0}", Convert.ToInt64(aIdOportunidad)), Entity.ConfToken)
            End If
            Return GenerarGastoDesdeObjetoFast(ObjCliente, aDescrip, aFecha, aIdEmpleado, aIdTipo1, aCantidad1, aImporte1, aTipoPago1, aIdTipo2, aCantidad2, aImporte2, aTipoPago2, aIdTipo3, aCantidad3, aImporte3, aTipoPago3, aIdTipo4, aCantidad4, aImporte4, aTipoPago4, aIdTipo5, aCantidad5, aImporte5, aTipoPago5, Ret)
        Catch ex As Exception
            Ret.Success = False
            Ret.WarningMessage = trans.Translate("No se pudo añadir el gasto")
            Ret.LastException = ex
            Return False
        Finally
            ObjCliente = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates one expense header and up to five lines in a single transaction. Any permission or
    ''' insert failure throws and rolls back both the header and the lines. On success it returns
    ''' script that opens the new expense in a popup.
    ''' </summary>
    Public Shared Function GenerarGastoDesdeObjetoFast(Entity As EntityObject, aDescrip As Object, aFecha As Date, aIdEmpleado As Integer, aIdTipo1 As Object, aCantidad1 As Integer, aImporte1 As Double, aTipoPago1 As Integer, aIdTipo2 As Object, aCantidad2 As Integer, aImporte2 As Object, aTipoPago2 As Object, aIdTipo3 As Object, aCantidad3 As Integer, aImporte3 As Object, aTipoPago3 As Object, aIdTipo4 As Object, aCantidad4 As Integer, aImporte4 As Object, aTipoPago4 As Object, aIdTipo5 As Object, aCantidad5 As Integer, aImporte5 As Object, aTipoPago5 As Object, ByVal Ret As ProcessManager.ProcessHelper) As Boolean
        Dim trans As Translator = New Translator()
        ' dm belongs to the header entity and is passed to every line, so all inserts share one
        ' connection and one transaction.
        Dim itemGasto As EntityObject = New EntityObject("crm_Gasto", Entity.ConfToken)
        Dim itemGastoLinea As EntityObject
        Dim dm As DataManager = itemGasto.DataManager

        Dim ColGastosLinea As New Collection

        Dim Result As Boolean = True
        Try
            ' The permission check runs before BeginTrans, so this early return has no transaction
            ' to undo. Here Ret.Success is set to True together with a warning.
            If Not itemGasto.CanInsert Then
                Ret.Success = Result
                Ret.WarningMessage = trans.Translate("No puede añadir gasto. Usted no tiene permisos.", eTranslation_Areas.Gastos)
                Return False
            End If
            Dim IdLinea As Integer = 0
            itemGasto("Fecha") = aFecha
            itemGasto("IdEmpleado") = aIdEmpleado
            itemGasto("IdCliente") = Entity("IdCliente")
            ' An IdOportunidad is copied only when the source is an opportunity or an actuación;
            ' for a client source it is left unset.
            If Entity.Name = "crm_Oportunidad" Or Entity.Name = "crm_Actuacion" Or Entity.Name = "crm_Actuacion_light" Then
                itemGasto("IdOportunidad") = Entity("IdOportunidad")
            End If
            itemGasto("IdEstado") = 0
            itemGasto("CreadoPorId") = Entity.ConfToken.UserSecurity.Reference
            itemGasto("ModificadoPorId") = Entity.ConfToken.UserSecurity.Reference
            itemGasto("FechaCreacion") = DateTime.Now
            itemGasto("FechaModificacion") = DateTime.Now
            itemGasto("Descrip") = aDescrip
            ' This stops the entity's own insert from opening a separate transaction, so the
            ' explicit BeginTrans below covers everything.
            itemGasto.UseTransactions = False
            dm.BeginTrans()
            ' The key is max+1, read under UPDLOCK and HOLDLOCK inside the open transaction, so
            ' concurrent creators wait until this one commits or rolls back. For example, a max of
            ' 120 gives 121, and an empty table gives 1.
            itemGasto("IdGasto") = itemGasto.DataManager.GetValue("Select isnull(max (IdGasto),0) +1 FROM crm_Gastos WITH (UPDLOCK, HOLDLOCK)")
            ' The first line number is computed the same way, and the line numbers are handed out
            ' in order in the loop below.
            IdLinea = CInt(itemGasto.DataManager.GetValue("Select isnull(max (IdGastoLinea),0)+1 FROM crm_Gastos_Lineas WITH (UPDLOCK, HOLDLOCK)"))
            If itemGasto.Insert(True) = True Then

                'Linea 1
                If Not aIdTipo1 = 0 Then
                    InitLineaGasto(ColGastosLinea, itemGasto, aIdTipo1, aTipoPago1, aCantidad1, aImporte1, dm)
                End If

                'Linea 2
                If Not IsDBNull(aIdTipo2) Then
                    InitLineaGasto(ColGastosLinea, itemGasto, Convert.ToInt32(aIdTipo2), Convert.ToInt32(aTipoPago2), Convert.ToInt32(aCantidad2), Convert.ToDouble(aImporte2), dm)
                End If

                'Linea 3
                If Not IsDBNull(aIdTipo3) Then
                    InitLineaGasto(ColGastosLinea, itemGasto, Convert.ToInt32(aIdTipo3), Convert.ToInt32(aTipoPago3), Convert.ToInt32(aCantidad3), Convert.ToDouble(aImporte3), dm)
                End If

                'Linea 4
                If Not IsDBNull(aIdTipo4) Then
                    InitLineaGasto(ColGastosLinea, itemGasto, Convert.ToInt32(aIdTipo4), Convert.ToInt32(aTipoPago4), Convert.ToInt32(aCantidad4), Convert.ToDouble(aImporte4), dm)
                End If

                'Linea 5
                If Not IsDBNull(aIdTipo5) Then
                    InitLineaGasto(ColGastosLinea, itemGasto, Convert.ToInt32(aIdTipo5), Convert.ToInt32(aTipoPago5), Convert.ToInt32(aCantidad5), Convert.ToDouble(aImporte5), dm)
                End If

                ' The lines are numbered as they are inserted. With IdLinea 41 and three lines,
                ' the lines get 41, 42 and 43.
                For Each itemGastoLinea In ColGastosLinea
                    itemGastoLinea("IdGastoLinea") = IdLinea
                    ' Any failure throws, and the Catch rolls back the header together with all
                    ' lines inserted earlier in this loop.
                    If Not itemGastoLinea.CanInsert Then
                        Result = False
                        Throw New InvalidOperationException(trans.Translate("No tiene permisos para añadir una línea de gasto"), Entity.LastException)
                    Else
                        If Not itemGastoLinea.Insert(True) Then
                            Result = False
                            Throw New InvalidOperationException(trans.Translate("Error al insertar la línea de gasto"), itemGastoLinea.LastException)
                        End If
                    End If
                    IdLinea += 1
                Next
            Else
                Throw New InvalidOperationException(trans.Translate("No se pudo generar el gasto"), itemGasto.LastException)
            End If

            ' Result can only be True here, because every failure path above throws. The commit is
            ' the point where the header and lines become visible and the key locks are released.
            If Result = True Then
                If Not dm Is Nothing AndAlso dm.InTrans Then dm.CommitTrans()
                Ret.Success = Result
                Ret.SuccessMessage = "Gasto generado con éxito"
                Ret.JSCode = String.Format("obrivia.nav.openPage('view', 'crm_Gasto', '(IdGasto = {0})', null, 'popup', false, null);", itemGasto("IdGasto"))
                Return True
            Else
                Throw New InvalidOperationException(trans.Translate("No se pudo generar el gasto"), Entity.LastException)
            End If

        Catch ex As Exception
            ' The rollback undoes the header and any lines already inserted. The InTrans check
            ' covers failures that happen before BeginTrans.
            If Not dm Is Nothing AndAlso dm.InTrans Then dm.RollbackTrans()

            Ret.Success = False
            Ret.WarningMessage = trans.Translate("No se pudo añadir el gasto")
            Ret.LastException = ex
            Return False
        Finally
            itemGasto = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one unsaved line from the header and adds it to aColeccion. The caller sets
    ''' IdGastoLinea and inserts it.
    ''' </summary>
    Public Shared Sub InitLineaGasto(ByRef aColeccion As Collection, aGasto As EntityObject, aIdTipo As Integer, aIdTipoPago As Integer, aUnidades As Double, aImporte As Double, ByRef ldm As DataManager)
        ' Creating the line on ldm makes its description lookup and its later insert run inside
        ' the caller's transaction.
        Dim itemGastoLinea As EntityObject = New EntityObject("crm_Gasto_Linea", aGasto.ConfToken, ldm)
        ' A quantity of 0 is treated as one unit, so the total is never forced to zero by a
        ' missing quantity.
        If aUnidades = 0 Then aUnidades = 1
        itemGastoLinea("IdGasto") = aGasto("IdGasto")
        itemGastoLinea("IdEstado") = 0
        itemGastoLinea("IdCliente") = aGasto("IdCliente")
        itemGastoLinea("IdOportunidad") = aGasto("IdOportunidad")
        itemGastoLinea("IdTipo") = aIdTipo
        ' The line description is copied from the expense type catalogue. A type missing from
        ' crm_Gastos_Tipos leaves whatever GetValue returns for no row.
        itemGastoLinea("Descrip") = itemGastoLinea.DataManager.GetValue(String.Format("select Descrip from crm_Gastos_Tipos where IdTipo = {0}", aIdTipo))
        itemGastoLinea("IdTipoPago") = aIdTipoPago
        itemGastoLinea("CreadoPorId") = aGasto("CreadoPorId")
        itemGastoLinea("ModificadoPorId") = aGasto("ModificadoPorId")
        itemGastoLinea("FechaCreacion") = DateTime.Now
        itemGastoLinea("FechaModificacion") = DateTime.Now
        itemGastoLinea("NumPersonas") = 1
        itemGastoLinea("Unidades") = aUnidades
        itemGastoLinea("ImporteUnidad") = aImporte
        ' For example, 3 units at 12.5 gives a total of 37.5, and 0 units at 12.5 becomes 1 × 12.5
        ' = 12.5.
        itemGastoLinea("ImporteTotal") = aUnidades * aImporte
        itemGastoLinea("Factura") = 0

        ' The Nothing key adds the item without a key, so the caller enumerates the lines in the
        ' order they were added.
        aColeccion.Add(itemGastoLinea, Nothing)

    End Sub

    ''' <summary>
    ''' Exports every CRM line in the configured state to TiposGastos_Lineas, marks each exported
    ''' line as state 1 with the ERP IdDoc as ReferenciaExterna, and copies its attached files. A
    ''' failed ERP insert stops at once, while a failed CRM update is collected and reported at the
    ''' end.
    ''' </summary>
    Public Shared Function EnviarGastosAERP(ByVal Entity As EntityCollection, ByVal Ret As ProcessManager.ProcessHelper) As Boolean
        ' Reads the application settings (crm_ExpensesToERP flags) from the configuration
        ' connection.
        Dim dm As DataManager = New DataManager("ConfConnectionString", False)
        Dim dm_Datos As DataManager = New DataManager(Ret.ConfToken.UserSecurity.ConnectionStrings("DataConnectionString"))
        ' dm_ERP uses the same data connection string as dm_Datos, and both are closed in Finally.
        Dim dm_ERP As DataManager = New DataManager(Ret.ConfToken.UserSecurity.ConnectionStrings("DataConnectionString"))

        Dim Lineas As EntityCollection = New EntityCollection("crm_Gastos", Ret.ConfToken)
        Dim Gastos As DataTable 'DataTable, donde se van a guardar todas las líneas de gastos, la que hay que enviar al ERP
        Dim EstadoERP As String = "0"

        Dim _Trans As Translator = New Translator()
        Try
            ' Checks the connection before any query is sent through it.
            If Not dm_Datos.canConnect Then
                Throw New ArgumentException(_Trans.Translate("Invalida la cadena de conexión de ERP. Revise la cadena de conexión de ERP."))
            End If

            ' Any payment type without an ERP reference blocks the whole export before any line is
            ' sent.
            If dm_ERP.GetValue("select count(1) from crm_Gastos_Pagos_Tipos where ReferenciaExterna Is null") > 0 Then
                Throw New ArgumentException(_Trans.Translate("Faltan ERP directos débito a valores de String. Revise la tabla crm_Gastos_Pagos_Tipos."))
            End If

            Dim Errores As StringBuilder = New StringBuilder
            ' The export only runs when the setting exists with the exact text 'true'.
            If dm.GetValue("select count(1) Valor from Settings where SettingName = 'crm_ExpensesToERP' and SettingValue = 'true'") = 0 Then
                Throw New ArgumentException(_Trans.Translate("El parámetro crm_ExpensesToERP no permite el envío de gastos al ERP o no está definido"))
            End If

            ' This is the CRM line state that marks lines as ready to send. It defaults to '0'
            ' when the setting is absent, and a non-numeric value is rejected before it is placed
            ' in the filter.
            EstadoERP = dm.GetValue("select isnull(max(SettingValue),'0') Valor from Settings where SettingName = 'crm_ExpensesToERPStateId'")
            If Not IsNumeric(EstadoERP) Then
                Throw New ArgumentException(_Trans.Translate("El valor del parámetro crm_ExpensesToERPStateId no es correcto o no está definido"))
            End If

            ' The view rows carry both CRM fields and ERP mappings (RETipoGasto, RETipoPago) for
            ' each line.
            Gastos = Lineas.GetDataView("Gastos_Sincronizacion_ERP", 0, 5000, String.Format("WHERE gl.IdEstado={0}", EstadoERP))

            For Each Fila As DataRow In Gastos.Rows
                Dim itemGastoAEnviarERP As EntityObject

                itemGastoAEnviarERP = New EntityObject("crm_GastoERP", Ret.ConfToken)

                ' Each ERP line id is max+1 read per row without a lock or transaction. For
                ' example, a max of 99 gives 100, and an empty table gives ISNULL(NULL,1) = 1.
                itemGastoAEnviarERP("IdLineaGasto") = dm_Datos.GetValue("Select ISNULL(MAX(IdLineaGasto)+1, 1) from TiposGastos_Lineas")
                itemGastoAEnviarERP("IdTipoGasto") = Fila("RETipoGasto")
                itemGastoAEnviarERP("NumGasto") = Fila("IdGastoLinea")
                itemGastoAEnviarERP("Fecha") = Fila("Fecha")
                ' For example, IdGasto 12 with document "FAC-001" gives "CRM Gastos 12 (FAC-001)".
                ' A blank document gives "CRM Gastos 12 ", and longer documents are cut to 20
                ' characters.
                itemGastoAEnviarERP("Documento") = "CRM Gastos " & Fila("IdGasto").ToString + IIf(Util.IsBlank(Fila("NumDocumento").ToString), " ", " (" + Left(Fila("NumDocumento").ToString, 20) + ")")
                itemGastoAEnviarERP("Descrip") = Fila("Cliente")
                itemGastoAEnviarERP("IdEmpresa") = 0
                itemGastoAEnviarERP("Importe") = Fila("ImporteTotal")
                itemGastoAEnviarERP("IdEmpleado") = Fila("IdEmpleado")
                itemGastoAEnviarERP("Cantidad") = Fila("Unidades")
                itemGastoAEnviarERP("ImporteUnit") = Fila("ImporteUnidad")
                itemGastoAEnviarERP("IdMoneda") = 1
                itemGastoAEnviarERP("Cambio") = 0
                itemGastoAEnviarERP("ImporteUnit_Moneda") = 0
                itemGastoAEnviarERP("Importe_Moneda") = 0
                ' DameSubcuenta returns "" on any error, so a missing subaccount does not stop the
                ' export.
                itemGastoAEnviarERP("SubCuenta") = DameSubcuenta(dm_Datos, Fila("IdEmpleado"), Fila("RETipoGasto"))

                ' The direct-debit field is set only when the payment type maps to an ERP value;
                ' otherwise the entity default is kept.
                If Not Util.IsBlank(Fila("RETipoPago").ToString()) Then
                    itemGastoAEnviarERP("IdDomiciliacionEmp") = Fila("RETipoPago").ToString()
                End If

                ' The ERP inserts are not wrapped in a transaction, so lines inserted before a
                ' later failure stay in the ERP.
                If itemGastoAEnviarERP.Insert(True) Then

                    Dim itemCrm_Gasto_Linea As New EntityObject("crm_Gasto_Linea", "IdGasto=" + Fila("IdGasto").ToString + " and IdGastoLinea=" + Fila("IdGastoLinea").ToString, Ret.ConfToken)
                    itemCrm_Gasto_Linea("IdEstado") = 1
                    ' The ERP document id stored here is what DeshacerEstadoLinea checks to decide
                    ' whether a confirmed line returns to state 1.
                    itemCrm_Gasto_Linea("ReferenciaExterna") = itemGastoAEnviarERP("IdDoc")

                    ' A failed CRM update is only collected in Errores, and the loop goes on to
                    ' the next line.
                    If Not itemCrm_Gasto_Linea.Update(True) Then
                        Errores.AppendLine($"Id {Fila("IdGasto").ToString} Line {Fila("IdGastoLinea").ToString} Date {Fila("Fecha").ToString} Empleado, {Fila("Nombre").ToString} Cliente: {Fila("Cliente").ToString}")
                    End If

                    ' Attachments are copied only when the CRM line has entries in the document
                    ' link table.
                    If CDbl(CStr(dm_Datos.GetValue($"Select count(IdDoc) AS Cont from Documentos_Tablas_CEESI Where Tabla = 'crm_gasto_linea' and IdDoc = {Fila("IdDoc")}"))) > 0 Then
                        Dim documents As EntityCollection = New EntityCollection("AHORA_Documentos_Tablas", "Documentos_Tablas_CEESI.Tabla = 'crm_Gasto_Linea' AND Documentos_Tablas_CEESI.IdDoc = " & Fila("IdDoc"), Ret.ConfToken)
                        For Each document As EntityObject In documents
                            Dim docName As String = dm_Datos.GetValue($"SELECT Nombre FROM Documentos_CEESI WHERE Id = '{document("Id")}'")
                            Dim pathName As String = dm_Datos.GetValue($"SELECT Documento FROM Documentos_Documento_CEESI WHERE Id = '{document("Id")}'")
                            ' The stored file name is resolved to a disk path through the
                            ' configured base folder and DamePathFicheros.
                            Dim path As String = GetPathFromName(dm_Datos, pathName)
                            Dim docType As String = dm_Datos.GetValue("SELECT TypeId FROM Documents_Objects_Config WHERE ObjectName = 'crm_Gasto_Linea'")
                            ' The whole file is loaded into memory and encoded so that
                            ' SetDocumentERP can decode and write it under a new name.
                            Dim base64 As String = Convert.ToBase64String(IO.File.ReadAllBytes(path))

                            ' The copy is linked to the ERP table name and to the new ERP line's
                            ' IdDoc, not to the CRM line.
                            SetDocumentERP("crm_Gasto_Linea", "TiposGastos_Linea", itemGastoAEnviarERP("IdDoc"), docName, docType, base64, "0", False, Ret.ConfToken, "")
                        Next
                    End If
                Else
                    ' A failed ERP insert ends the export at once, and the lines that follow this
                    ' one are not processed.
                    Ret.Success = False
                    Ret.LastException = itemGastoAEnviarERP.LastException
                    Errores.AppendLine($"Id {Fila("IdGasto").ToString} Line {Fila("IdGastoLinea").ToString} Date {Fila("Fecha").ToString} Empleado, {Fila("Nombre").ToString} Cliente: {Fila("Cliente").ToString}")
                    Return False
                End If
            Next
            ' Success is set here, but the Catch resets it to False when Errores below causes a
            ' throw.
            Ret.Success = True

            ' The collected CRM update failures become one exception listing every affected line.
            If Errores.Length > 0 Then
                Throw New ArgumentException(_Trans.Translate("Errors: ") & Errores.ToString())
            End If

            Ret.SuccessMessage = _Trans.Translate("Los gastos han sido enviados al ERP")
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            ' Both data connections are closed on every exit path, including the early Return
            ' False inside the loop.
            If Not dm_Datos Is Nothing Then
                dm_Datos.Close()
            End If

            If Not dm_ERP Is Nothing Then
                dm_ERP.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Looks up the ledger subaccount for an employee and expense type. The subaccount for the
    ''' employee's delegation (TDD) takes precedence over the generic one stored under IdDelegacion
    ''' -1 (TDG).
    ''' </summary>
    Private Shared Function DameSubcuenta(dm As DataManager, IdEmpleado As String, IdTipoGasto As String) As String
        Try
            ' ISNULL picks the delegation-specific value when it exists and falls back to the
            ' generic row otherwise.
            Return dm.GetValue($"SELECT  ISNULL(TDD.SubCuenta, TDG.SubCuenta) AS Subcuenta FROM Empleados_Datos ED INNER JOIN Departamentos D ON ED.IdDepartamento = D.IdDepartamento LEFT JOIN TiposGastos_Delegaciones TDG ON TDG.IdDelegacion = -1 LEFT JOIN TiposGastos_Delegaciones TDD ON TDD.IdDelegacion = D.IdDelegacion AND TDD.IdTipoGasto = TDG.IdTipoGasto where ed.IdEmpleado={IdEmpleado} and (IsNULL(TDG.IdTipoGasto, '') ='{IdTipoGasto}' OR IsNULL(TDG.IdTipoGasto, '') ='{IdTipoGasto}')", "Subcuenta").ToString()
        Catch ex As Exception
            ' Any lookup error, including no matching row, yields an empty subaccount instead of
            ' failing the export.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Deletes an expense header only when it has no lines in states 1, 2 or 3. Lines in 0 or -1 do
    ''' not block the delete.
    ''' </summary>
    Public Shared Function DeleteGasto(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean

        Dim trans As Translator = New Translator()
        Try
            If Not Entity.CanDelete Then
                Ret.LastException = New LocalizedException(trans.Translate("No tiene suficientes permisos para eliminar el gasto"), LocalizedException.SeverityTypes.Warning)
                Return False
            End If
            ' The line states are counted directly in SQL, so this check does not depend on any
            ' lines being loaded.
            Dim Sql As String = "select COUNT(1) as CantLin from crm_Gastos_Lineas where IdEstado in (1,2,3) and IdGasto = {0}"
            If Entity.DataManager.GetValue(String.Format(Sql, Entity("IdGasto"))) > 0 Then
                Ret.LastException = New LocalizedException(trans.Translate("No puede eliminar gastos que contengan líneas en estado aceptado, enviado o recibido"), LocalizedException.SeverityTypes.Warning)
                Return False
            Else
                ' Deletion goes through the framework's standard delete process for the entity's
                ' table.
                If Entity.DeleteProcess(Entity.TableName, ObjectSettings.eUpdateType.Standard) Then
                    Ret.Success = True
                    Return True
                Else
                    Ret.Success = False
                    Ret.LastException = Entity.LastException
                    Return False
                End If
            End If
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one line only when it is generated (0) or rejected (-1). A permission or state
    ''' refusal is returned as a warning-level LocalizedException.
    ''' </summary>
    Public Shared Function DeleteLineaGasto(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean
        Dim trans As Translator = New Translator()
        Try
            If Not Entity.CanDelete Then
                Ret.LastException = New LocalizedException(trans.Translate("No tiene suficientes permisos para eliminar la línea"), LocalizedException.SeverityTypes.Warning)
                Return False
            End If
            Dim currentSupplyStatus = Entity("IdEstado")
            ' States 1, 2 and 3 are protected because the line has been accepted, sent or
            ' confirmed.
            If Not (currentSupplyStatus = -1 OrElse currentSupplyStatus = 0) Then
                Ret.LastException = New LocalizedException(trans.Translate("Solamente puede eliminar líneas cuyo estado sea generada o rechazada"), LocalizedException.SeverityTypes.Warning)
                Return False
            End If
            If Entity.DeleteProcess(Entity.TableName, ObjectSettings.eUpdateType.Standard) Then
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
    ''' Saves an edited line but refuses a change to ImporteTotal once the line is in state 1, 2 or
    ''' 3. Other fields can still be edited in those states.
    ''' </summary>
    Public Shared Function UpdateLineaGasto(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean

        Dim trans As Translator = New Translator()
        Try
            If Not Entity.CanUpdate Then
                Ret.LastException = New LocalizedException(trans.Translate("Usted no tiene suficientes permisos para editar la línea"), LocalizedException.SeverityTypes.Warning)
                Return False
            End If
            ' Only the first row of the first table is inspected, and the original and current row
            ' versions are compared to detect an edit.
            Dim cambios As DataTable = Entity.GetData.Tables(0)
            ' DBNull converts to an empty string, so null-to-value and value-to-null changes are
            ' both caught by the IsNullOrEmpty checks.
            Dim currentImporte As String = Convert.ToString(cambios.Rows(0)("ImporteTotal", DataRowVersion.Original))
            Dim notCurrentImporte As String = Convert.ToString(cambios.Rows(0)("ImporteTotal", DataRowVersion.Current))
            Dim currentSupplyStatus = Entity("IdEstado")
            ' Numeric comparison ignores differences in formatting only. For example, "10" against
            ' "10.0" is allowed, while "10" against "12" is refused.
            If (currentSupplyStatus = 1 OrElse currentSupplyStatus = 2 OrElse currentSupplyStatus = 3) AndAlso currentImporte <> notCurrentImporte AndAlso (String.IsNullOrEmpty(currentImporte) OrElse String.IsNullOrEmpty(notCurrentImporte) OrElse CDbl(currentImporte) <> CDbl(notCurrentImporte)) Then
                Ret.LastException = New LocalizedException(trans.Translate("No puede modificar el importe de una línea aceptada o enviada"), LocalizedException.SeverityTypes.Warning)
                Return False
            End If
            If Entity.UpdateProcess(ObjectSettings.eUpdateType.Standard) Then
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
    ''' Stores a base64 file as a new document linked to ObjectNameERP/ObjectId. It inserts the
    ''' document, its file revision and its table link in one transaction, writes the file to disk,
    ''' and commits only after the write succeeds.
    ''' </summary>
    Private Shared Function SetDocumentERP(ObjectName As String, ObjectNameERP As String, ObjectId As String, DocumentName As String, DocumentType As String, Base64 As String, DefaultCategory As String, Optional IgnoreIfExists As Boolean = False, Optional ConfToken As ConfToken = Nothing, Optional CategoryId As String = "") As DocumentManager.DocumentResult
        ' Impersonation is started only around the disk write and is undone in Finally on every
        ' path.
        Dim imp As New Impersonate
        Dim dm As DataManager = Nothing
        Dim trans As Translator = New Translator()
        Try
            Dim rtValue As New DocumentManager.DocumentResult
            Dim itemDoc As New EntityObject("AHORA_Documento", ConfToken)
            Dim confObjects As New EntityObject("Documents_Object_Config", "ObjectName = '" + ObjectName + "'", ConfToken)
            dm = itemDoc.DataManager

            If itemDoc.CanInsert Then
                ' The allowed extensions are stored as a "|"-separated list for the object, for
                ' example ".pdf|.jpg". The special value ".*" accepts any extension.
                Dim exts As String = Convert.ToString(confObjects.DataManager.GetValue($"SELECT Extensions.Extensions FROM Documents_Objects_Config INNER JOIN Extensions ON Documents_Objects_Config.ExtensionId = Extensions.ExtensionId WHERE ObjectName = '{ObjectName}';"))
                Dim arrExts As String() = exts.ToLower.Split("|")
                ' The extension keeps its dot and is lowercased before matching, so "Recibo.PDF"
                ' gives ".pdf".
                Dim ext As String = If(DocumentName.Contains("."), DocumentName.Substring(DocumentName.LastIndexOf(".")).ToLower, "")

                If arrExts.Contains(ext) Or exts = ".*" Then
                    ' curExt drops the dot and keeps the original case, and the name part excludes
                    ' the extension. For example, "Recibo.PDF" gives the name "Recibo" with "PDF".
                    Dim curExt As String = DocumentName.Substring(DocumentName.LastIndexOf(".") + 1)
                    itemDoc("Nombre") = DocumentName.Substring(0, DocumentName.LastIndexOf("."))
                    itemDoc("Origen") = GetTypeFromExtension(dm, curExt)
                    itemDoc("FechaDocumento") = Now()
                    itemDoc("IdClasificacion") = 0

                    ' The transaction starts after the permission and extension checks, so a
                    ' rejected file leaves no rows behind.
                    dm.BeginTrans()

                    If itemDoc.Insert(True) Then

                        'INSERT Documento
                        Dim itemDocFile As New EntityObject("AHORA_Documento_Documento", ConfToken, dm)
                        ' The stored file name is built from the new document Id with revision
                        ' 1.0, for example "<Id>_1_0.pdf".
                        Dim vDocumento = itemDoc("Id").ToString() + "_1_0." + curExt
                        itemDocFile("Documento") = vDocumento
                        itemDocFile("Id") = itemDoc("Id")
                        itemDocFile("Revision_Entero") = "1"
                        itemDocFile("Cerrado") = True
                        itemDocFile("Revision_Decimal") = "0"

                        If itemDocFile.Insert(True) Then

                            'INSERT Documento_Tabla
                            Dim itemDocTable As New EntityObject("AHORA_Documento_Tabla", ConfToken, dm)
                            ' Links the document to the ERP table and record, not to the CRM
                            ' object used for the extension rules.
                            itemDocTable("Id") = itemDoc("id")
                            itemDocTable("Tabla") = ObjectNameERP
                            itemDocTable("IdDoc") = ObjectId

                            If itemDocTable.Insert(True) Then
                                ' The path is resolved on the same connection, so its lookup runs
                                ' inside the open transaction.
                                Dim filePath As String = GetPathFromName(dm, vDocumento)
                                Try
                                    Dim folder = filePath.Substring(0, filePath.LastIndexOf("\") + 1)
                                    Dim filebytes() As Byte = System.Convert.FromBase64String(Base64)
                                    ' The folder is created if needed, and the file is written
                                    ' under the impersonated identity.
                                    imp.startImpersonation()
                                    If Not IO.Directory.Exists(folder) Then
                                        IO.Directory.CreateDirectory(folder)
                                    End If

                                    IO.File.WriteAllBytes(filePath, filebytes)
                                Catch ex As Exception
                                    ' A failed write is rethrown, and the Finally then rolls back
                                    ' the three inserted rows.
                                    Throw New LocalizedException(ex, trans.Translate("Error writing the file on disk"))
                                End Try

                                ' The commit happens only after the file exists on disk, so no
                                ' database row points at a missing file.
                                If dm.InTrans Then dm.CommitTrans()
                                Dim dl As New Download

                                dl.Path = filePath
                                dl.DeleteAfterDownload = False
                                ' The returned download link stays valid for one hour, and the
                                ' file is kept after it is downloaded.
                                dl.ExpiredDate = Now.AddHours(1)

                                rtValue.downloadLink = dl.GetLink
                                rtValue.path = dl.GetLink
                                rtValue.name = DocumentName
                                rtValue.documentType = DocumentType
                                rtValue.docGuid = itemDocFile("Id").ToString()
                                rtValue.creationDate = Convert.ToDateTime(itemDoc("FechaDocumento"))
                                rtValue.categoryId = itemDoc("IdClasificacion").ToString
                                rtValue.origin = itemDoc("Origen").ToString
                                rtValue.iconClass = "fa fa-file-o"

                                Return rtValue
                            Else
                                Throw New LocalizedException(itemDocTable.LastException, trans.Translate("Error linking the document"))
                            End If

                        Else
                            Throw New LocalizedException(itemDocFile.LastException, trans.Translate("Error inserting the document"))
                        End If
                    Else
                        Throw New LocalizedException(itemDoc.LastException, trans.Translate("Error inserting the document"))
                    End If
                Else
                    Throw New LocalizedException(trans.Translate("File extension is not accepted"))
                End If
            Else
                ' A missing insert permission is returned as flags on the result rather than
                ' thrown.
                rtValue.documentError = True
                rtValue.permissionError = True
                Return rtValue
            End If
        Catch ex As Exception
            ' Errors are passed to LocalizedException.ThrowLocalizedException, and the Finally
            ' below still rolls back and undoes the impersonation.
            LocalizedException.ThrowLocalizedException(ex)
        Finally
            ' After a commit InTrans is false, so the rollback here only affects failed paths.
            If Not dm Is Nothing AndAlso dm.InTrans Then dm.RollbackTrans()
            imp.undoImpersonation()
        End Try
    End Function

    ''' <summary>
    ''' Builds the full disk path by adding the configured PATHFICHEROS base value to the database
    ''' function's result for the file name. Failures are wrapped in a LocalizedException.
    ''' </summary>
    Private Shared Function GetPathFromName(dm As DataManager, Name As String) As String
        Dim trans As Translator = New Translator()
        Try
            ' TOP 1 picks a single row if the setting appears more than once.
            Return dm.GetValue($"select top 1 Valor+dbo.DamePathFicheros('{Name}') from ceesi_configuracion where parametro='PATHFICHEROS'").ToString
        Catch ex As Exception
            Throw New LocalizedException(ex, trans.Translate("Error getting path"))
        End Try
    End Function

    ''' <summary>
    ''' Maps a file extension without its dot to a document origin, falling back to "Fichero" when
    ''' there is no match or the query fails.
    ''' </summary>
    Private Shared Function GetTypeFromExtension(dm As DataManager, DocumentType As String) As String
        Dim Type As Object

        Try
            Type = dm.GetValue($"Select Origen from Documentos_Tipo Where extension='{DocumentType}'")
            ' A blank result, such as an extension with no row, falls back to the generic
            ' "Fichero" origin.
            If Util.IsBlank(Type) Then
                Type = "Fichero"
            End If
        Catch ex As Exception
            Type = "Fichero"
        End Try

        Return Type.ToString
    End Function
End Class
