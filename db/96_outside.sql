-- OBRIVIA.Processes' outside APIs as processes (run through Process.ExecProcessChain): Azure Form Recognizer and Blob
-- Storage (FormRecognizer), the Sendinblue API (SendinBlue). A method's ByRef response comes back in the
-- result's Data under the parameter's name.
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName)
select 'FormRecognizer_' || m, 'OBRIVIA.Processes', 'OBRIVIA.FormRecognizer', m from unnest(array[
    'HelpDemo', 'CreateAndReadDocument', 'GetJsonDocument', 'ReadDocument', 'ReadDocumentTypeInvoice', 'ReadDocumentWithModelId',
    'TrainModel', 'GetListOfModels', 'CreateFileInAzureStorage', 'DeleteFileInAzureStorage', 'GetFilesOfAzureStorage',
    'GetContainersOfAzureStorage', 'GetFileOfAzureStorage']) m;

insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName)
select 'SendinBlue_' || m, 'OBRIVIA.Processes', 'OBRIVIA.SendinBlue', m from unnest(array[
    'HelpDemo', 'GetContacts', 'CreateOrUpdateContact', 'DeleteContact', 'GetTemplates', 'GetLists', 'CreateList', 'UpdateList',
    'DeleteList', 'AddContactsToList', 'DeleteContactsFromList', 'GetContactAttributes', 'CreateContactAttribute', 'GetSenders',
    'SendTransactionalEmail', 'GetEmailCampaigns', 'GetEmailCampaignsReport', 'CreateEmailCampaign', 'UpdateEmailCampaign',
    'UpdateEmailCampaignStatus', 'EmailCampaignSendNow', 'DeleteEmailCampaign', 'SendEmailCampaignReport', 'CheckApiKey']) m;
