Imports System.Collections.Generic
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports System.Text
Imports System.IO
Imports OBRIVIA.Localization
Imports OBRIVIA.OfficeResourceTypes
Imports System.Net
Imports Newtonsoft.Json
Imports RestSharp
Imports Newtonsoft.Json.Linq
Imports OBRIVIA.Config
Imports OBRIVIA.Caching
Imports OBRIVIA.Utilities.General

''' <summary>
''' Queues CRM contacts and follow-up events for Office 365 and later pushes them there for each
''' user, and also switches the integration on for a user or for the whole installation.
''' ConnectMyAccount and OfficeConfiguration write per-user rows in AspNetUsers_Integrations.
''' IsIntegrationActive reads those rows back, and together with the OfficeIntegration app setting
''' it gates every other entry point. The Add methods only mark records as pending
''' (ActualizadoOffice=0) in crm_Office_Contactos or crm_Office_Eventos. SynchronizeContacts and
''' SynchronizeEvents then read the pending rows, send them in batches of at most four through the
''' namespace-level Office helper, and mark each row as updated or delete it according to the status
''' returned for that item. Every public method reports through the ByRef ProcessHelper (Success,
''' LastException, warning and success messages) and also returns the same Boolean.
''' </summary>
Public Class Office

    ''' <summary>
    ''' Turns on both the office-calendar and the office-contacts integration rows for the current
    ''' user. It skips this when both are already active. It returns True with a warning when the
    ''' installation-wide switch is off, and False only when an exception is caught.
    ''' </summary>
    Public Shared Function ConnectMyAccount(ByVal Entity As OBRIVIA.Objects.EntityObject,
                           ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim oT As New OBRIVIA.Localization.Translator
        Dim oData As New DataManager("ConfConnectionString")
        Dim sSql As String = ""
        Try
            Dim sUserId As String = Ret.ConfToken.UserSecurity.UserId
            ' The setting is compared as lower-cased text. "True" and "TRUE" therefore both enable
            ' the integration, and any other value takes the Else branch.
            Dim bOfficeIntegration As String = AppSettings("OfficeIntegration").Value
            If bOfficeIntegration.ToLower = "true" Then
                ' Counts the user's active rows whose TokenType starts with "office-". Because of
                ' "group by Id", the query returns no row at all when nothing matches, instead of
                ' 0. For this reason the next line treats a blank result the same as a count below
                ' two.
                Dim oActiveCount As Object = oData.GetValue($"select count(*) from AspNetUsers_Integrations where Id='{sUserId}' and TokenType like 'office-%' and Active=1 group by Id")
                ' For example, if only office-calendar is active, the count is 1, so both rows are
                ' upserted and active. If both are active, the count is 2, and the method skips
                ' ahead to the "already activated" warning without writing anything.
                If Util.IsBlank(oActiveCount) OrElse oActiveCount < 2 Then
                    ' Each half inserts the row when the user has none for that TokenType, and
                    ' otherwise sets the existing row back to Active=1. The inserts have no column
                    ' list, so they depend on the table's column order being Id, TokenType,
                    ' Active.
                    sSql = "if not exists (select Id from AspNetUsers_Integrations where Id='{0}' and TokenType='office-calendar')
	                            insert into AspNetUsers_Integrations values ('{0}', 'office-calendar', 1)
                            else 
	                            update AspNetUsers_Integrations set Active = 1 where Id='{0}' and TokenType='office-calendar'
                            if not exists (select Id from AspNetUsers_Integrations where Id='{0}' and TokenType='office-contacts')
	                            insert into AspNetUsers_Integrations values ('{0}', 'office-contacts', 1)
                            else 
	                            update AspNetUsers_Integrations set Active = 1 where Id='{0}' and TokenType='office-contacts'"
                    ' The user id fills every {0} placeholder. Both TokenTypes are therefore
                    ' handled in one batch per call.
                    oData.ExecuteSql(String.Format(sSql, sUserId))
                    Ret.Success = True
                    ' Both paths that leave the integration active, whether just written or
                    ' already active, hand the same client-side call back through JSCode.
                    Ret.JSCode = "obrivia.crm.getTokens();"
                    Return True
                End If
                Ret.Success = True
                Ret.WarningMessage = oT.Translate("Tu cuenta ya está activada para sincronizarse con Office", eTranslation_Areas.Processes)
                Ret.JSCode = "obrivia.crm.getTokens();"
                Return True
            Else
                Ret.Success = True
                Ret.WarningMessage = oT.Translate("Solicita a un administardor que active la integración de la aplicación", eTranslation_Areas.Processes)
                Return True
            End If
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            ' The Finally block closes the configuration connection on every exit, including the
            ' early Returns inside the Try.
            If Not oData Is Nothing Then oData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Installation-wide setup, done as an ordered chain. It registers redirect URIs, runs the
    ''' CRM-side SQL script, sets OfficeIntegration to True, seeds the integration rows for calendar
    ''' and/or contacts, enables or disables the two sync jobs, and clears the cache. Each stage
    ''' runs only if the previous one succeeded. Nothing done by an earlier stage is undone when a
    ''' later one fails.
    ''' </summary>
    Public Shared Function OfficeConfiguration(ByVal Entity As OBRIVIA.Objects.EntityObject,
                           ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper, ActiveCalendar As Boolean, ActiveContacts As Boolean, CalendarAllUsers As Boolean, ContactsAllUsers As Boolean) As Boolean
        Dim oT As New OBRIVIA.Localization.Translator
        Dim oData As New DataManager("ConfConnectionString")
        Dim oDataCrm As New DataManager("DataConnectionString")
        Dim sSql As String = ""
        Dim sUserId As String = Ret.ConfToken.UserSecurity.UserId
        Try
            ' When redirect registration fails, this method only sets Success to False. Any
            ' exception or message comes from whatever that call left in Ret.
            If Not OBRIVIA.Office.AddRedirectURIs(Entity, Ret) Then
                Ret.Success = False
                Return False
            End If
            Dim sScript As New StringBuilder()
            ' The script path is resolved relative to the application root through MapPath. The
            ' whole file is sent as one batch to the CRM data connection, not the configuration
            ' one.
            Using fic As New StreamReader(Ret.ConfToken.MapPath("~/crm/scripts/OfficeConfiguration.sql"))
                sScript.Append(fic.ReadToEnd)
            End Using
            oDataCrm.ExecuteSql(sScript.ToString)
            ' Failures of ExecuteSql are read from LastException here instead of being caught. A
            ' failed script therefore keeps the OfficeIntegration setting unchanged.
            If oDataCrm.LastException Is Nothing Then
                oData.ExecuteSql("update [Settings] set SettingValue = 'True' where SettingName = 'OfficeIntegration'")
                If oData.LastException Is Nothing Then
                    If ActiveCalendar Then
                        ' Adds an office-calendar row for every user in AspNetUsers who has none
                        ' yet. The left join with the "is null" test skips users who already have
                        ' a row, so existing Active values are not changed by this insert.
                        sSql = "insert into AspNetUsers_Integrations 
                                    select AspNetUsers.Id, 'office-calendar', {0} from AspNetUsers 
                                    left join AspNetUsers_Integrations on AspNetUsers_Integrations.id = AspNetUsers.Id and AspNetUsers_Integrations.TokenType = 'office-calendar' 
                                    where AspNetUsers_Integrations.id is null"
                        ' IIf turns CalendarAllUsers into the Active value for the new rows. It is
                        ' 1 when the integration is meant for everyone and 0 otherwise.
                        oData.ExecuteSql(String.Format(sSql, IIf(CalendarAllUsers, 1, 0)))
                        ' When CalendarAllUsers is False, new rows stay inactive and only the
                        ' calling user's row is activated. When it is True, every office-calendar
                        ' row is set to Active=1, including rows that had been switched off
                        ' earlier.
                        If Not CalendarAllUsers Then
                            oData.ExecuteSql($"update AspNetUsers_Integrations set Active = 1 where Id = '{sUserId}' and TokenType = 'office-calendar' ")
                        Else
                            oData.ExecuteSql($"update AspNetUsers_Integrations set Active = 1 where TokenType = 'office-calendar' ")
                        End If
                    End If
                    If ActiveContacts Then
                        ' This works the same way as the calendar seeding above, but for
                        ' office-contacts rows, driven by ContactsAllUsers.
                        sSql = "insert into AspNetUsers_Integrations 
                                    select AspNetUsers.Id, 'office-contacts', {0} from AspNetUsers 
                                    left join AspNetUsers_Integrations on AspNetUsers_Integrations.id = AspNetUsers.Id and AspNetUsers_Integrations.TokenType = 'office-contacts' 
                                    where AspNetUsers_Integrations.id is null"
                        oData.ExecuteSql(String.Format(sSql, IIf(ContactsAllUsers, 1, 0)))
                        If Not ContactsAllUsers Then
                            oData.ExecuteSql($"update AspNetUsers_Integrations set Active = 1 where Id = '{sUserId}' and TokenType = 'office-contacts' ")
                        Else
                            oData.ExecuteSql($"update AspNetUsers_Integrations set Active = 1 where TokenType = 'office-contacts' ")
                        End If
                    End If
                    ' Loads both sync jobs by name from sysJobs. crm_office_actuaciones follows
                    ' ActiveCalendar, and any other job returned by this filter follows
                    ' ActiveContacts. Clearing a flag only disables the job; it does not
                    ' deactivate any integration rows.
                    Dim oJobs As New EntityCollection("sysJobs", "Jobs.JobName in ('crm_office_actuaciones','crm_office_contactos')", Ret.ConfToken)
                    If oJobs IsNot Nothing Then
                        For Each oJob As EntityObject In oJobs
                            If oJob("JobName") = "crm_office_actuaciones" Then
                                oJob("Enabled") = ActiveCalendar
                                oJob.Update()
                            Else
                                oJob("Enabled") = ActiveContacts
                                oJob.Update()
                            End If
                        Next
                    End If
                    ' The cache is cleared only on this fully successful path, after the setting,
                    ' integration rows and jobs have all changed.
                    MyCache.Clear()
                    ' Any warning left by an earlier stage is dropped, so the caller sees only the
                    ' translated success message.
                    Ret.WarningMessage = Nothing
                    Ret.SuccessMessage = oT.Translate("CRM integrado con Office 365", eTranslation_Areas.Processes)
                    Ret.Success = True
                    Return True
                Else
                    Ret.Success = False
                    Ret.LastException = oData.LastException
                    Return False
                End If
            Else
                Ret.Success = False
                Ret.LastException = oDataCrm.LastException
                Return False
            End If
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            If Not oData Is Nothing Then oData.Close()
            If Not oDataCrm Is Nothing Then oDataCrm.Close()
        End Try
    End Function
    ''' <summary>
    '''  Añade el token necesario para la comunicación con Office365
    ''' </summary>
    Public Shared Function GetConsent(ByVal Entity As OBRIVIA.Objects.EntityObject,
                           ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper, Service As String) As Boolean
        ' Success is preset to True. When the setting is off, or the user's row for "office-" plus
        ' Service is inactive, the call therefore succeeds silently. Otherwise the result is
        ' whatever the namespace-level GetConsent leaves in Ret.Success.
        Try

            Dim UserId As String = Ret.ConfToken.UserSecurity.UserId
            Dim bOfficeIntegration As String = AppSettings("OfficeIntegration").Value
            Ret.Success = True
            If bOfficeIntegration.ToLower = "true" Then
                ' Service is the suffix after "office-". For example, "calendar" checks the user's
                ' office-calendar row.
                If IsIntegrationActive(Service, UserId) Then
                    OBRIVIA.Office.GetConsent(Entity, Ret, Service)
                End If
            End If
            Return Ret.Success
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Queues one CRM contact for the current user. It loads the crm_Contactos collection whose
    ''' IdContacto equals the entity's, then delegates to AddContactsToOffice. Nothing is sent to
    ''' Office here; that happens later in SynchronizeContacts.
    ''' </summary>
    Public Shared Function AddContactToOffice(ByVal Entity As OBRIVIA.Objects.EntityObject,
                           ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Try
            Dim oT As New OBRIVIA.Localization.Translator
            ' The collection is loaded before the gates are checked. It may be empty, in which
            ' case the callee queues nothing and still succeeds.
            Dim oContactos As New EntityCollection("crm_Contactos", $"IdContacto='{Entity("IdContacto")}'", Ret.ConfToken)
            Dim bOfficeIntegration As String = AppSettings("OfficeIntegration").Value
            Dim UserId As String = Ret.ConfToken.UserSecurity.UserId

            If bOfficeIntegration.ToLower = "true" Then
                If IsIntegrationActive("contacts", UserId) Then
                    If Not AddContactsToOffice(oContactos, Ret) Then
                        ' When the callee failed without recording an exception, the entity's own
                        ' DataManager exception is used as a fallback. This way the caller
                        ' normally gets a cause.
                        If Ret.LastException Is Nothing Then Ret.LastException = Entity.DataManager.LastException
                        Ret.Success = False
                        Return False
                    End If
                Else
                    Ret.Success = True
                    Ret.WarningMessage = oT.Translate("Tu cuenta no está activada para sincronizarse con Office", eTranslation_Areas.Processes)
                    Return True
                End If
            Else
                Ret.Success = True
                Ret.WarningMessage = oT.Translate("Solicita a un administardor que active la integración de la aplicación", eTranslation_Areas.Processes)
                Return True
            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Marks every contact in the collection as pending for the current user in
    ''' crm_Office_Contactos. This method sends nothing to Office. It stops at the first failed
    ''' statement, and contacts queued before that point remain queued.
    ''' </summary>
    Public Shared Function AddContactsToOffice(ByVal Entity As OBRIVIA.Objects.EntityCollection,
                           ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim oT As New OBRIVIA.Localization.Translator
        Dim sSql As String = ""
        Dim bOfficeIntegration As String = AppSettings("OfficeIntegration").Value
        Dim UserId As String = Ret.ConfToken.UserSecurity.UserId
        Try
            If bOfficeIntegration.ToLower = "true" Then
                If IsIntegrationActive("contacts", UserId) Then
                    For Each oContact In Entity
                        ' This is an upsert keyed on contact and user. A new row gets a NULL
                        ' Office id and ActualizadoOffice=0. An existing row is only reset to 0
                        ' and keeps its Office id and date, so the next sync sends it with that
                        ' id.
                        sSql = "if not exists (select 1 from crm_Office_Contactos where IdCrmContacto={0} and IdUsuario='{1}') 
                           insert into crm_Office_Contactos(IdCrmContacto,IdOfficeContacto,IdUsuario,FechaActualizacion,ActualizadoOffice) values ({0},NULL,'{1}','{2}',0)
                           else update crm_Office_Contactos set ActualizadoOffice=0 where IdCrmContacto={0} and IdUsuario='{1}'"
                        ' IdContacto is placed unquoted, so it must be numeric. DateTime.Now is
                        ' written in its current-culture text form, and only on insert. For
                        ' example, contact 10 with no row is inserted, while contact 11 that
                        ' already has a row just gets ActualizadoOffice=0.
                        Entity.DataManager.ExecuteSql(String.Format(sSql, oContact("IdContacto"), UserId, DateTime.Now))
                        ' ExecuteSql failures show up in the collection's DataManager
                        ' LastException, which is checked after every row.
                        If Not Util.IsBlank(Entity.DataManager.LastException) Then
                            Ret.LastException = Entity.DataManager.LastException
                            Ret.Success = False
                            Return False
                        End If
                    Next
                Else
                    Ret.Success = True
                    Ret.WarningMessage = oT.Translate("Tu cuenta no está activada para sincronizarse con Office", eTranslation_Areas.Processes)
                    Return True
                End If
            Else
                Ret.Success = True
                Ret.WarningMessage = oT.Translate("Solicita a un administardor que active la integración de la aplicación", eTranslation_Areas.Processes)
                Return True
            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Batch sync of pending contacts, done user by user. Each row is sent to Office as a
    ''' create/update or a delete. A row is then marked as synced or removed from
    ''' crm_Office_Contactos according to the per-item status in the reply.
    ''' </summary>
    Public Shared Function SynchronizeContacts(ByVal Entity As OBRIVIA.Objects.EntityObject, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim oT As New OBRIVIA.Localization.Translator
        Dim oCrmData As New DataManager("DataConnectionString")
        Dim oConfData As New DataManager("ConfConnectionString")
        Dim sResource As String = "office-contacts"
        Try
            Dim oOfficeContactListNew As New List(Of Contact)
            Dim oOfficeContactListDel As New List(Of Contact)
            Dim oOfficeContactIdsNew As New List(Of Object)
            Dim oOfficeContactIdsDel As New List(Of Object)
            ' Both the user list and the joined pending rows are read once, before the loop. Rows
            ' queued while the method runs are picked up on a later call.
            Dim oOfficeUsers As DataTable = oCrmData.DataTable("select distinct IdUsuario from crm_Office_Contactos where ActualizadoOffice=0")
            Dim bOfficeIntegration As String = AppSettings("OfficeIntegration").Value
            Dim oOfficeContact As Contact
            Dim oOfficeContactDel As Contact
            Dim oJResp As JArray
            ' The left join keeps pending rows even when the CRM contact no longer exists; their
            ' contact columns come back as nulls. The ORDER BY sets the order in which items are
            ' batched.
            Dim oOfficeContacts As DataTable = oCrmData.DataTable("select distinct OC.IdCrmContacto, OC.IdUsuario, CC.IdContacto, CC.Nombre, CC.Ciudad, CC.Pais, CC.CodPostal, CC.Provincia
                                                , CC.Direccion, CC.TelefonoMovil, CC.TelefonoTrabajo, CC.TelefonoCasa, CC.E_Mail, CC.Cargo, OC.BorrarOffice, OC.Id, OC.IdOfficeContacto
                                                from crm_Office_Contactos OC
                                                left join crm_Clientes_Contactos CC on CC.IdContacto = OC.IdCrmContacto
                                                where ActualizadoOffice=0
                                                order by IdCrmContacto")
            Dim oOfficeContactView As New DataView(oOfficeContacts)
            If bOfficeIntegration.ToLower = "true" Then
                For Each oOfficeUser As DataRow In oOfficeUsers.Rows
                    ' A user is skipped when their contacts integration is inactive or when they
                    ' have no office-contacts token row. Their rows stay pending for a later run.
                    If IsIntegrationActive("contacts", oOfficeUser("IdUsuario")) Then
                        ' Narrows the shared view to this user's rows. The view's Count then
                        ' equals this user's pending rows, and the end-of-user flush compares i
                        ' against that Count.
                        oOfficeContactView.RowFilter = "IdUsuario='" & oOfficeUser("IdUsuario") & "'"
                        If oConfData.DataTable($"select TokenId, AccessToken, RefreshToken, ExpiryDate FROM AspNetUsers_Tokens WHERE Id='{oOfficeUser("IdUsuario")}' AND TokenType='{sResource}'").Rows.Count > 0 Then
                            ' i is the 1-based position of the current row within the filtered
                            ' view.
                            Dim i = 1
                            For Each oOfficeContactRecord As DataRowView In oOfficeContactView
                                ' A row flagged for deletion that was never synced (empty Office
                                ' id) is deleted locally only. Otherwise its Office id is queued
                                ' for deletion in Office, and its table Id is added at the same
                                ' index.
                                If oOfficeContactRecord("BorrarOffice") Then
                                    If oOfficeContactRecord("IdOfficeContacto").ToString() = "" Then
                                        oCrmData.ExecuteSql($"delete crm_Office_Contactos  where Id='{oOfficeContactRecord("Id")}' ")
                                    Else
                                        oOfficeContactDel = New Contact() With {
                                            .id = oOfficeContactRecord("IdOfficeContacto").ToString()
                                        }
                                        oOfficeContactListDel.Add(oOfficeContactDel)
                                        oOfficeContactIdsDel.Add(oOfficeContactRecord("Id"))
                                    End If
                                Else
                                    ' id carries the stored Office id, which is empty text for a
                                    ' row that was never synced. The left-joined fields are turned
                                    ' into text with ToString. givenName and the email name,
                                    ' however, take the raw Nombre field.
                                    oOfficeContact = New Contact() With {
                                    .id = oOfficeContactRecord("IdOfficeContacto").ToString(),
                                    .givenName = oOfficeContactRecord("Nombre"),
                                    .businessAddress = New PhysicalAddress() With {
                                        .city = oOfficeContactRecord("Ciudad").ToString(),
                                        .countryOrRegion = oOfficeContactRecord("Pais").ToString(),
                                        .postalCode = oOfficeContactRecord("CodPostal").ToString(),
                                        .state = oOfficeContactRecord("Provincia").ToString(),
                                        .street = oOfficeContactRecord("Direccion").ToString()
                                    },
                                    .jobTitle = oOfficeContactRecord("Cargo").ToString(),
                                    .businessPhones = New List(Of String) From {oOfficeContactRecord("TelefonoTrabajo").ToString(), oOfficeContactRecord("TelefonoMovil").ToString()},
                                    .homePhones = New List(Of String) From {oOfficeContactRecord("TelefonoCasa").ToString()},
                                    .emailAddresses = New List(Of EmailAddress) From {
                                        New EmailAddress() With {
                                            .address = oOfficeContactRecord("E_Mail").ToString(),
                                            .name = oOfficeContactRecord("Nombre")
                                        }
                                    }
                                }
                                    ' The contact list and the Id list grow together. Item n of a
                                    ' batch therefore maps to oOfficeContactIdsNew(n - 1).
                                    oOfficeContactListNew.Add(oOfficeContact)
                                    oOfficeContactIdsNew.Add(oOfficeContactRecord("Id"))
                                End If
                                If oOfficeContactListNew.Count > 0 Then
                                    ' A batch is sent when it reaches four items or when the
                                    ' current row is the last one for this user. For example, with
                                    ' six updates, rows 1–4 go at i=4, and rows 5–6 go at i=6
                                    ' because Count equals i.
                                    If oOfficeContactListNew.Count >= 4 OrElse oOfficeContactView.Count = i Then
                                        Dim oResp As IRestResponse = Nothing
                                        If OBRIVIA.Office.SendOfficeContacts(oOfficeContactListNew, Ret, oResp, oOfficeUser("IdUsuario")) Then
                                            ' The reply is read as a dictionary whose "responses"
                                            ' array holds one entry per sent item. Each entry has
                                            ' a 1-based "id" giving the item's position in the
                                            ' batch, a "status", and a "body".
                                            oJResp = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(oResp.Content)("responses")
                                            For Each response In oJResp
                                                ' Status 201 or 200 counts as success. The row is
                                                ' marked synced and given the Office id from the
                                                ' body. Any other status leaves the row pending, so
                                                ' it is sent again next run.
                                                If response("status").ToString() = "201" OrElse response("status").ToString() = "200" Then
                                                    Dim osResp = response("body")
                                                    Dim sIdOfficeContact As String = osResp("id").ToString()
                                                    oCrmData.ExecuteSql($"update crm_Office_Contactos set ActualizadoOffice=1, IdOfficeContacto='{sIdOfficeContact}', FechaActualizacion=GETDATE() where Id='{oOfficeContactIdsNew(CInt(response("id")) - 1)}'")
                                                End If
                                            Next
                                        Else
                                            ' When the send fails, the exception text that the
                                            ' helper left in Ret.LastException becomes the
                                            ' warning. The batch is dropped from memory but stays
                                            ' pending in the table.
                                            Ret.WarningMessage = Ret.LastException.ToString()
                                        End If
                                        ' Both lists and Ret.Data are cleared whether or not the
                                        ' send worked. Each new batch's response ids then start
                                        ' again from the first list index.
                                        oOfficeContactListNew.Clear()
                                        oOfficeContactIdsNew.Clear()
                                        Ret.Data.Clear()
                                    End If
                                End If
                                ' Deletions use their own list and counter but the same flush
                                ' rule. This lets deletes and updates for one user go out in
                                ' separate requests.
                                If oOfficeContactListDel.Count > 0 Then
                                    If oOfficeContactListDel.Count >= 4 OrElse oOfficeContactView.Count = i Then
                                        Dim oResp As IRestResponse = Nothing
                                        If OBRIVIA.Office.DeleteOfficeContacts(oOfficeContactListDel, Ret, oResp, oOfficeUser("IdUsuario")) Then
                                            oJResp = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(oResp.Content)("responses")
                                            For Each response In oJResp
                                                ' Only status 204 removes the local row. Any other
                                                ' status keeps the row, with BorrarOffice still set,
                                                ' for a later attempt.
                                                If response("status").ToString() = "204" Then
                                                    oCrmData.ExecuteSql($"delete crm_Office_Contactos  where Id='{oOfficeContactIdsDel(CInt(response("id")) - 1)}' ")
                                                End If
                                            Next
                                        Else
                                            Ret.WarningMessage = Ret.LastException.ToString()
                                        End If
                                        oOfficeContactListDel.Clear()
                                        oOfficeContactIdsDel.Clear()
                                        Ret.Data.Clear()
                                    End If
                                End If
                                i += 1
                            Next
                        End If
                    End If
                Next
            End If
            ' The method reports success even if some batches failed. Those failures appear only
            ' in WarningMessage.
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            If Not oCrmData Is Nothing Then oCrmData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Queues the follow-up identified by the entity's IdSeguimiento for the current user's
    ''' calendar. It loads the matching crm_Actuaciones rows and hands them to AddEventsToOffice.
    ''' </summary>
    Public Shared Function AddEventToOffice(ByVal Entity As OBRIVIA.Objects.EntityObject,
                           ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean

        Try
            Dim oT As New OBRIVIA.Localization.Translator
            Dim oEventos As New EntityCollection("crm_Actuaciones", $"Seguimiento.IdSeguimiento='{Entity("IdSeguimiento")}'", Ret.ConfToken)
            Dim bOfficeIntegration As String = AppSettings("OfficeIntegration").Value
            Dim UserId As String = Ret.ConfToken.UserSecurity.UserId

            If bOfficeIntegration.ToLower = "true" Then
                If IsIntegrationActive("calendar", UserId) Then
                    ' DateTime.MinValue as the cut-off means every event with a parseable date and
                    ' time passes the "later than" test.
                    If Not AddEventsToOffice(oEventos, Ret, DateTime.MinValue) Then
                        If Ret.LastException Is Nothing Then Ret.LastException = Entity.DataManager.LastException
                        Ret.Success = False
                        Return False
                    End If
                Else
                    Ret.Success = True
                    Ret.WarningMessage = oT.Translate("Tu cuenta no está activada para sincronizarse con Office", eTranslation_Areas.Processes)
                    Return True
                End If
            Else
                Ret.Success = True
                Ret.WarningMessage = oT.Translate("Solicita a un administardor que active la integración de la aplicación", eTranslation_Areas.Processes)
                Return True
            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Marks each event in the collection that falls strictly after FromDate as pending for the
    ''' current user in crm_Office_Eventos. Earlier events are skipped without error.
    ''' </summary>
    Public Shared Function AddEventsToOffice(ByVal Entity As OBRIVIA.Objects.EntityCollection,
                           ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper, ByVal FromDate As DateTime) As Boolean
        Dim oT As New OBRIVIA.Localization.Translator
        Dim sSql As String = ""
        Dim bOfficeIntegration As String = AppSettings("OfficeIntegration").Value
        Dim UserId As String = Ret.ConfToken.UserSecurity.UserId
        Try
            If bOfficeIntegration.ToLower = "true" Then
                If IsIntegrationActive("calendar", UserId) Then
                    For Each oEvento In Entity
                        ' Fecha is parsed, formatted as yyyy-MM-dd to drop its time part, and
                        ' parsed again to get midnight. Hora is then parsed as a TimeSpan and
                        ' added. For example, Hora "09:30" gives 09:30 on that day. An unparseable
                        ' Fecha or Hora throws, and the Catch handles it.
                        Dim dFechaEvento As DateTime = DateTime.Parse(CDate(DateTime.Parse(Format(DateTime.Parse(oEvento("Fecha")), "yyyy-MM-dd")))).Add(TimeSpan.Parse(oEvento("Hora")))
                        If dFechaEvento > FromDate Then
                            ' This is the same upsert as for contacts, keyed on IdCrmSeguimiento
                            ' and user. An existing row keeps its Office event id and is only
                            ' reset to pending.
                            sSql = "if not exists (select 1 from crm_Office_Eventos where IdCrmSeguimiento={0} and IdUsuario='{1}') 
                           insert into crm_Office_Eventos(IdCrmSeguimiento,IdOfficeEvento,IdUsuario,FechaActualizacion,ActualizadoOffice) values ({0},NULL,'{1}','{2}',0)
                           else update crm_Office_Eventos set ActualizadoOffice=0 where IdCrmSeguimiento={0} and IdUsuario='{1}'"
                            Entity.DataManager.ExecuteSql(String.Format(sSql, oEvento("IdSeguimiento"), UserId, DateTime.Now))
                            If Not Util.IsBlank(Entity.DataManager.LastException) Then
                                Ret.LastException = Entity.DataManager.LastException
                                Ret.Success = False
                                Return False
                            End If
                        End If
                    Next
                Else
                    Ret.Success = True
                    Ret.WarningMessage = oT.Translate("Tu cuenta no está activada para sincronizarse con Office", eTranslation_Areas.Processes)
                    Return True
                End If
            Else
                Ret.Success = True
                Ret.WarningMessage = oT.Translate("Solicita a un administardor que active la integración de la aplicación", eTranslation_Areas.Processes)
                Return True
            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Batch sync of pending calendar events. It follows the same per-user filtering, batching of
    ''' four and status handling as SynchronizeContacts. Each event is built from the joined
    ''' follow-up data with a subject, HTML body, category, start and end, importance, organizer and
    ''' optional reminder.
    ''' </summary>
    Public Shared Function SynchronizeEvents(ByVal Entity As OBRIVIA.Objects.EntityObject, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Dim oT As New OBRIVIA.Localization.Translator
        Dim oCrmData As New DataManager("DataConnectionString")
        Dim oConfData As New DataManager("ConfConnectionString")
        Dim sResource As String = "office-calendar"
        Try
            Dim oOfficeEventListNew As New List(Of OfficeEvent)
            Dim oOfficeEventListDel As New List(Of OfficeEvent)
            Dim oOfficeEventIdsNew As New List(Of Object)
            Dim oOfficeEventIdsDel As New List(Of Object)
            Dim oOfficeUsers As DataTable = oCrmData.DataTable("select distinct IdUsuario from crm_Office_Eventos where ActualizadoOffice=0")
            Dim bOfficeIntegration As String = AppSettings("OfficeIntegration").Value
            Dim oOfficeEvent As OfficeEvent
            Dim oOfficeEventDel As OfficeEvent
            Dim oJResp As JArray
            ' S.* supplies Fecha, Hora, TiempoReal, IdPrioridad, FechaAviso, HoraAviso, IdCliente,
            ' IdContacto and Descrip from Seguimiento. The contact name and phones fall back to
            ' 'Not defined' when the join finds nothing.
            Dim oOfficeEvents As DataTable = oCrmData.DataTable("select IdCrmSeguimiento, IdOfficeEvento, IdUsuario, SC.Descrip as ClaveDescrip, ED.E_Mail, concat(ED.Nombre, ' ', ED.Apellidos) as Nombre, S.*
                                                , cd.Cliente, cd.NumTelefono, cd.Direccion 
                                                , isnull(c.Nombre,'Not defined') as ContactoNombre, isnull(c.TelefonoTrabajo,'Not defined') as ContactoTel, isnull(c.TelefonoMovil,'Not defined') as ContactoMov,E.Id,E.BorrarOffice
                                                from crm_Office_Eventos E
                                                left join Seguimiento S on S.IdSeguimiento = E.IdCrmSeguimiento
                                                left join Seguimiento_Claves SC on SC.Clave = S.Clave
                                                left join Empleados_Datos ED on ED.IdEmpleado = S.IdEmpleado
                                                left join Clientes_Datos cd on cd.IdCliente = s.IdCliente 
                                                left join Contactos c on c.IdContacto=s.Idcontacto
                                                where ActualizadoOffice=0
                                                order by IdCrmSeguimiento")
            Dim oOfficeEventView As New DataView(oOfficeEvents)
            If bOfficeIntegration.ToLower = "true" Then
                For Each oOfficeUser As DataRow In oOfficeUsers.Rows
                    If IsIntegrationActive("calendar", oOfficeUser("IdUsuario")) Then
                        oOfficeEventView.RowFilter = "IdUsuario='" & oOfficeUser("IdUsuario") & "'"
                        If oConfData.DataTable($"select TokenId, AccessToken, RefreshToken, ExpiryDate FROM AspNetUsers_Tokens WHERE Id='{oOfficeUser("IdUsuario")}' AND TokenType='{sResource}'").Rows.Count > 0 Then
                            Dim i = 1
                            ' Rows flagged BorrarOffice go to the delete list when they have an
                            ' Office id, and are deleted locally when they don't. All other rows
                            ' are built into events.
                            For Each oOfficeEventRecord As DataRowView In oOfficeEventView
                                If oOfficeEventRecord("BorrarOffice") Then
                                    If oOfficeEventRecord("IdOfficeEvento").ToString() = "" Then
                                        oCrmData.ExecuteSql($"delete crm_Office_Eventos  where Id='{oOfficeEventRecord("Id")}' ")
                                    Else
                                        oOfficeEventDel = New OfficeEvent() With {
                                            .id = oOfficeEventRecord("IdOfficeEvento").ToString()
                                        }
                                        oOfficeEventListDel.Add(oOfficeEventDel)
                                        oOfficeEventIdsDel.Add(oOfficeEventRecord("Id"))
                                    End If
                                Else
                                    Dim body As String = ""
                                    oOfficeEvent = New OfficeEvent() With {
                                    .id = oOfficeEventRecord("IdOfficeEvento").ToString()
                                }
                                    ' The default subject is "CRM " plus the key description and
                                    ' Descrip. When a client is set, the client is put in front of
                                    ' Descrip. For example, "Call", "C1" and "Follow-up" give "CRM
                                    ' Call: C1 - Follow-up".
                                    oOfficeEvent.subject = "CRM " & oOfficeEventRecord("ClaveDescrip").ToString() & ": " & oOfficeEventRecord("Descrip").ToString()
                                    If Not Util.IsBlank(oOfficeEventRecord("IdCliente")) Then
                                        oOfficeEvent.subject = "CRM " & oOfficeEventRecord("ClaveDescrip").ToString() & ": " & oOfficeEventRecord("Cliente").ToString() & " - " & oOfficeEventRecord("Descrip").ToString()
                                        ' The body is built as an account section, then a contact
                                        ' section, then the description paragraph. Client name and
                                        ' address are HTML-encoded; the phone number is inserted
                                        ' as it is.
                                        body += String.Format("<h2 style=""color: #00ccff;"">Account</h2><p>Name: {0}</p><p>Tel.: {1}</p><p>Address: {2}</p>", WebUtility.HtmlEncode(oOfficeEventRecord("Cliente").ToString()), oOfficeEventRecord("NumTelefono").ToString(), WebUtility.HtmlEncode(oOfficeEventRecord("Direccion").ToString()))
                                    End If
                                    If Not Util.IsBlank(oOfficeEventRecord("IdContacto")) Then
                                        body += String.Format("<h2 style=""color: #00ccff;"">Contact</h2><p>Name: {0}</p><p>Tel.: {1}</p><p>Mov.: {2}</p>", WebUtility.HtmlEncode(oOfficeEventRecord("ContactoNombre").ToString()), oOfficeEventRecord("ContactoTel").ToString(), oOfficeEventRecord("ContactoMov").ToString())
                                    End If
                                    oOfficeEvent.body = New ItemBody() With {
                                    .content = body & "<p style='margin-top:10px'>" & oOfficeEventRecord("Descrip").ToString() & "</p>",
                                    .contentType = "html"
                                }
                                    ' The event gets exactly one category, the key description.
                                    oOfficeEvent.categories = New List(Of String)() From {
                                    oOfficeEventRecord("ClaveDescrip").ToString()
                                }
                                    Dim dFechaEvento As Date = DateTime.Parse(Format(DateTime.Parse(oOfficeEventRecord("Fecha")), "yyyy-MM-dd"))
                                    ' Start is the event date at midnight plus Hora, formatted
                                    ' with "s" (yyyy-MM-ddTHH:mm:ss) and tagged with a Windows
                                    ' time zone id.
                                    oOfficeEvent.start = New DateTimeTimeZone() With {
                                    .dateTime = dFechaEvento.Add(TimeSpan.Parse(oOfficeEventRecord("Hora"))).ToString("s"),
                                    .timeZone = "Romance Standard Time"
                                }
                                    ' End is found by parsing the start text again and adding
                                    ' TiempoReal minutes. For example, start 10:00 with TiempoReal
                                    ' 45 gives 10:45. It is tagged with an IANA zone id rather
                                    ' than the Windows id used for start.
                                    oOfficeEvent.[end] = New DateTimeTimeZone() With {
                                    .dateTime = DateTime.Parse(oOfficeEvent.start.dateTime).AddMinutes(oOfficeEventRecord("TiempoReal")).ToString("s"),
                                    .timeZone = "Europe/Paris"
                                }
                                    ' IdPrioridad 0 maps to "high", 1 maps to "normal", and any
                                    ' other value maps to "low".
                                    oOfficeEvent.importance = IIf(oOfficeEventRecord("IdPrioridad") = 0, "high", IIf(oOfficeEventRecord("IdPrioridad") = 1, "normal", "low"))
                                    oOfficeEvent.organizer = New Recipient() With {
                                    .emailAddress = New EmailAddress() With {
                                        .address = oOfficeEventRecord("E_Mail").ToString(),
                                        .name = oOfficeEventRecord("Nombre").ToString()
                                    }
                                }
                                    ' A reminder is set only when FechaAviso has a value. If
                                    ' HoraAviso is blank, the full FechaAviso value, including its
                                    ' own time part, is used. Otherwise the reminder is midnight
                                    ' of FechaAviso plus HoraAviso.
                                    Dim dFechaAviso As Date = Nothing
                                    If Not Util.IsBlank(oOfficeEventRecord("FechaAviso")) Then
                                        Dim d As Date = DateTime.Parse(Format(DateTime.Parse(oOfficeEventRecord("FechaAviso")), "yyyy-MM-dd"))
                                        dFechaAviso = oOfficeEventRecord("FechaAviso")
                                        If Not Util.IsBlank(oOfficeEventRecord("HoraAviso")) Then
                                            dFechaAviso = d.Add(TimeSpan.Parse(oOfficeEventRecord("HoraAviso")))
                                        End If
                                        ' Minutes from the reminder time to the start. For
                                        ' example, a reminder at 09:30 for a 10:00 start gives 30.
                                        ' A reminder after the start gives a negative number, and
                                        ' reminderMinutesBeforeStart is then set to Nothing while
                                        ' isReminderOn still becomes True.
                                        Dim il As Integer = DateDiff(DateInterval.Minute, dFechaAviso, DateTime.Parse(oOfficeEvent.start.dateTime))
                                        oOfficeEvent.reminderMinutesBeforeStart = IIf(il >= 0 AndAlso il < Integer.MaxValue, il, Nothing)
                                        oOfficeEvent.isReminderOn = True
                                    End If
                                    oOfficeEventListNew.Add(oOfficeEvent)
                                    ' For events, the companion list holds IdCrmSeguimiento, not
                                    ' the table Id. The success update below therefore matches on
                                    ' IdCrmSeguimiento, while deletions match on Id.
                                    oOfficeEventIdsNew.Add(oOfficeEventRecord("IdCrmSeguimiento"))
                                End If
                                If oOfficeEventListNew.Count > 0 Then
                                    ' Same flush rule as for contacts: send at four queued events,
                                    ' or at the user's last row so that no remainder is left
                                    ' unsent.
                                    If oOfficeEventListNew.Count >= 4 OrElse oOfficeEventView.Count = i Then
                                        Dim oResp As IRestResponse = Nothing
                                        If OBRIVIA.Office.SendOfficeEvents(oOfficeEventListNew, Ret, oResp, oOfficeUser("IdUsuario")) Then
                                            oJResp = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(oResp.Content)("responses")
                                            For Each response In oJResp
                                                ' A created (201) or updated (200) event stores its
                                                ' Office id and stops being pending. Other statuses
                                                ' leave it for the next run.
                                                If response("status").ToString() = "201" OrElse response("status").ToString() = "200" Then
                                                    Dim osResp = response("body")
                                                    Dim sIdOfficeEvent As String = osResp("id").ToString()
                                                    oCrmData.ExecuteSql($"update crm_Office_Eventos set ActualizadoOffice=1, IdOfficeEvento='{sIdOfficeEvent}', FechaActualizacion=GETDATE() where IdCrmSeguimiento='{oOfficeEventIdsNew(CInt(response("id")) - 1)}'")
                                                End If
                                            Next
                                        Else
                                            Ret.WarningMessage = Ret.LastException.ToString()
                                        End If
                                        ' Clearing after every send keeps response ids aligned
                                        ' with the next batch's list indexes.
                                        oOfficeEventListNew.Clear()
                                        oOfficeEventIdsNew.Clear()
                                        Ret.Data.Clear()
                                    End If
                                End If
                                If oOfficeEventListDel.Count > 0 Then
                                    If oOfficeEventListDel.Count >= 4 OrElse oOfficeEventView.Count = i Then
                                        Dim oResp As IRestResponse = Nothing
                                        If OBRIVIA.Office.DeleteOfficeEvents(oOfficeEventListDel, Ret, oResp, oOfficeUser("IdUsuario")) Then
                                            oJResp = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(oResp.Content)("responses")
                                            For Each response In oJResp
                                                ' Only status 204 removes the local event row.
                                                If response("status").ToString() = "204" Then
                                                    oCrmData.ExecuteSql($"delete crm_Office_Eventos  where Id='{oOfficeEventIdsDel(CInt(response("id")) - 1)}' ")
                                                End If
                                            Next
                                        Else
                                            Ret.WarningMessage = Ret.LastException.ToString()
                                        End If
                                        oOfficeEventListDel.Clear()
                                        oOfficeEventIdsDel.Clear()
                                        Ret.Data.Clear()
                                    End If
                                End If
                                i += 1
                            Next
                        End If
                    End If
                Next
            End If
            ' Success is reported even when some batches only produced warnings.
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            If Not oCrmData Is Nothing Then oCrmData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when the user has an "office-" plus service row and its Active value is
    ''' truthy. A missing row, a blank value or any exception gives False. Both inputs are quoted
    ''' before being placed in the SQL text.
    ''' </summary>
    Public Shared Function IsIntegrationActive(service As String, userId As String) As Boolean
        Dim oData As New DataManager("ConfConnectionString")
        Try

            Dim oActive As Object = oData.GetValue($"select Active from AspNetUsers_Integrations where TokenType='office-{QuoteSqlText(service)}' and Id='{QuoteSqlText(userId)}'")
            ' AndAlso stops before the Boolean conversion, so a blank result never reaches it.
            If Not Util.IsBlank(oActive) AndAlso oActive Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        Finally
            If Not oData Is Nothing Then oData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' SQL literal. For example, a'b
    ''' becomes a''b. Nothing becomes an empty string, so the query still parses.
    ''' </summary>
    Private Shared Function QuoteSqlText(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function
End Class
