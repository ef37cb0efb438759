Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.Processing.ProcessManager
Imports OBRIVIA.Localization
Imports OBRIVIA.Utilities.ComponentesWeb
Imports System.Data.Common
Imports OBRIVIA.Configuration
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Web
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.DataTasks
Imports OBRIVIA.Utilities
Imports OBRIVIA.Config
Imports VB = Microsoft.VisualBasic
Imports Newtonsoft.Json
Imports System.Net
''' <summary>
''' Runs the server-side actions on CRM follow-up records stored in Seguimiento: insert, update,
''' delete, repeat, reschedule, pending toggles, and payment follow-ups linked to receivable
''' effects. Each public method reports through the ProcessHelper (Success, LastException, messages,
''' and sometimes JSCode that clears a client grid selection), and most return False on error
''' instead of throwing. Insert, Update and Delete queue changes in per-user Office and Google event
''' tables when those integrations are active; otherwise Insert and Update may mail a vCalendar
''' through _sendVcalOrganizador. GeneraAvisos turns due reminders into SysNotice rows, notice users
''' and outbox mails through two private helpers, which rethrow.
''' </summary>
Public Class Actuaciones

       ''' <summary>
       ''' Sets the payment classification Pcrm_IdClasificacion on every Conf_Clientes_Efectos row
       ''' whose effect matches the entity's Where filter, so the caller's selection decides which
       ''' rows change. The method returns True with Ret.Success set even when Util.IsBlank treats
       ''' the classification as blank and no SQL runs.
       ''' </summary>
       Public Shared Function CobrosUpdateClasificacion(ByVal Entity As Object, ByVal IdClasificacionCobro As Integer, ByRef Ret As ProcessHelper) As Boolean

           Try
               Dim Trans As New OBRIVIA.Localization.Translator

               ' {0} is the classification and {1} the caller's Where clause. The join on
               ' IdFactura and IdEfecto lets a clause written against Clientes_Efectos pick the
               ' matching rows in Conf_Clientes_Efectos.
               Dim sql As String = "UPDATE cce SET Pcrm_IdClasificacion='{0}' FROM Conf_Clientes_Efectos cce INNER JOIN Clientes_Efectos ON Clientes_Efectos.IdFactura=cce.IdFactura AND Clientes_Efectos.IdEfecto=cce.IdEfecto WHERE {1} "

               If Not Util.IsBlank(IdClasificacionCobro) Then

                   sql = String.Format(sql, IdClasificacionCobro, Entity.Where)
                   Entity.DataManager.ExecuteSql(sql)
                   ' ExecuteSql reports failure through LastException rather than by throwing, so
                   ' the code checks it here and turns it into an exception for the catch below.
                   If (Not Entity.DataManager.LastException Is Nothing) Then Throw New ArgumentException("Error al modificar la clasificación del cobro.")

               End If

               Ret.Success = True
               ' For a multi-row selection, the client grid crm_ERP_CobroPdte is told to clear its
               ' selection once the update has run.
               If (Entity.IsCollection) Then
                   Ret.JSCode = "obrivia.selection.clear('crm_ERP_CobroPdte');"
               End If
               Return True


           Catch ex As Exception
               ' Every failure ends here, including the one raised above: the exception goes back
               ' in Ret and the method returns False instead of throwing.
               Ret.Success = False
               Ret.LastException = ex
               Return False
           End Try

       End Function


       ''' <summary>
       ''' Entry point for collection selections. It passes every argument unchanged to
       ''' AddSeguimientoCobro, which handles both single entities and collections.
       ''' </summary>
       Public Shared Function AddSeguimientoCobroCol(ByVal Entity As Object, ByVal Clasificacion As Integer, ByVal Importe As Decimal,
                                       ByVal Comentario As String, ByVal Pendiente As Boolean, ByVal ToMails As Object, ByVal Informe As Object, EnviarJustificante As Boolean, aSubject As Object, aBody As Object, aPath As String, aFileName As String, ByRef Ret As ProcessHelper) As Boolean
           Return AddSeguimientoCobro(Entity, Clasificacion, Importe, Comentario, Pendiente, ToMails, Informe, EnviarJustificante, aSubject, aBody, aPath, aFileName, Ret)
       End Function

       ''' <summary>
       ''' Creates one payment follow-up action for the selected effects, links each effect to it,
       ''' and can mail a receipt. Importe is stored as the collected amount and Pendiente as the
       ''' open flag. aFileName may contain {{IdSeguimiento}}, which is replaced with the new id
       ''' once the insert has assigned it.
       ''' </summary>
       Public Shared Function AddSeguimientoCobro(ByVal Entity As Object, ByVal Clasificacion As Integer, ByVal Importe As Decimal,
                                               ByVal Comentario As String, ByVal Pendiente As Boolean, ByVal ToMails As Object, ByVal Informe As Object, EnviarJustificante As Boolean, aSubject As Object, aBody As Object, aPath As String, aFileName As String, ByRef Ret As ProcessHelper) As Boolean

           Try
               Dim Trans As New OBRIVIA.Localization.Translator

               ' Target of the link step: one Objetos_Seguimientos row per selected effect, with
               ' Objeto fixed to 'Efecto'.
               Dim sqlSeg As String = "INSERT INTO Objetos_Seguimientos (Objeto, IdDocObjeto, IdSeguimiento) "

               ' {0} is filled in later with the new follow-up id, so the SELECT yields one row
               ' per effect matched by the entity's Where filter.
               Dim sqlFrom As String = "SELECT 'Efecto',IdDoc,{0} FROM " & Entity.TableName & " WHERE " & Entity.Where

               ' All selected effects must belong to one customer, because the follow-up carries a
               ' single IdCliente. A count of two or more distinct IdCliente values stops the
               ' method before anything is written.
               If Entity.DataManager.GetValue("SELECT COUNT (DISTINCT IdCliente) as CantClientes FROM " & Entity.TableName & " WHERE " & Entity.Where) > 1 Then
                   Throw New LocalizedException("<h1>Ha seleccionado efectos de más de un cliente.</h1> Seleccione efectos de un único cliente.", LocalizedException.SeverityTypes.ProgrammerInformation)
               End If

               ' The new follow-up is built as a crm_Actuacion entity under the caller's
               ' configuration token.
               Dim eSeg As New EntityObject("crm_Actuacion", Ret.ConfToken)
               ' A single EntityObject carries IdCliente directly. A collection has no single row
               ' to read, so the customer comes from the first matching table row, which the check
               ' above guarantees is the only customer.
               If TypeName(Entity) = "EntityObject" Then
                   eSeg("IdCliente") = Entity("IdCliente")
               Else
                   eSeg("IdCliente") = Entity.DataManager.GetValue("SELECT TOP 1 (IdCliente) as IdCliente FROM " & Entity.TableName & " WHERE " & Entity.Where)
               End If
               ' Clave comes from the classification's configured key; the CASE expression turns a
               ' null or empty key into 'TASK'.
               eSeg("Clave") = eSeg.DataManager.GetValue("select case when len (isnull (Clave,''))=0 then 'TASK' else Clave end from Crm_Seguimiento_clasificacion_Claves where IdClasificacion=" & Clasificacion)
               eSeg("ClasificacionCrm") = Clasificacion
               eSeg("Pcrm_Cobro") = True
               eSeg("Pendiente") = Pendiente
               eSeg("Pcrm_ImporteCobrado") = Importe
               eSeg("Descrip") = Comentario
               ' The follow-up is assigned to the current user through their security reference.
               eSeg("IdEmpleado") = Ret.ConfToken.UserSecurity.Reference
               ' The link rows need the IdSeguimiento that Insert assigns, so linking can only
               ' happen after a successful insert.
               If eSeg.Insert() Then
                   sqlSeg = sqlSeg & String.Format(sqlFrom, eSeg("IdSeguimiento"))
                   Entity.DataManager.ExecuteSql(sqlSeg)
                   ' If linking fails, the new follow-up is deleted so that no action is left
                   ' without its effects, and then the error is raised.
                   If (Not Entity.DataManager.LastException Is Nothing) Then
                       eSeg.Delete()
                       Throw New ArgumentException("Error al relacionar el cobro con la acción generada.")
                   Else

                       ' Example: aFileName 'Justificante_{{IdSeguimiento}}.pdf' with new id 57
                       ' becomes 'Justificante_57.pdf'.
                       aFileName = Replace(aFileName.ToString, "{{IdSeguimiento}}", eSeg("IdSeguimiento"))
                       ' The receipt is sent only after both the insert and the linking have
                       ' succeeded. ToMails, subject, body and path are converted to text and
                       ' passed along with the new follow-up entity.
                       If EnviarJustificante Then
                           Mail.CobroEnviarJustificante(eSeg, Ret, Informe, ToMails.ToString, aSubject.ToString, aBody.ToString, aPath.ToString, aFileName, "")
                       End If
                   End If
                   Ret.Success = True
                   If (Entity.IsCollection) Then
                       Ret.JSCode = String.Format("obrivia.selection.clear('crm_ERP_CobroPdte');", Entity.Where)
                   End If
                   Ret.SuccessMessage = Trans.Translate("Actividad de cobro generada con éxito", eTranslation_Areas.CRM)
                   Return True
               Else
                   ' The insert failed, so its own exception is returned and the caller sees the
                   ' data-layer reason.
                   Ret.LastException = eSeg.LastException
                   Ret.Success = False
                   Return False
               End If


           Catch ex As Exception
               ' Errors from the customer check, the link step or the mail step all end here and
               ' return False.
               Ret.Success = False
               Ret.LastException = ex
               Return False
           End Try

       End Function

       ''' <summary>
       ''' Marks the follow-up as done by setting Pendiente to 0 and saving it. A missing update
       ''' permission is reported as a warning with Success True, so callers treat it as handled
       ''' rather than as an error. A save failure returns False with the entity's exception.
       ''' </summary>
       Public Shared Function QuitarPendiente(ByVal Entity As EntityObject, ByRef Ret As ProcessHelper) As Boolean

           Try
               Dim Trans As New OBRIVIA.Localization.Translator

               ' The flag is set before the permission check, so on the no-permission path the
               ' in-memory entity holds 0 even though nothing is saved.
               Entity("Pendiente") = 0
               If Not Entity.CanUpdate Then
                   Ret.Success = True
                   Ret.WarningMessage = Trans.Translate("No se pudo modificar la actuación, usted no tiene permisos", eTranslation_Areas.CRM)
                   Return True
               End If
               ' Update returns False on failure, and the entity's LastException then carries the
               ' reason.
               If Entity.Update Then
                   Ret.Success = True
                   Ret.SuccessMessage = Trans.Translate("Actuación marcada como realizada con éxito", eTranslation_Areas.CRM)
                   Return True
               Else
                   Ret.LastException = Entity.LastException
                   Ret.Success = False
                   Return False
               End If

           Catch ex As Exception
               Ret.Success = False
               Ret.LastException = ex
               Return False
           End Try

       End Function

       ''' <summary>
       ''' Mirror of QuitarPendiente: it sets Pendiente to 1 and saves, with the same permission
       ''' warning and failure handling.
       ''' </summary>
       Public Shared Function Pendiente(ByVal Entity As EntityObject, ByRef Ret As ProcessHelper) As Boolean

           Try
               Dim Trans As New OBRIVIA.Localization.Translator
               Entity("Pendiente") = 1
               If Not Entity.CanUpdate Then
                   Ret.Success = True
                   Ret.WarningMessage = Trans.Translate("No se pudo modificar la actuación, usted no tiene permisos", eTranslation_Areas.CRM)
                   Return True
               End If
               If Entity.Update Then
                   Ret.Success = True
                   Ret.SuccessMessage = Trans.Translate("Actuación marcada como pendiente", eTranslation_Areas.CRM)
                   Return True
               Else
                   Ret.LastException = Entity.LastException
                   Ret.Success = False
                   Return False
               End If

           Catch ex As Exception
               Ret.Success = False
               Ret.LastException = ex
               Return False
           End Try

       End Function

       ''' <summary>
       ''' Sets Pendiente on many follow-ups with one UPDATE statement instead of saving each
       ''' entity. Only items whose CanUpdate is true are included; the others are skipped without a
       ''' message. Example: Pendiente True and updatable ids 12 and 15 give 'Update Seguimiento set
       ''' Pendiente = 1 where IdSeguimiento in (12,15)'.
       ''' </summary>
       Public Shared Function MarcarPendienteCol(ByVal Entity As EntityCollection, Pendiente As Boolean, ByRef Ret As ProcessHelper) As Boolean

           Try
               Dim Trans As New OBRIVIA.Localization.Translator

               Dim sql As String = "Update Seguimiento set Pendiente = {0} where IdSeguimiento in ({1})"
               Dim sqlWhere As String = ""
               ' An empty collection succeeds with nothing to do, before any SQL is built.
               If Entity.Count > 0 Then
                   For Each e As EntityObject In Entity
                       If e.CanUpdate Then
                           ' Ids are joined with a trailing comma, which is cut off below.
                           sqlWhere = sqlWhere & e("IdSeguimiento") & ","
                       End If
                   Next
                   ' When every selected item fails the permission check there is nothing to
                   ' update. This is reported as a warning with Success True, not as an error.
                   If sqlWhere.Length = 0 Then
                       Ret.WarningMessage = Trans.Translate("Los registros marcados no cumplen la condición de seguridad", eTranslation_Areas.CRM)
                       Ret.Success = True
                       Return True
                   Else
                       sqlWhere = sqlWhere.Substring(0, sqlWhere.Length - 1)
                   End If
               Else
                   Ret.Success = True
                   Return True
               End If
               ' Convert.ToInt32 maps the Boolean to 1 or 0 for the SQL statement.
               sql = String.Format(sql, Convert.ToInt32(Pendiente), sqlWhere)
               Entity.DataManager.ExecuteSql(sql)
               ' Failures show up through LastException. Its message is appended to the translated
               ' text and thrown, so the catch returns it in Ret.
               If (Not Entity.DataManager.LastException Is Nothing) Then Throw New ArgumentException(Trans.Translate("Error al modificar las actuaciones", eTranslation_Areas.CRM) & vbCrLf & Entity.DataManager.LastException.Message)
               ' Clears the selection in the crm_actuacion grid after a successful bulk change.
               Ret.JSCode = "obrivia.selection.clear('crm_actuacion')"
               Ret.Success = True
               Return True

           Catch ex As Exception
               Ret.Success = False
               Ret.LastException = ex
               Return False
           End Try

       End Function


       ''' <summary>
       ''' Deletes many follow-ups with one DELETE, taking only items whose CanDelete is true. The
       ''' statement also requires CreadoPorId to equal the current user's reference. Among the
       ''' permitted items, only those created by this user are removed, and the rest are left in
       ''' place without a message.
       ''' </summary>
       Public Shared Function ElimninarCol(ByVal Entity As EntityCollection, ByRef Ret As ProcessHelper) As Boolean

           Try
               Dim Trans As New OBRIVIA.Localization.Translator

               Dim sql As String = "Delete from Seguimiento where CreadoPorId={0} AND IdSeguimiento in ({1})"
               Dim sqlWhere As String = ""
               If Entity.Count > 0 Then
                   For Each e As EntityObject In Entity
                       If e.CanDelete Then
                           sqlWhere = sqlWhere & e("IdSeguimiento") & ","
                       End If
                   Next
                   If sqlWhere.Length = 0 Then
                       Ret.WarningMessage = Trans.Translate("Los registros marcados no cumplen la condición de seguridad", eTranslation_Areas.CRM)
                       Ret.Success = True
                       Return True
                   Else
                       sqlWhere = sqlWhere.Substring(0, sqlWhere.Length - 1)
                   End If
               Else
                   Ret.Success = True
                   Return True
               End If
               ' {0} is the current user's security reference and {1} the comma-separated ids
               ' built above.
               sql = String.Format(sql, Entity.ConfToken.UserSecurity.Reference, sqlWhere)
               Entity.DataManager.ExecuteSql(sql)
               If (Not Entity.DataManager.LastException Is Nothing) Then Throw New ArgumentException(Trans.Translate("Error al eliminar las actuaciones", eTranslation_Areas.CRM) & vbCrLf & Entity.DataManager.LastException.Message)
               Ret.JSCode = "obrivia.selection.clear('crm_actuacion')"
               Ret.Success = True
               Return True

           Catch ex As Exception
               Ret.Success = False
               Ret.LastException = ex
               Return False
           End Try

       End Function

       ''' <summary>
       ''' Turns due reminders into notifications. It reads follow-ups with Aviso set, a
       ''' classification in (-1,1,2,3) and a reminder time no later than now. For each one whose
       ''' employee has a non-guest account, it saves a SysNotice and a SysNoticeUser link, queues a
       ''' mail when an SMTP sender is configured, and then clears Aviso. Rows whose employee has no
       ''' matching account keep Aviso set and are read again on the next run.
       ''' </summary>
       Public Shared Function GeneraAvisos(ByVal Entity As EntityObject, ByRef Ret As ProcessHelper) As Boolean


           ' Two connections are used: the data database for follow-ups and the configuration
           ' database for user accounts. Both are closed in Finally.
           Dim dm As New DataManager("DataConnectionString", False)
           Dim dmcnf As New DataManager("ConfConnectionString", False)
           ' The sender address is read from the system.net/mailSettings/smtp configuration
           ' section; when it is blank, no mails are queued.
           Dim smtpSection As System.Net.Configuration.SmtpSection = DirectCast(System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp"), System.Net.Configuration.SmtpSection)
           Dim Trans As New OBRIVIA.Localization.Translator
           Dim fromMail As String = smtpSection.From

           Try
               ' The query shapes each row like a notice. Title comes from the classification.
               ' Message is the description plus customer, contact, opportunity and offer details
               ' joined with <br>. ReminderTime is now and ExpiryTime one day later. The due test
               ' builds a datetime from FechaAviso as yyyymmdd (style 112) plus HoraAviso,
               ' defaulting to 00:00, so a reminder at 14:30 today qualifies once the clock passes
               ' 14:30.
               Dim sql As String = "select 'Aviso de ' + SC.Descrip  as [Title]
, Seguimiento.Descrip + ' <br>' + Isnull(Cliente,'') 
+ case when c.IdContacto is not null then ' <br>' + ' Contacto asociado: ' + isnull(c.Nombre,'') else '' end
+ case when o.IdOportunidad is not null then ' <br>' + ' Oportunidad #' + cast(isnull(o.IdOportunidad,0) as varchar) + ' ' + isnull(o.Descrip,'') else '' end
+ case when oferta.IdOferta is not null then ' <br>' + ' Oferta: ' + isnull(oferta.Descrip,'') else '' end
as [Message]
, cast(getdate() as smallDatetime) as ReminderTime
, cast(Dateadd(dd,1,getdate()) as smalldatetime) as ExpiryTime
, 0 as AllUsers, Seguimiento.IdEmpleado as currentReference
, 'app' as MethodName
, 'object' as TypeId
, 'edit' as PageTypeId
, 'crm_Actuacion' as ObjectName, IdSeguimiento
, 'Seguimiento.IdSeguimiento=' + convert(varchar,IdSeguimiento) as ObjectWhere

from Seguimiento
INNER JOIN Crm_Seguimiento_clasificacion SC on Seguimiento.ClasificacionCrm=SC.IdClasificacion
LEFT JOIN Clientes_Datos CD on Seguimiento.IdCliente=CD.IdCliente
LEFT JOIN Clientes_Contactos C on Seguimiento.IdCliente=C.IdCliente and Seguimiento.Idcontacto=C.IdContacto
Left JOIN Ofertas_Cli_Cabecera as oferta on Seguimiento.IdOferta=oferta.IdOferta and oferta.Activa=1
LEFT JOIN crm_Oportunidades o on Seguimiento.IdOportunidad=o.IdOportunidad

WHERE Aviso<>0 and SC.IdClasificacion in (-1,1,2,3) and convert(dateTime,convert(varchar(8),FechaAviso,112) + ' ' + isnull(HoraAviso,'00:00')) <= getdate() "

               ' All due rows are loaded first and then processed one at a time. An exception on
               ' any row stops the loop, while notices and flag changes already written for
               ' earlier rows remain.
               Dim tblInsert = dm.DataTable(sql)
               For Each dr As DataRow In tblInsert.Rows
                   ' A new SysNotice entity is created for each row under the caller's
                   ' configuration token.
                   Dim NoticeEntity As New EntityObject("SysNotice", Ret.ConfToken)

                   ' Title, Message, MethodName, ReminderTime, ExpiryTime, AllUsers and TypeId are
                   ' required. The check looks at the result's columns, so a missing column fails
                   ' the whole run on its first row. The fields after TypeId are copied only when
                   ' the query supplies them.
                   If (tblInsert.Columns.Contains("Title")) Then
                       NoticeEntity("Title") = dr("Title")
                   Else
                       Throw New ArgumentException(Trans.Translate("El título es obligatorio", eTranslation_Areas.CRM))
                   End If

                   If (tblInsert.Columns.Contains("Message")) Then
                       NoticeEntity("Message") = dr("Message")
                   Else
                       Throw New ArgumentException(Trans.Translate("El mensaje es obligatorio", eTranslation_Areas.CRM))
                   End If
                   If (tblInsert.Columns.Contains("MethodName")) Then
                       NoticeEntity("MethodName") = dr("MethodName")
                   Else
                       Throw New ArgumentException(Trans.Translate("El nombre del método es obligatorio", eTranslation_Areas.CRM))
                   End If
                   If (tblInsert.Columns.Contains("ReminderTime")) Then
                       NoticeEntity("ReminderTime") = dr("ReminderTime")
                   Else
                       Throw New ArgumentException(Trans.Translate("La hora de recordatorio es obligatoria", eTranslation_Areas.CRM))
                   End If
                   If (tblInsert.Columns.Contains("ExpiryTime")) Then
                       NoticeEntity("ExpiryTime") = dr("ExpiryTime")
                   Else
                       Throw New ArgumentException(Trans.Translate("Tiempo de expiración es obligatorio", eTranslation_Areas.CRM))
                   End If
                   If (tblInsert.Columns.Contains("AllUsers")) Then
                       NoticeEntity("AllUsers") = dr("AllUsers")
                   Else
                       Throw New ArgumentException(Trans.Translate("AllUsers es obligatorio", eTranslation_Areas.CRM))
                   End If
                   If (tblInsert.Columns.Contains("TypeId")) Then
                       NoticeEntity("TypeId") = dr("TypeId")
                   Else
                       Throw New ArgumentException(Trans.Translate("TypeId es obligatorio", eTranslation_Areas.CRM))
                   End If

                   ' Optional notice fields. Of these, the current query supplies PageTypeId,
                   ' ObjectName and ObjectWhere, which point the notice at crm_Actuacion with a
                   ' Where on its IdSeguimiento.
                   If (tblInsert.Columns.Contains("AfterClickEvent")) Then
                       NoticeEntity("AfterClickEvent") = dr("AfterClickEvent")
                   End If

                   If (tblInsert.Columns.Contains("CSSClass")) Then
                       NoticeEntity("CSSClass") = dr("CSSClass")
                   End If

                   If (tblInsert.Columns.Contains("Params")) Then
                       NoticeEntity("Params") = dr("Params")
                   End If
                   If (tblInsert.Columns.Contains("Url")) Then
                       NoticeEntity("Url") = dr("Url")
                   End If
                   If (tblInsert.Columns.Contains("TargetId")) Then
                       NoticeEntity("TargetId") = dr("TargetId")
                   End If
                   If (tblInsert.Columns.Contains("ProcessName")) Then
                       NoticeEntity("ProcessName") = dr("ProcessName")
                   End If
                   If (tblInsert.Columns.Contains("PageTypeId")) Then
                       NoticeEntity("PageTypeId") = dr("PageTypeId")
                   End If
                   If (tblInsert.Columns.Contains("PageName")) Then
                       NoticeEntity("PageName") = dr("PageName")
                   End If
                   If (tblInsert.Columns.Contains("ReportName")) Then
                       NoticeEntity("ReportName") = dr("ReportName")
                   End If
                   If (tblInsert.Columns.Contains("HelpId")) Then
                       NoticeEntity("HelpId") = dr("HelpId")
                   End If
                   If (tblInsert.Columns.Contains("ReportWhere")) Then
                       NoticeEntity("ReportWhere") = dr("ReportWhere")
                   End If
                   If (tblInsert.Columns.Contains("ObjectName")) Then
                       NoticeEntity("ObjectName") = dr("ObjectName")
                   End If
                   If (tblInsert.Columns.Contains("ObjectWhere")) Then
                       NoticeEntity("ObjectWhere") = dr("ObjectWhere")
                   End If
                   If (tblInsert.Columns.Contains("SQLSentence")) Then
                       NoticeEntity("SQLSentence") = dr("SQLSentence")
                   End If
                   If (tblInsert.Columns.Contains("SQLConStringId")) Then
                       NoticeEntity("SQLConStringId") = dr("SQLConStringId")
                   End If
                   If (tblInsert.Columns.Contains("WebComponent")) Then
                       NoticeEntity("WebComponent") = dr("WebComponent")
                   End If

                   If (tblInsert.Columns.Contains("TableName")) Then
                       NoticeEntity("TableName") = dr("TableName")
                   End If

                   ' InsertDate is stamped with the server's local time.
                   NoticeEntity("InsertDate") = Now

                   ' The follow-up's employee reference is matched against AspnetUsers, skipping
                   ' guest profiles; TOP(1) takes one account if several share the reference. Id
                   ' and Email come from two separate queries with the same filter.
                   Dim UserId As String = dmcnf.GetValue("Select top(1) Id from AspnetUsers where Reference='" & dr("currentReference").ToString & "' and ProfileName <> 'guest'")
                   Dim UserMail As String = dmcnf.GetValue("Select top(1) Email from AspnetUsers where Reference='" & dr("currentReference").ToString & "' and ProfileName <> 'guest'")
                   ' Nothing is written for a row without a matching user, which is why its Aviso
                   ' flag stays set.
                   If (Util.IsBlank(UserId) = False) Then
                       ' The notice must be saved first, because the NoticeId assigned on save is
                       ' what links the notice user.
                       If NoticeEntity.Update() Then
                           InsertNoticeUsers(NoticeEntity("NoticeId").ToString(), UserId, dr("currentReference"), dmcnf, Ret.ConfToken)
                           ' A mail copy is queued only when a sender address is configured. It
                           ' carries the notice's title and message and points back to the same
                           ' object.
                           If Not Util.IsBlank(fromMail) Then
                               InsertMails(Ret.ConfToken, NoticeEntity("Message").ToString, NoticeEntity("Title").ToString, UserMail, "CRM", fromMail, "", "", UserId, Now, NoticeEntity("ObjectName").ToString, NoticeEntity("ObjectWhere").ToString)
                           End If
                           ' Aviso is cleared last, so a failure in the notice, user-link or mail
                           ' steps leaves the reminder due for the next run.
                           dm.ExecuteSql("update Seguimiento set Aviso=0 where IdSeguimiento=" & dr("IdSeguimiento"))
                       Else
                           ' A failed notice save is rethrown with the entity's exception as the
                           ' inner exception, which ends the run.
                           Throw New InvalidOperationException(NoticeEntity.LastException.Message, NoticeEntity.LastException)
                       End If
                   End If
               Next

               Ret.Success = True
               Return True

           Catch ex As Exception
               Ret.Success = False
               Ret.LastException = ex
               Return False
           Finally
               ' Both DataManagers are closed on every path, including exits through the catch.
               If dm IsNot Nothing Then
                   dm.Close()
               End If
               If dmcnf IsNot Nothing Then
                   dmcnf.Close()
               End If
           End Try
       End Function

       ''' <summary>
       ''' Queues one mail in sysOutboxMail with status Pending; nothing is sent here. Any failure
       ''' is wrapped in an InvalidOperationException with a translated message and the original as
       ''' the inner exception, so the caller's catch records it and stops.
       ''' </summary>
       Private Shared Function InsertMails(ByVal aConfToken As ConfToken, ByVal Body As String, ByVal Subject As String, ByVal ToStr As String, ByVal FromName As String, ByVal FromEmail As String, ByVal CC As String, ByVal Replyto As String, ByVal UserId As String, ByVal SendDate As Date, ByVal ObjectName As String, ByVal ObjectWhere As String) As Boolean
           Dim Trans As New OBRIVIA.Localization.Translator
           Try
               Dim MailEntity As New EntityObject("sysOutboxMail", aConfToken)
               MailEntity("FromName") = FromName
               MailEntity("FromEmail") = FromEmail
               MailEntity("To") = ToStr
               MailEntity("CC") = CC
               MailEntity("Subject") = Subject
               MailEntity("Body") = Body
               MailEntity("UserId") = UserId
               MailEntity("SendDate") = SendDate
               MailEntity("ReplyTo") = Replyto
               MailEntity("ObjectName") = ObjectName
               MailEntity("ObjectWhere") = ObjectWhere
               ' Pending is the status the mail row is stored with, marking it as not yet sent.
               MailEntity("Status") = CRMMail.eOutboxMailStatus.Pending

               ' Update saves the new mail row. When it returns False, its LastException is
               ' rethrown into the wrapping catch.
               If (MailEntity.Update()) Then
                   Return True
               Else
                   Throw New InvalidOperationException(MailEntity.LastException.Message, MailEntity.LastException)
               End If

           Catch ex As Exception
               Throw New InvalidOperationException(Trans.Translate("Error al insertar los Emails", eTranslation_Areas.CRM), ex)
           End Try
       End Function

       ''' <summary>
       ''' Links a saved notice to one user through a SysNoticeUser row holding the notice id, user
       ''' id and employee reference. A blank user id skips the insert and still returns True.
       ''' Failures are wrapped and rethrown as in InsertMails.
       ''' </summary>
       Private Shared Function InsertNoticeUsers(ByVal NoticeId As String, ByVal UsersId As String, ByVal CurrentReference As String, ByVal dmcnf As DataManager, ByVal aConftoken As ConfToken) As Boolean
           Dim Trans As New OBRIVIA.Localization.Translator
           Try

               If (Util.IsBlank(UsersId) = False) Then

                   Dim NoticeUsersEntity As New EntityObject("SysNoticeUser", aConftoken)
                   NoticeUsersEntity("NoticeId") = NoticeId
                   NoticeUsersEntity("UserId") = UsersId
                   NoticeUsersEntity("currentReference") = CurrentReference
                   If (NoticeUsersEntity.Update) Then

                       Return True
                   Else
                       Throw New InvalidOperationException(NoticeUsersEntity.LastException.Message, NoticeUsersEntity.LastException)

                   End If

               End If
               Return True

           Catch ex As Exception
               Throw New InvalidOperationException(Trans.Translate("Error al insertar notificaciones", eTranslation_Areas.CRM), ex)
           End Try
       End Function


       ''' <summary>
       ''' Saves an edited follow-up through the ERP stored-procedure path and then keeps calendars
       ''' in step. Before saving, it fills in whichever half of the customer/contact pair is
       ''' missing. After a successful save, it flags Office and Google event rows for the assigned
       ''' employee. Only when neither integration applies does it mail a vCalendar, and only if a
       ''' calendar-relevant field changed. A missing permission, a 'PMA' key or a save failure
       ''' returns False with a warning.
       ''' </summary>
       Public Shared Function Update(ByVal Entity As OBRIVIA.Objects.EntityObject, ByVal Ret As ProcessHelper) As Boolean
           Dim dm As DataManager = Nothing
           ' Configuration-database connection for user lookups, closed in Finally. dm is the
           ' entity's own manager and is not closed here.
           Dim dmcnf As New DataManager("ConfConnectionString", False)

           Dim Trans As New OBRIVIA.Localization.Translator
           Dim VCalAsociadoAGoogle As Boolean = False
           Dim VCalAsociadoAOffice As Boolean = False
           Dim Vcal As Boolean = False

           ' Vcal is True when any of eleven calendar-visible columns differs between the current
           ' and original row versions: key, description, classification, employee, customer,
           ' contact, notes, location, date, start time and end time. Values are compared as text,
           ' so a change between null and an empty string does not count as a change.
           If Entity.GetData.Tables(0).Rows(0).Item("Clave", DataRowVersion.Current).ToString <> Entity.GetData.Tables(0).Rows(0).Item("Clave", DataRowVersion.Original).ToString _
           OrElse Entity.GetData.Tables(0).Rows(0).Item("Descrip", DataRowVersion.Current).ToString <> Entity.GetData.Tables(0).Rows(0).Item("Descrip", DataRowVersion.Original).ToString _
           OrElse Entity.GetData.Tables(0).Rows(0).Item("ClasificacionCRM", DataRowVersion.Current).ToString <> Entity.GetData.Tables(0).Rows(0).Item("ClasificacionCRM", DataRowVersion.Original).ToString _
           OrElse Entity.GetData.Tables(0).Rows(0).Item("IdEmpleado", DataRowVersion.Current).ToString <> Entity.GetData.Tables(0).Rows(0).Item("IdEmpleado", DataRowVersion.Original).ToString _
           OrElse Entity.GetData.Tables(0).Rows(0).Item("IdCliente", DataRowVersion.Current).ToString <> Entity.GetData.Tables(0).Rows(0).Item("IdCliente", DataRowVersion.Original).ToString _
           OrElse Entity.GetData.Tables(0).Rows(0).Item("IdContacto", DataRowVersion.Current).ToString <> Entity.GetData.Tables(0).Rows(0).Item("IdContacto", DataRowVersion.Original).ToString _
           OrElse Entity.GetData.Tables(0).Rows(0).Item("Observaciones", DataRowVersion.Current).ToString <> Entity.GetData.Tables(0).Rows(0).Item("Observaciones", DataRowVersion.Original).ToString _
           OrElse Entity.GetData.Tables(0).Rows(0).Item("Ubicacion", DataRowVersion.Current).ToString <> Entity.GetData.Tables(0).Rows(0).Item("Ubicacion", DataRowVersion.Original).ToString _
           OrElse Entity.GetData.Tables(0).Rows(0).Item("Fecha", DataRowVersion.Current).ToString <> Entity.GetData.Tables(0).Rows(0).Item("Fecha", DataRowVersion.Original).ToString _
           OrElse Entity.GetData.Tables(0).Rows(0).Item("Hora", DataRowVersion.Current).ToString <> Entity.GetData.Tables(0).Rows(0).Item("Hora", DataRowVersion.Original).ToString _
           OrElse Entity.GetData.Tables(0).Rows(0).Item("HoraFin", DataRowVersion.Current).ToString <> Entity.GetData.Tables(0).Rows(0).Item("HoraFin", DataRowVersion.Original).ToString _
            Then
               Vcal = True
           End If

           Try

               ' Unlike QuitarPendiente, a missing update permission here is a failure: Success is
               ' False and the method returns False.
               If Not Entity.CanUpdate Then
                   Ret.Success = False
                   Ret.WarningMessage = Trans.Translate("No se pudo modificar la actuación, usted no tiene permisos", eTranslation_Areas.CRM)
                   Return False
               End If
               dm = Entity.DataManager

               ' Follow-ups with the key 'PMA' are rejected on this path before any lookups or
               ' saving.
               If Entity("Clave") = "PMA" Then
                   Ret.Success = False
                   Ret.WarningMessage = Trans.Translate("No se pueden insertar PMA", eTranslation_Areas.CRM)
                   Return False
               End If

               ' Fills in whichever of customer and contact is missing. With a customer and no
               ' contact, the customer's default IdContacto from Clientes_Datos is used.
               If Not Util.IsBlank(Entity("IdCliente")) Then
                   'Obtener el contacto por defecto, cuando el seguimiento está asociado a un cliente.
                   If Util.IsBlank(Entity("IdContacto")) Then
                       Entity("IdContacto") = Entity.DataManager.GetValue($"Select IdContacto from Clientes_Datos Where IdCliente='{TextoSql(Entity("IdCliente"))}'", "IdContacto")
                   End If
               Else

                   'Obtener cliente en el caso de tener contacto.
                   If Not Util.IsBlank(Entity("IdContacto")) Then
                       ' With only a contact, the customer is looked up through contactos_objetos,
                       ' first where the contact is attached as 'Cliente' and then as 'Planta'. If
                       ' neither lookup finds one, IdCliente becomes '0'. Example: a contact
                       ' linked only as 'Planta' gets the IdCliente of the Clientes_Datos row
                       ' whose IdDoc is that link's IdDocObjeto.
                       Entity("IdCliente") = Entity.DataManager.GetValue($"Select IdCliente from Clientes_Datos Where IdDoc=(Select IdDocObjeto From contactos_objetos Where Objeto='Cliente' and IdContacto='{TextoSql(Entity("IdContacto"))}')", "IdCliente")
                       If Util.IsBlank(Entity("IdCliente")) Then
                           Entity("IdCliente") = Entity.DataManager.GetValue($"Select IdCliente from Clientes_Datos Where IdDoc=(Select IdDocObjeto From contactos_objetos Where Objeto='Planta' and IdContacto='{TextoSql(Entity("IdContacto"))}')", "IdCliente")
                       End If
                       If Util.IsBlank(Entity("IdCliente")) Then
                           Entity("IdCliente") = "0"
                       End If

                   End If

               End If
               ' The stored employee is read before saving, so the comparison below sets the
               ' database value against the edited one and detects a reassignment.
               Dim CurrentIdEmpl = dm.GetValue("select top 1 IdEmpleado from Seguimiento where IdSeguimiento=" & Entity("IdSeguimiento"))

               Dim HasChangedEmpl As Boolean = False
               If CurrentIdEmpl <> Entity("IdEmpleado") Then
                   HasChangedEmpl = True
               End If

               ' Integration work happens only after the stored-procedure update succeeds; a
               ' failed save returns the entity's exception with a warning.
               If (Entity.UpdateProcess(ObjectSettings.eUpdateType.ERPStoredProcedure)) Then
                   'Office Integration
                   Dim sql = "SELECT COALESCE(
                                    (select top 1 ATOK.Id from AspNetUsers A inner join AspNetUsers_Tokens ATOK on A.Id = ATOK.Id and TokenType='office-calendar' where Reference='{0}')
                                    ,(select top 1 Id from AspNetUsers where Reference='{0}')
                               )"
                   ' The COALESCE prefers an account for this employee reference that holds an
                   ' office-calendar token, and falls back to any account with that reference. A
                   ' blank result skips Office sync.
                   Dim _idUsuario As String = dmcnf.GetValue(String.Format(sql, TextoSql(Entity("IdEmpleado")))).ToString
                   If (Not Util.IsBlank(_idUsuario)) Then
                       ' Sync needs both the per-user calendar integration and the
                       ' OfficeIntegration application setting, compared case-insensitively with
                       ' 'true'.
                       If Office.IsIntegrationActive("calendar", _idUsuario) Then
                           If AppSettings("OfficeIntegration").Value.ToLower = "true" Then
                               Dim _IdSeguimiento = Entity("IdSeguimiento")
                               ' Existing event rows for this follow-up that are not marked for
                               ' deletion are reassigned to the resolved user id, stamped with
                               ' now, and have ActualizadoOffice reset to 0.
                               sql = "update crm_Office_Eventos set IdUsuario='{2}', FechaActualizacion='{1}', ActualizadoOffice=0 where IdCrmSeguimiento={0} and BorrarOffice = 0"
                               dm.ExecuteSql(String.Format(sql, _IdSeguimiento, DateTime.Now, _idUsuario))
                               ' After a change of employee, the stored external event id is
                               ' cleared as well, so the row no longer carries the previous
                               ' owner's event id.
                               If (HasChangedEmpl) Then
                                   dm.ExecuteSql(String.Format("update crm_Office_Eventos set IdOfficeEvento=NULL where IdCrmSeguimiento={0} and BorrarOffice = 0", _IdSeguimiento))
                               End If

                               ' A recorded data error returns False even though the follow-up
                               ' itself has already been saved.
                               If (Not Util.IsBlank(dm.LastException)) Then
                                   Ret.LastException = dm.LastException
                                   Ret.Success = False
                                   Return False
                               End If
                               ' Records that an external calendar handles this follow-up, which
                               ' suppresses the vCalendar mail below.
                               VCalAsociadoAOffice = True
                           End If
                       End If
                   End If
                   'Google Integration
                   sql = "SELECT COALESCE(
                                    (select top 1 ATOK.Id from AspNetUsers A inner join AspNetUsers_Tokens ATOK on A.Id = ATOK.Id and TokenType='google-calendar' where Reference='{0}')
                                    ,(select top 1 Id from AspNetUsers where Reference='{0}')
                               )"
                   ' Same lookup and rules for Google, using the google-calendar token type, the
                   ' GoogleIntegration setting and crm_Google_Eventos.
                   _idUsuario = dmcnf.GetValue(String.Format(sql, TextoSql(Entity("IdEmpleado")))).ToString
                   If (Not Util.IsBlank(_idUsuario)) Then
                       If Google.IsIntegrationActive("calendar", _idUsuario) Then
                           If AppSettings("GoogleIntegration").Value.ToLower = "true" Then
                               Dim _IdSeguimiento = Entity("IdSeguimiento")
                               ' The Google rows are reassigned and reset with
                               ' ActualizadoGoogle=0, and their external id is cleared on an
                               ' employee change, exactly as in the Office branch.
                               sql = "update crm_Google_Eventos set IdUsuario='{2}', FechaActualizacion='{1}', ActualizadoGoogle=0 where IdCrmSeguimiento={0} and BorrarGoogle=0"
                               dm.ExecuteSql(String.Format(sql, _IdSeguimiento, DateTime.Now, _idUsuario))
                               If (HasChangedEmpl) Then
                                   dm.ExecuteSql(String.Format("update crm_Google_Eventos set IdGoogleEvento=NULL where IdCrmSeguimiento={0} and BorrarGoogle=0", _IdSeguimiento))
                               End If
                               If (Not Util.IsBlank(dm.LastException)) Then
                                   Ret.LastException = dm.LastException
                                   Ret.Success = False
                                   Return False

                               End If
                               VCalAsociadoAGoogle = True
                           End If
                       End If
                   End If

                   ' The vCalendar mail is a fallback for employees without either integration. It
                   ' also needs the key's Vcalendar flag in seguimiento_claves and at least one
                   ' changed calendar field. Any error here is swallowed, so the successful save
                   ' is still reported.
                   If (Not VCalAsociadoAGoogle AndAlso Not VCalAsociadoAOffice) Then
                       Try
                           If dm.GetValue($"select Vcalendar from seguimiento_claves where clave='{TextoSql(Entity("Clave"))}'", "Vcalendar") = True Then
                               If Vcal Then _sendVcalOrganizador(Entity, Ret)
                           End If
                       Catch
                       End Try
                   End If
                   Ret.Success = True
                   Return True
               Else
                   Ret.Success = False
                   Ret.WarningMessage = Trans.Translate("No se puede actualizar la actuación", eTranslation_Areas.CRM)
                   Ret.LastException = Entity.LastException
                   Return False
               End If

           Catch ex As Exception
               ' Rolls back only when the entity's DataManager has an open transaction and the
               ' entity uses transactions.
               If dm IsNot Nothing AndAlso dm.InTrans AndAlso Entity.UseTransactions Then dm.RollbackTrans()
               Ret.Success = False
               Ret.WarningMessage = Trans.Translate("No se puede actualizar la actuación", eTranslation_Areas.CRM)
               Ret.LastException = ex
               Return False

           Finally
               If (Not dmcnf Is Nothing) Then
                   dmcnf.Close()
               End If
           End Try

       End Function

       ''' <summary>
       ''' Creates a follow-up through the ERP stored-procedure path. Before inserting, it takes a
       ''' missing customer and contact from the linked offer or opportunity and then applies the
       ''' same customer/contact rules as Update. After a successful insert, it adds one queue row
       ''' per active calendar integration. When none applies, it mails a vCalendar if the key asks
       ''' for one.
       ''' </summary>
       Public Shared Function Insert(ByVal Entity As OBRIVIA.Objects.EntityObject, ByVal Ret As ProcessHelper) As Boolean

           Dim dm As DataManager = Nothing
           Dim dmcnf As New DataManager("ConfConnectionString", False)

           Dim Trans As New OBRIVIA.Localization.Translator
           Dim VCalAsociado As Boolean = False


           Try

               If Not Entity.CanInsert Then
                   Ret.Success = False
                   Ret.WarningMessage = Trans.Translate("No se pudo insertar la actuación, usted no tiene permisos", eTranslation_Areas.CRM)
                   Return False
               End If
               dm = Entity.DataManager

               If Entity("Clave") = "PMA" Then
                   Ret.Success = False
                   Ret.WarningMessage = Trans.Translate("No se pueden insertar PMA", eTranslation_Areas.CRM)
                   Return False
               End If

               ' Order matters here. The offer fills customer and contact first, the opportunity
               ' only fills a customer that is still blank, and the generic default-contact rule
               ' runs last. Example: an offer with customer C1 and contact K1, on an entity with
               ' neither set, yields IdCliente C1 and IdContacto K1 before the later rules see
               ' them.
               If Not Util.IsBlank(Entity("IdOferta")) Then
                   If Util.IsBlank(Entity("IdCliente")) Then
                       Entity("IdCliente") = dm.GetValue($"Select IdCliente from Ofertas_cli_cabecera Where IdOferta='{TextoSql(Entity("IdOferta"))}'", "IdCliente")
                   End If
                   If Util.IsBlank(Entity("IdContacto")) Then
                       Entity("IdContacto") = dm.GetValue($"Select IdContacto from Ofertas_cli_cabecera Where IdOferta='{TextoSql(Entity("IdOferta"))}'", "IdContacto")
                   End If
               End If

               If Not Util.IsBlank(Entity("IdOportunidad")) Then
                   If Util.IsBlank(Entity("IdCliente")) Then
                       Entity("IdCliente") = dm.GetValue($"Select IdCliente from crm_oportunidades Where IdOportunidad='{TextoSql(Entity("IdOportunidad"))}'", "IdCliente")
                   End If
               End If

               ' Same resolution as in Update: the default contact for a customer, or else the
               ' customer from the contact's 'Cliente' then 'Planta' link, falling back to '0'.
               If Not Util.IsBlank(Entity("IdCliente")) Then
                   'Obtener el contacto por defecto, cuando el seguimiento está asociado a un cliente.
                   If Util.IsBlank(Entity("IdContacto")) Then
                       Entity("IdContacto") = dm.GetValue($"Select IdContacto from Clientes_Datos Where IdCliente='{TextoSql(Entity("IdCliente"))}'", "IdContacto")
                   End If
               Else

                   'Obtener cliente en el caso de tener contacto.
                   If Not Util.IsBlank(Entity("IdContacto")) Then
                       Entity("IdCliente") = dm.GetValue($"Select IdCliente from Clientes_Datos Where IdDoc=(Select IdDocObjeto From contactos_objetos Where Objeto='Cliente' and IdContacto='{TextoSql(Entity("IdContacto"))}')", "IdCliente")
                       If Util.IsBlank(Entity("IdCliente")) Then
                           Entity("IdCliente") = dm.GetValue($"Select IdCliente from Clientes_Datos Where IdDoc=(Select IdDocObjeto From contactos_objetos Where Objeto='Planta' and IdContacto='{TextoSql(Entity("IdContacto"))}')", "IdCliente")
                       End If
                       If Util.IsBlank(Entity("IdCliente")) Then
                           Entity("IdCliente") = "0"
                       End If

                   End If

               End If

               ' IdSeguimiento is only known after this insert, so the queue rows below depend on
               ' it succeeding.
               If (Entity.InsertProcess(Entity.Configuration.TableName, ObjectSettings.eUpdateType.ERPStoredProcedure)) Then
                   'Office Integration
                   Dim sql = "SELECT COALESCE(
                                    (select top 1 ATOK.Id from AspNetUsers A inner join AspNetUsers_Tokens ATOK on A.Id = ATOK.Id and TokenType='office-calendar' where Reference='{0}')
                                    ,(select top 1 Id from AspNetUsers where Reference='{0}')
                               )"
                   ' Resolves the Office calendar account for the assigned employee, preferring
                   ' the one holding the office-calendar token.
                   Dim _idUsuario As String = dmcnf.GetValue(String.Format(sql, TextoSql(Entity("IdEmpleado")))).ToString
                   If (Not Util.IsBlank(_idUsuario)) Then
                       If Office.IsIntegrationActive("calendar", _idUsuario) Then
                           If AppSettings("OfficeIntegration").Value.ToLower = "true" Then
                               Dim _IdSeguimiento = Entity("IdSeguimiento")
                               ' The IF NOT EXISTS guard keeps a single live row per follow-up and
                               ' user. The new row starts with no external event id and
                               ' ActualizadoOffice=0.
                               sql = "if not exists (select 1 from crm_Office_Eventos where IdCrmSeguimiento={0} and IdUsuario='{1}' and BorrarOffice = 0) 
                                Insert into crm_Office_Eventos(IdCrmSeguimiento, IdOfficeEvento, IdUsuario, FechaActualizacion, ActualizadoOffice, BorrarOffice) values ({0},NULL,'{1}','{2}',0,0)"
                               dm.ExecuteSql(String.Format(sql, _IdSeguimiento, _idUsuario, DateTime.Now))
                               ' An insert error returns False after the follow-up row already
                               ' exists.
                               If (Not Util.IsBlank(dm.LastException)) Then
                                   Ret.LastException = dm.LastException
                                   Ret.Success = False

                                   Return False

                               End If
                               ' Either integration sets this single flag, which skips the
                               ' vCalendar mail.
                               VCalAsociado = True
                           End If
                       End If
                   End If
                   'Google Integration
                   sql = "SELECT COALESCE(
                                    (select top 1 ATOK.Id from AspNetUsers A inner join AspNetUsers_Tokens ATOK on A.Id = ATOK.Id and TokenType='google-calendar' where Reference='{0}')
                                    ,(select top 1 Id from AspNetUsers where Reference='{0}')
                               )"
                   _idUsuario = dmcnf.GetValue(String.Format(sql, TextoSql(Entity("IdEmpleado")))).ToString
                   If (Not Util.IsBlank(_idUsuario)) Then
                       If Google.IsIntegrationActive("calendar", _idUsuario) Then
                           If AppSettings("GoogleIntegration").Value.ToLower = "true" Then

                               Dim _IdSeguimiento = Entity("IdSeguimiento")

                               ' Same guarded insert for Google: a single live crm_Google_Eventos
                               ' row per follow-up and user.
                               sql = "if not exists (select 1 from crm_Google_Eventos where IdCrmSeguimiento={0} and IdUsuario='{1}' and BorrarGoogle = 0) 
                                Insert into crm_Google_Eventos(IdCrmSeguimiento, IdGoogleEvento, IdUsuario, FechaActualizacion, ActualizadoGoogle, BorrarGoogle) values ({0},NULL,'{1}','{2}',0,0)"
                               dm.ExecuteSql(String.Format(sql, _IdSeguimiento, _idUsuario, DateTime.Now))
                               If (Not Util.IsBlank(dm.LastException)) Then
                                   Ret.LastException = dm.LastException
                                   Ret.Success = False

                                   Return False

                               End If
                               VCalAsociado = True
                           End If
                       End If
                   End If

                   ' Without any calendar integration, the vCalendar is mailed whenever the key's
                   ' Vcalendar flag is set. Unlike Update, there is no changed-field test. Errors
                   ' are swallowed, so the insert still reports success.
                   If Not VCalAsociado Then
                       Try
                           dm = Entity.DataManager

                           If dm.GetValue($"select Vcalendar from seguimiento_claves where clave='{TextoSql(Entity("Clave"))}'", "Vcalendar") = True Then
                               _sendVcalOrganizador(Entity, Ret)
                           End If
                       Catch
                       End Try
                   End If
                   Ret.Success = True
                   Return True
               Else
                   Ret.Success = False
                   Ret.WarningMessage = Trans.Translate("No se puede insertar la actuación", eTranslation_Areas.CRM)
                   Ret.LastException = Entity.LastException
                   Return False

               End If

           Catch ex As Exception
               If dm IsNot Nothing AndAlso dm.InTrans AndAlso Entity.UseTransactions Then dm.RollbackTrans()
               Ret.Success = False
               Ret.WarningMessage = Trans.Translate("No se puede actualizar la actuación", eTranslation_Areas.CRM)
               Ret.LastException = ex
               Return False

           Finally
               If (Not dmcnf Is Nothing) Then
                   dmcnf.Close()
               End If
           End Try

       End Function

       ''' <summary>
       ''' Deletes one follow-up through the ERP stored-procedure path and then flags its calendar
       ''' queue rows for deletion. Sync is triggered when either the logged-in user or the
       ''' follow-up's employee has the integration active.
       ''' </summary>
       Public Shared Function Delete(ByVal Entity As EntityObject, ByRef Ret As ProcessHelper) As Boolean

           Dim Trans As New OBRIVIA.Localization.Translator
           Try


               Dim IdSeguimiento As String = ""
               Dim ret2 As Boolean = True
               ' The logged-in user comes from GlobalVars, not from the entity's token, and is
               ' used only for the integration checks.
               Dim LoginId As String = GlobalVars.ConfToken.UserSecurity.UserId
               If (Not Entity.CanDelete) Then
                   ret2 = False
                   Ret.LastException = New LocalizedException(Trans.Translate("No se puede eliminar la actuación, usted no tiene permisos", eTranslation_Areas.CRM), LocalizedException.SeverityTypes.ProgrammerInformation)
                   Return False
               Else

                   ' On a failed delete, the data manager's exception is returned and no calendar
                   ' rows are touched.
                   If Not Entity.DeleteProcess(Entity.TableName, ObjectSettings.eUpdateType.ERPStoredProcedure) Then
                       ret2 = False
                       Ret.LastException = Entity.DataManager.LastException
                       Ret.Success = False
                       Return False
                   End If

               End If

               If ret2 Then
                   'Office Integration
                   If Office.IsIntegrationActive("calendar", LoginId) OrElse Office.IsIntegrationActive("calendar", _getIdUsuarioCalendario(Entity("IdEmpleado"), "office-calendar")) Then
                       If AppSettings("OfficeIntegration").Value.ToLower = "true" Then
                           IdSeguimiento = Entity("IdSeguimiento")
                           ' Every event row of this follow-up, for any user, is marked
                           ' BorrarOffice=1, with ActualizadoOffice reset to 0 and a fresh
                           ' timestamp. The rows are flagged, not deleted.
                           Dim sql = "update crm_Office_Eventos set FechaActualizacion='{1}', ActualizadoOffice=0, BorrarOffice=1 where IdCrmSeguimiento={0}"
                           Entity.DataManager.ExecuteSql(String.Format(sql, IdSeguimiento, DateTime.Now))
                           If (Not Util.IsBlank(Entity.DataManager.LastException)) Then
                               Ret.LastException = Entity.DataManager.LastException
                               Ret.Success = False
                               Return False
                           End If
                       End If
                   End If
                   'Google Integration
                   If Google.IsIntegrationActive("calendar", LoginId) OrElse Google.IsIntegrationActive("calendar", _getIdUsuarioCalendario(Entity("IdEmpleado"), "google-calendar")) Then
                       If AppSettings("GoogleIntegration").Value.ToLower = "true" Then
                           IdSeguimiento = Entity("IdSeguimiento")
                           Dim sql = "update crm_Google_Eventos set FechaActualizacion='{1}', ActualizadoGoogle=0, BorrarGoogle=1 where IdCrmSeguimiento={0}"
                           Entity.DataManager.ExecuteSql(String.Format(sql, IdSeguimiento, DateTime.Now))

                           If (Not Util.IsBlank(Entity.DataManager.LastException)) Then
                               Ret.LastException = Entity.DataManager.LastException
                               Ret.Success = False
                               Return False
                           End If
                       End If
                   End If
               End If

               ' Reached after a successful delete, whether or not any calendar rows were flagged.
               Ret.Success = True
               Return True


           Catch ex As Exception
               Ret.Success = False
               Ret.LastException = ex
               Return False
           End Try

       End Function

       ''' <summary>
       ''' Mails the follow-up as a vCalendar to its employee, who is both organizer and recipient.
       ''' It loads classification, employee, customer and contact details in one query and builds
       ''' start and end times from Fecha plus Hora and HoraFin before sending through Vcalendar. It
       ''' returns False when the follow-up's row cannot be loaded, and True without sending when no
       ''' mail address is found.
       ''' </summary>
       Public Shared Function _sendVcalOrganizador(ByVal Entity As EntityObject, ByVal Ret As ProcessHelper) As Boolean
           Dim Trans As New OBRIVIA.Localization.Translator
           Dim FechaAviso As Date

           Try

               Dim dm As DataManager = Entity.DataManager

               ' Classification and employee are inner joins, so a follow-up whose classification
               ' or employee row is missing returns no row. Customer and contact are optional, and
               ' missing contact values read 'Not defined'.
               Dim Sql = "select s.Descrip, cl.Descrip as Clasificacion, s.Pendiente, s.Aviso  , ed.E_Mail as MailEmpleado, ed.Nombre as NombreEmpleado, ed.Apellidos as ApellidosEmpleado  , cd.Cliente, cd.NumTelefono, cd.Direccion  ,isnull(c.Nombre,'Not defined') as Contacto, isnull(c.TelefonoTrabajo,'Not defined') as ContactoTel, isnull(c.TelefonoMovil,'Not defined') as ContactoMov, s.Observaciones  from Seguimiento s  inner join crm_Seguimiento_Clasificacion cl on cl.IdClasificacion=s.ClasificacionCrm inner join Empleados_Datos ed on ed.IdEmpleado=s.IdEmpleado left join Clientes_Datos cd on cd.IdCliente = s.IdCliente left join Contactos c on c.IdContacto=s.Idcontacto where s.IdSeguimiento = {0}"
               Sql = String.Format(Sql, Entity("IdSeguimiento"))

               Dim tbl As DataTable = dm.DataTable(Sql)
               Dim _MailEmpleado = ""
               Dim _NombreEmpleado = ""
               Dim _UID = ""
               Dim Aviso = False
               If tbl.Rows.Count > 0 Then
                   _MailEmpleado = tbl.Rows(0)("MailEmpleado").ToString
                   _NombreEmpleado = tbl.Rows(0)("NombreEmpleado").ToString & " " & tbl.Rows(0)("ApellidosEmpleado").ToString
               Else
                   Ret.LastException = New LocalizedException(Trans.Translate("No se ha encontrado el empleado asociado a la actuación", eTranslation_Areas.CRM), LocalizedException.SeverityTypes.ProgrammerInformation)
                   Return False
               End If

               ' Falls back to the current user's mail when the employee has none.
               If Util.IsBlank(_MailEmpleado) Then
                   _MailEmpleado = Ret.ConfToken.UserSecurity.Email
               End If

               If Not Util.IsBlank(_MailEmpleado) Then
                   Dim Clasificacion = tbl.Rows(0)("Clasificacion").ToString
                   Dim Ubicacion = ""
                   Dim Observaciones = ""
                   Dim Descrip = ""
                   ' Times are built from text: Fecha formatted as yyyy-MM-dd, then the 'HH:mm'
                   ' Hora, then ':00'. Example: Hora '09:30' and HoraFin '11:00' give 09:30:00 and
                   ' 11:00:00 on the same Fecha, so the event never spans days.
                   Dim HoraInicio As Date = CType(Format(Entity("Fecha"), "yyyy-MM-dd") & " " & Entity("Hora") & ":00", Date)
                   Dim HoraFin As Date = CType(Format(Entity("Fecha"), "yyyy-MM-dd") & " " & Entity("HoraFin") & ":00", Date)
                   ' A reminder is attached only when Aviso is set and its moment is still in the
                   ' future; a reminder in the past is dropped.
                   If CType(Entity("Aviso"), Boolean) Then
                       Aviso = True
                       FechaAviso = CType(Format(Entity("FechaAviso"), "yyyy-MM-dd") & " " & Entity("HoraAviso") & ":00", Date)
                       If FechaAviso <= Date.Now Then
                           Aviso = False
                       End If
                   End If
                   ' Values placed in the HTML body are encoded with WebUtility.HtmlEncode. The
                   ' heading shows the classification and the paragraph the description.
                   Dim PreBody As String = String.Format("<h1 style=""color: #000080;""> {0}</h1><p>{1}</p>", WebUtility.HtmlEncode(Clasificacion), WebUtility.HtmlEncode(Entity("Descrip")))
                   ' The subject starts as the classification plus the customer name, and becomes
                   ' the classification plus the description when a description exists.
                   Dim Subject As String = Clasificacion & If(Not Util.IsBlank(Entity("IdCliente")), " - " & WebUtility.HtmlEncode(tbl.Rows(0)("Cliente").ToString), "")
                   ' The UID joins the classification text and IdDoc, for example 'Call-1043', so
                   ' the same follow-up and classification always produce the same UID.
                   _UID = String.Format("{0}-{1}", Clasificacion, Entity("IdDoc"))
                   If Not Util.IsBlank(Entity("Ubicacion")) Then
                       Ubicacion = Entity("Ubicacion")
                   End If
                   If Not Util.IsBlank(Entity("Descrip")) Then
                       Descrip = Entity("Descrip")
                       Subject = Clasificacion & " - " & Descrip
                   End If
                   If Not Util.IsBlank(Entity("Observaciones")) Then
                       Observaciones = Entity("Observaciones")
                   End If

                   ' Customer and contact sections are appended only when the follow-up has those
                   ' ids.
                   If Not Util.IsBlank(Entity("IdCliente")) Then
                       PreBody = PreBody & String.Format("<h2 style=""color: #00ccff;"">Account</h2><p>Name: {0}</p><p>Tel.: {1}</p><p>Address: {2}</p>", WebUtility.HtmlEncode(tbl.Rows(0)("Cliente")), tbl.Rows(0)("NumTelefono"), WebUtility.HtmlEncode(tbl.Rows(0)("Direccion")))
                   End If
                   If Not Util.IsBlank(Entity("IdContacto")) Then
                       PreBody = PreBody & String.Format("<h2 style=""color: #00ccff;"">Contact</h2><p>Name: {0}</p><p>Tel.: {1}</p><p>Mov.: {2}</p>", WebUtility.HtmlEncode(tbl.Rows(0)("Contacto")), tbl.Rows(0)("ContactoTel"), tbl.Rows(0)("ContactoMov"))
                   End If
                   ' The employee mail is passed twice, as organizer and as recipient. FechaAviso
                   ' keeps its default value when no reminder applies.
                   Dim v = New OBRIVIA.Vcalendar(HoraInicio, HoraFin, WebUtility.HtmlEncode(Ubicacion), WebUtility.HtmlEncode(_NombreEmpleado), _MailEmpleado, WebUtility.HtmlEncode(Observaciones), Subject, _MailEmpleado, _UID, PreBody, Aviso, False, FechaAviso)
                   v.Send()
                   Return True
               Else
                   Return True
               End If



           Catch ex As Exception
               Ret.Success = False
               Ret.LastException = ex
               Return False
           End Try

       End Function
       ''' <summary>
       ''' Fills IdContacto with the customer's default contact from Clientes_Datos when a customer
       ''' is set and no contact is; otherwise the entity is left unchanged. Errors are reported in
       ''' ret and return False.
       ''' </summary>
       Private Shared Function _getDefaultIdContacto(ByRef Entity As EntityObject, ByVal ret As ProcessHelper) As Boolean
           Try

               'Obtener el contacto por defecto, cuando el seguimiento está asociado a un cliente.
               If Not Util.IsBlank(Entity("IdCliente")) AndAlso Util.IsBlank(Entity("IdContacto")) Then
                   Entity("IdContacto") = Entity.DataManager.GetValue($"Select IdContacto from Clientes_Datos Where IdCliente='{TextoSql(Entity("IdCliente"))}'", "IdContacto")
               End If

               Return True

           Catch ex As Exception
               ret.Success = False
               ret.LastException = ex
               Return False
           End Try
       End Function

       ''' <summary>
       ''' Doubles single quotes so a value can sit inside a quoted SQL literal; for example, it's
       ''' becomes it''s. Convert.ToString turns Nothing into an empty string.
       ''' </summary>
       Private Shared Function TextoSql(ByVal Valor As Object) As String
           Return Convert.ToString(Valor).Replace("'", "''")
       End Function

       ''' <summary>
       ''' Returns the configuration-database account id for an employee reference, preferring one
       ''' that holds the given token type and otherwise any account with that reference. A null
       ''' result becomes an empty string. Unlike the inline lookups in Insert and Update, the
       ''' values are passed as parameters.
       ''' </summary>
       Private Shared Function _getIdUsuarioCalendario(ByVal IdEmpleado As Object, ByVal TokenType As String) As String
           Dim dmcnf As New DataManager("ConfConnectionString", False)
           Dim sql = "SELECT COALESCE((select top 1 ATOK.Id from AspNetUsers A inner join AspNetUsers_Tokens ATOK on A.Id = ATOK.Id and TokenType=@TokenType where Reference=@Reference),(select top 1 Id from AspNetUsers where Reference=@Reference))"
           Return Convert.ToString(dmcnf.GetValue(sql, New BaseCollection From {{"@Reference", Convert.ToString(IdEmpleado)}, {"@TokenType", TokenType}}))
       End Function

       ''' <summary>
       ''' Creates Cantidad copies of the follow-up. Each copy is shifted by i days, weeks, months
       ''' or years (Modo 0 to 3) from the original's Fecha, FechaFin and FechaAviso, and gets the
       ''' original's object links. With Modo 0 and ExcluirFindes, weekend dates are skipped and
       ''' Cantidad grows, so Cantidad copies are still saved.
       ''' </summary>
       Public Shared Function Repetir(ByVal Entity As OBRIVIA.Objects.EntityObject, ByVal Modo As Integer, ByVal Cantidad As Integer, ByVal ExcluirFindes As Boolean, ByRef Ret As ProcessHelper) As Boolean

           'Hecho asi para manejar reactivación el tema del idSeguimiento y el objeto
           Dim eSeg As New EntityObject("crm_Actuacion", Ret.ConfToken)
           Dim dm As DataManager

           Dim CurrentUser As String = Entity.ConfToken.UserSecurity.Reference
           Dim i As Integer = 1
           Dim IsFindsem As Boolean = False
           Dim trans As New Translator
           'Reactivar seguimiento asociado a OBJETO en el INSERT
           Dim StrInsertSeguimientoObjetos As String = "IF EXISTS (select 1 from sys.tables where name='Objetos_Seguimientos') begin INSERT INTO Objetos_Seguimientos (Objeto, IdDocObjeto, IdSeguimiento) SELECT Objeto, IdDocObjeto, {0} FROM Objetos_Seguimientos WHERE IdSeguimiento = {1} end"
           ' Filled for each copy with the new id ({0}) and the original id ({1}). The template
           ' runs its INSERT only when the Objetos_Seguimientos table exists.
           Dim StrIdSeguimientoObjetos As String = ""

           Try

               ' A missing permission is a warning with Success True, and no copies are made.
               If Not Entity.CanUpdate Then
                   Ret.Success = True
                   Ret.WarningMessage = trans.Translate("No se pudo modificar la actuación, usted no tiene permisos", eTranslation_Areas.CRM)
                   Return True
               End If


               ' i counts attempts, not saved copies. The loop runs while i is not greater than
               ' Cantidad, which can grow during the loop.
               Do Until i > Cantidad
                   With Entity

                       ' Transactions are switched off on the original entity before each copy is
                       ' saved.
                       .UseTransactions = False
                       ' The same eSeg object is refilled from the original on every pass, so each
                       ' copy starts from the original's values, not from the previous copy's.
                       eSeg.CloneFrom(Entity, True)
                       Select Case Modo
                           Case 0 ' Dia
                               ' Offsets are always measured from the original, so i=3 in day mode
                               ' gives Fecha plus three days. Errors while shifting FechaFin or
                               ' FechaAviso are ignored, and those fields keep their cloned
                               ' values.
                               eSeg("Fecha") = DateAdd(DateInterval.Day, i, Entity("Fecha"))
                               Try
                                   If Not Util.IsBlank(Entity("FechaFin")) Then eSeg("FechaFin") = DateAdd(DateInterval.Day, i, Entity("FechaFin"))
                                   If Not Util.IsBlank(Entity("FechaAviso")) Then eSeg("FechaAviso") = DateAdd(DateInterval.Day, i, Entity("FechaAviso"))
                               Catch
                               End Try
                           Case 1 'Semana
                               ' Week mode adds i*7 days; for example, i=2 lands 14 days after the
                               ' original.
                               eSeg("Fecha") = DateAdd(DateInterval.Day, i * 7, Entity("Fecha"))
                               Try
                                   If Not Util.IsBlank(Entity("FechaFin")) Then eSeg("FechaFin") = DateAdd(DateInterval.Day, i * 7, Entity("FechaFin"))
                                   If Not Util.IsBlank(Entity("FechaAviso")) Then eSeg("FechaAviso") = DateAdd(DateInterval.Day, i * 7, Entity("FechaAviso"))
                               Catch
                               End Try
                           Case 2 'Mes
                               ' Month mode uses DateAdd months, which clamps to the month's last
                               ' day: the 31st plus one month, landing in a 30-day month, gives
                               ' the 30th.
                               eSeg("Fecha") = DateAdd(DateInterval.Month, i, Entity("Fecha"))
                               Try
                                   If Not Util.IsBlank(Entity("FechaFin")) Then eSeg("FechaFin") = DateAdd(DateInterval.Month, i, Entity("FechaFin"))
                                   If Not Util.IsBlank(Entity("FechaAviso")) Then eSeg("FechaAviso") = DateAdd(DateInterval.Month, i, Entity("FechaAviso"))
                               Catch
                               End Try
                           Case 3 ' Año
                               ' Year mode; a start on a leap day moves to the last day of
                               ' February in other years.
                               eSeg("Fecha") = DateAdd(DateInterval.Year, i, Entity("Fecha"))
                               Try
                                   If Not Util.IsBlank(Entity("FechaFin")) Then eSeg("FechaFin") = DateAdd(DateInterval.Year, i, Entity("FechaFin"))
                                   If Not Util.IsBlank(Entity("FechaAviso")) Then eSeg("FechaAviso") = DateAdd(DateInterval.Year, i, Entity("FechaAviso"))
                               Catch
                               End Try
                       End Select

                       ' The DayOfWeek values Monday to Friday form a contiguous range, so
                       ' anything else is Saturday or Sunday.
                       Select Case eSeg("Fecha").DayOfWeek
                           Case DayOfWeek.Monday To DayOfWeek.Friday
                               IsFindsem = False

                           Case Else
                               IsFindsem = True
                       End Select

                       ' Weekend skipping applies only to daily repetition. Example: Cantidad 3
                       ' starting on a Friday skips i=1 (Saturday) and i=2 (Sunday), raising
                       ' Cantidad to 5. Passes i=3 to 5 then save Monday, Tuesday and Wednesday.
                       If Modo = 0 AndAlso ExcluirFindes AndAlso IsFindsem Then
                           Cantidad = Cantidad + 1
                       Else
                           dm = .DataManager
                           ' The copy saves through the original's DataManager, so both use the
                           ' same manager.
                           eSeg.DataManager = dm
                           If Not eSeg.Update() Then
                               ' A failed save stops the loop; copies already saved remain.
                               Throw New ArgumentException(eSeg.LastException.Message)
                           Else
                               ' The original's object links, such as payment effects, are
                               ' duplicated onto the new copy.
                               StrIdSeguimientoObjetos = String.Format(StrInsertSeguimientoObjetos, eSeg("IdSeguimiento"), Entity("IdSeguimiento"))
                               Entity.DataManager.ExecuteSql(StrIdSeguimientoObjetos)
                           End If
                       End If

                   End With
                   ' i advances on skipped weekend days too, which is why Cantidad is raised
                   ' instead.
                   i = i + 1
               Loop

               Ret.Success = True
               Return True

           Catch ex As Exception
               Ret.Success = False
               Ret.LastException = ex
               Return False
           End Try

       End Function

       ''' <summary>
       ''' Reschedules a follow-up to a new employee, date, time and reminder. With Copiar, the
       ''' original is closed (Pendiente False) and a new pending copy receives the new values.
       ''' Without Copiar, the original itself is changed. Either way, the day span between Fecha
       ''' and FechaFin is kept.
       ''' </summary>
       Public Shared Function CambiarFechas(ByVal Entity As OBRIVIA.Objects.EntityObject, ByVal IdEmpleado As Integer, ByVal NuevaFecha As Date, ByVal NuevaHora As Date, ByVal Avisar As Boolean, ByVal NuevaFechaAviso As Date, ByVal NuevaHoraAviso As Date, ByVal Copiar As Boolean, ByVal Ret As ProcessHelper) As Boolean

           Dim StrInsertSeguimientoObjetos As String = "INSERT INTO Objetos_Seguimientos (Objeto, IdDocObjeto, IdSeguimiento) SELECT Objeto, IdDocObjeto, {0} FROM Objetos_Seguimientos WHERE IdSeguimiento = {1}"
           Dim trans As New Translator

           Try
               ' The day span is measured on the original before any change; for example, Fecha on
               ' a Monday and FechaFin on a Wednesday give 2.
               Dim dif As Long = DateDiff(DateInterval.Day, CType(Entity("Fecha"), Date), CType(Entity("FechaFin"), Date))

               ' A missing permission is a warning with Success True, and nothing changes.
               If Not Entity.CanUpdate Then
                   Ret.Success = True
                   Ret.WarningMessage = trans.Translate("No se pudo modificar la actuación, usted no tiene permisos", eTranslation_Areas.CRM)
                   Return True
               End If

               Dim NewSeguimiento As OBRIVIA.Objects.EntityObject
               'Generar registro new, del anterior
               If Copiar Then
                   ' The copy records its own creation time and creator. The original's Pendiente
                   ' change is saved only after the copy is saved.
                   NewSeguimiento = New EntityObject("crm_Actuacion", Ret.ConfToken)
                   NewSeguimiento.CloneFrom(Entity, True)
                   NewSeguimiento("FechaCreacion") = Now()
                   NewSeguimiento("CreadoPorId") = Entity.ConfToken.UserSecurity.Reference
                   NewSeguimiento("Pendiente") = True
                   Entity("Pendiente") = False
               Else
                   NewSeguimiento = Entity
               End If

               NewSeguimiento("IdEmpleado") = IdEmpleado
               ' The date part comes from NuevaFecha and the time part from NuevaHora.
               NewSeguimiento("Fecha") = New Date(Year(NuevaFecha), Month(NuevaFecha), Day(NuevaFecha), Hour(NuevaHora), Minute(NuevaHora), Second(NuevaHora))
               ' FechaFin keeps the original span and also carries NuevaHora's time. With a span
               ' of 2 and a new Fecha on a Thursday at 09:30, FechaFin is Saturday at 09:30.
               NewSeguimiento("FechaFin") = DateAdd(DateInterval.Day, dif, CType(NewSeguimiento("Fecha"), Date))

               ' Hora is stored as 'HH:mm' text; Right("00" & 9, 2) yields "09".
               NewSeguimiento("Hora") = Right("00" & NuevaHora.Hour, 2) & ":" & Right("00" & NuevaHora.Minute, 2)
               ' HoraFin is FechaFin plus TiempoReal minutes, written as 'HH:mm'. Example: a
               ' FechaFin time of 09:30 and TiempoReal 90 give '11:00'. The date part of that sum
               ' is discarded.
               NewSeguimiento("HoraFin") = Right("00" & DateAdd(DateInterval.Minute, CType(NewSeguimiento("TiempoReal"), Double), CType(NewSeguimiento("FechaFin"), Date)).Hour, 2) & ":" & Right("00" & DateAdd(DateInterval.Minute, CType(NewSeguimiento("TiempoReal"), Double), CType(NewSeguimiento("FechaFin"), Date)).Minute, 2)

               NewSeguimiento("Aviso") = Avisar
               ' The reminder moment is rebuilt the same way from NuevaFechaAviso and
               ' NuevaHoraAviso, and HoraAviso repeats its time as 'HH:mm'.
               NewSeguimiento("FechaAviso") = New Date(Year(NuevaFechaAviso), Month(NuevaFechaAviso), Day(NuevaFechaAviso), Hour(NuevaHoraAviso), Minute(NuevaHoraAviso), Second(NuevaHoraAviso))
               NewSeguimiento("HoraAviso") = Right("00" & NuevaHoraAviso.Hour, 2) & ":" & Right("00" & NuevaHoraAviso.Minute, 2)
               NewSeguimiento("FechaModificacion") = Now()
               NewSeguimiento("ModificadoPorId") = Entity.ConfToken.UserSecurity.Reference
               ' Once the target is saved with Copiar set, a payment follow-up (Pcrm_Cobro) copy
               ' also gets the original's object links, and then the original is saved with
               ' Pendiente False.
               If NewSeguimiento.Update Then
                   If Copiar Then
                       'Copia de los objetos al nuevo registro generado.
                       If NewSeguimiento("Pcrm_Cobro") Then
                           ' Only payment follow-ups get their object links copied here, whereas
                           ' Repetir copies links for every copy.
                           StrInsertSeguimientoObjetos = String.Format(StrInsertSeguimientoObjetos, NewSeguimiento("IdSeguimiento"), Entity("IdSeguimiento"))
                           NewSeguimiento.DataManager.ExecuteSql(StrInsertSeguimientoObjetos)
                       End If

                       ' The original is saved last, so it is closed only once its replacement
                       ' exists.
                       If Entity.Update Then
                           Ret.Success = True
                           Return True
                       Else
                           Throw New ArgumentException(trans.Translate("Error al actualizar la actuación. ", eTranslation_Areas.CRM) & vbCrLf & Entity.DataManager.LastException.Message)
                       End If

                   Else
                       Ret.Success = True
                       Return True
                   End If

               Else
                   ' The thrown message is caught below and returned in Ret with Success False.
                   Throw New ArgumentException(trans.Translate("Error al generar la actuación. ", eTranslation_Areas.CRM) & vbCrLf & Entity.DataManager.LastException.Message)
               End If

           Catch ex As Exception
               Ret.Success = False
               Ret.LastException = ex
               Return False
           End Try

       End Function



       ''' <summary>
       ''' Cost type for follow-ups; sctDirectoEmpleado, with value 0, is its only member.
       ''' </summary>
       Public Enum ESeguimientosCostesTipos
           sctDirectoEmpleado = 0
       End Enum

   End Class
