Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities.General

Public Class Clientes

    ''' <summary>
    ''' Tags the client with a crm_Cliente filter type of Filtros_Tipos (its Valor), once. A value
    ''' that is no filter type tags nothing. SinMensaje leaves Ret's messages to the caller.
    ''' </summary>
    Public Shared Function AñadeNuevoFiltro(ByVal Cliente As EntityObject, ByVal Filtro As String, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper, Optional ByVal SinMensaje As Boolean = False) As Boolean
        Cliente.DataManager.ExecuteSql("INSERT INTO Clientes_Filtros (IdCliente, IdTipo) SELECT @IdCliente, IdTipo FROM Filtros_Tipos f WHERE Objeto = 'crm_Cliente' AND Valor = @Valor AND NOT EXISTS (SELECT 1 FROM Clientes_Filtros c WHERE c.IdCliente = @IdCliente AND c.IdTipo = f.IdTipo)", New BaseCollection From {{"@IdCliente", Cliente("IdCliente")}, {"@Valor", Filtro}})
        If Cliente.DataManager.LastException IsNot Nothing Then
            Ret.LastException = Cliente.DataManager.LastException
            Return False
        End If
        If Not SinMensaje Then Ret.SuccessMessage = New OBRIVIA.Localization.Translator().Translate("Etiqueta añadida", 8)
        Return True
    End Function

End Class
