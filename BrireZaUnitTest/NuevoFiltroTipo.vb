' Ensures a crm_filtros_tipo record with Valor 'Filtro de prueba' for object crm_Cliente exists.
' It loads the record when found and inserts it only when the lookup yields a new entity, and
' Delete removes it afterwards.
Imports OBRIVIA.Objects
Imports OBRIVIA.Configuration.Tokens
Imports System.Data.Common
Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.General

Public Class NuevoFiltroTipo
    Public FiltroTipo As EntityObject
    Public Sub New(aConftoken As ConfToken)
        FiltroTipo = New EntityObject("crm_filtros_tipo", $"Filtros_Tipos.Valor = 'Filtro de prueba'", aConftoken)
        If FiltroTipo.IsNew Then
            If Not Util.StrToBool(BrireZa.Generales._GetGlobalParameter(FiltroTipo.DataManager, "CLIAUTONUM")) Then
                FiltroTipo("Valor") = "Filtro de prueba"
            End If
            FiltroTipo("Valor") = "Filtro de prueba"
            FiltroTipo("Objeto") = "crm_Cliente"
            If Not FiltroTipo.Insert(True, Nothing, Nothing) Then Throw FiltroTipo.LastException
        End If
    End Sub

    Public Sub Delete()
        ' Raw SQL first removes every Filtros_Tipos row matching this Valor and crm_Cliente, with
        ' quotes doubled, before the entity's own Delete runs.
        FiltroTipo.DataManager.ExecuteSql("Delete Filtros_Tipos where Valor='" & Replace(Convert.ToString(FiltroTipo("Valor")), "'", "''") & "' and Objeto='crm_Cliente'")
        If Not FiltroTipo.Delete(True, Nothing, Nothing) Then Throw FiltroTipo.LastException
    End Sub
End Class
