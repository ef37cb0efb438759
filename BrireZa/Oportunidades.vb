Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.Miscellaneous


Public Class Oportunidades
    ''' <summary>
    ''' Reassigns every opportunity in the collection to IdEmpleado with one UPDATE that also stamps
    ''' the modification date and the current user's security reference. The result mirrors
    ''' Ret.Success, and any error ends up in Ret.WarningMessage through the catch block.
    ''' </summary>
    Public Shared Function AsignarOportunidadesAEmpleado(ByVal Entity As EntityCollection, ByVal IdEmpleado As Integer, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim trans As New OBRIVIA.Localization.Translator
        Try


            ' Placeholder {0} receives the new employee, {1} the modifying user and {2} the
            ' comma-separated id list built below; all three are filled by the String.Format call
            ' further down.
            Dim strCommand As String = "Update crm_Oportunidades set AssignadoaId = {0}, FechaModificacion=getdate(), ModificadoPorId={1} where IdOportunidad in ({2})"
            Dim cIn As String = ""

            If Entity.Count > 0 Then

                For Each Objeto As EntityObject In Entity
                    ' Each id goes through Convert.ToInt64, so the IN list contains only numeric
                    ' text; for ids 5 and 12 the loop builds "5,12," before the trailing comma is
                    ' removed.
                    cIn = cIn & Convert.ToInt64(Objeto("IdOportunidad")) & ","
                Next
                ' Drops the trailing comma left by the loop. This cannot go below zero length
                ' because this branch runs only when Count is greater than zero, so at least one
                ' comma was appended.
                cIn = cIn.Substring(0, cIn.Length - 1)


            Else
                ' An empty collection counts as success without touching the database, and
                ' Ret.JSCode is left unchanged.
                Ret.Success = True
                Return True
            End If

            strCommand = String.Format(strCommand, Convert.ToInt32(IdEmpleado), Entity.ConfToken.UserSecurity.Reference, cIn)
            ' ExecuteSql does not raise database errors here; they are detected afterwards by
            ' inspecting DataManager.LastException.
            Entity.DataManager.ExecuteSql(strCommand)

            If Entity.DataManager.LastException IsNot Nothing Then
                ' A recorded database error is turned into an exception so the catch block reports
                ' the translated text plus the database message as a warning.
                Throw New ArgumentException(trans.Translate("Error al modificar las oportunidades. ", OBRIVIA.Localization.eTranslation_Areas.CRM) & vbCrLf & Entity.DataManager.LastException.Message)
            End If

            ' The client-side snippet clears the crm_Oportunidad selection only after a successful
            ' update.
            Ret.JSCode = "obrivia.selection.clear('crm_Oportunidad')"
            Ret.Success = True
            Return True

        Catch Generated_Exception As Exception
            Ret.Success = False
            Ret.WarningMessage = Generated_Exception.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Toggles the current user's follow mark on an opportunity. The crm_Oportunidad_a_seguir row
    ''' keyed by employee and opportunity is loaded; if none exists it is inserted, otherwise it is
    ''' deleted, so two consecutive calls restore the original state.
    ''' </summary>
    Public Shared Function SeguirOportunidad(ByVal Entity As EntityObject, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim trans As New OBRIVIA.Localization.Translator

        Try
            Dim idop As String = Entity("IdOportunidad").ToString

            With Ret.ConfToken
                Dim idEmpleado As String = .UserSecurity.Reference
                ' IsNew is true when the filter matches no stored row; the opportunity id is
                ' converted to Int64 before being placed in the filter text.
                Dim oportunidadFav As New EntityObject("crm_Oportunidad_a_seguir", String.Format("IdEmpleado={0} and IdOportunidad={1}", idEmpleado, Convert.ToInt64(idop)), Ret.ConfToken)
                If oportunidadFav.IsNew Then
                    oportunidadFav("IdEMpleado") = idEmpleado
                    oportunidadFav("IdOportunidad") = idop

                    ' On a failed save only LastException is copied; no message is set, unlike the
                    ' catch path, which sets WarningMessage.
                    If Not oportunidadFav.Update Then
                        Ret.LastException = oportunidadFav.LastException
                        Ret.Success = False
                        Return False
                    End If
                    Ret.Success = True
                    Ret.SuccessMessage = trans.Translate("Oportunidad marcada como favorita", OBRIVIA.Localization.eTranslation_Areas.CRM)
                    Return True
                Else
                    ' An existing row means the opportunity is already followed, so deleting it
                    ' unfollows it.
                    If Not oportunidadFav.Delete Then
                        Ret.LastException = oportunidadFav.LastException
                        Ret.Success = False

                        Return False
                    End If
                    Ret.Success = True
                    Ret.SuccessMessage = trans.Translate("Oportunidad desmarcada como favorita", OBRIVIA.Localization.eTranslation_Areas.CRM)
                    Return True

                End If

            End With

        Catch Generated_Exception As Exception
            Ret.Success = False
            Ret.WarningMessage = Generated_Exception.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Closes an open opportunity with a final state, motive and free-text reason. It checks update
    ''' permission, rejects states the code treats as closed, writes the closing fields and saves
    ''' through the stored-procedure update type.
    ''' </summary>
    Public Shared Function FinalizarOportunidad(ByVal Entity As EntityObject, ByVal IdEstado As Integer, ByVal IdMotivo As Integer, ByVal MotivoEstado As Object, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim trans As New OBRIVIA.Localization.Translator

        Try


            If Not Entity.CanUpdate Then

                Ret.Success = False
                Ret.LastException = New Exception(trans.Translate("No se puede actualizar la oportunidad. Usted no tiene permisos.", OBRIVIA.Localization.eTranslation_Areas.CRM))
                Return False
            End If

            ' States 4 and above, and -1, are the closed states per the error message. For
            ' example, IdEstado 2 passes, while 4, 5 or -1 return False. The Object values are
            ' compared late-bound.
            If Entity("IdEstado") >= 4 OrElse Entity("IdEstado") = -1 Then

                Ret.Success = False
                Ret.LastException = New Exception(trans.Translate("No se puede finalizar una oportunidad cerrada", OBRIVIA.Localization.eTranslation_Areas.CRM))
                Return False
            End If

            ' Only targets -1 and 4 force the success probability (0 and 100). Any other IdEstado
            ' keeps the current probability, and the parameter itself is not range-checked.
            If IdEstado = -1 Then
                Entity("ProbabilidadExito") = 0
            ElseIf IdEstado = 4 Then
                Entity("ProbabilidadExito") = 100
            End If
            Entity("IdEstado") = IdEstado
            ' Now.Date stores the day without a time part, both here and in FechaModificacion.
            Entity("FechaCierre") = Now.Date
            ' Util.ObjectToStr lets MotivoEstado arrive as any object and stores it as text.
            Entity("MotivoEstado") = Util.ObjectToStr(MotivoEstado)
            Entity("IdMotivo") = IdMotivo
            Entity("ModificadoPorId") = Ret.ConfToken.UserSecurity.Reference
            Entity("FechaModificacion") = Now.Date

            ' When the save fails, the entity's own exception is passed back and no success
            ' message is set.
            If Entity.UpdateProcess(ObjectSettings.eUpdateType.ERPStoredProcedure) Then
                Ret.Success = True
                Ret.SuccessMessage = trans.Translate("Oportunidad finalizada con éxito", OBRIVIA.Localization.eTranslation_Areas.CRM)
                Return True
            Else
                Ret.LastException = Entity.LastException
                Ret.Success = False
                Return False
            End If
        Catch Generated_Exception As Exception
            Ret.Success = False
            Ret.WarningMessage = Generated_Exception.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets any state without permission or closed-state checks and clears FechaCierre and
    ''' IdMotivo, the closing fields written by FinalizarOportunidad. MotivoEstado and
    ''' ProbabilidadExito are left as they are.
    ''' </summary>
    Public Shared Function CambiarEstado(ByVal Entity As EntityObject, ByVal IdEstado As Integer, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim trans As New OBRIVIA.Localization.Translator

        Try
            Entity("IdEstado") = IdEstado
            Entity("FechaCierre") = DBNull.Value
            Entity("ModificadoPorId") = Ret.ConfToken.UserSecurity.Reference
            Entity("FechaModificacion") = Now.Date
            Entity("IdMotivo") = DBNull.Value

            If Entity.UpdateProcess(ObjectSettings.eUpdateType.ERPStoredProcedure) Then
                Ret.Success = True
                Ret.SuccessMessage = trans.Translate("Oportunidad actualizada con éxito", OBRIVIA.Localization.eTranslation_Areas.CRM)
                Return True
            Else
                Ret.LastException = Entity.LastException
                Ret.Success = False
                Return False
            End If
        Catch Generated_Exception As Exception
            Ret.Success = False
            Ret.WarningMessage = Generated_Exception.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves an open opportunity one state forward. An already closed one returns True with only a
    ''' warning, unlike FinalizarOportunidad, which returns False in that case.
    ''' </summary>
    Public Shared Function AvanzarOportunidad(ByVal Entity As EntityObject, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim trans As New OBRIVIA.Localization.Translator

        Try


            If Not Entity.CanUpdate Then

                Ret.Success = False
                Ret.LastException = New Exception(trans.Translate("No se puede actualizar la oportunidad. Usted no tiene permisos.", OBRIVIA.Localization.eTranslation_Areas.CRM))
                Return False
            End If

            If Entity("IdEstado") >= 4 OrElse Entity("IdEstado") = -1 Then

                Ret.Success = True
                Ret.WarningMessage = trans.Translate("La oportunidad ya está finalizada", OBRIVIA.Localization.eTranslation_Areas.CRM)
                Return True
            End If
            ' Late-bound increment. For example, state 2 becomes 3, and 3 becomes 4, which the
            ' next call treats as closed. Reaching 4 this way sets neither FechaCierre nor
            ' ProbabilidadExito.
            Entity("IdEstado") = Entity("IdEstado") + 1
            Entity("ModificadoPorId") = Ret.ConfToken.UserSecurity.Reference
            Entity("FechaModificacion") = Now.Date

            If Entity.UpdateProcess(ObjectSettings.eUpdateType.ERPStoredProcedure) Then
                Ret.Success = True
                Ret.SuccessMessage = trans.Translate("Oportunidad cambiada de estado con éxito", OBRIVIA.Localization.eTranslation_Areas.CRM)
                Return True
            Else
                Ret.LastException = Entity.LastException
                Ret.Success = False
                Return False
            End If
        Catch Generated_Exception As Exception
            Ret.Success = False
            Ret.WarningMessage = Generated_Exception.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Save hook for opportunity edits. It blocks edits without permission and edits of
    ''' opportunities that were already closed before this edit.
    ''' </summary>
    Public Shared Function Update(ByVal Entity As EntityObject, ByVal Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim trans As New OBRIVIA.Localization.Translator

        Try


            If Not Entity.CanUpdate Then

                Ret.Success = False
                Ret.LastException = New Exception(trans.Translate("No se puede actualizar la oportunidad. Usted no tiene permisos.", OBRIVIA.Localization.eTranslation_Areas.CRM))
                Return False
            End If


            ' Reads the Original row version so the check sees the state as loaded, not as edited.
            ' An open opportunity edited into a closed state passes, while a closed one is
            ' rejected even if the edit reopens it.
            Dim estadoInicial As Integer = Entity.GetData.Tables(0).Rows(0)("IdEstado", DataRowVersion.Original)

            If estadoInicial >= 4 OrElse estadoInicial = -1 Then

                Ret.Success = False
                Ret.LastException = New Exception(trans.Translate("No se puede actualizar una oportunidad cerrada", OBRIVIA.Localization.eTranslation_Areas.CRM))
                Return False
            End If

            ' On failure the entity's own exception is replaced by a generic translated one.
            If Entity.UpdateProcess(ObjectSettings.eUpdateType.ERPStoredProcedure) Then
                Ret.Success = True
                Return True
            End If

            Ret.Success = False
            Ret.LastException = New Exception(trans.Translate("No se puede actualizar la oportunidad", OBRIVIA.Localization.eTranslation_Areas.CRM))
            Return False

        Catch Generated_Exception As Exception
            ' Both a translated warning and the raw exception are returned, so callers can show
            ' one and log the other.
            Ret.Success = False
            Ret.WarningMessage = trans.Translate("No se puede actualizar la oportunidad", OBRIVIA.Localization.eTranslation_Areas.CRM)
            Ret.LastException = Generated_Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Deletes an opportunity only if the user may delete it, it is not closed, and no offers or
    ''' follow-up records reference it. The checks run in that order, and the first failing check
    ''' returns False with its own message.
    ''' </summary>
    Public Shared Function Delete(ByVal Entity As EntityObject, ByVal Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim trans As New OBRIVIA.Localization.Translator
        Dim dm As OBRIVIA.Data.DataManager = Nothing

        Try

            If Not Entity.CanDelete Then

                Ret.Success = False
                Ret.LastException = New Exception(trans.Translate("No se puede borrar la oportunidad. Usted no tiene permisos.", OBRIVIA.Localization.eTranslation_Areas.CRM))
                Return False
            End If


            If Entity("IdEstado") >= 4 OrElse Entity("IdEstado") = -1 Then

                Ret.Success = False
                Ret.LastException = New Exception(trans.Translate("No se puede borrar una oportunidad cerrada", OBRIVIA.Localization.eTranslation_Areas.CRM))
                Return False
            End If

            ' dm is assigned only here, so an exception raised before this line leaves it Nothing
            ' and skips the rollback in the catch block.
            dm = Entity.DataManager
            Dim sql As String = "Select Count(IdOferta) CantOf from crm_Ofertas where CRM_IdOportunidad={0}"
            ' The count query returns a single row, and its CantOf alias is read below. If no
            ' DataSet comes back, the check is skipped.
            Dim ds As DataSet = dm.DataSet(String.Format(sql, Convert.ToInt64(Entity("IdOportunidad"))))

            If ds IsNot Nothing AndAlso ds.Tables(0).Rows(0)("CantOf") > 0 Then

                Ret.Success = False
                Ret.LastException = New Exception(trans.Translate("No se puede borrar una oportunidad con ofertas asociadas", OBRIVIA.Localization.eTranslation_Areas.CRM))
                Return False
            End If

            ' The same pattern counts Seguimiento rows that reference this opportunity.
            sql = "Select Count(IdOportunidad) CantOp from Seguimiento where IdOportunidad={0}"
            ds = dm.DataSet(String.Format(sql, Convert.ToInt64(Entity("IdOportunidad"))))

            If ds IsNot Nothing AndAlso ds.Tables(0).Rows(0)("CantOp") > 0 Then

                Ret.Success = False
                Ret.LastException = New Exception(trans.Translate("No se puede borrar una oportunidad con seguimientos asociadas", OBRIVIA.Localization.eTranslation_Areas.CRM))
                Return False
            End If


            ' The table name comes from the entity's own configuration, and a standard
            ' (non-stored-procedure) delete is used.
            If Entity.DeleteProcess(Entity.Configuration.TableName, ObjectSettings.eUpdateType.Standard) Then

                Ret.Success = True
                Return True
            End If

            Ret.Success = False
            Ret.LastException = New Exception(trans.Translate("No se puede borrar la oportunidad", OBRIVIA.Localization.eTranslation_Areas.CRM))
            Return False
        Catch Generated_Exception As Exception
            ' Rolls back only when a DataManager was obtained, it is inside a transaction, and the
            ' entity is configured to use transactions.
            If dm IsNot Nothing AndAlso dm.InTrans AndAlso Entity.UseTransactions Then dm.RollbackTrans()
            Ret.Success = False
            Ret.WarningMessage = trans.Translate("No se puede borrar la oportunidad", OBRIVIA.Localization.eTranslation_Areas.CRM)
            Ret.LastException = Generated_Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Creates an offer from an opportunity. After permission checks, either the lite routine is
    ''' delegated to, or customer data is copied into a new crm_Oferta. Session numbering parameters
    ''' are then added, the offer is inserted and the opportunity state is advanced. Finally the
    ''' offer description is updated and a script to open the offer is returned.
    ''' </summary>
    Public Shared Function CrearOferta(ByVal Entity As EntityObject, ByVal Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean

        Dim trans As New OBRIVIA.Localization.Translator
        ' The offer is built on the opportunity's DataManager, so its queries and saves go through
        ' that same data manager.
        Dim oferta As New EntityObject("crm_Oferta", Ret.ConfToken, Entity.DataManager)
        Dim strSql As String = ""
        Dim strSelect As String = ""
        Dim strFrom As String = ""
        Dim strWhere As String = ""

        Try
            ' Permission failures here report through WarningMessage, not LastException as in the
            ' other methods.
            If Not Entity.CanUpdate Then

                Ret.Success = False
                Ret.WarningMessage = trans.Translate("No se pudo cambiar el estado de la oportunidad. Usted no tiene permisos.", OBRIVIA.Localization.eTranslation_Areas.CRM)
                Return False
            End If

            If Not oferta.CanInsert Then

                Ret.Success = False
                Ret.WarningMessage = trans.Translate("No se puede crear la oferta. Usted no tiene permisos.", OBRIVIA.Localization.eTranslation_Areas.CRM)
                Return False
            End If

            'Comprobar si es CRMLITE
            strSql = "Select count(1) CRMLITE from Lornevan_configuracion where Parametro = 'CRMLITE'"
            ' If the configuration row is present, the lite routine's result is returned directly
            ' and nothing below runs.
            If Entity.DataManager.GetValue(strSql) > 0 Then
                Return CrearOferta_Lite(Entity, Ret)
            Else

                '--Select
                strSelect = "
            Select o.IdCliente, o.IdEmpresa
		    ,Descrip=left (isnull(o.Descrip,'sin descripción'),255)
		    ,CD.IdContacto,IdContactoFact=isnull (padre.IdContactoF, cd.IdContactoF)
		    ,cde.IdLista, IdListaRevision=l.Revision,IdEmpleado=o.AssignadoaId,IdMoneda=cde.IdMoneda,CambioEuros=M.ImporteVenta_EURO,CDE.FormaPago,CDE.IdIva,Representante=isnull(cdc.IdEmpleado,o.AssignadoaId)
		    ,CDE.RecEquivalencia
		    /*,FechaCaducidad=o.FechaEstamadCierre*/
            ,CDE.TipoFacturacion
		    ,cde.IdPortes, cde.Descuento, cde.IdTarifa, cde.ProntoPago, Visado=0
		    ,cdc.Origen, cd.Bloqueado"

                '--From
                strFrom = "
		    from crm_Oportunidades o
		    inner join Clientes_Datos cd on cd.IdCliente=o.IdCliente
		    inner join Clientes_Datos_Economicos cde on cde.idcliente=cd.IdCliente
		    inner join Clientes_Datos_Comerciales cdc on cdc.idcliente=cd.IdCliente	
		    INNER JOIN Moneda M ON cde.IdMoneda=M.IdMoneda
		    outer apply (select top 1 Revision from Listas_Precios_Cli where IdLista = cde.IdLista order by iddoc desc) l
		    left join Clientes_Datos padre on padre.IdCliente = cd.Padre		    
		    "

                '--Where
                strWhere = String.Format("where o.IdOportunidad={0}", Convert.ToInt64(Entity("IdOportunidad")))

                'IdTipoCli no está en todos los clientes
                strSql = "SELECT count (1) from sys.columns where [name] = 'IdTipoCli' and [object_id] = OBJECT_ID ('Ofertas_Cli_Cabecera')"
                ' The type column and its OUTER APPLY are appended only when Ofertas_Cli_Cabecera
                ' has an IdTipoCli column, keeping the column in the select list and the apply in
                ' the FROM part.
                If Entity.DataManager.GetValue(strSql) > 0 Then
                    strSelect &= ", IdTipoCli = isnull(tipocli.IdTipo,cd.IdTipo)"
                    strFrom &= " outer apply (Select IdTipo from [funDameTipoCli] (o.idcliente)) tipocli"
                End If

                strSql = strSelect & strFrom & vbCrLf & strWhere
                Dim dt As DataTable = Entity.DataManager.DataTable(strSql)
                ' No row means the customer joins failed. Any database error text is appended to
                ' the thrown message.
                If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                    Throw New ArgumentException(trans.Translate("No se encontró la cuenta relacionada a la oportunidad.", OBRIVIA.Localization.eTranslation_Areas.CRM) & If(Entity.DataManager.LastException IsNot Nothing, vbCrLf & Entity.DataManager.LastException.Message, ""))
                End If

                ' Every column of every returned row is copied, so if several rows come back the
                ' last one's values win.
                For Each dr As DataRow In dt.Rows
                    For Each col As DataColumn In dt.Columns
                        oferta(col.ColumnName) = dr(col.ColumnName)
                    Next
                Next

            End If


            ' Reads the current session's department, delegation, employee and company plus offer
            ' parameters. For SerieOferta: ParamDel=1 gives SerieP; otherwise ParamSpc=0 gives
            ' SerieP; otherwise SerieC=-1 gives SerieP; otherwise SerieC is used. For example,
            ' ParamDel=0, ParamSpc=1 and SerieC 'B' yield 'B'. Empty cost parameters become NULL.
            strSql = "            
            SELECT IdDepartamento , IdDelegacion, IdEmpleado,IdEmpresa 
            ,SerieOferta=case when ParamDel=1 then SerieP else case when ParamSpc=0 then SerieP else case when serieC=-1 then SerieP else serieC end end end
            ,CampoCoste = ccoste.ParamCampoCoste
            ,IdCentroCoste=ccosteCabGen.ParamCcosteCabGen
            ,ValidezNum=DiasValidez.ParamDiasValidez
            FROM Ahora_Sesion 	
            OUTER APPLY (select dbo.funDameSerie_Clientes ('Oferta','{0}') as SerieC) sc 
            outer apply (select valor as SerieP from dbo.funTblValorParametro ('SERIE_PEDIDO') ) sp
            outer apply (select Activo as ParamDel from dbo.funTblParametroActivo  ('OFERTAS_CONSIDERACIONES_DELEGACION') ) PDel
            outer apply (select Activo as ParamSpc from dbo.funTblParametroActivo ('SERIE_PEDIDOxCLIENTE')) pSC
            outer apply (select case when len(valor)=0 then null else valor end as ParamCampoCoste from dbo.funTblValorParametro ('OFERTAS_CAMPOCOSTE_DEFECTO')) ccoste
            outer apply (select case when len(valor)=0 then null else valor end as ParamCcosteCabGen from dbo.funTblValorParametro ('CENTROCOSTE_CAB_GENERICO')) ccosteCabGen
            outer apply (select valor as ParamDiasValidez from dbo.funTblValorParametro ('OFERTAS_CLI_DIASVALIDEZ')) DiasValidez
            WHERE Ahora_Sesion.IdDoc=dbo.funDameIdDocSesion()
            "
            ' The customer id is embedded as a string literal, with single quotes doubled so it
            ' stays one literal.
            strSql = String.Format(strSql, Util.ObjectToStr(Entity("IdCliente")).Replace("'", "''"))
            Dim dt2 As DataTable = Entity.DataManager.DataTable(strSql)
            If dt2 Is Nothing OrElse dt2.Rows.Count = 0 Then
                Throw New ArgumentException(trans.Translate("No se encontraron parámetros referentes a la numeración de la oferta.", OBRIVIA.Localization.eTranslation_Areas.CRM) & If(Entity.DataManager.LastException IsNot Nothing, vbCrLf & Entity.DataManager.LastException.Message, ""))
            End If

            ' These columns overwrite same-named values from the customer query, including
            ' IdEmpresa and IdEmpleado.
            For Each dr1 As DataRow In dt2.Rows
                For Each col As DataColumn In dt2.Columns
                    oferta(col.ColumnName) = dr1(col.ColumnName)
                Next
            Next

            oferta("Fecha") = DateTime.Now()


            ' The count runs before the insert, so only the opportunity's first offer gets
            ' CRM_Sincronizada set; later offers keep the field's default.
            If Entity.DataManager.GetValue(String.Format("select count(1) CantOfertas from crm_Ofertas where CRM_IdOportunidad={0}", Convert.ToInt64(Entity("IdOportunidad")))) = 0 Then
                oferta("CRM_Sincronizada") = True
            End If
            oferta("CRM_IdOportunidad") = Entity("IdOportunidad")
            oferta("CRM_CreadoPorId") = Ret.ConfToken.UserSecurity.Reference
            oferta("CRM_ModificadoPorId") = Ret.ConfToken.UserSecurity.Reference

            ' The expiry date is the later of today and the estimated close date. For example, an
            ' estimate five days ago yields today. IIf evaluates both branches.
            oferta("FechaCaducidad") = IIf(DateTime.Today > Entity("FechaEstamadCierre"), DateTime.Today, Entity("FechaEstamadCierre"))
            ' IdEmpleado ends up as the current user, overriding both values copied earlier.
            oferta("IdEmpleado") = Ret.ConfToken.UserSecurity.Reference

            ' NumOferta, IdOferta and Revision are read from the offer after this insert.
            If Not oferta.Insert() Then
                Throw New ArgumentException(trans.Translate("Se ha producido un error al crear la oferta.", OBRIVIA.Localization.eTranslation_Areas.CRM) & oferta.DataManager.LastException.ToString())
            End If

            'Control del Cambio de Estado
            If Entity("IdEstado") = 0 OrElse Entity("IdEstado") = 1 Then
                ' Only states 0 and 1 move to 2, but the opportunity is saved whatever its state.
                Entity("IdEstado") = 2
            End If
            If Not Entity.Update() Then
                Throw New ArgumentException(trans.Translate("Se ha producido un error al cambiar el estado de la oportunidad.", OBRIVIA.Localization.eTranslation_Areas.CRM) & Entity.LastException.ToString())
            End If


            ' The description becomes the opportunity's description plus the offer number. For
            ' example, "Renovación" and 37 give "Renovación #37", without the 255-character cap
            ' applied earlier.
            oferta("Descrip") = Entity("Descrip") & " #" & oferta("NumOferta").ToString
            If Not oferta.Update() Then
                Throw New ArgumentException(trans.Translate("Se ha producido un error al cambiar la descripción de la oportunidad.", OBRIVIA.Localization.eTranslation_Areas.CRM) & oferta.LastException?.ToString())
            End If

            Ret.Success = True
            ' The returned script opens the new offer's edit page as a popup, filtered by its
            ' IdOferta and Revision.
            Ret.JSCode = String.Format("obrivia.nav.openPage('edit','crm_Oferta','(Ofertas_Cli_Cabecera.IdOferta= {0}  AND Ofertas_Cli_Cabecera.Revision={1})',null,'popup',true);", oferta("IdOferta"), oferta("Revision"))
            Ret.SuccessMessage = trans.Translate("El proceso se ha ejecutado con éxito", OBRIVIA.Localization.eTranslation_Areas.CRM)
            Return True

        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lite path: a stored procedure generates the offer from the opportunity. IdOferta and
    ''' Revision are passed as 0 and read back from the same parameter collection afterwards to
    ''' build the script that opens the offer.
    ''' </summary>
    Public Shared Function CrearOferta_Lite(ByVal Entity As EntityObject, ByVal Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim trans As New OBRIVIA.Localization.Translator
        Try


            Dim parameters As New BaseCollection

            parameters.Add("IdOportunidad", Entity("IdOportunidad"))
            parameters.Add("IdOferta", 0)
            parameters.Add("Revision", 0)
            parameters.Add("IdOfertaCopia", 0)
            parameters.Add("RevOfertaCopia", 0)

            ' A failed procedure call is rethrown with the data manager's exception text.
            If Not Entity.DataManager.ExecuteStored("PCRM_Oportunidad_GenerarOferta", parameters) Then
                Throw New Exception(Entity.DataManager.LastException.ToString)
            End If

            ' Unlike CrearOferta, the opportunity is saved only when its state actually changes,
            ' and a failed save returns False instead of throwing. The non-short-circuit Or gives
            ' the same result here.
            If Entity("IdEstado") = 0 Or Entity("IdEstado") = 1 Then
                Entity("IdEstado") = 2
                If Not Entity.Update() Then
                    Ret.LastException = Entity.LastException
                    Ret.Success = False
                    Return False
                End If
            End If

            Ret.Success = True
            Ret.JSCode = String.Format("obrivia.nav.openPage('edit','crm_Oferta','(Ofertas_Cli_Cabecera.IdOferta= {0}  AND Ofertas_Cli_Cabecera.Revision={1})',null,'popup',true);", parameters("IdOferta"), parameters("Revision"))
            Ret.SuccessMessage = trans.Translate("El proceso se ha ejecutado con éxito", OBRIVIA.Localization.eTranslation_Areas.CRM)
            Return True

        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try


    End Function

End Class
