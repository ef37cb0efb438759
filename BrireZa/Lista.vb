Imports OBRIVIA.Objects
Imports OBRIVIA.Processing.ProcessManager
Imports OBRIVIA.Configuration

''' <summary>
''' Manages which contacts belong to which marketing lists (crm_Listas_Contactos), the opt-out
''' register (crm_Listas_Bajas), and mail sends queued from lists, and copies membership changes to
''' a linked Mailchimp list when an API key setting exists. The public methods report their outcome
''' through the ProcessHelper, filling Success together with LastException or WarningMessage, and
''' return the same Boolean. Collection methods join the quoted identifiers of every child with
''' SqlQuoted and run one set-based statement; when the collection is named crm_Clientes, the
''' identifiers are client ids and are mapped to contacts through Clientes_Datos.IdContactoG.
''' Mailchimp steps run only after the local write has succeeded, reading the API key from
''' sysMailChimp_Setting over a separate connection on ConfConnectionString. EnviarMailAListas
''' writes a crm_Mail_Envio header, its list links and one outbox row per address, and DeleteEnvio
''' removes them unless an outbox row for the send has Status 2.
''' </summary>
Public Class Lista

    ''' <summary>
    ''' Adds one contact to list IdLista. The checks run in a fixed order (opted out, already a
    ''' member, list exists, user may update the list), and each failure sets a warning
    ''' LocalizedException and returns False before anything is written. Only then is the membership
    ''' row inserted, the list stamped and the contact pushed to Mailchimp.
    ''' </summary>
    Public Shared Function AnadirALista(Entity As EntityObject, IdLista As Integer, ByRef Ret As ProcessHelper) As Boolean
        Dim DM As OBRIVIA.Data.DataManager = Nothing
        Dim Translator As New OBRIVIA.Localization.Translator
        Try
            ' The current user's reference is stamped both as creator of the membership row and as
            ' modifier of the list.
            Dim aUserId = Entity.ConfToken.UserSecurity.Reference
            Dim Obj As EntityObject
            Dim IdContacto As Integer = 0
            Dim Sql As String
            ' A crm_Contacto entity carries its own IdContacto; any other entity is read through
            ' IdContactoG, the contact linked to a client record.
            If Entity.Name = "crm_Contacto" Then
                IdContacto = CInt(Entity.Item("IdContacto"))
            Else
                IdContacto = CInt(Entity.Item("IdContactoG"))
            End If
            ' The opt-out check does not filter by list, so one row in crm_Listas_Bajas for the
            ' contact blocks adding it to every list.
            Sql = String.Format("Select count(1) Cant from crm_Listas_Bajas where IdContacto={0}", IdContacto)

            If Entity.DataManager.GetValue(Sql) > 0 Then
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException(Translator.Translate("No puede añadir el contacto porque se ha dado de baja de las listas", OBRIVIA.Localization.eTranslation_Areas.B_CRM_Listas), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Warning)
                Return False
            End If

            ' A count above zero for the same contact and list pair means the membership already
            ' exists, so nothing is written and the call fails with a warning.
            If Entity.DataManager.GetValue(String.Format("Select count(1) Cant from crm_Listas_Contactos where IdContacto={0} and IdLista = {1}", IdContacto, IdLista)) > 0 Then
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException(Translator.Translate("El contacto ya ha sido añadido a la lista", OBRIVIA.Localization.eTranslation_Areas.B_CRM_Listas), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Warning)
                Return False
            End If

            ' The list is loaded by filter. IsNew is taken to mean that no row matched, which the
            ' message reports as a list that no longer exists.
            Obj = New EntityObject("crm_Lista", String.Format("(crm_Listas.IdLista={0})", Convert.ToString(IdLista)), Entity.ConfToken)
            If Obj Is Nothing OrElse Obj.IsNew Then
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException(Translator.Translate("La lista seleccionada ya no existe", OBRIVIA.Localization.eTranslation_Areas.B_CRM_Listas), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Warning)
                Return False
            End If
            ' Permission is checked on the list rather than the contact, because a successful add
            ' also rewrites the list's modification fields.
            If Obj.CanUpdate = False Then
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException(Translator.Translate("No tiene suficientes permisos modificar la lista", OBRIVIA.Localization.eTranslation_Areas.B_CRM_Listas), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Warning)
                Return False
            End If

            Dim LC As New EntityObject("crm_Lista_Contacto", Entity.ConfToken)
            ' IdDoc is the table-wide maximum plus one. For example, a maximum of 41 gives 42, and
            ' an empty table gives 1 through ISNULL.
            LC.Item("IdDoc") = Entity.DataManager.GetValue("select ISNULL(MAX(IdDoc)+1, 1) from crm_Listas_Contactos")
            LC.Item("IdLista") = IdLista
            LC.Item("IdContacto") = IdContacto
            LC.Item("CreadoPorId") = aUserId
            LC.Item("FechaCreacion") = Date.Now
            ' The list is stamped only after the membership row has been saved. The result of that
            ' second Update does not affect the return value.
            If LC.Update() Then
                Ret.Success = True
                Ret.SuccessMessage = "Contacto Añadido"
                Obj.Item("FechaModificacion") = Date.Now
                Obj.Item("ModificadoPorId") = aUserId
                Obj.Update()

                ' This connection reaches the configuration database, which holds the Mailchimp
                ' settings and the MailChimp_Lists catalogue. The list id itself is read from
                ' crm_Listas through the entity's own connection.
                DM = New OBRIVIA.Data.DataManager("ConfConnectionString")

                'aqui enviar los datos al email correspondiente
                Dim MailChimpListId = Entity.DataManager.GetValue("select MailChimpListId from crm_Listas where IdLista='" & IdLista & "'")
                ' The setting named apikey acts as the switch for all syncing. If its Value is
                ' blank, the method still returns True after the local insert.
                Dim Sysconf As New EntityObject("sysMailChimp_Setting", "SettingName='apikey'", Ret.ConfToken, DM)
                Dim Mail = Entity.Item("E_Mail")

                ' All three values must be present (API key, the contact's E_Mail, and the list's
                ' MailChimpListId). Missing any one of them skips the sync without a message.
                If Not OBRIVIA.Utilities.General.Util.IsBlank(Sysconf.Item("Value")) AndAlso Not OBRIVIA.Utilities.General.Util.IsBlank(Mail) AndAlso Not OBRIVIA.Utilities.General.Util.IsBlank(MailChimpListId) Then
                    ' A linked id that is no longer in MailChimp_Lists produces only a
                    ' WarningMessage, and Success stays True.
                    If OBRIVIA.Utilities.General.Util.IsBlank(DM.GetValue("select id, Name from MailChimp_Lists where id='" & MailChimpListId & "'")) Then
                        Ret.WarningMessage = "La lista de Mailchimp asociada ya no existe. Compruebe dicha información para poder sincronizar los contactos."
                    Else
                        ' GeneratePotentialContacts receives a WHERE clause on alias C for this
                        ' one contact, and runs before the upload. The upload then takes the
                        ' sysMailChimp_Contacts rows whose EmailAddress equals the contact's mail,
                        ' with embedded quotes doubled so the address fits in the literal.
                        MailChimp.GeneratePotentialContacts(Ret, Entity.DataManager, $"WHERE C.IdContacto = {IdContacto}")
                        OBRIVIA.FlxMailChimp.UploadPotentialContacts(
                            New EntityCollection("sysMailChimp_Contacts", "EmailAddress in ('" & Replace(CStr(Mail), "'", "''") & "')", Ret.ConfToken),
                            Ret, MailChimpListId
                            )
                    End If

                End If
                Ret.Success = True
                Return True
            Else
                ' The membership entity's own exception is passed on, so the caller sees why the
                ' save failed.
                Ret.LastException = LC.LastException
                Ret.Success = False
                Return False
            End If
        Catch ex As Exception
            ' Unexpected errors land in WarningMessage, not LastException, so a caller that checks
            ' only LastException sees no error here.
            Ret.Success = False
            Ret.WarningMessage = ex.Message
            Return False
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Adds every contact in the collection to IdLista with one INSERT…SELECT, then stamps the list
    ''' and pushes the emails to Mailchimp. If IdLista is not blank it is converted with CInt, so a
    ''' non-numeric value throws and is reported by the catch.
    ''' </summary>
    Public Shared Function AnadirColALista(Entity As EntityCollection, IdLista As Object, ByRef Ret As ProcessHelper) As Boolean
        Dim DM As OBRIVIA.Data.DataManager = Nothing
        Dim Translator As New OBRIVIA.Localization.Translator
        Try
            If Not OBRIVIA.Utilities.General.Util.IsBlank(IdLista) Then IdLista = CInt(IdLista)
            ' The insert skips a contact when its E_Mail is blank, when it is blocked (only
            ' Bloqueado=0 passes), when it has any opt-out row, or when it is already in this list
            ' (the l.IdLista is null test). IdDoc is the current maximum plus ROW_NUMBER ordered
            ' by IdContacto: with a maximum of 10 and contacts 5, 7 and 9, the new rows get 11, 12
            ' and 13. Placeholders {0} and {1} both receive IdLista, and {2} receives the quoted
            ' id list.
            Dim Sql As String = "Insert into crm_Listas_Contactos (IdDoc,IdLista, IdContacto, CreadoPorId, FechaCreacion) " &
                "Select (select ISNULL(MAX(IdDoc),0) from crm_Listas_Contactos) + (ROW_NUMBER() OVER( ORDER BY c.IdContacto )) as IdDoc, {0} as IdLista, c.IdContacto, 1 as CreadoPorId, GETDATE() " &
                        "from Contactos c " &
                        "left join  crm_Listas_Contactos l on l.IdLista={1} and l.IdContacto = c.IdContacto " &
                        "left join crm_Listas_Bajas b on b.IdContacto=c.IdContacto " &
                        "where LEN(RTRIM(LTRIM(E_Mail)))>0 and c.Bloqueado=0 and b.IdContacto is null and c.IdContacto in ({2}) and l.IdLista is null"

            ' For crm_Clientes collections the ids are client ids, and the subquery turns them
            ' into contacts through Clientes_Datos.IdContactoG. All other filters stay the same.
            If Entity.Name = "crm_Clientes" Then
                Sql = "Insert into crm_Listas_Contactos (IdDoc,IdLista, IdContacto, CreadoPorId, FechaCreacion) " &
                    "Select (select ISNULL(MAX(IdDoc),0) from crm_Listas_Contactos) + (ROW_NUMBER() OVER( ORDER BY c.IdContacto )) as IdDoc, {0} as IdLista, c.IdContacto, 1 as CreadoPorId, GETDATE() " &
                            "from Contactos c " &
                            "left join  crm_Listas_Contactos l on l.IdLista={1} and l.IdContacto = c.IdContacto " &
                            "left join crm_Listas_Bajas b on b.IdContacto=c.IdContacto " &
                            "where LEN(RTRIM(LTRIM(E_Mail)))>0 and c.Bloqueado=0 and b.IdContacto is null and c.IdContacto in (Select IdContactoG from Clientes_Datos where IdCliente in ({2})) and l.IdLista is null"
            End If

            'PARA SINCRONIZAR LOS MAILCHIMP
            Dim SqlValores = "SELECT valores = STUFF((
                            Select distinct ',''' + REPLACE(c.E_Mail, '''', '''''')  +''''
			                from Contactos c     
			                left join  crm_Listas_Contactos l on l.IdLista={0} and l.IdContacto = c.IdContacto     
			                Left Join crm_Listas_Bajas b on b.IdContacto=c.IdContacto     
			                where LEN(RTRIM(LTRIM(E_Mail)))>0 and c.Bloqueado=0 and b.IdContacto is null and c.IdContacto in ({1})
                FOR XML PATH('')
                ), 1, 1, '')"

            If Entity.Name = "crm_Clientes" Then
                SqlValores = "SELECT valores = STUFF((
                            Select distinct ',''' + REPLACE(c.E_Mail, '''', '''''')  +''''
			                from Contactos c     
			                left join  crm_Listas_Contactos l on l.IdLista={0} and l.IdContacto = c.IdContacto     
			                Left Join crm_Listas_Bajas b on b.IdContacto=c.IdContacto     
			                where LEN(RTRIM(LTRIM(E_Mail)))>0 and c.Bloqueado=0 and b.IdContacto is null 
			                and c.IdContacto in (Select IdContactoG from Clientes_Datos where IdCliente in ({1}))
                FOR XML PATH('')
                ), 1, 1, '')"
            End If

            Dim Contacts = ""

            ' An empty collection returns True before any SQL is built, which also avoids running
            ' an empty IN (). Otherwise each child's UniqueIdentifier is quoted, and the trailing
            ' comma is cut off after the loop.
            If Entity.Count > 0 Then
                For Each Obj As EntityObject In Entity
                    Contacts = Contacts & SqlQuoted(Obj.Item(Entity.ChildConfiguration.UniqueIdentifier)) & ","
                Next
                'QUitamos la comma para evitar el error
                Contacts = Contacts.Substring(0, Contacts.Length - 1)
            Else
                Ret.Success = True
                Return True
            End If
            Sql = String.Format(Sql, Convert.ToString(IdLista), Convert.ToString(IdLista), Contacts)
            ' The insert runs before the list stamp and the Mailchimp step, so a later failure
            ' does not undo the memberships already inserted.
            Entity.DataManager.ExecuteSql(Sql)
            ' Errors are read from DataManager.LastException after the call. A non-null value is
            ' turned into an exception so that the catch reports it.
            If Entity.DataManager.LastException IsNot Nothing Then
                Throw New ArgumentException(Translator.Translate("Error al añadir los contactos. ", OBRIVIA.Localization.eTranslation_Areas.B_CRM_Listas) + vbCrLf + Entity.DataManager.LastException.Message)
            End If

            'actualizamos la lista
            Sql = "Update crm_Listas set FechaModificacion = GETDATE(), ModificadoPorId = '{0}' where IdLista = {1}"
            ' The modifier is the user reference converted to Int32. A non-numeric reference
            ' throws at this point, after the insert has already run.
            Sql = String.Format(Sql, Convert.ToInt32(Entity.ConfToken.UserSecurity.Reference), Convert.ToString(IdLista))
            Entity.DataManager.ExecuteSql(Sql)
            If Entity.DataManager.LastException IsNot Nothing Then
                Throw New ArgumentException(Translator.Translate("Error al modificar la lista. ", OBRIVIA.Localization.eTranslation_Areas.B_CRM_Listas) + vbCrLf + Entity.DataManager.LastException.Message)
            End If

            'aqui sincronizar a mailchimp
            DM = New OBRIVIA.Data.DataManager("ConfConnectionString")
            ' The list's Mailchimp id comes from the entity's connection, while the API key and
            ' the MailChimp_Lists check use DM on the configuration connection.
            Dim MailChimpListId = Entity.DataManager.GetValue("select MailChimpListId from crm_Listas where IdLista='" & IdLista & "'")

            ' This uses And, not AndAlso, so the settings entity is loaded even when the list has
            ' no Mailchimp id.
            If Not OBRIVIA.Utilities.General.Util.IsBlank(New EntityObject("sysMailChimp_Setting", "SettingName='apikey'", Ret.ConfToken, DM).Item("Value")) And Not OBRIVIA.Utilities.General.Util.IsBlank(MailChimpListId) Then
                If OBRIVIA.Utilities.General.Util.IsBlank(DM.GetValue("select id, Name from MailChimp_Lists where id='" & MailChimpListId & "'")) Then
                    Ret.WarningMessage = "La lista de Mailchimp asociada ya no existe. Compruebe dicha información para poder sincronizar los contactos."
                Else
                    'Los Contactos que quiero subir a mailchimp. 
                    SqlValores = String.Format(SqlValores, Convert.ToString(IdLista), Contacts)
                    ' Mails stays blank when no contact passes the filters, and in that case the
                    ' upload is skipped.
                    Dim Mails = Entity.DataManager.GetValue(SqlValores)
                    If Not OBRIVIA.Utilities.General.Util.IsBlank(Mails) AndAlso Not OBRIVIA.Utilities.General.Util.IsBlank(MailChimpListId) Then

                        ' The sync filter reuses the same quoted id list. For client collections
                        ' it maps through Clientes_Datos exactly as the insert does.
                        Dim Sqlcontacts = $" WHERE C.IdContacto in ({Contacts})"
                        If Entity.Name = "crm_Clientes" Then
                            Sqlcontacts = $" WHERE C.IdContacto in (Select IdContactoG from Clientes_Datos where IdCliente in ({Contacts}))"
                        End If
                        MailChimp.GeneratePotentialContacts(Ret, Entity.DataManager, Sqlcontacts)
                        OBRIVIA.FlxMailChimp.UploadPotentialContacts(
                            New EntityCollection("sysMailChimp_Contacts", "EmailAddress in (" & Mails & ")", Ret.ConfToken),
                            Ret, MailChimpListId
                            )
                    End If
                End If
            End If


            ' A warning set during the Mailchimp step does not change Success.
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.WarningMessage = ex.Message
            Return False
        Finally
            ' Closes the configuration connection even when the method fails. DM is still Nothing
            ' if the failure happened before it was opened.
            If DM IsNot Nothing Then
                DM.Close()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Removes one membership row, which is expected to expose IdLista and IdContacto, through
    ''' DeleteProcess. It then removes the contact's address from the linked Mailchimp list, but
    ''' only when a key and a linked list exist, the contact has an email, and Mailchimp reports the
    ''' member as present.
    ''' </summary>
    Public Shared Function QuitarDeLista(Entity As EntityObject, ByRef Ret As ProcessHelper) As Boolean
        Dim DM As OBRIVIA.Data.DataManager = Nothing
        Dim Translator As New OBRIVIA.Localization.Translator
        Try
            ' On a permission failure the method returns False with a LocalizedException but
            ' leaves Success unchanged.
            If Not Entity.CanDelete Then
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException("You do Not have enough credentials to delete this Object.", OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Warning)
                Return False
            End If
            ' A failed local delete returns before any Mailchimp call, so Mailchimp is never
            ' changed for a membership that still exists.
            If Not Entity.DeleteProcess(Entity.TableName) Then
                Ret.Success = False
                Ret.LastException = Entity.LastException
                Return False
            End If

            ' The sync is attempted only when the entity's data manager holds no exception after
            ' the delete.
            If Entity.DataManager.LastException Is Nothing Then

                DM = New OBRIVIA.Data.DataManager("ConfConnectionString")
                Dim Sysconf As New EntityObject("sysMailChimp_Setting", "SettingName='apikey'", Ret.ConfToken, DM)

                If Not OBRIVIA.Utilities.General.Util.IsBlank(Sysconf.Item("Value")) Then
                    Dim MailChimpListId = Entity.DataManager.GetValue("select MailChimpListId from crm_Listas where IdLista='" & Entity.Item("IdLista") & "'")
                    If Not OBRIVIA.Utilities.General.Util.IsBlank(MailChimpListId) Then
                        Dim email = Entity.DataManager.GetValue("select top 1 E_Mail from Contactos where IdContacto=" & Entity.Item("IdContacto"))
                        If Not OBRIVIA.Utilities.General.Util.IsBlank(email) Then
                            ' The MailChimp.Net manager is built from the stored API key, and
                            ' .Result blocks until ExistsAsync finishes. A failure of the task
                            ' arrives as an AggregateException, which the catch turns into a
                            ' WarningMessage.
                            Dim MailChimpManager As New Global.MailChimp.Net.MailChimpManager(Sysconf.Item("Value").ToString())
                            Dim flag As Boolean = MailChimpManager.Members.ExistsAsync(MailChimpListId, email).Result
                            If flag Then
                                ' Potential contacts are generated for this contact id first.
                                ' DeleteContactFromList then receives the sysMailChimp_Contact
                                ' found by the quoted email.
                                MailChimp.GeneratePotentialContacts(Ret, Entity.DataManager, " WHERE C.IdContacto='" & Entity.Item("IdContacto") & "'")
                                OBRIVIA.FlxMailChimp.DeleteContactFromList(
                                                New EntityObject("sysMailChimp_Contact", "EmailAddress = '" & Replace(CStr(email), "'", "''") & "'", Ret.ConfToken),
                                                Ret, MailChimpListId
                                                )
                            End If
                        End If
                    End If
                End If
            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.WarningMessage = ex.Message
            Return False
        Finally
            If DM IsNot Nothing Then
                DM.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Removes the memberships of the collection's contacts. With Todas set, the rows are removed
    ''' from every list and no list is stamped. Otherwise only rows of IdLista are removed and that
    ''' list's modification fields are updated. No Mailchimp call is made here.
    ''' </summary>
    Public Shared Function QuitarColDeLista(Entity As EntityCollection, IdLista As Object, Todas As Boolean, ByRef Ret As ProcessHelper) As Boolean
        Dim Translator As New OBRIVIA.Localization.Translator
        Try
            ' The inner join to contactos limits the delete to memberships whose contact row still
            ' exists.
            Dim Sql As String = "delete crm_Listas_Contactos
                from crm_Listas_Contactos
                inner join contactos c on c.IdContacto=crm_Listas_Contactos.IdContacto
                WHERE crm_Listas_Contactos.IdContacto in ({0})"

            If Entity.Name = "crm_Clientes" Then
                Sql = "delete crm_Listas_Contactos
                from crm_Listas_Contactos
                inner join contactos c on c.IdContacto=crm_Listas_Contactos.IdContacto
                WHERE crm_Listas_Contactos.IdContacto in (Select IdContactoG from Clientes_Datos where IdCliente in ({0}))"
            End If

            If Todas = False Then
                If Not OBRIVIA.Utilities.General.Util.IsBlank(IdLista) Then IdLista = CInt(IdLista)
                ' The list condition is appended after the IN placeholder. Because String.Format
                ' runs later, only {0} is replaced.
                Sql = Sql & " and crm_Listas_Contactos.IdLista=" & IdLista
            End If

            Dim Contacts = ""

            ' Same empty-collection rule as AnadirColALista: nothing is deleted and Success is
            ' True.
            If Entity.Count > 0 Then
                For Each Obj As EntityObject In Entity
                    Contacts = Contacts & SqlQuoted(Obj.Item(Entity.ChildConfiguration.UniqueIdentifier)) & ","
                Next
                Contacts = Contacts.Substring(0, Contacts.Length - 1)
            Else
                Ret.Success = True
                Return True
            End If

            Sql = String.Format(Sql, Contacts)
            Entity.DataManager.ExecuteSql(Sql)
            If Entity.DataManager.LastException IsNot Nothing Then
                Throw New ArgumentException(Translator.Translate("Error al quitar los contactos. ", OBRIVIA.Localization.eTranslation_Areas.B_CRM_Listas) + vbCrLf + Entity.DataManager.LastException.Message)
            End If

            ' With Todas set no single list is affected, so the stamp is skipped.
            If Todas = False Then
                'actualizamos la lista
                Sql = "Update crm_Listas set FechaModificacion = GETDATE(), ModificadoPorId = '{0}' where IdLista = {1}"
                Sql = String.Format(Sql, Convert.ToInt32(Entity.ConfToken.UserSecurity.Reference), Convert.ToString(IdLista))
                Entity.DataManager.ExecuteSql(Sql)
                If Entity.DataManager.LastException IsNot Nothing Then
                    Throw New ArgumentException(Translator.Translate("Error al modificar la lista. ", OBRIVIA.Localization.eTranslation_Areas.B_CRM_Listas) + vbCrLf + Entity.DataManager.LastException.Message)
                End If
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
    ''' Records opt-outs for the collection's contacts. Because of the left join to
    ''' crm_Listas_Contactos, one row is inserted per membership: a contact in three lists gets
    ''' three rows carrying each IdLista, and a contact in no list gets one row with IdLista NULL.
    ''' The contact's E_Mail is copied into Email, which EnviarMailAListas uses to exclude
    ''' addresses.
    ''' </summary>
    Public Shared Function AnadirAListaDeBajas(Entity As EntityCollection, IdMotivo As Object, ByRef Ret As ProcessHelper) As Boolean
        Dim Translator As New OBRIVIA.Localization.Translator
        Try
            Dim Sql As String = "Insert into crm_Listas_Bajas (IdContacto, Email, IdMotivo, CreadoPorId, IdLista,FechaCreacion) 
            Select c.IdContacto, c.E_Mail,{0},{1},b.IdLista,GETDATE() from Contactos c left join crm_Listas_Contactos b on b.IdContacto=c.IdContacto WHERE c.IdContacto in ({2})"
            If Entity.Name = "crm_Clientes" Then
                Sql = "Insert into crm_Listas_Bajas (IdContacto, Email, IdMotivo, CreadoPorId, IdLista,FechaCreacion) 
                SELECT c.IdContacto, c.E_Mail,{0},{1},b.IdLista,GETDATE() from Contactos c left join crm_Listas_Contactos b on b.IdContacto=c.IdContacto WHERE c.IdContacto in (Select IdContactoG from Clientes_Datos where IdCliente in ({2}))"
            End If

            ' A blank motive becomes the literal null so that the SQL has NULL in that column
            ' instead of an empty slot between commas.
            If OBRIVIA.Utilities.General.Util.IsBlank(IdMotivo) Then
                IdMotivo = "null"
            End If

            Dim Contacts = ""

            If Entity.Count > 0 Then
                For Each Obj As EntityObject In Entity
                    Contacts = Contacts & SqlQuoted(Obj.Item(Entity.ChildConfiguration.UniqueIdentifier)) & ","
                Next
                Contacts = Contacts.Substring(0, Contacts.Length - 1)
            Else
                Ret.Success = True
                Return True
            End If

            ' {0} is the motive or null, {1} is the current user reference (inserted unquoted),
            ' and {2} is the quoted id list.
            Sql = String.Format(Sql, Convert.ToString(IdMotivo), Ret.ConfToken.UserSecurity.Reference, Contacts)
            Entity.DataManager.ExecuteSql(Sql)
            If Entity.DataManager.LastException IsNot Nothing Then
                Throw New ArgumentException(Translator.Translate("Error al añadir los contactos. ", OBRIVIA.Localization.eTranslation_Areas.B_CRM_Listas) + vbCrLf + Entity.DataManager.LastException.Message)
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
    ''' Deletes every opt-out row of the collection's contacts, whatever list it names. Afterwards
    ''' AnadirALista and AnadirColALista accept those contacts again.
    ''' </summary>
    Public Shared Function QuitarDeListaDeBajas(Entity As EntityCollection, ByRef Ret As ProcessHelper) As Boolean
        Dim Translator As New OBRIVIA.Localization.Translator
        Try
            Dim Sql As String = "Delete b FROM crm_Listas_Bajas b INNER JOIN Contactos c on b.IdContacto=c.IdContacto WHERE c.IdContacto in ({0})"

            If Entity.Name = "crm_Clientes" Then
                Sql = "Delete b FROM crm_Listas_Bajas b 
                INNER JOIN Contactos c on b.IdContacto=c.IdContacto WHERE c.IdContacto in (Select IdContactoG from Clientes_Datos where IdCliente in ({0}))"
            End If


            Dim Contacts = ""

            If Entity.Count > 0 Then
                For Each Obj As EntityObject In Entity
                    Contacts = Contacts & SqlQuoted(Obj.Item(Entity.ChildConfiguration.UniqueIdentifier)) & ","
                Next
                Contacts = Contacts.Substring(0, Contacts.Length - 1)
            Else
                Ret.Success = True
                Return True
            End If

            Sql = String.Format(Sql, Contacts)
            Entity.DataManager.ExecuteSql(Sql)
            If Entity.DataManager.LastException IsNot Nothing Then
                Throw New ArgumentException(Translator.Translate("Error al quitar los contactos de la lista de bajas. ", OBRIVIA.Localization.eTranslation_Areas.B_CRM_Listas) + vbCrLf + Entity.DataManager.LastException.Message)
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
    ''' Wraps a single record into a collection so that the set-based method can be reused. A
    ''' crm_Contacto is reloaded as crm_Contactos by Clave; any other entity is loaded as
    ''' crm_Clientes by IdCliente. The collection's name then selects which SQL variant
    ''' AnadirAListaDeBajas uses.
    ''' </summary>
    Public Shared Function AnadirObjAListaDeBajas(Entity As EntityObject, IdMotivo As Object, ByRef Ret As ProcessHelper) As Boolean
        Try
            Dim col As EntityCollection
            If Entity.Name = "crm_Contacto" Then
                col = New EntityCollection("crm_Contactos", "crm_Clientes_Contactos.Clave=" & Entity.Item("Clave"), Entity.ConfToken)
            Else
                col = New EntityCollection("crm_Clientes", "Clientes_Datos.IdCliente='" & Entity.Item("IdCliente") & "'", Entity.ConfToken)
            End If
            Return AnadirAListaDeBajas(col, IdMotivo, Ret)
        Catch ex As Exception
            Ret.Success = False
            Ret.WarningMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirror of AnadirObjAListaDeBajas that delegates to QuitarDeListaDeBajas.
    ''' </summary>
    Public Shared Function QuitarObjDeListaDeBajas(Entity As EntityObject, ByRef Ret As ProcessHelper) As Boolean
        Try
            Dim col As EntityCollection
            If Entity.Name = "crm_Contacto" Then
                col = New EntityCollection("crm_Contactos", "crm_Clientes_Contactos.Clave=" & Entity.Item("Clave"), Entity.ConfToken)
            Else
                col = New EntityCollection("crm_Clientes", "Clientes_Datos.IdCliente='" & Entity.Item("IdCliente") & "'", Entity.ConfToken)
            End If
            Return QuitarDeListaDeBajas(col, Ret)
        Catch ex As Exception
            Ret.Success = False
            Ret.WarningMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queues one outbox mail per distinct address found in the chosen lists. aListas may separate
    ''' ids with | or commas, and non-numeric tokens are dropped, so "3|x|5,7" becomes "3,5,7".
    ''' Nothing is written when the lists yield no address. The header is saved before its list
    ''' links and mails, because both of them need its IdEnvio.
    ''' </summary>
    Public Shared Function EnviarMailAListas(Entity As EntityCollection, ByRef Ret As ProcessHelper, aListas As String, Programar As Boolean, FechaEnvio As Date, aDescrip As String, aSubject As String, aBody As String) As Boolean
        Dim Translator As New OBRIVIA.Localization.Translator
        Try
            Dim aEmail = New EntityObject("crm_Mail_Envio", Ret.ConfToken)
            Dim SmtpSection As Net.Configuration.SmtpSection = CType(System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp"), Net.Configuration.SmtpSection)
            Dim RecipientDM As New OBRIVIA.Data.DataManager("ConfConnectionString")

            Dim TempLists = String.Join(",", Split(Replace(aListas, "|", ","), ",").Where(Function(x) IsNumeric(x)))

            ' An address is selected only if it belongs to a member of the chosen lists whose
            ' contact is not blocked, has no opt-out row, and is not listed as an opt-out Email
            ' under any contact.
            Dim Sql As String = "select distinct c.E_Mail 
                from crm_Listas l
                inner join crm_Listas_Contactos lc on lc.IdLista=l.IdLista
                inner join Contactos c on c.IdContacto = lc.IdContacto
                left join crm_Listas_Bajas b on b.IdContacto=c.IdContacto
                where c.Bloqueado=0 AND b.IdContacto is null and c.E_Mail is not null and c.E_Mail not in (select distinct Email from crm_Listas_Bajas where Email is not null)
                and l.IdLista in ({0})"

            ' Links the send to each requested list that exists in crm_Listas. The CROSS APPLY
            ' gives one row per list, and the left join skips pairs that are already linked.
            Dim SqlEnvLists As String = "INSERT INTO crm_Mails_Envios_Listas (IdEnvio, IdLista) SELECT DISTINCT e.IdEnvio,l.IdLista
                    from crm_Mails_Envios e
                    cross apply (Select IdLista from crm_Listas where IdLista in ({0})) l
                    left join crm_Mails_Envios_Listas el on el.IdEnvio=e.IdEnvio and el.IdLista =l.IdLista
                    where e.IdEnvio = {1} and el.IdLista is null"


            Sql = String.Format(Sql, TempLists)
            Dim aEmailAddress As String = SmtpSection.From
            Dim aAccountSection As OBRIVIA.Security.EmailAccount = Nothing
            ' The sender comes from the logged-in user's email account settings. When there is no
            ' session or no Account, the method throws before anything is saved.
            If OBRIVIA.Web.GlobalVars.IsLoggedIn AndAlso Not OBRIVIA.Utilities.General.Util.IsBlank(OBRIVIA.Web.GlobalVars.ConfToken) Then
                aAccountSection = OBRIVIA.Web.GlobalVars.ConfToken.UserSecurity.EmailAccountSettings
            End If

            If aAccountSection Is Nothing OrElse OBRIVIA.Utilities.General.Util.IsBlank(aAccountSection.Account) Then
                Throw New ArgumentException(Translator.Translate("No tiene definida una cuenta de envío de correo", OBRIVIA.Localization.eTranslation_Areas.B_CRM_Listas))
            End If
            aEmailAddress = aAccountSection.Account

            ' Addresses are loaded before any write. If no row comes back, the method aborts and
            ' appends the data manager's error text when the query itself failed.
            Dim Emails = Entity.DataManager.DataTable(Sql)

            If Emails.Rows.Count() = 0 Then
                Dim aMessage As String = Translator.Translate("No se encontraron emails válidos en las listas seleccionadas", OBRIVIA.Localization.eTranslation_Areas.B_CRM_Listas)
                If Entity.DataManager.LastException IsNot Nothing Then aMessage = aMessage + vbCrLf & Entity.DataManager.LastException.Message
                Throw New ArgumentException(aMessage)
            Else
                ' The header keeps aListas exactly as given, not the filtered id list.
                aEmail.Item("Descrip") = aDescrip
                aEmail.Item("Asunto") = aSubject
                aEmail.Item("Listas") = aListas
                aEmail.Item("FechaCreacion") = Now
                ' FechaEnvio is the scheduled date when Programar is set, otherwise the current
                ' time. The outbox rows below use the same choice.
                aEmail.Item("FechaEnvio") = IIf(Programar, FechaEnvio, Now)
                aEmail.Item("CreadoPorId") = Ret.ConfToken.UserSecurity.Reference
                ' The header must be saved first, because its generated IdEnvio feeds both
                ' SqlEnvLists and each outbox row's ObjectWhere.
                If Not aEmail.Update() Then
                    Throw New InvalidOperationException(aEmail.LastException.Message, aEmail.LastException)
                End If
                SqlEnvLists = String.Format(SqlEnvLists, TempLists, Convert.ToString(aEmail.Item("IdEnvio")))
                Entity.DataManager.ExecuteSql(SqlEnvLists)
                If Entity.DataManager.LastException IsNot Nothing Then
                    Throw New ArgumentException(Translator.Translate("Error al generar el envío. ", OBRIVIA.Localization.eTranslation_Areas.B_CRM_Listas) + vbCrLf + Entity.DataManager.LastException.Message)
                End If
                ' InsertMails throws on the first failure. That ends the loop, and the header, the
                ' list links and the rows already queued remain in place.
                For Each aDataRow As DataRow In Emails.Rows
                    If Not OBRIVIA.Utilities.General.Util.IsBlank(Trim(aDataRow("E_Mail"))) Then
                        ' ObjectName and ObjectWhere tie each outbox row to the send. DeleteEnvio
                        ' finds these rows by the text crm_Mails_Envios.IdEnvio= followed by the
                        ' id. The account is used as ReplyTo, and CC is left empty.
                        InsertMails(Ret.ConfToken, aBody.ToString(), aSubject.ToString(), Trim(aDataRow("E_Mail").ToString()), aAccountSection.VisibleName, aEmailAddress, "", aAccountSection.Account, Ret.ConfToken.UserSecurity.UserId, IIf(Programar, FechaEnvio, Now), aEmail.Name.ToString(), aEmail.TableName & ".IdEnvio=" & aEmail.Item("IdEnvio"))
                    End If
                Next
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
    ''' Writes a single sysOutboxMail row with Status 1. Any failure is rethrown as an
    ''' InvalidOperationException with a translated message, and the original error is kept as the
    ''' inner exception.
    ''' </summary>
    Private Shared Function InsertMails(aConfToken As OBRIVIA.Configuration.Tokens.ConfToken, Body As String, Subject As String, ToStr As String, FromName As String, FromEmail As String, CC As String, Replyto As String, UserId As String, SendDate As Date, ObjectName As String, ObjectWhere As String) As Boolean
        Dim Translator As New OBRIVIA.Localization.Translator
        Try
            Dim MailOutbox As New EntityObject("sysOutboxMail", aConfToken)
            MailOutbox.Item("FromName") = FromName
            MailOutbox.Item("FromEmail") = FromEmail
            MailOutbox.Item("To") = ToStr
            MailOutbox.Item("CC") = CC
            MailOutbox.Item("Subject") = Subject
            MailOutbox.Item("Body") = Body
            MailOutbox.Item("UserId") = UserId
            MailOutbox.Item("SendDate") = SendDate
            MailOutbox.Item("ReplyTo") = Replyto
            MailOutbox.Item("ObjectName") = ObjectName
            MailOutbox.Item("ObjectWhere") = ObjectWhere
            ' DeleteEnvio removes only rows in Status 1, and refuses to delete while any row of
            ' the send is in Status 2.
            MailOutbox.Item("Status") = 1
            If Not MailOutbox.Update() Then
                Throw New InvalidOperationException(MailOutbox.LastException.Message, MailOutbox.LastException)
            End If

            Return True
        Catch ex As Exception
            Throw New InvalidOperationException(Translator.Translate("Error al insertar los Emails", OBRIVIA.Localization.eTranslation_Areas.B_CRM_Listas), ex)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a send. It refuses when any of the send's rows in Mails_Outbox has Status 2.
    ''' Otherwise it removes the Status 1 rows on the configuration connection and then deletes the
    ''' header with DeleteProcess. The two deletes use different connections, so the rollback below
    ''' can only cover the entity's own data manager.
    ''' </summary>
    Public Shared Function DeleteEnvio(Entity As EntityObject, Ret As ProcessHelper) As Boolean
        Dim DM As OBRIVIA.Data.DataManager = Nothing
        Dim Translator As New OBRIVIA.Localization.Translator

        Try
            ' The ObjectName and ObjectWhere text here must match what EnviarMailAListas writes
            ' through InsertMails.
            Dim Sql As String = String.Format("select count (1) Cant from Mails_Outbox where ObjectName = 'crm_Mail_Envio' and ObjectWhere = 'crm_Mails_Envios.IdEnvio={0}' and Status = '2'", Entity.Item("IdEnvio"))
            If (Not Entity.CanDelete) Then
                Ret.Success = False
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException(Translator.Translate("No se pudo borrar el envío. Usted no tiene permisos.", OBRIVIA.Localization.eTranslation_Areas.B_CRM_Listas), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Warning)
                Return False
            Else
                Dim DmCheck As OBRIVIA.Data.DataManager

                DmCheck = New OBRIVIA.Data.DataManager("ConfConnectionString")
                ' A single row of the send in Status 2 blocks the whole delete.
                If DmCheck.GetValue(Sql) > 0 Then
                    Throw New ArgumentException(Translator.Translate("No puede eliminar el envío. Los Emails ya se han enviados.", OBRIVIA.Localization.eTranslation_Areas.B_CRM_Listas))
                End If
                DM = Entity.DataManager

                Sql = String.Format("DELETE from Mails_Outbox where ObjectName = 'crm_Mail_Envio' and ObjectWhere = 'crm_Mails_Envios.IdEnvio={0}' and Status = '1'", Entity.Item("IdEnvio"))
                ' Outbox rows are removed before the header. If DeleteProcess fails afterwards,
                ' those rows stay deleted.
                DmCheck.ExecuteSql(Sql)
                If DmCheck.LastException IsNot Nothing Then
                    Throw New ArgumentException(Translator.Translate("Error eliminando. ", OBRIVIA.Localization.eTranslation_Areas.B_CRM_Listas) + vbCrLf + DmCheck.LastException.Message)
                End If

                If Entity.DeleteProcess(Entity.Configuration.TableName) Then
                    Ret.Success = True
                    Return True
                Else
                    Ret.Success = False
                    Ret.LastException = Entity.LastException
                    Return False
                End If
            End If
        Catch ex As Exception
            ' A rollback happens only if DM is already assigned, is in a transaction, and the
            ' entity uses transactions. Errors raised before DM is assigned skip the rollback.
            If DM IsNot Nothing AndAlso DM.InTrans AndAlso Entity.UseTransactions Then DM.RollbackTrans()
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Inserts a list. When its Mailchimp flag is set and an API key exists, it also creates a
    ''' sysMailChimp_List from the entity's mch- fields and saves the returned Id back into
    ''' MailChimpListId. If creating the Mailchimp list fails, only a WarningMessage is set, and the
    ''' local list stays inserted with Success True.
    ''' </summary>
    Public Shared Function ListInsert(Entity As EntityObject, Ret As ProcessHelper) As Boolean
        Dim DM As OBRIVIA.Data.DataManager = Nothing
        Dim DmMailchimp As OBRIVIA.Data.DataManager = Nothing
        Dim Translator As New OBRIVIA.Localization.Translator

        Try
            DM = Entity.DataManager
            ' A second connection on ConfConnectionString is opened up front and shared by the
            ' settings entity and the Mailchimp list entity.
            DmMailchimp = New OBRIVIA.Data.DataManager("ConfConnectionString")

            If Not Entity.CanInsert Then
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException("You do Not have enough credentials to insert this Object.", OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Warning)
                Return False
            End If
            If Entity.InsertProcess(Entity.Configuration.TableName) Then
                If CBool(Entity.Item("Mailchimp")) Then
                    Dim Sysconf As New EntityObject("sysMailChimp_Setting", "SettingName='apikey'", Ret.ConfToken, DmMailchimp)
                    If Not OBRIVIA.Utilities.General.Util.IsBlank(Sysconf.Item("Value")) Then
                        Dim Listmailchimp As New EntityObject("sysMailChimp_List", Ret.ConfToken, DmMailchimp)
                        Listmailchimp.Item("Address1") = Entity.Item("mch-Address1")
                        Listmailchimp.Item("Address2") = Entity.Item("mch-Address2")
                        Listmailchimp.Item("City") = Entity.Item("mch-City")
                        Listmailchimp.Item("Company") = Entity.Item("mch-Company")
                        Listmailchimp.Item("Country") = Entity.Item("mch-Country")
                        Listmailchimp.Item("DefaultCampaignFromEmail") = Entity.Item("mch-DefaultCampaignFromEmail")
                        Listmailchimp.Item("DefaultCampaignFromName") = Entity.Item("mch-DefaultCampaignFromName")
                        Listmailchimp.Item("DefaultCampaignLanguage") = Entity.Item("mch-DefaultCampaignLanguage")
                        Listmailchimp.Item("DefaultCampaignSubject") = Entity.Item("mch-DefaultCampaignSubject")
                        Listmailchimp.Item("EmailTypeOption") = Entity.Item("mch-EmailTypeOption")
                        Listmailchimp.Item("Name") = Entity.Item("mch-Name")
                        Listmailchimp.Item("PermissionReminder") = Entity.Item("mch-PermissionReminder")
                        Listmailchimp.Item("Phone") = Entity.Item("mch-Phone")
                        Listmailchimp.Item("State") = Entity.Item("mch-State")
                        Listmailchimp.Item("Visibility") = Entity.Item("mch-Visibility")
                        Listmailchimp.Item("Zip") = Entity.Item("mch-Zip")
                        ' The mch- values are copied field by field under the same names without
                        ' the prefix. Only a successful save provides the Id used below.
                        If Not Listmailchimp.Update() Then
                            Ret.WarningMessage = Listmailchimp.LastException.Message
                        Else
                            Entity.Item("MailChimpListId") = Listmailchimp.Item("Id")
                            ' The list is saved a second time so that the new MailChimpListId is
                            ' persisted.
                            Entity.Update()
                        End If
                    End If

                End If

                Ret.Success = True
                Return True
            Else
                Ret.Success = False
                Ret.LastException = Entity.LastException
                Return False
            End If
        Catch ex As Exception
            If DM IsNot Nothing AndAlso DM.InTrans AndAlso Entity.UseTransactions Then DM.RollbackTrans()
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Links a list to an existing Mailchimp list id, refusing when another list already uses that
    ''' id; the error names the other list's Descrip. After saving, it reruns AnadirColALista for
    ''' the current members, once as contacts and once as clients whose IdContactoG is a member, so
    ''' their addresses are pushed to Mailchimp.
    ''' </summary>
    Public Shared Function VincularListaMailChimp(Entity As EntityObject, Ret As ProcessHelper, MailChimpListId As String) As Boolean
        Dim Translator As New OBRIVIA.Localization.Translator
        ' The id has its quotes doubled, and the list's own IdLista is excluded, so relinking the
        ' same id to the same list passes the check.
        Dim sqlMailChimpExistsDuplicated = String.Format("Select top 1 IdLista, Descrip from CRM_Listas where MailChimpListId='{0}' and IdLista <> '{1}'", Replace(MailChimpListId, "'", "''"), Entity.Item("IdLista"))

        Try
            If Not Entity.CanUpdate Then
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException("You do Not have enough credentials to update this Object.", OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Warning)
                Return False
            End If
            Dim DtMailChimpExistsDuplicated = Entity.DataManager.DataTable(sqlMailChimpExistsDuplicated)
            If DtMailChimpExistsDuplicated IsNot Nothing AndAlso DtMailChimpExistsDuplicated.Rows.Count > 0 Then
                Throw New ArgumentException(Translator.Translate("La lista de mailchimp ya se encuentra vinculada a otra lista.", OBRIVIA.Localization.eTranslation_Areas.B_CRM_Listas) & " " & DtMailChimpExistsDuplicated.Rows(0)("Descrip"))
            End If

            ''VINCULAR LOS CONTACTOS 

            Entity.Item("MailChimpListId") = MailChimpListId
            If Entity.Update() Then
                ' Both collections are selected by membership in this list. The insert inside
                ' AnadirColALista skips memberships that already exist.
                Dim ContactsToLink = New EntityCollection("crm_Contactos", "(crm_Clientes_Contactos.IdContacto in (Select IdContacto from crm_Listas_Contactos where IdLista = '" & Entity.Item("IdLista") & "'))", Ret.ConfToken)
                Dim ContactsClientesToLink = New EntityCollection("crm_Clientes", "(Clientes_Datos.IdContactoG in (Select IdContacto from crm_Listas_Contactos where IdLista = '" & Entity.Item("IdLista") & "'))", Ret.ConfToken)

                ' The results of these calls are not checked. Success is set True afterwards,
                ' though any WarningMessage they set remains.
                If ContactsToLink.Count > 0 Then
                    AnadirColALista(ContactsToLink, Entity.Item("IdLista"), Ret)
                End If

                If ContactsClientesToLink.Count > 0 Then
                    AnadirColALista(ContactsClientesToLink, Entity.Item("IdLista"), Ret)
                End If

                Ret.Success = True
                Return True
            Else
                Ret.Success = False
                Ret.LastException = Entity.DataManager.LastException
                Return False
            End If
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Only clears MailChimpListId. The memberships and the Mailchimp list itself are left as they
    ''' are.
    ''' </summary>
    Public Shared Function DesvincularListaMailChimp(Entity As EntityObject, Ret As ProcessHelper) As Boolean
        Dim Translator As New OBRIVIA.Localization.Translator

        Try
            If Not Entity.CanUpdate Then
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException("You do Not have enough credentials to update this Object.", OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Warning)
                Return False
            End If
            Entity.Item("MailChimpListId") = Nothing
            ' On failure, the data manager's exception is reported rather than the entity's.
            If Entity.Update() Then
                Ret.Success = True
                Return True
            Else
                Ret.Success = False
                Ret.LastException = Entity.DataManager.LastException
                Return False
            End If
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts the value to a string, doubles its single quotes and wraps it in quotes for use in
    ''' an IN list. For example, a'b becomes 'a''b'.
    ''' </summary>
    Private Shared Function SqlQuoted(Value As Object) As String
        Return "'" & Convert.ToString(Value).Replace("'", "''") & "'"
    End Function

End Class
