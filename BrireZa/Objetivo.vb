' Fills in the monthly objective breakdown for one employee, year and month by copying the figures
' of one opportunity type's row to every other type that has no row yet. The result goes back
' through Ret and the Boolean return value.
Imports System.Globalization
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing

Public Class Objetivo

    Public Shared Function DesgloseXOportunidades_CopiarRestoTipos(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper)
        Dim T As New OBRIVIA.Localization.Translator

        Dim userToken As Integer = Entity.ConfToken.UserSecurity.Reference
        ' CROSS APPLY pairs the source row with each type in crm_Oportunidades_Tipos. The LEFT
        ' JOIN with a.IdDoc is null drops types that already have a row, including the source
        ' type, so running this again adds nothing.
        Dim Sql = "Insert into crm_Objetivos_Meses_OpTipos  (IdEmpleado, Year, Month, IdTipoOportunidad, CantOpNuevas, ImpOpNuevas, CantOpAct, ImpOpAct, CantOpGanadas, ImpOpGanadas, CreadoPorId, ModificadoPorId, FechaCreacion, FechaModificacion) " _
            & " SELECT o.IdEmpleado, o.Year, o.Month, t.IdTipo, o.CantOpNuevas, o.ImpOpNuevas, o.CantOpAct, o.ImpOpAct, o.CantOpGanadas, o.ImpOpGanadas, {0}, {1}, GETDATE(), GETDATE() FROM crm_Objetivos_Meses_OpTipos o cross apply (Select IdTipo from crm_Oportunidades_Tipos) T left join crm_Objetivos_Meses_OpTipos a on a.IdEmpleado=o.IdEmpleado and a.Year=o.Year and a.Month=o.Month and a.IdTipoOportunidad=t.IdTipo " _
            & " WHERE a.IdDoc is null and o.IdEmpleado={2} AND o.Year={3} AND o.Month = {4} AND o.IdTipoOportunidad={5}"

        Try
            ' Permission is checked before any SQL runs, and a refusal is reported through
            ' Ret.LastException rather than WarningMessage.
            If Entity.CanInsert = False Then
                Ret.Success = False
                Ret.LastException = New Exception(T.Translate("No se puede insertar el desglose. Usted no tiene permisos.", OBRIVIA.Localization.eTranslation_Areas.CRMArea))
                Return False
            End If

            ' Each key is converted to Int64 and formatted with the invariant culture, so plain
            ' digits go into the SQL. A non-numeric value throws and ends in the Catch.
            Sql = String.Format(CultureInfo.InvariantCulture, Sql, userToken, userToken,
                                Convert.ToInt64(Entity("IdEmpleado"), CultureInfo.InvariantCulture),
                                Convert.ToInt64(Entity("Year"), CultureInfo.InvariantCulture),
                                Convert.ToInt64(Entity("Month"), CultureInfo.InvariantCulture),
                                Convert.ToInt64(Entity("IdTipoOportunidad"), CultureInfo.InvariantCulture))

            Entity.DataManager.ExecuteSql(Sql)

            ' ExecuteSql reports failure through DataManager.LastException instead of throwing.
            If Entity.DataManager.LastException IsNot Nothing Then
                Ret.Success = False
                Ret.WarningMessage = Entity.DataManager.LastException.Message
                Return False
            End If

            Ret.Success = True
            Ret.SuccessMessage = T.Translate("El desglose por tipos de oportunidad ha sido generado con éxito", OBRIVIA.Localization.eTranslation_Areas.CRMArea)

            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.WarningMessage = ex.Message
            Return False
        Finally
            T = Nothing
        End Try

    End Function

End Class
