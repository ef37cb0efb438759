' Links CRM contacts and follow-up events to each user's Google account, using two SQL databases
' and the Google helper methods. The configuration methods turn on the global GoogleIntegration
' setting and per-user rows in AspNetUsers_Integrations. The Add methods do not call Google
' themselves: they queue rows in crm_Google_Contactos or crm_Google_Eventos with
' ActualizadoGoogle=0. SynchronizeContacts and SynchronizeEvents later read those pending rows
' user by user, send them to Google in batches of up to five, and then either store the returned
' Google id with the row marked as done or delete the local row. Each public method checks the
' setting and IsIntegrationActive before acting, and reports its outcome through the ByRef
' ProcessHelper as well as its Boolean return.
Imports System
Imports System.Collections.Generic
Imports System.Net
Imports System.Text
Imports System.Data
Imports System.IO
Imports System.Linq
Imports Newtonsoft.Json
Imports RestSharp
Imports Newtonsoft.Json.Linq
Imports OBRIVIA
Imports OBRIVIA.Caching
Imports OBRIVIA.Data
Imports OBRIVIA.GoogleResourceTypes
Imports OBRIVIA.Localization
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities.General

''' <summary>
''' Members are Shared and keep no state between calls. Results go back to the caller through the
''' ProcessHelper fields Success, LastException, WarningMessage, SuccessMessage and JSCode,
''' alongside the Boolean return value.
''' </summary>
Public Class Google

#Region "Configuration"
    ''' <summary>
    ''' Turns on both the Google calendar and Google contacts integrations for the calling user
    ''' only. The global setting must already be on. Returns True on the activation path and on both
    ''' warning paths, and returns False only when an exception is thrown.
    ''' </summary>
    Public Shared Function ConnectGoogleAccount(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper) As Boolean

        Dim t As New OBRIVIA.Localization.Translator

        Dim confDataManager As New DataManager("ConfConnectionString")
        Dim query As String = ""

        Try

            Dim User As String = Ret.ConfToken.UserSecurity.UserId

            If AppSettings("GoogleIntegration").Value.ToLower = "true" Then
                ' Because of the group by, a user with no matching rows gets no result row, so the
                ' value comes back blank rather than 0. The count counts every active token type
                ' that starts with "google-". For example, a user with only google-calendar active
                ' gets 1, and both types are then upserted.
                Dim ActiveRecords = confDataManager.GetValue(String.Format("select count(*) from AspNetUsers_Integrations where Id='{0}' and TokenType like 'google-%' and Active=1 group by Id", SqlLiteral(User)))
                ' Activation is skipped only when at least two google rows are already active,
                ' which with the two types seeded here means both calendar and contacts.
                If Util.IsBlank(ActiveRecords) OrElse ActiveRecords < 2 Then
                    ' Each type is upserted on its own: a missing row is inserted as active, and
                    ' an existing row, active or not, is set to Active=1. Running this twice still
                    ' leaves one row per type. The insert has no column list, so it depends on the
                    ' table's column order being Id, TokenType, Active.
                    query = "if not exists (select Id from AspNetUsers_Integrations where Id='{0}' and TokenType='google-calendar')
	                            insert into AspNetUsers_Integrations values ('{0}', 'google-calendar', 1)
                            else 
	                            update AspNetUsers_Integrations set Active = 1 where Id='{0}' and TokenType='google-calendar'                            
                           if not exists (select Id from AspNetUsers_Integrations where Id='{0}' and TokenType='google-contacts')
	                            insert into AspNetUsers_Integrations values ('{0}', 'google-contacts', 1)
                            else 
	                            update AspNetUsers_Integrations set Active = 1 where Id='{0}' and TokenType='google-contacts'"

                    confDataManager.ExecuteSql(String.Format(query, SqlLiteral(User)))

                    ' The client-side script is set on both this path and the already-active path,
                    ' so the page can always go on to request the Google tokens after the call
                    ' returns.
                    Ret.JSCode = "obrivia.crm.getGoogleTokens();"
                    Ret.Success = True

                    Return True

                Else

                    Ret.Success = True
                    ' Both integrations are already active. This counts as success with a warning,
                    ' not as an error.
                    Ret.WarningMessage = t.Translate("Tu cuenta ya está activada para sincronizarse con Google")
                    Ret.JSCode = "obrivia.crm.getGoogleTokens();"

                    Return True

                End If

            Else

                ' When the global setting is off, nothing is written and the caller still receives
                ' Success=True, with a warning asking for an administrator.
                Ret.Success = True
                Ret.WarningMessage = t.Translate("Solicita a un administrador que active la integración de la aplicación")

                Return True

            End If

        Catch ex As Exception

            Ret.Success = False
            Ret.LastException = ex

            Return False

        Finally
            ' The Finally block runs on every Return above, so the connection is closed on every
            ' path.
            confDataManager?.Close()
        End Try

    End Function

    ''' <summary>
    ''' Administrator-level setup. The order matters: the table script runs on the data database
    ''' first, and the global setting is switched on only if that script recorded no exception. The
    ''' Active flags choose which integrations get user rows and enabled jobs, and the AllUsers
    ''' flags choose whether those rows are activated for everyone or only for the caller.
    ''' </summary>
    Public Shared Function GoogleConfiguration(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, ActiveGoogleCalendar As Boolean, ActiveGoogleContacts As Boolean, GoogleCalendarAllUsers As Boolean, GoogleContactsAllUsers As Boolean) As Boolean

        Dim t As New OBRIVIA.Localization.Translator

        Dim confDataManager As New DataManager("ConfConnectionString")
        Dim dataDataManager As New DataManager("DataConnectionString")
        Dim query As String = ""
        Dim User As String = Ret.ConfToken.UserSecurity.UserId

        Try

            ' create tables
            Dim sb = New StringBuilder
            ' The script path is resolved through the application's MapPath. The whole file is
            ' read and sent to the data database as a single batch.
            Dim sr = New StreamReader(Ret.ConfToken.MapPath("~/crm/scripts/GoogleConfiguration.sql"))
            sb.Append(sr.ReadToEnd)

            dataDataManager.ExecuteSql(sb.ToString)

            ' The DataManager calls report failures through LastException instead of throwing, so
            ' each stage checks it before running the next stage.
            If dataDataManager.LastException Is Nothing Then

                ' This is the switch that every other method reads through
                ' AppSettings("GoogleIntegration").
                confDataManager.ExecuteSql("update [Settings] set SettingValue = 'True' where SettingName = 'GoogleIntegration'")

                If confDataManager.LastException Is Nothing Then

                    ' default token types
                    query = "if not exists (select 1 from AspNetUsers_TokenTypes where TokenType='google-contacts')
	                            insert into AspNetUsers_TokenTypes values ('google-contacts', 'Google contacts api', 'man', 1)                          
                           if not exists (select 1 from AspNetUsers_TokenTypes where TokenType='google-calendar')
	                            insert into AspNetUsers_TokenTypes values ('google-calendar', 'Google calendar api', 'vcalendar', 1)"

                    ' Both token types are seeded only when missing, so repeated configuration
                    ' runs do not add duplicate rows.
                    confDataManager.ExecuteSql(String.Format(query, User))

                    ' activate calendar integration via AspNetUsers_Integrations if checkbox GoogleCalendar is clicked
                    If ActiveGoogleCalendar Then

                        ' Adds one google-calendar row for every user who has none yet. The Active
                        ' value written is 1 under all-users and 0 otherwise. For example, with
                        ' ten users of whom three already have a row, seven rows are inserted.
                        query = "insert into AspNetUsers_Integrations 
                                select AspNetUsers.Id, 'google-calendar', {0} from AspNetUsers 
                                left join AspNetUsers_Integrations on AspNetUsers_Integrations.id = AspNetUsers.Id and AspNetUsers_Integrations.TokenType = 'google-calendar' 
                                where AspNetUsers_Integrations.id is null"

                        ' Add all users to AspNetUsers_Integrations
                        confDataManager.ExecuteSql(String.Format(query, IIf(GoogleCalendarAllUsers, 1, 0)))


                        ' if checkbox allusers is not clicked, activate current user
                        If Not GoogleCalendarAllUsers Then

                            ' Without all-users, only the caller's row is switched on. Other users
                            ' keep their existing Active value, including the zeros just inserted.
                            confDataManager.ExecuteSql(String.Format("update AspNetUsers_Integrations set Active = 1 where Id = '{0}' and TokenType = 'google-calendar' ", User))

                        Else

                            ' With all-users, every google-calendar row is activated, including
                            ' rows that existed earlier and had been switched off.
                            confDataManager.ExecuteSql(String.Format("update AspNetUsers_Integrations set Active = 1 where TokenType = 'google-calendar' "))

                        End If

                    End If

                    ' activate contacts integration via AspNetUsers_Integrations if checkbox ActiveGoogleContacts is clicked
                    If ActiveGoogleContacts Then

                        ' Same pattern as the calendar block: rows are added only for users who
                        ' lack a google-contacts row, and the AllUsers flag decides the Active
                        ' value written.
                        query = "insert into AspNetUsers_Integrations 
                                select AspNetUsers.Id, 'google-contacts', {0} from AspNetUsers 
                                left join AspNetUsers_Integrations on AspNetUsers_Integrations.id = AspNetUsers.Id and AspNetUsers_Integrations.TokenType = 'google-contacts' 
                                where AspNetUsers_Integrations.id is null"

                        ' Add all contacts to AspNetUsers_Integrations
                        confDataManager.ExecuteSql(String.Format(query, IIf(GoogleContactsAllUsers, 1, 0)))


                        ' if checkbox allusers is not clicked, activate current user
                        If Not GoogleContactsAllUsers Then

                            confDataManager.ExecuteSql(String.Format("update AspNetUsers_Integrations set Active = 1 where Id = '{0}' and TokenType = 'google-contacts' ", User))

                        Else

                            confDataManager.ExecuteSql(String.Format("update AspNetUsers_Integrations set Active = 1 where TokenType = 'google-contacts' "))

                        End If

                    End If

                    ' Activate jobs
                    Dim objJobs As New EntityCollection("sysJobs", "Jobs.JobName in ('crm_google_calendar','crm_google_contacts')", Ret.ConfToken)
                    ' The filter selects only the two Google jobs, so the Else branch handles
                    ' crm_google_contacts. Each job's Enabled value follows its checkbox.
                    ' Unchecking an integration disables its job but does not deactivate any user
                    ' rows.
                    If objJobs IsNot Nothing Then
                        For Each job As EntityObject In objJobs
                            If job("JobName") = "crm_google_calendar" Then
                                job("Enabled") = ActiveGoogleCalendar
                                job.Update()
                            Else
                                job("Enabled") = ActiveGoogleContacts
                                job.Update()
                            End If
                        Next
                    End If

                    MyCache.Clear()

                    ' Clears any warning left on Ret by earlier steps, so that only the success
                    ' message is shown.
                    Ret.WarningMessage = Nothing
                    Ret.SuccessMessage = t.Translate("CRM integrado con Google")
                    Ret.Success = True

                    Return True

                Else

                    Ret.Success = False
                    Ret.LastException = confDataManager.LastException

                    Return False

                End If

            Else

                ' The script failed, so the Settings row was never changed and the integration
                ' stays off.
                Ret.Success = False
                Ret.LastException = dataDataManager.LastException

                Return False

            End If

        Catch ex As Exception

            Ret.Success = False
            Ret.LastException = ex

            Return False

        Finally
            confDataManager?.Close()
            dataDataManager?.Close()
        End Try

    End Function

#End Region

#Region "Contacts"
    ''' <summary>
    ''' Entry point for a single contact. It loads the crm_Contactos rows matching the entity's
    ''' IdContacto and passes them to AddContactsToGoogle, which repeats the same setting and user
    ''' checks. If that call returns False, Ret.LastException is replaced with the exception
    ''' recorded on the entity's own DataManager.
    ''' </summary>
    Public Shared Function AddContactToGoogle(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper) As Boolean

        Try

            Dim t As New OBRIVIA.Localization.Translator

            Dim objContactos As New EntityCollection("crm_Contactos", String.Format("IdContacto='{0}'", SqlLiteral(Entity("IdContacto"))), Ret.ConfToken)

            Dim GoogleIntegration = AppSettings("GoogleIntegration").Value
            Dim User As String = Ret.ConfToken.UserSecurity.UserId

            If GoogleIntegration.ToLower = "true" Then

                ' The service name "contacts" is turned into the google-contacts token type inside
                ' IsIntegrationActive.
                If IsIntegrationActive("contacts", User) Then

                    If AddContactsToGoogle(objContactos, Ret) Then
                    Else

                        Ret.LastException = Entity.DataManager.LastException
                        Ret.Success = False
                        Return False

                    End If

                Else

                    ' A user who is not enabled gets no queue row at all. The call still reports
                    ' success, with a warning.
                    Ret.Success = True
                    Ret.WarningMessage = t.Translate("Tu cuenta no está activada para sincronizarse con Google")

                    Return True

                End If
            Else

                Ret.Success = True
                Ret.WarningMessage = t.Translate("Solicita a un administardor que active la integración de la aplicación")

                Return True

            End If

            ' Reached only when every contact was queued without a recorded error.
            Ret.Success = True

            Return True

        Catch ex As Exception

            Ret.Success = False
            Ret.LastException = ex
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Queues contacts for SynchronizeContacts without calling Google. Each contact gets, or keeps,
    ''' one crm_Google_Contactos row for the current user, flagged ActualizadoGoogle=0 so the next
    ''' sync picks it up.
    ''' </summary>
    Public Shared Function AddContactsToGoogle(Entity As EntityCollection, ByRef Ret As ProcessManager.ProcessHelper) As Boolean

        Dim t As New OBRIVIA.Localization.Translator

        Dim query As String = ""

        Dim GoogleIntegration = AppSettings("GoogleIntegration").Value
        Dim User As String = Ret.ConfToken.UserSecurity.UserId

        Try

            If GoogleIntegration.ToLower = "true" Then

                If IsIntegrationActive("contacts", User) Then

                    For Each item In Entity
                        ' A new row starts with IdGoogleContacto NULL, which later makes the sync
                        ' create the contact in Google. An existing row is only reset to pending
                        ' and keeps its Google id and BorrarGoogle flag, so the sync updates the
                        ' existing contact instead. Queuing the same contact twice still gives one
                        ' row per contact and user. IdContacto is written unquoted, so it must be
                        ' numeric.
                        query = "if not exists (select 1 from crm_Google_Contactos where IdCrmContacto={0} and IdUsuario='{1}') 
                           insert into crm_Google_Contactos(IdCrmContacto,IdGoogleContacto,IdUsuario,FechaActualizacion,ActualizadoGoogle, BorrarGoogle) values ({0},NULL,'{1}','{2}',0,0)
                           else update crm_Google_Contactos set ActualizadoGoogle=0 where IdCrmContacto={0} and IdUsuario='{1}'"

                        ' DateTime.Now is turned into text with the current culture's default
                        ' format and written as the quoted FechaActualizacion value.
                        Entity.DataManager.ExecuteSql(String.Format(query, item("IdContacto"), SqlLiteral(User), DateTime.Now))
                        ' Processing stops at the first contact whose write records an exception.
                        ' Contacts queued before it stay queued, because no transaction wraps the
                        ' loop.
                        If Not Util.IsBlank(Entity.DataManager.LastException) Then

                            Ret.LastException = Entity.DataManager.LastException
                            Ret.Success = False
                            Return False

                        End If
                    Next

                Else

                    Ret.Success = True
                    Ret.WarningMessage = t.Translate("Tu cuenta no está activada para sincronizarse con Google")

                    Return True

                End If
            Else

                Ret.Success = True
                Ret.WarningMessage = t.Translate("Solicita a un administardor que active la integración de la aplicación")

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
    ''' For each contact, reads its stored Google contact id for the current user. The loop ends
    ''' with False when the collection's DataManager has a recorded exception. It shares the same
    ''' setting and user gates as the other contact methods.
    ''' </summary>
    Public Shared Function DeleteGoogleContacts(Entity As EntityCollection, ByRef Ret As ProcessManager.ProcessHelper) As Boolean

        Try
            Dim GoogleContactObj = New Object

            Dim DataManager As New DataManager("DataConnectionString")

            Dim t As New OBRIVIA.Localization.Translator

            Dim GoogleIntegration = AppSettings("GoogleIntegration").Value
            Dim User As String = Ret.ConfToken.UserSecurity.UserId

            If GoogleIntegration.ToLower = "true" Then

                If IsIntegrationActive("contacts", User) Then

                    For Each item In Entity
                        Dim ContactId As String = DataManager.GetValue(String.Format("select IdGoogleContacto from crm_Google_Contactos where IdCrmContacto={0} and IdUsuario='{1}'", item("IdContacto"), SqlLiteral(User)))

                        If Not Util.IsBlank(Entity.DataManager.LastException) Then

                            Ret.LastException = Entity.DataManager.LastException
                            Ret.Success = False
                            Return False

                        End If
                    Next

                Else

                    Ret.Success = True
                    Ret.WarningMessage = t.Translate("Tu cuenta no está activada para sincronizarse con Google")

                    Return True

                End If
            Else

                Ret.Success = True
                Ret.WarningMessage = t.Translate("Solicita a un administardor que active la integración de la aplicación")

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
    ''' Runs pending contact changes for every user who has any. For each user, their rows are
    ''' filtered out of one preloaded table. Each row becomes a delete, an update or a create, and
    ''' goes into one of three queues. Each queue is sent to Google when it reaches five entries or
    ''' when the user's last row is reached. Returned ids are then written back by position. A
    ''' failed batch only sets a warning, and its rows stay pending for the next run.
    ''' </summary>
    Public Shared Function SynchronizeContacts(Entity As EntityCollection, ByRef Ret As ProcessManager.ProcessHelper) As Boolean

        Dim t As New OBRIVIA.Localization.Translator

        Dim DataManager As New DataManager("DataConnectionString")

        Dim token_type = "google-contacts"

        Dim confDataManager As New DataManager("ConfConnectionString")

        Try

            ' Vars Google
            Dim googleApiResponse As IRestResponse = Nothing
            Dim contactsJson As JArray
            ' personFields is sent as the readMask for reads and batch replies.
            ' updatePersonFields, the updateMask, leaves out metadata, so an update overwrites
            ' only the five contact fields built below.
            Dim personFields As String = "metadata,names,organizations,phoneNumbers,emailAddresses,addresses"
            Dim updatePersonFields As String = "names,organizations,phoneNumbers,emailAddresses,addresses"
            Dim googleContact As GoogleResourceTypes.GoogleContact = Nothing
            Dim googleContactPerson As GoogleResourceTypes.ContactPerson = Nothing
            ' Each Google payload collection has a matching list of crm_Google_Contactos Id
            ' values, filled in the same order. That shared order is what maps each batch result
            ' back to its local row.
            Dim googleCreateManyContactObj As List(Of GoogleResourceTypes.ContactPerson) = New List(Of GoogleResourceTypes.ContactPerson)
            Dim registerIdToUpdate As List(Of Guid) = New List(Of Guid)
            Dim googleUpdatePerson As GoogleResourceTypes.GoogleContact = Nothing
            Dim googleUpdateManyContactObj As Dictionary(Of String, GoogleResourceTypes.GoogleContact) = New Dictionary(Of String, GoogleResourceTypes.GoogleContact)
            Dim registerIdToUpdateMany As List(Of Guid) = New List(Of Guid)
            Dim googleContactsToDelete As List(Of String) = New List(Of String)
            Dim idTogoogleContactsToDelete As List(Of Guid) = New List(Of Guid)

            ' Get users Contact changes
            Dim distinctUsersContacts = DataManager.DataTable("select distinct IdUsuario from crm_Google_Contactos where ActualizadoGoogle=0")

            ' The setting is checked only after both queries below have run, so the queries run
            ' even when the integration is off.
            Dim GoogleIntegration = AppSettings("GoogleIntegration").Value

            Dim nameList As New List(Of GoogleResourceTypes.ContactName)
            Dim organizationList As New List(Of GoogleResourceTypes.Organization)
            Dim phoneNumberList As New List(Of GoogleResourceTypes.PhoneNumber)
            Dim emailAddressList As New List(Of GoogleResourceTypes.EmailAddress)
            Dim addressesList As New List(Of Addresses)

            ' One query loads the pending rows of every user together. The left join means a row
            ' whose CRM contact no longer exists comes back with empty detail fields. The order by
            ' IdCrmContacto sets the processing order within each user's slice.
            Dim contactsGrouped As DataTable = DataManager.DataTable("select distinct OC.IdCrmContacto, OC.IdUsuario, OC.BorrarGoogle, CC.IdContacto, CC.Nombre, CC.Ciudad, CC.Pais, CC.CodPostal, CC.Provincia
                                            , CC.Direccion, CC.TelefonoMovil, CC.TelefonoTrabajo, CC.TelefonoCasa, CC.E_Mail, ISNULL(CC.Cargo, '') AS Cargo, OC.IdGoogleContacto, OC.Id
                                            from crm_Google_Contactos OC
                                            left join crm_Clientes_Contactos CC on CC.IdContacto = OC.IdCrmContacto
                                            where ActualizadoGoogle=0
                                            order by IdCrmContacto")

            ' The DataView allows each user's slice to be selected through RowFilter without
            ' querying the database again.
            Dim dView = New DataView(contactsGrouped)

            If GoogleIntegration.ToLower = "true" Then

                For Each googleUser As DataRow In distinctUsersContacts.Rows

                    If IsIntegrationActive("contacts", googleUser("IdUsuario")) Then

                        ' SqlLiteral doubles single quotes, which is also how a DataView filter
                        ' expression escapes them.
                        dView.RowFilter = "IdUsuario='" & SqlLiteral(googleUser("IdUsuario")) & "'"

                        ' Only checks that a google-contacts token row exists. Users without one
                        ' are skipped, and their rows stay pending.
                        If confDataManager.DataTable(String.Format("select TokenId, AccessToken, RefreshToken, ExpiryDate FROM AspNetUsers_Tokens WHERE Id='{0}' AND TokenType='{1}'", SqlLiteral(googleUser("IdUsuario")), token_type)).Rows.Count > 0 Then

                            ' cont starts at 1 and goes up after each row, so cont equals
                            ' dView.Count on the user's last row, which forces every partly filled
                            ' queue to be sent. For example, with seven creates, five are sent
                            ' after row five and the last two at row seven.
                            Dim cont As Integer = 1
                            For Each um As DataRowView In dView

                                ' Check if search in Google Contact or update/create/delete
                                Dim contactId = um("IdGoogleContacto")

                                ' Is to delete
                                If um("BorrarGoogle") Then

                                    ' The contact never reached Google, so removing the local row
                                    ' is enough.
                                    If um("IdGoogleContacto").ToString = "" Then

                                        DataManager.ExecuteSql(String.Format("delete crm_Google_Contactos  where Id='{0}' ", um("Id")))

                                    Else

                                        ' The contact is read before the delete is queued. A
                                        ' NotFound reply means it is already gone, so only the
                                        ' local row is dropped. Any other status leaves the row
                                        ' pending.
                                        OBRIVIA.Google.GetGoogleContact(Ret, googleUser("IdUsuario"), googleApiResponse, contactId, personFields)

                                        If googleApiResponse.StatusCode = HttpStatusCode.OK OrElse googleApiResponse.StatusCode = HttpStatusCode.Created Then

                                            googleContactsToDelete.Add(contactId)
                                            idTogoogleContactsToDelete.Add(um("Id"))

                                        ElseIf googleApiResponse.StatusCode = HttpStatusCode.NotFound Then

                                            DataManager.ExecuteSql(String.Format("delete crm_Google_Contactos where Id='{0}' ", um("Id")))

                                        End If

                                    End If

                                Else

                                    ' Each pending row becomes one name, one job title, a work
                                    ' phone and a mobile phone, one work email using the name as
                                    ' its display name, and one address.
                                    nameList = New List(Of GoogleResourceTypes.ContactName)({New GoogleResourceTypes.ContactName With {.unstructuredName = um("Nombre").ToString}})
                                    organizationList = New List(Of GoogleResourceTypes.Organization)({New GoogleResourceTypes.Organization With {.jobDescription = um("Cargo").ToString}})
                                    phoneNumberList = New List(Of GoogleResourceTypes.PhoneNumber)({New GoogleResourceTypes.PhoneNumber With {.type = "work", .value = um("TelefonoTrabajo").ToString}, New GoogleResourceTypes.PhoneNumber With {.type = "mobile", .value = um("TelefonoMovil").ToString}})
                                    emailAddressList = New List(Of GoogleResourceTypes.EmailAddress)({New GoogleResourceTypes.EmailAddress With {.type = "work", .value = um("E_Mail").ToString, .displayName = um("Nombre").ToString}})
                                    addressesList = New List(Of GoogleResourceTypes.Addresses)({New GoogleResourceTypes.Addresses With {.streetAddress = um("Direccion").ToString, .city = um("Ciudad").ToString, .country = um("Pais").ToString, .postalCode = um("CodPostal").ToString}})

                                    ' Check if contact is already synchronized
                                    If Not Util.IsBlank(contactId) Then

                                        Dim etag As Object = Nothing

                                        ' An already synced contact is read first so that its
                                        ' current etag can be sent with the update.
                                        OBRIVIA.Google.GetGoogleContact(Ret, googleUser("IdUsuario"), googleApiResponse, contactId, personFields)

                                        If googleApiResponse.StatusCode = HttpStatusCode.OK OrElse googleApiResponse.StatusCode = HttpStatusCode.Created Then

                                            etag = (JsonConvert.DeserializeObject(googleApiResponse.Content))("etag").ToString
                                            googleUpdatePerson = New GoogleResourceTypes.GoogleContact With {.etag = etag, .names = nameList, .organizations = organizationList, .phoneNumbers = phoneNumberList, .emailAddresses = emailAddressList, .addresses = addressesList}
                                            ' The dictionary is keyed by the Google resourceName.
                                            ' Add throws if the same resourceName is queued twice
                                            ' in one batch, and the outer Catch then ends the
                                            ' whole run with False.
                                            googleUpdateManyContactObj.Add(contactId, googleUpdatePerson)
                                            registerIdToUpdateMany.Add(um("Id"))

                                        ElseIf googleApiResponse.StatusCode = HttpStatusCode.NotFound Then

                                            ' When the stored Google contact no longer exists, the
                                            ' row is marked as synced with its old id, so it is
                                            ' neither retried nor created again.
                                            DataManager.ExecuteSql(String.Format("update crm_Google_Contactos set ActualizadoGoogle=1, IdGoogleContacto='{0}', FechaActualizacion=GETDATE() where Id='{1}'", SqlLiteral(contactId), um("Id")))

                                        End If

                                    Else

                                        ' A row with no Google id is wrapped as a ContactPerson
                                        ' for batch creation. Its local Id is added at the same
                                        ' index in registerIdToUpdate.
                                        googleContact = New GoogleResourceTypes.GoogleContact With {.names = nameList, .organizations = organizationList, .phoneNumbers = phoneNumberList, .emailAddresses = emailAddressList, .addresses = addressesList}
                                        googleContactPerson = New GoogleResourceTypes.ContactPerson With {.contactPerson = googleContact}
                                        googleCreateManyContactObj.Add(googleContactPerson)
                                        registerIdToUpdate.Add(um("Id"))

                                    End If


                                End If

                                ' Create if there are more than 5 records or we are in the last record
                                If googleCreateManyContactObj.Count > 0 Then

                                    ' Sends the queue at five entries or at the user's last row.
                                    If googleCreateManyContactObj.Count >= 5 OrElse dView.Count = cont Then

                                        If OBRIVIA.Google.CreateContactsToGoogleApi(New GoogleResourceTypes.GoogleContactCreateRequest With {.contacts = googleCreateManyContactObj, .readMask = personFields}, Ret, googleUser("IdUsuario"), googleApiResponse) Then

                                            Dim positionCont As Integer = -1

                                            ' createdPeople is read as an array in the order sent,
                                            ' so entry k belongs to registerIdToUpdate(k).
                                            contactsJson = DirectCast(JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(googleApiResponse.Content)("createdPeople"), JArray)

                                            For Each contact As JToken In contactsJson

                                                positionCont += 1

                                                ' Only entries with status 200 or 201 get their
                                                ' Google id written back. Other entries keep
                                                ' ActualizadoGoogle=0 and are sent again on the next
                                                ' run.
                                                If contact("httpStatusCode").ToString = "201" OrElse contact("httpStatusCode").ToString = "200" Then

                                                    Dim googleContactId As String = contact("person")("resourceName").ToString

                                                    DataManager.ExecuteSql(String.Format("update crm_Google_Contactos set ActualizadoGoogle=1, IdGoogleContacto='{0}', FechaActualizacion=GETDATE() where Id='{1}'", SqlLiteral(googleContactId), registerIdToUpdate(positionCont).ToString))

                                                End If
                                            Next

                                        Else
                                            ' The whole batch failed. The exception text the
                                            ' helper left in Ret.LastException becomes a warning,
                                            ' the loop goes on, and the rows stay pending.
                                            Ret.WarningMessage = Ret.LastException.ToString
                                        End If

                                        ' Both lists are cleared together so they stay aligned for
                                        ' the next batch, whether the call succeeded or not.
                                        googleCreateManyContactObj.Clear()
                                        registerIdToUpdate.Clear()

                                    End If
                                End If

                                ' Resets the shared response variable so the update stage does not
                                ' see the create call's reply.
                                googleApiResponse = Nothing

                                ' Update if there are more than 5 records or we are in the last record
                                If googleUpdateManyContactObj.Count > 0 Then

                                    ' The update queue is sent under the same rule as creates: at
                                    ' five entries or at the user's last row.
                                    If googleUpdateManyContactObj.Count >= 5 OrElse dView.Count = cont Then

                                        If OBRIVIA.Google.UpdateContactsToGoogleApi(New GoogleResourceTypes.GoogleContactUpdateRequest With {.contacts = googleUpdateManyContactObj, .readMask = personFields, .updateMask = updatePersonFields}, Ret, googleUser("IdUsuario"), googleApiResponse) Then

                                            Dim positionCont As Integer = -1

                                            Dim updatedContactsetag = JsonConvert.DeserializeObject(googleApiResponse.Content)
                                            ' updateResult is an object keyed by resourceName.
                                            ' Iterating it yields properties, and .first is each
                                            ' property's value. Rows are matched to
                                            ' registerIdToUpdateMany by the position of that
                                            ' key in the dictionary sent, whatever the order of
                                            ' the response.
                                            updatedContactsetag = JsonConvert.DeserializeObject(updatedContactsetag("updateResult").ToString)

                                            For Each contact As Object In updatedContactsetag

                                                positionCont = googleUpdateManyContactObj.Keys.ToList().IndexOf(contact.Name)

                                                If contact.first("httpStatusCode").ToString = "201" OrElse contact.first("httpStatusCode").ToString = "200" Then

                                                    Dim googleContactId As String = contact.first("person")("resourceName").ToString

                                                    ' Stores the resourceName returned by Google and
                                                    ' marks the row done. The row is found through the
                                                    ' index worked out from the response key.
                                                    DataManager.ExecuteSql(String.Format("update crm_Google_Contactos set ActualizadoGoogle=1, IdGoogleContacto='{0}', FechaActualizacion=GETDATE() where Id='{1}'", SqlLiteral(googleContactId), registerIdToUpdateMany(positionCont).ToString))

                                                End If
                                            Next

                                        Else
                                            Ret.WarningMessage = Ret.LastException.ToString
                                        End If

                                        googleUpdateManyContactObj.Clear()
                                        registerIdToUpdateMany.Clear()

                                    End If
                                End If

                                ' Resets the shared response variable again before the delete
                                ' stage.
                                googleApiResponse = Nothing

                                ' Delete if there are more than 5 records or we are in the last record
                                If googleContactsToDelete.Count > 0 Then

                                    If googleContactsToDelete.Count >= 5 OrElse dView.Count = cont Then

                                        ' All queued resource names go in one delete call. Its
                                        ' success is judged by the overall HTTP status only, and
                                        ' on success every local row in the batch is removed.
                                        If OBRIVIA.Google.DeleteContactsToGoogleApi(New GoogleResourceTypes.ContactsResource With {.resourceNames = googleContactsToDelete}, Ret, googleUser("IdUsuario"), googleApiResponse) Then

                                            If googleApiResponse.StatusCode = HttpStatusCode.OK OrElse googleApiResponse.StatusCode = HttpStatusCode.Created Then

                                                For Each idToDelete As Guid In idTogoogleContactsToDelete
                                                    DataManager.ExecuteSql(String.Format("delete crm_Google_Contactos where Id='{0}' ", idToDelete))
                                                Next

                                            End If

                                        Else
                                            Ret.WarningMessage = Ret.LastException.ToString
                                        End If

                                        googleContactsToDelete.Clear()
                                        idTogoogleContactsToDelete.Clear()

                                    End If
                                End If

                                cont += 1
                            Next

                        End If
                    End If

                Next

            End If
            ' Success is True even when some batches failed. Those failures appear only in
            ' WarningMessage.
            Ret.Success = True

            Return True

        Catch ex As Exception

            Ret.Success = False
            Ret.LastException = ex
            Return False

        Finally
            DataManager?.Close()
        End Try

    End Function
#End Region

#Region "Calendar"
    ''' <summary>
    ''' Entry point for a single follow-up. It loads the crm_Actuaciones rows for the entity's
    ''' IdSeguimiento and calls AddEventsToGoogle with DateTime.MinValue, so any row with a valid
    ''' date and time passes that method's time test.
    ''' </summary>
    Public Shared Function AddEventToGoogle(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper) As Boolean

        Try

            Dim t As New OBRIVIA.Localization.Translator

            Dim objContactos As New EntityCollection("crm_Actuaciones", String.Format("Seguimiento.IdSeguimiento='{0}'", SqlLiteral(Entity("IdSeguimiento"))), Ret.ConfToken)

            Dim GoogleIntegration = AppSettings("GoogleIntegration").Value
            Dim User As String = Ret.ConfToken.UserSecurity.UserId

            If GoogleIntegration.ToLower = "true" Then

                If IsIntegrationActive("calendar", User) Then

                    If AddEventsToGoogle(objContactos, Ret, DateTime.MinValue) Then
                    Else

                        ' Replaces the exception set by AddEventsToGoogle with the one recorded on
                        ' the entity's DataManager.
                        Ret.LastException = Entity.DataManager.LastException
                        Ret.Success = False
                        Return False

                    End If
                Else

                    Ret.Success = True
                    Ret.WarningMessage = t.Translate("Tu cuenta no está activada para sincronizarse con Google")

                    Return True
                End If
            Else

                Ret.Success = True
                Ret.WarningMessage = t.Translate("Solicita a un administardor que active la integración de la aplicación")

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
    ''' Queues calendar events dated after FromDate for the current user's employee, by upserting
    ''' pending rows in crm_Google_Eventos. SynchronizeEvents later sends those rows to Google.
    ''' </summary>
    Public Shared Function AddEventsToGoogle(Entity As EntityCollection, ByRef Ret As ProcessManager.ProcessHelper, FromDate As Date) As Boolean

        Dim t As New OBRIVIA.Localization.Translator

        Dim query As String = ""

        Dim GoogleIntegration = AppSettings("GoogleIntegration").Value
        Dim User As String = Ret.ConfToken.UserSecurity.UserId
        ' This collection reuses only the entity name and token of the one passed in. Its rows
        ' come from its own filter on Seguimiento.Fecha and on the user's employee reference.
        ' FromDate is added to the filter with its default string conversion.
        Dim EntColl As New EntityCollection(Entity.Name, "Seguimiento.Fecha + 1>='" & FromDate & "' and Seguimiento.IdEmpleado=" & Entity.ConfToken.UserSecurity.Reference.ToString, Entity.ConfToken)

        Dim IdSeg As Integer

        Try

            If GoogleIntegration.ToLower = "true" Then

                If IsIntegrationActive("calendar", User) Then

                    For Each item In EntColl
                        ' A row is queued only when both Fecha and Hora can be read as dates.
                        If IsDate(item("Fecha")) And IsDate(item("Hora")) Then
                            Dim dt As Date
                            Dim ts As TimeSpan

                            ' Fecha is written out as dd/MM/yyyy and parsed again to drop its time
                            ' of day, and Hora is then added. For example, a Fecha carrying any
                            ' time plus Hora "14:30" gives that day at 14:30. The parse uses the
                            ' current culture, so it expects day-first dates.
                            dt = DateTime.Parse(item("Fecha"))
                            dt = DateTime.Parse(dt.ToString("dd/MM/yyyy"))
                            ts = TimeSpan.Parse(item("Hora"))

                            dt = dt.Add(ts)

                            ' The SQL filter only narrows by day. This exact date-and-time
                            ' comparison decides each row, and an event exactly at FromDate is not
                            ' queued.
                            If dt > FromDate Then
                                ' Same upsert as for contacts: a new row starts with a NULL Google
                                ' id, and an existing row is only reset to pending, keeping its
                                ' id.
                                query = "if not exists (select 1 from crm_Google_Eventos where IdCrmSeguimiento={0} and IdUsuario='{1}') 
                           insert into crm_Google_Eventos(IdCrmSeguimiento,IdGoogleEvento,IdUsuario,FechaActualizacion,ActualizadoGoogle, BorrarGoogle) values ({0},NULL,'{1}','{2}',0,0)
                           else update crm_Google_Eventos set ActualizadoGoogle=0 where IdCrmSeguimiento={0} and IdUsuario='{1}'"

                                ' IdSeguimiento is written unquoted and DateTime.Now as
                                ' culture-formatted text.
                                Entity.DataManager.ExecuteSql(String.Format(query, item("IdSeguimiento"), SqlLiteral(User), DateTime.Now))
                                If Not Util.IsBlank(Entity.DataManager.LastException) Then

                                    Ret.LastException = Entity.DataManager.LastException
                                    Ret.Success = False
                                    Return False

                                End If
                            End If
                        Else
                            IdSeg = item("IdSeguimiento")
                        End If

                    Next

                Else

                    Ret.Success = True
                    Ret.WarningMessage = t.Translate("Tu cuenta no está activada para sincronizarse con Google")

                    Return True

                End If
            Else

                Ret.Success = True
                Ret.WarningMessage = t.Translate("Solicita a un administardor que active la integración de la aplicación")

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
    ''' Cuts the JSON object out of one reply part, from the first "{" to the last "}", and
    ''' deserializes it. The result is late-bound. For example, "ab{}cd" has its first "{" at 2 and,
    ''' once reversed, its first "}" at 2, so the length is 6-2-2=2 and "{}" is parsed.
    ''' </summary>
    Public Shared Function getJsonResponseEvent(ByVal str As String)
        ' var, index start and last
        Dim indexStartJson As Integer = 0
        Dim indexLastJson As Integer = 0

        Dim StringArrayChar As Char() = str.ToArray()

        ' get index start json
        For i As Integer = 0 To StringArrayChar.Length Step +1
            If StringArrayChar(i) = "{" Then

                indexStartJson = i
                ' Setting the counter to the bound ends the loop after the first match.
                i = StringArrayChar.Length

            End If
        Next

        ' get index last json
        StringArrayChar = StringArrayChar.Reverse.ToArray()
        For i As Integer = 0 To StringArrayChar.Length Step +1
            If StringArrayChar(i) = "}" Then

                indexLastJson = i
                i = StringArrayChar.Length

            End If
        Next

        ' return json
        Return JsonConvert.DeserializeObject(str.Substring(indexStartJson, StringArrayChar.Length - indexLastJson - indexStartJson))

    End Function
    ''' <summary>
    ''' Sends pending calendar changes for each enabled user who has a google-calendar token. Each
    ''' row becomes a delete entry or a full event with summary, HTML description, times, organizer
    ''' and optional reminder. Events and deletes build up in two lists that are sent at five
    ''' entries or at the user's last row. Each reply part is then matched by position to the list
    ''' it came from, and the matching local rows are marked done or removed.
    ''' </summary>
    Public Shared Function SynchronizeEvents(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper) As Boolean
        Dim t As New OBRIVIA.Localization.Translator

        ' Data managers to Obrivia data base and Google integration data base
        Dim DataManager As New DataManager("DataConnectionString")
        Dim token_type = "google-calendar"
        Dim confDataManager As New DataManager("ConfConnectionString")

        Try

            Dim googleEvents As List(Of GoogleResourceTypes.GoogleEvent) = New List(Of GoogleResourceTypes.GoogleEvent)
            Dim googleEventsToDelete As List(Of GoogleResourceTypes.GoogleEvent) = New List(Of GoogleResourceTypes.GoogleEvent)
            Dim googleEvent, googleEventDelete As GoogleResourceTypes.GoogleEvent

            ' Get users Event changes
            Dim distinctUsersEvents = DataManager.DataTable("select distinct IdUsuario from crm_Google_Eventos where ActualizadoGoogle=0")
            Dim GoogleIntegration = AppSettings("GoogleIntegration").Value
            Dim jsonResponse = New Object
            ' S.* supplies the Fecha, Hora, Descrip, Clave, Ubicacion, TiempoReal and reminder
            ' columns used below. Contact fields fall back to 'Not defined' when no contact is
            ' linked.
            Dim eventsGrouped As DataTable = DataManager.DataTable("select IdCrmSeguimiento, IdGoogleEvento, IdUsuario, SC.Descrip as ClaveDescrip, ED.E_Mail, concat(ED.Nombre, ' ', ED.Apellidos) as Nombre, S.*
                                            , cd.Cliente, cd.NumTelefono, cd.Direccion 
                                            , isnull(c.Nombre,'Not defined') as ContactoNombre, isnull(c.TelefonoTrabajo,'Not defined') as ContactoTel, isnull(c.TelefonoMovil,'Not defined') as ContactoMov,E.Id,E.BorrarGoogle
                                            from crm_Google_Eventos E
                                            left join Seguimiento S on S.IdSeguimiento = E.IdCrmSeguimiento
                                            left join Seguimiento_Claves SC on SC.Clave = S.Clave
                                            left join Empleados_Datos ED on ED.IdEmpleado = S.IdEmpleado
                                            left join Clientes_Datos cd on cd.IdCliente = s.IdCliente 
                                            left join Contactos c on c.IdContacto=s.Idcontacto
                                            where ActualizadoGoogle=0
                                            order by IdCrmSeguimiento")

            Dim dView = New DataView(eventsGrouped)

            If GoogleIntegration.ToLower = "true" Then

                For Each googleUser As DataRow In distinctUsersEvents.Rows
                    If IsIntegrationActive("calendar", googleUser("IdUsuario")) Then
                        dView.RowFilter = "IdUsuario='" & SqlLiteral(googleUser("IdUsuario")) & "'"
                        ' As with contacts, users without a google-calendar token row are skipped
                        ' and their rows stay pending.
                        If confDataManager.DataTable(String.Format("select TokenId, AccessToken, RefreshToken, ExpiryDate FROM AspNetUsers_Tokens WHERE Id='{0}' AND TokenType='{1}'", SqlLiteral(googleUser("IdUsuario")), token_type)).Rows.Count > 0 Then
                            ' On the user's last row cont equals dView.Count, which forces both
                            ' queues to be sent before the next user starts.
                            Dim cont As Integer = 1

                            For Each um As DataRowView In dView

                                If um("BorrarGoogle") Then

                                    ' An event never sent to Google only needs its local row
                                    ' removed.
                                    If um("IdGoogleEvento").ToString = "" Then
                                        DataManager.ExecuteSql(String.Format("delete crm_Google_Eventos where Id='{0}' ", um("Id")))
                                    Else
                                        ' IdFlx carries the crm_Google_Eventos Id, so that a reply
                                        ' part can be traced back to its local row.
                                        googleEventDelete = New GoogleEvent With {.id = um("IdGoogleEvento").ToString, .IdFlx = um("Id").ToString}
                                        googleEventsToDelete.Add(googleEventDelete)
                                    End If

                                Else
                                    ' Carry data from SQL row to Google Event resource
                                    Dim description As String = String.Format("<h1 style=""color: #1a73e8;"">{0}</h1>", um("ClaveDescrip").ToString)

                                    ' id is the stored Google event id, and is empty for rows not
                                    ' yet synced. IdFlx again carries the local row Id used when
                                    ' writing back.
                                    googleEvent = New GoogleEvent With {.id = um("IdGoogleEvento").ToString, .IdFlx = um("Id").ToString}
                                    googleEvent.summary = "CRM " + um("ClaveDescrip").ToString + ": " + um("Descrip").ToString

                                    ' A linked client puts the client name in the summary and adds
                                    ' an Account section. For example, the summary becomes "CRM
                                    ' Call: X - text". The name and address go through HtmlEncode
                                    ' before they enter the description.
                                    If Not Util.IsBlank(um("IdCliente")) Then

                                        googleEvent.summary = "CRM " + um("ClaveDescrip").ToString + ": " + um("Cliente").ToString + " - " + um("Descrip").ToString
                                        ' Account info
                                        description += String.Format("<h2 style=""color: #00ccff;"">Account</h2><p>Name: {0}</p><p>Tel.: {1}</p><p>Address: {2}</p>", System.Net.WebUtility.HtmlEncode(um("Cliente").ToString), um("NumTelefono").ToString, System.Net.WebUtility.HtmlEncode(um("Direccion").ToString))

                                    End If

                                    If Not Util.IsBlank(um("IdContacto")) Then

                                        ' Contact info
                                        description += String.Format("<h2 style=""color: #00ccff;"">Contact</h2><p>Name: {0}</p><p>Tel.: {1}</p><p>Mov.: {2}</p>", System.Net.WebUtility.HtmlEncode(um("ContactoNombre").ToString), um("ContactoTel").ToString, um("ContactoMov").ToString)

                                    End If

                                    ' Commit description
                                    googleEvent.description = description + "<p style='margin-top:10px'>" + um("Descrip").ToString + "</p>"

                                    ' A location is set only for the REUN key. Every other key
                                    ' sends an empty location.
                                    If um("Clave").ToString = "REUN" Then
                                        googleEvent.location = um("Ubicacion").ToString
                                    Else
                                        googleEvent.location = ""
                                    End If

                                    ' Builds the start time from Fecha's day plus Hora and formats
                                    ' it with "s" (yyyy-MM-ddTHH:mm:ss, no offset). For example,
                                    ' Hora 09:30 gives T09:30:00.
                                    googleEvent.start = New StartEvent With {.dateTime = DateTime.Parse(DateTime.Parse(um("Fecha")).ToString("dd/MM/yyyy")).Add(TimeSpan.Parse(um("Hora"))).ToString("s")}
                                    ' The end time is the start plus TiempoReal minutes. For
                                    ' example, a 09:30 start with 45 minutes gives T10:15:00.
                                    googleEvent.end = New EndEvent With {.dateTime = DateTime.Parse(googleEvent.start.dateTime).AddMinutes(um("TiempoReal")).ToString("s")}

                                    Dim calendarId As String = ""

                                    ' The calendar id is looked up for each event. It is used as
                                    ' the organizer email when the employee has no E_Mail.
                                    OBRIVIA.Google.GetCalendarId(googleUser("IdUsuario"), Ret, calendarId)

                                    googleEvent.organizer = New GoogleResourceTypes.Organizer With {.email = If(Util.IsBlank(um("E_Mail")), calendarId, um("E_Mail").ToString), .displayName = um("Nombre").ToString}

                                    ' only reminder from CRM
                                    Dim evAviso As DateTime = Nothing

                                    ' A reminder is set only when Aviso is true and FechaAviso is
                                    ' present. HoraAviso, when present, adds the time of day. The
                                    ' minutes count runs from the reminder time to the start. For
                                    ' example, a reminder at 09:00 and a start at 09:30 give a
                                    ' 30-minute popup.
                                    If Not Util.IsBlank(um("FechaAviso")) And Convert.ToBoolean(um("Aviso")) = True Then
                                        evAviso = um("FechaAviso")
                                        If Not Util.IsBlank(um("HoraAviso")) Then
                                            evAviso = CDate(um("FechaAviso").Add(TimeSpan.Parse(um("HoraAviso"))))
                                        End If
                                        Dim minutos As Integer = CInt(DateDiff(DateInterval.Minute, evAviso, DateTime.Parse(googleEvent.start.dateTime)))
                                        ' A negative or out-of-range minute count assigns Nothing
                                        ' instead of a value. useDefault=False means only the CRM
                                        ' reminder is sent.
                                        googleEvent.reminders = New Reminders With {.useDefault = False, .overrides = New List(Of Override)({New Override With {.method = "popup", .minutes = IIf(minutos >= 0 AndAlso minutos < Integer.MaxValue, minutos, Nothing)}})}
                                    End If

                                    googleEvents.Add(googleEvent)

                                End If

                                ' Events are sent under the same rule as contacts: at five entries
                                ' or at the user's last row.
                                If googleEvents.Count > 0 Then
                                    If googleEvents.Count >= 5 OrElse dView.Count = cont Then
                                        If OBRIVIA.Google.SendEventsToGoogleApi(googleEvents, Ret, googleUser("IdUsuario"), jsonResponse, False) Then

                                            Dim splitStrings As List(Of String)
                                            ' Splits the batch reply text on "<" and drops the
                                            ' text before the first one. Each remaining piece is
                                            ' matched by position to googleEvents, so the reply
                                            ' parts must come back in the order the events were
                                            ' sent.
                                            splitStrings = jsonResponse.ToString.Split("<").ToList
                                            splitStrings.RemoveAt(0)

                                            Dim posi As Integer = -1

                                            For Each ss As String In splitStrings

                                                posi += 1

                                                ' Only parts that report "200 OK" are written back.
                                                ' Events in any other part stay pending and are sent
                                                ' again on the next run.
                                                If ss.ToString.Contains("HTTP/1.1 200 OK") Then
                                                    Dim responseGoogleId As String = getJsonResponseEvent(ss)("id").ToString()
                                                    DataManager.ExecuteSql(String.Format("update crm_Google_Eventos set ActualizadoGoogle=1, IdGoogleEvento='{0}', FechaActualizacion=GETDATE() where Id='{1}'", SqlLiteral(responseGoogleId), SqlLiteral(googleEvents(posi).IdFlx)))
                                                End If

                                            Next ss
                                        Else
                                            Ret.WarningMessage = Ret.LastException.ToString
                                        End If
                                        ' The list is cleared whether or not the call succeeded,
                                        ' so a failed batch stays only as pending rows in the
                                        ' database.
                                        googleEvents.Clear()
                                    End If
                                End If

                                If googleEventsToDelete.Count > 0 Then
                                    If googleEventsToDelete.Count >= 5 OrElse dView.Count = cont Then
                                        ' The last argument True makes the same helper send the
                                        ' list as deletions.
                                        If OBRIVIA.Google.SendEventsToGoogleApi(googleEventsToDelete, Ret, googleUser("IdUsuario"), jsonResponse, True) Then

                                            Dim splitStrings As List(Of String)
                                            splitStrings = jsonResponse.ToString.Split("<").ToList
                                            splitStrings.RemoveAt(0)

                                            Dim posi As Integer = -1

                                            For Each ss As String In splitStrings

                                                posi += 1

                                                ' A 200 or 204 part counts as deleted, and the local
                                                ' row at the same position is removed.
                                                If ss.ToString.Contains("HTTP/1.1 200") OrElse ss.ToString.Contains("HTTP/1.1 204") Then
                                                    DataManager.ExecuteSql(String.Format("delete crm_Google_Eventos where Id='{0}' ", SqlLiteral(googleEventsToDelete(posi).IdFlx)))
                                                End If

                                            Next ss
                                        Else
                                            Ret.WarningMessage = Ret.LastException.ToString
                                        End If
                                        googleEventsToDelete.Clear()
                                    End If
                                End If

                                cont += 1
                            Next

                        End If
                    End If
                Next

            End If
            ' As with contacts, failed batches only set WarningMessage, so the result is still
            ' success.
            Ret.Success = True

            Return True

        Catch ex As Exception

            Ret.Success = False
            Ret.LastException = ex
            Return False

        Finally
            DataManager?.Close()
        End Try
    End Function
#End Region

#Region "Other methods"

    ''' <summary>
    ''' Requests Google consent for the given service only when the setting and the user's
    ''' integration are both on. Otherwise it returns True without doing anything.
    ''' </summary>
    Public Shared Function GetConsent(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, Service As String) As Boolean

        Try

            ' Global config
            Dim User As String = Ret.ConfToken.UserSecurity.UserId
            Dim GoogleIntegration = AppSettings("GoogleIntegration").Value

            ' Success is set to True in advance, so a skipped request returns True. When the
            ' helper runs, its own Success value is returned.
            Ret.Success = True
            ' Check if Google integration is on and user has the integration active
            If GoogleIntegration.ToLower = "true" AndAlso IsIntegrationActive(Service, User) Then

                OBRIVIA.Google.GetConsent(Entity, Ret, Service)

            End If

            Return Ret.Success

        Catch ex As Exception

            Ret.Success = False
            Ret.LastException = ex

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Looks up the user's Active flag for the "google-" plus service token type, so "contacts"
    ''' checks google-contacts. A missing row, a blank value, or any error all count as inactive.
    ''' </summary>
    Public Shared Function IsIntegrationActive(service As String, userId As String) As Boolean

        Dim confDataManager As New DataManager("ConfConnectionString")

        Try
            ' Quotes are doubled inline here instead of through SqlLiteral, and a Nothing argument
            ' becomes an empty string.
            Dim Active = confDataManager.GetValue(String.Format("select Active from AspNetUsers_Integrations where TokenType='google-{0}' and Id='{1}'", If(service, "").Replace("'", "''"), If(userId, "").Replace("'", "''")))
            If Not Util.IsBlank(Active) AndAlso CBool(Active) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Database errors are swallowed and read as "not active", so callers see a warning
            ' path instead of a failure.
            Return False
        Finally
            confDataManager?.Close()
        End Try

    End Function

    ''' <summary>
    ''' Prepares a value for use inside single quotes in SQL text or a DataView filter by doubling
    ''' each quote, so O'Neil becomes O''Neil. Nothing and DBNull become an empty string.
    ''' </summary>
    Private Shared Function SqlLiteral(value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return value.ToString().Replace("'", "''")
    End Function

#End Region

End Class
