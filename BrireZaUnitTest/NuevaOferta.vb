' Creates a throwaway CRM offer for tests. It first checks that a fiscal year covers today, then
' builds a test article and opportunity through NuevoArticulo and NuevaOportunidad and loads the
' opportunity's client. It inserts an offer header linked to that opportunity and client, then one
' offer line for the article. The header, article and opportunity stay in public fields so Delete
' can remove them later, and any failed insert or delete rethrows the entity's LastException.
Imports OBRIVIA.Objects
Imports OBRIVIA.Configuration.Tokens
Imports System.Data.Common
Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.General

Public Class NuevaOferta
    Public Oferta, Oportunidad, Cliente, Articulo As EntityObject
    Public Sub New(aConftoken As ConfToken)
        ' The Boolean result is ignored here; what matters is that the call throws when no fiscal
        ' year spans today, which stops construction before any record is written.
        SiSeCumplenLasCondiciones()
        Dim NuevoArt As New NuevoArticulo(aConftoken)
        Dim NewOportunidad As New NuevaOportunidad(aConftoken)
        Oportunidad = NewOportunidad.Oportunidad
        Articulo = NuevoArt.Articulo

        ' The client is looked up by the opportunity's IdCliente with single quotes doubled so the
        ' value stays inside the SQL literal, e.g. O'Neil becomes O''Neil.
        Cliente = New EntityObject("crm_Cliente", $"Clientes_Datos.IdCliente='{Replace(Convert.ToString(Oportunidad("IdCliente")), "'", "''")}'", aConftoken)

        Oferta = New EntityObject("crm_Oferta", aConftoken)
        Oferta("IdOferta") = 0
        Oferta("Revision") = 1
        Oferta("IdCliente") = Oportunidad("IdCliente")
        Oferta("CRM_IdOportunidad") = Oportunidad("IdOportunidad")
        Oferta("Descrip") = "test crm"
        Oferta("IdTipo") = 0
        Oferta("NumOferta") = 0
        ' The series comes from the database rules in DameSerie, keyed by the client just copied
        ' from the opportunity.
        Oferta("SerieOferta") = DameSerie(CStr(Oferta("IdCliente")))
        Oferta("IdEmpresa") = 0
        Oferta("IdContacto") = Cliente("IdContacto")
        Oferta("IdContactoFact") = Cliente("IdContactoF")
        Oferta("IdLista") = 0
        Oferta("IdListaRevision") = 0
        Oferta("IdMoneda") = 1
        Oferta("IdEstado") = 0
        Oferta("Activa") = 1
        Oferta("Visado") = 0
        Oferta("CRM_Sincronizada") = 1
        Oferta("Fecha") = Now()
        If Not Oferta.Insert(True, Nothing, Nothing) Then Throw Oferta.LastException

        Dim OfertaLinea As New EntityObject("crm_Oferta_linea", aConftoken)
        ' IdOferta is read back from the header after its Insert, so the line carries whatever key
        ' the header holds once inserted rather than the 0 set above.
        OfertaLinea("IdOferta") = Oferta("IdOferta")
        OfertaLinea("Revision") = Oferta("Revision")
        OfertaLinea("IdArticulo") = NuevoArt.Articulo("IdArticulo")
        OfertaLinea("Cantidad") = 1
        OfertaLinea("IdEstado") = 0
        OfertaLinea("IdSituacion") = 0
        OfertaLinea("CantidadEmbalaje") = 0
        OfertaLinea("Comision") = 0
        OfertaLinea("NumBultos") = 0
        OfertaLinea("UnidadesPres") = 0
        OfertaLinea("Precio_EuroPres") = 10
        OfertaLinea("PrecioMonedaPres") = 10
        OfertaLinea("UnidadesStock") = 0
        If Not OfertaLinea.Insert(True, Nothing, Nothing) Then Throw OfertaLinea.LastException
    End Sub

    Private Function DameSerie(IdCliente As String) As String
        ' Serie falls back to the general SERIE_PEDIDO value when
        ' OFERTAS_CONSIDERACIONES_DELEGACION is true, when SERIE_PEDIDOxCLIENTE is false, or when
        ' the client series function returns -1; otherwise the client's own series is used. {0}
        ' receives the client id.
        Dim strsql As String = "select Serie = case when ParamDel=1 then SerieP else case when ParamSpc=0 then SerieP else case when serieC=-1 then SerieP else serieC end end end from (select dbo.funDameSerie_Clientes ('Oferta','{0}') as SerieC) sc  outer apply (select dbo.Valor_Parametro ('SERIE_PEDIDO','dbo') as SerieP) sp outer apply (select dbo.StrToBool(dbo.Valor_Parametro ('OFERTAS_CONSIDERACIONES_DELEGACION','dbo')) ParamDel) PDel outer apply (select dbo.StrToBool(dbo.Valor_Parametro ('SERIE_PEDIDOxCLIENTE','dbo')) ParamSpc) pSC"
        Dim lRes As String = "0"
        strSql = String.Format(strSql, Replace(IdCliente, "'", "''"))
        lRes = CType(New DataManager("DataConnectionString", False, Nothing).GetValue(strSql, Nothing), String)
        ' A blank query result, such as no series configured, falls back to "0".
        If Util.IsBlank(lRes) Then lRes = "0"
        Return lRes
    End Function

    Public Function SiSeCumplenLasCondiciones() As Boolean
        ' Counts fiscal-year rows whose start and end dates contain the database server's current
        ' date.
        Dim strsql As String = "select count(1) from conta_ejercicios where getdate() between FechaInicio and fechafin"
        If New DataManager("DataConnectionString", False, Nothing).GetValue(strsql, Nothing) = 0 Then
            Throw New Exception("No se encuentra un ejercicio definido para el año actual")
        End If
        Return True
    End Function

    ''' <summary>
    ''' Records are removed in the order offer, article, opportunity, and the first failure throws
    ''' and skips the rest. The fields are only set once the constructor has finished.
    ''' </summary>
    Public Sub Delete()
        If Not Oferta.Delete(True, Nothing, Nothing) Then Throw Oferta.LastException
        If Not Articulo.Delete(True, Nothing, Nothing) Then Throw Articulo.LastException
        If Not Oportunidad.Delete(True, Nothing, Nothing) Then Throw Oportunidad.LastException
    End Sub
End Class
