Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.General

Public Module Generales

    ''' <summary>
    ''' Returns the value of the parameter stored for user 'dbo', not any other user's value.
    ''' </summary>
    Public Function _GetGlobalParameter(ByVal DM As DataManager, ByVal Parametro As String) As String
        ' Convert.ToString turns a Nothing or DBNull result into an empty string.
        Return Convert.ToString(DM.GetValue("select Valor from Parametros where Parametro = @Parametro and Usuario = 'dbo'", New BaseCollection From {{"@Parametro", Parametro}}))
    End Function

End Module
