Imports Newtonsoft.Json
Imports OBRIVIA
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Localization
Imports OBRIVIA.Processing
Imports OBRIVIA.Caching
Imports OBRIVIA.Globalization
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.Files
Imports OBRIVIA.Utilities.Web
Imports OBRIVIA.Security
Imports OBRIVIA.FlxMail
Imports OBRIVIA.Exceptions
Imports OBRIVIA.MailChimp


''' <summary>
''' Process handlers for the CRM screens, each reporting its outcome through the ProcessHelper
''' passed as Ret: Success, a success or warning message, LastException, and JSCode for the browser
''' to run. Compania only saves an entity's notes. MailChimp enables the MailChimp integration. It
''' turns synced MailChimp contacts into customer accounts or contacts, skipping e-mails that
''' already exist. It fills the MailChimp contact table from a configured view, sends a campaign to
''' a list's members, and flattens MailChimp API errors into one readable message. Every public
''' method catches its own exceptions and returns False rather than throwing.
''' </summary>
Public Class Compania

    ''' <summary>
    ''' Writes aNotas into the entity's Notas field and saves it. When Update returns False, the
    ''' entity's LastException is passed on to Ret. A thrown exception leaves only its message, in
    ''' WarningMessage, and sets no LastException.
    ''' </summary>
    Public Shared Function Notas(ByVal Entity As EntityObject, ByVal aNotas As String, ByRef Ret As ProcessManager.ProcessHelper) As Boolean
        Dim tr As New Translator

        Try
            Dim CurrentUser = Entity.ConfToken.UserSecurity.Reference

            Entity("Notas") = aNotas
            If Entity.Update Then
                Ret.Success = True
                Ret.SuccessMessage = tr.Translate("Notas modificadas", eTranslation_Areas.CRM)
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

        End Try
    End Function

End Class

''' <summary>
''' Shared helpers that configure, feed and use the MailChimp integration, all reporting through
''' Ret.
''' </summary>
Public Class MailChimp

    ''' <summary>
    ''' Switches the list screens to their MailChimp versions, saves the API key and runs the
    ''' integration. It reports success only when both the key update and
    ''' FlxMailChimp.MailChimpIntegration succeed.
    ''' </summary>
    Public Shared Function UpdateMailChimpSettings(ByVal Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, ByVal Apikey As String) As Boolean
        Dim tr As New Translator

        Try
            ' One batch that changes the contacts-of-list module's container and toolbar,
            ' deactivates the plain list template and activates the MailChimp template and its
            ' grid template as the default.
            Dim Sql = "update Modules set ContainerId='clean', ToolbarName='systb-list-nonew' where ModuleName='crm_ContactosDeLista';" &
                      "update Objects_Templates set Active=0, IsDefault=0 where TemplateId='crm_Listas_Contactos_ContactosLista';" &
                      "update Objects_Templates set Active=1, IsDefault=1 where TemplateId='crm_Listas_Contactos_ContactosLista_MailChimp';" &
                      "update Objects_Templates set Active=1 where TemplateId='crm_Listas_Contactos_ContactosLista_MailChimp_Grid';"
            ' Runs before the key is saved, so these screen changes are already applied even when
            ' a later step returns False.
            Entity.DataManager.ExecuteSql(Sql)
            ' Clears the cache so the changed module and template rows are read again rather than
            ' served from memory.
            MyCache.Clear()


            ' Loads the single setting row whose SettingName is apikey and overwrites its Value
            ' with the key passed in.
            Dim ApiKeySetting As New EntityObject("sysMailChimp_Setting", "SettingName='apikey'", Ret.ConfToken, Entity.DataManager)
            ApiKeySetting("Value") = Apikey
            If ApiKeySetting.Update Then
                If FlxMailChimp.MailChimpIntegration(Ret) Then
                    Ret.Success = True
                    ' A full page reload makes the browser pick up the switched templates and
                    ' toolbar.
                    Ret.JSCode = "location.reload();"
                    Return True
                Else
                    Ret.Success = False
                    Ret.LastException = New LocalizedException(tr.Translate("La integración ha fallado", eTranslation_Areas.CRM), Exceptions.LocalizedException.SeverityTypes.Error)
                    Return False
                End If
            Else
                Ret.Success = False
                Ret.LastException = ApiKeySetting.LastException
                Return False
            End If
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally

        End Try
    End Function


    ''' <summary>
    ''' Creates one crm_Cliente account for each selected MailChimp contact whose e-mail is not
    ''' already in clientes_datos. It reports how many were created and offers to open the list of
    ''' new accounts.
    ''' </summary>
    Public Shared Function MailChimpContacts_ConvertToAccounts(ByVal Entity As EntityCollection, ByRef Ret As ProcessManager.ProcessHelper) As Boolean
        Dim NewAccount As EntityObject
        Dim sql = "select distinct E_Mail from clientes_datos where e_mail in ({0})"
        Dim contacts = ""
        ' The existing-e-mail lookup runs on its own connection to DataConnectionString, while the
        ' new accounts are built with Ret.ConfToken.
        Dim dm As New DataManager("DataConnectionString")

        Dim excludedContacts As New BaseCollection()
        Dim created As Integer = 0
        Dim CustomerAutoNum As Boolean = True

        ' When the global parameter CLIAUTONUM is OFF, account codes are not numbered
        ' automatically, so one is built from the e-mail below.
        If _GetGlobalParameter(Entity.DataManager, "CLIAUTONUM") = "OFF" Then
            CustomerAutoNum = False
        End If

        Dim tr As New Translator
        Try
            ' An empty selection skips all work but still returns True with no message.
            If (Entity.Count > 0) Then
                For Each element As EntityObject In Entity
                    contacts &= "'" & Convert.ToString(element("EmailAddress")).Replace("'", "''") & "'" & ","
                Next


                ' Drops the trailing comma. The Count > 0 check guarantees at least one entry.
                contacts = contacts.Substring(0, contacts.Length - 1)

                sql = String.Format(sql, contacts)
                Dim dt As DataTable = dm.DataTable(sql)
                If dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Rows
                        ' Key and value are both the e-mail, so the set serves only for
                        ' ContainsKey lookups.
                        excludedContacts.Add(row("E_Mail").ToString(), row("E_Mail").ToString())
                    Next
                End If

                ' The same variable now collects the e-mails of accounts actually created, for the
                ' follow-up filter.
                contacts = ""

                For Each item As EntityObject In Entity
                    ' The exclusion set is built once before this loop, so it reflects only
                    ' accounts that existed before this call.
                    If excludedContacts.Count = 0 OrElse Not excludedContacts.ContainsKey(item("EmailAddress")) Then
                        NewAccount = New EntityObject("crm_Cliente", Ret.ConfToken)
                        If Not CustomerAutoNum Then
                            NewAccount("IdCliente") = Trim(item("EmailAddress") & "-1")
                        End If
                        NewAccount("Nivel") = 0
                        NewAccount("IdTipo") = -1
                        NewAccount("Cliente") = Trim(item("Fname") & " " & item("LName"))
                        NewAccount("RazonSocial") = Trim(item("Fname") & " " & item("LName"))
                        NewAccount("Direccion") = Trim(item("Addr1") & " " & item("Addr2"))
                        NewAccount("E_Mail") = item("EmailAddress")
                        NewAccount("NombreContacto") = Trim(item("Fname") & " " & item("LName"))
                        NewAccount("EmailContacto") = item("EmailAddress")
                        NewAccount("Pais") = item("Country")
                        NewAccount("Provincia") = item("State")
                        NewAccount("Ciudad") = item("City")
                        NewAccount("CodPostal") = item("Zip")
                        ' A failed Update is skipped silently: that contact is neither counted nor
                        ' added to the filter.
                        If NewAccount.Update() Then
                            contacts &= "\'" & EscapeFilterValue(item("EmailAddress")) & "\'" & ","
                            created += 1
                        End If
                    End If
                Next
                ' Zero covers both "all e-mails already existed" and "every Update failed". Either
                ' way only a warning is set and Success stays True.
                If created = 0 Then
                    Ret.WarningMessage = tr.Translate("Las información seleccionada no se ha importado debido a que las cuentas ya existen en el sistema", CType(13, eTranslation_Areas))
                Else
                    ' Safe because created > 0 means at least one e-mail and comma were appended.
                    contacts = contacts.Substring(0, contacts.Length - 1)

                    ' e.g. 5 selected with 2 already present and 3 saved gives 3 de 5.
                    Ret.SuccessMessage = tr.Translate(String.Format("Nuevas cuentas de clientes potenciales creadas: {0} de {1}", created, Entity.Count), CType(13, eTranslation_Areas))
                    Dim msgQuestion As String = tr.Translate("¿Desea ver las cuentas generadas?", CType(13, eTranslation_Areas))
                    ' Asks the user in the browser and, on yes, opens the crm_Clientes list
                    ' filtered to the e-mails of the accounts just created.
                    Ret.JSCode = "obrivia.msg.question('MailChimp','" & msgQuestion & "',(x) => {if(x == 'yes') {obrivia.nav.openPage('list','crm_Clientes','(Clientes_Datos.E_Mail in (" & contacts & "))','null','current',false,null);};});"
                End If

            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Same flow as MailChimpContacts_ConvertToAccounts, but checks the Contactos table and creates
    ''' crm_Contacto records. These have IdCliente 0 and Bloqueado and EnvioInformacion set to 0.
    ''' </summary>
    Public Shared Function MailChimpContacts_ConvertToContacts(ByVal Entity As EntityCollection, ByRef Ret As ProcessManager.ProcessHelper) As Boolean

        Dim tr As New Translator()
        Dim sql = "select distinct E_Mail from Contactos where e_mail in ({0})"
        Dim contacts = ""
        Dim dm As New DataManager("DataConnectionString")

        Dim excludedContacts As New BaseCollection()
        Dim created As Integer = 0
        Try
            If (Entity.Count > 0) Then
                For Each element As EntityObject In Entity
                    contacts &= "'" & Convert.ToString(element("EmailAddress")).Replace("'", "''") & "'" & ","
                Next
                contacts = contacts.Substring(0, contacts.Length - 1)

                sql = String.Format(sql, contacts)
                Dim dt As DataTable = dm.DataTable(sql)
                If dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Rows
                        excludedContacts.Add(row("E_Mail").ToString(), row("E_Mail").ToString())
                    Next
                End If
                contacts = ""

                For Each item As EntityObject In Entity
                    If excludedContacts.Count = 0 OrElse Not excludedContacts.ContainsKey(item("EmailAddress")) Then
                        Dim NewContact = New EntityObject("crm_Contacto", Ret.ConfToken)
                        NewContact("Nombre") = Trim(item("Fname") & " " & item("LName"))
                        NewContact("E_Mail") = item("EmailAddress")
                        NewContact("IdCliente") = 0
                        NewContact("Direccion") = Trim(item("Addr1") & " " & item("Addr2"))
                        NewContact("Ciudad") = item("City")
                        NewContact("Provincia") = item("State")
                        NewContact("CodPostal") = item("Zip")
                        NewContact("Pais") = item("Country")
                        NewContact("Bloqueado") = 0
                        NewContact("EnvioInformacion") = 0
                        If NewContact.Update() Then
                            contacts &= "\'" & EscapeFilterValue(item("EmailAddress")) & "\'" & ","
                            created += 1
                        End If

                    End If
                Next

                If created = 0 Then
                    Ret.WarningMessage = tr.Translate("Las información seleccionada no se ha importado debido a que los contactos ya existen en el sistema", CType(13, eTranslation_Areas))
                Else
                    contacts = contacts.Substring(0, contacts.Length - 1)

                    Ret.SuccessMessage = tr.Translate(String.Format("Se han creado nuevos contactos: {0} de {1}", created, Entity.Count), CType(13, eTranslation_Areas))
                    Dim msgQuestion As String = tr.Translate("¿Desea ver los contactos generados?", CType(13, eTranslation_Areas))
                    ' Opens the crm_Contactos list filtered on crm_Clientes_Contactos.E_Mail
                    ' against the e-mails of the contacts just created.
                    Ret.JSCode = "obrivia.msg.question('MailChimp','" & msgQuestion & "',(x) => {if(x == 'yes') {obrivia.nav.openPage('list','crm_Contactos','(crm_Clientes_Contactos.E_Mail in (" & contacts & "))','null','current',false,null);};});"
                End If

            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Doubles backslashes first so the quote escapes added next are not themselves altered. e.g.
    ''' a\b'c becomes a\\b\'\'c.
    ''' </summary>
    Private Shared Function EscapeFilterValue(value As Object) As String
        Return Convert.ToString(value).Replace("\", "\\").Replace("'", "\'\'")
    End Function

    ''' <summary>
    ''' Reads the Value of the apikey setting from MailChimp_Settings through the given DataManager.
    ''' </summary>
    Private Shared Function GetApiKey(dm As DataManager) As String
        Return dm.GetValue("select Value from MailChimp_Settings where SettingName='apikey'")
    End Function

    ''' <summary>
    ''' Runs the configured view for crm_Lista_Contacto on dm, narrowed by wherefilter. For each row
    ''' with an e-mail, it calls pNet_InsertMailChimpContact with values picked through a fixed
    ''' mapping record. It stops at the first failing call, and rows already inserted stay inserted.
    ''' </summary>
    Public Shared Function GeneratePotentialContacts(ByVal Ret As ProcessManager.ProcessHelper, dm As DataManager, Optional ByVal wherefilter As String = "") As Boolean
        Dim Conf As DataManager = Nothing
        Try
            ' The mapping record and the view text live on the configuration connection, which the
            ' Finally block closes.
            Conf = New DataManager("ConfConnectionString")
            ' First thing is to get the mappings.
            Dim MappingInfo As New EntityObject("sysMailChimp_Object_Contact", "RegId='91C26A16-3D73-4B1B-8C33-93941DC5325C'", Ret.ConfToken, Conf)

            Dim DataToProcess As DataTable = Nothing

            ' ViewName comes from the mapping record, with quotes doubled before it is placed in
            ' the lookup.
            Dim ViewSentence = Conf.GetValue("select SQLSentence from Objects_Views where ObjectName='crm_Lista_Contacto' and ViewName='" & Convert.ToString(MappingInfo("ViewName")).Replace("'", "''") & "'")

            If Not IsBlank(ViewSentence) Then
                ' wherefilter is appended after one space, so it must be SQL that can follow the
                ' view text, such as a where clause, or be empty.
                DataToProcess = dm.DataTable(ViewSentence & " " & wherefilter)
            Else
                Ret.Success = False
                Return False
            End If

            For Each row In DataToProcess.Rows

                ' Each mapping field holds a column name of the view row. Rows whose mapped e-mail
                ' column is blank are skipped.
                If Not IsBlank(row(MappingInfo("EmailAddress"))) Then
                    Dim Prms As New BaseCollection()

                    Prms.Add("EmailAddress", row(MappingInfo("EmailAddress")))
                    Prms.Add("ObjectName", MappingInfo("ObjectName"))
                    Prms.Add("ObjectId", row(MappingInfo("ObjectId")))
                    Prms.Add("Fname", row(MappingInfo("Fname")))
                    ' An optional mapping field left blank sends DBNull for that parameter instead
                    ' of reading a column.
                    If IsBlank(MappingInfo("LName")) Then
                        Prms.Add("LName", DBNull.Value)
                    Else
                        Prms.Add("LName", row(MappingInfo("LName")))
                    End If
                    If IsBlank(MappingInfo("Addr1")) Then
                        Prms.Add("Addr1", DBNull.Value)
                    Else
                        Prms.Add("Addr1", row(MappingInfo("Addr1")))
                    End If
                    If IsBlank(MappingInfo("Addr2")) Then
                        Prms.Add("Addr2", DBNull.Value)
                    Else
                        Prms.Add("Addr2", row(MappingInfo("Addr2")))
                    End If
                    If IsBlank(MappingInfo("City")) Then
                        Prms.Add("City", DBNull.Value)
                    Else
                        Prms.Add("City", row(MappingInfo("City")))
                    End If
                    If IsBlank(MappingInfo("State")) Then
                        Prms.Add("State", DBNull.Value)
                    Else
                        Prms.Add("State", row(MappingInfo("State")))
                    End If
                    If IsBlank(MappingInfo("Zip")) Then
                        Prms.Add("Zip", DBNull.Value)
                    Else
                        Prms.Add("Zip", row(MappingInfo("Zip")))
                    End If
                    If IsBlank(MappingInfo("Country")) Then
                        Prms.Add("Country", DBNull.Value)
                    Else
                        Prms.Add("Country", row(MappingInfo("Country")))
                    End If

                    ' Status, Language and Vip are taken from the mapping record itself, not from
                    ' the row, so every inserted contact gets the same values.
                    Prms.Add("Status", MappingInfo("Status"))
                    If IsBlank(MappingInfo("Language")) Then
                        Prms.Add("Language", DBNull.Value)
                    Else
                        Prms.Add("Language", MappingInfo("Language"))
                    End If
                    Prms.Add("Vip", MappingInfo("Vip"))

                    ' The stored procedure runs through the mapping record's DataManager, not
                    ' through dm.
                    If Not MappingInfo.DataManager.ExecuteStored("pNet_InsertMailChimpContact", Prms) Then
                        Ret.Success = False
                        Return False
                    End If

                End If

            Next row

            Ret.Success = True
            Return True


        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            ' Closes the configuration connection on every path, including the early returns.
            If Not Conf Is Nothing Then
                Conf.Close()
            End If

        End Try


    End Function


    ''' <summary>
    ''' Sends a campaign to the members of the entity's list by passing them as the segment to
    ''' FlxMailChimp.SendCampaignWithSegment.
    ''' </summary>
    Public Shared Function SendCampaignToList(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, ByVal Subject As String, ByVal PreviewText As Object, ByVal Title As String, ByVal Type As String, ByVal Folder As Object, ByVal ListId As String, ByVal FromName As String, ByVal ReplyTo As String, ByVal Template As Object, ByVal Html As Object, ByVal PlainText As Object) As Boolean


        Try

            ' Loads every crm_Listas_Contactos row whose IdLista equals the entity's IdLista.
            Dim segment As New EntityCollection("crm_Listas_Contactos", "crm_Listas_Contactos.IdLista = " & Entity("IdLista"), Ret.ConfToken)

            FlxMailChimp.SendCampaignWithSegment(segment, Ret, Subject, PreviewText, Title, Type, Folder, ListId, FromName, ReplyTo, Template, Html, PlainText)

            Ret.Success = True
            Return True

        Catch aex As AggregateException
            ' Errors reported by the MailChimp client arrive as an AggregateException. They are
            ' shown to the user as a warning message rather than stored as LastException.
            Ret.Success = False
            Ret.WarningMessage = GetMailChimpErrorMessage(aex)
            Return False

        Catch ex As Exception
            Ret.LastException = ex
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Joins all inner errors into one string. Exceptions that are not MailChimpException
    ''' contribute their Message, MailChimpException contributes each field error or else its
    ''' Detail, and an exception with no inner exceptions falls back to its own Message.
    ''' </summary>
    Private Shared Function GetMailChimpErrorMessage(ex As AggregateException) As String
        Dim msg As New System.Text.StringBuilder()
        If ex.InnerExceptions.Count > 0 Then
            For Each inner As Exception In ex.InnerExceptions
                Dim iex = TryCast(inner, Global.MailChimp.Net.Core.MailChimpException)
                If iex Is Nothing Then
                    msg.Append(inner.Message)
                ElseIf iex.Errors.Count > 0 Then
                    For Each e As Global.MailChimp.Net.Models.MailChimpError In iex.Errors
                        ' e.g. two field errors give "Field: email -- Message: Invalid. Field:
                        ' name -- Message: Required. ".
                        msg.Append("Field: " & e.Field & " -- Message: " & e.Message & ". ")
                    Next
                Else
                    msg.Append(iex.Detail)
                End If
            Next
        Else
            msg.Append(ex.Message)
        End If

        Return msg.ToString()
    End Function

End Class
