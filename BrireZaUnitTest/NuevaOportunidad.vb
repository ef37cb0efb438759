' Builds and removes the test records the unit tests rely on: a client, a potential client, a
' contact, an employee, an opportunity and an article. Each is wrapped in a class whose
' constructor inserts the row through EntityObject and throws its LastException on failure, and
' whose Delete removes it again. NuevoCliente, NuevoPotencial and NuevoArticulo first look up a
' row by a fixed identifying value and insert only when none exists, so repeated runs reuse it.
' NuevoContacto and NuevaOportunidad create their client through NuevoCliente and delete it
' together with the dependent record.
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Utilities.General
Imports BrireZa

Public Class NuevoCliente
    Public Cliente As EntityObject

    'Creamos un cliente de prueba
    Public Sub New(aConftoken As ConfToken)
        Me.Cliente = New EntityObject("crm_cliente", "Clientes_Datos.Cliente='clienteTesting123' and Nivel=0", aConftoken)
        If (Me.Cliente.IsNew = True) Then
            ' When CLIAUTONUM reads as false, the fixed name is also supplied as IdCliente;
            ' otherwise IdCliente is not set here.
            If Util.StrToBool(Generales._GetGlobalParameter(Me.Cliente.DataManager, "CLIAUTONUM")) = False Then
                Me.Cliente.Item("IdCliente") = "clienteTesting123"
            End If
            Me.Cliente.Item("Cliente") = "clienteTesting123"
            Me.Cliente.Item("RazonSocial") = "clienteTesting123"
            Me.Cliente.Item("IdTipo") = 0
            Me.Cliente.Item("Bloqueado") = False
            Me.Cliente.Item("Nivel") = 0
            Me.Cliente.Item("IdCompañia") = 0
            If (Me.Cliente.Insert) = False Then
                Throw Me.Cliente.LastException
            End If
        End If
    End Sub
    Public Sub Delete()
        ' Level-1 rows whose Padre is this client's IdCliente are removed with raw SQL before the
        ' client itself is deleted.
        Me.Cliente.DataManager.ExecuteSql("Delete clientes_Datos where Padre='" & Me.Cliente.Item("IdCliente") & "' and nivel=1")
        If (Me.Cliente.Delete()) = False Then
            Throw Me.Cliente.LastException
        End If
    End Sub
End Class
Public Class NuevoPotencial
    Public Potencial As EntityObject

    'Creamos un cliente de prueba
    Public Sub New(aConftoken As ConfToken)
        Me.Potencial = New EntityObject("crm_cliente", "Clientes_Datos.Cliente='PotencialTesting123'", aConftoken)
        If Util.StrToBool(Generales._GetGlobalParameter(Me.Potencial.DataManager, "CLIAUTONUM")) = False Then
            Me.Potencial.Item("IdCliente") = "PotencialTesting123"
        End If
        If (Me.Potencial.IsNew = True) Then
            If Util.StrToBool(Generales._GetGlobalParameter(Me.Potencial.DataManager, "CLIAUTONUM")) = False Then
                Me.Potencial.Item("IdCliente") = "PotencialTesting123"
            End If
            Me.Potencial.Item("Cliente") = "PotencialTesting123"
            Me.Potencial.Item("RazonSocial") = "PotencialTesting123"
            ' IdTipo -1 and a NIF set this record apart from NuevoCliente's, which uses IdTipo 0.
            Me.Potencial.Item("IdTipo") = -1
            Me.Potencial.Item("NIF") = "00000000t"
            Me.Potencial.Item("Bloqueado") = False
            Me.Potencial.Item("Nivel") = 0
            Me.Potencial.Item("IdCompañia") = 0
            If (Me.Potencial.Insert) = False Then
                Throw Me.Potencial.LastException
            End If
        End If
        Dim lIdFormaPago As Integer
        ' This runs on every construction, whether the row was reused or new. The lowest
        ' IdFormaPago of an active payment form that has a line with IdTipoEfecto other than 0 is
        ' written to this client's economic data.
        lIdFormaPago = Me.Potencial.DataManager.GetValue("select top 1 l.IdFormaPago from FormasPago_Lineas l inner join FormasPago fp on fp.IdFormaPago=l.IdFormaPago where IdTipoEfecto <>0 and fp.Activa=1 order by l.IdFormaPago asc")
        Me.Potencial.DataManager.ExecuteSql($"Update clientes_datos_economicos set FormaPago={lIdFormaPago} where IdCliente = '{ Me.Potencial.Item("IdCliente") }'")
    End Sub
    Public Sub Delete()
        If (Me.Potencial.Delete()) = False Then
            Throw Me.Potencial.LastException
        End If
    End Sub
End Class
Public Class NuevoContacto
    Public Contacto As EntityObject
    Public Cliente As EntityObject
    Public Sub New(aConftoken As ConfToken)
        Dim lClientePrueba = New NuevoCliente(aConftoken)
        Me.Cliente = lClientePrueba.Cliente
        Me.Contacto = New EntityObject("crm_contacto", aConftoken)
        Me.Contacto.Item("Nombre") = "ContactoPrueba"
        ' The contact is attached to the client through IdCliente. The value is read after the
        ' insert or reuse, so an auto-numbered key is the one stored.
        Me.Contacto.Item("IdCliente") = Me.Cliente.Item("IdCliente")
        Me.Contacto.Item("IdTipo") = 0
        Me.Contacto.Item("EnvioInformacion") = 0
        Me.Contacto.Item("Bloqueado") = False
        If Me.Contacto.Insert = False Then
            Throw Me.Contacto.LastException
        End If
    End Sub
    Public Sub Delete()
        ' The contact goes first because it refers to the client by IdCliente.
        If Me.Contacto.Delete = False Then
            Throw Me.Contacto.LastException
        End If
        If Me.Cliente.Delete = False Then
            Throw Me.Cliente.LastException
        End If
    End Sub
End Class

Public Class NuevoEmpleado
    Public Empleado As EntityObject
    Public Sub New(aConftoken As ConfToken)

        Me.Empleado = New EntityObject("crm_Empleado", aConftoken)
        Me.Empleado.Item("Nombre") = "Empleado"
        Me.Empleado.Item("Apellidos") = "Prueba"
        Me.Empleado.Item("IdTipo") = 0
        ' State 0 is the starting point the termination test compares against.
        Me.Empleado.Item("IdEstado") = 0

        If Me.Empleado.Insert = False Then
            Throw Me.Empleado.LastException
        End If
    End Sub
    Public Sub Delete()
        If Me.Empleado.Delete Then
        Else
            Throw Me.Empleado.LastException
        End If

    End Sub
End Class
Public Class NuevaOportunidad
    Public Oportunidad As EntityObject
    Public Cliente As EntityObject
    Public Sub New(aConftoken As ConfToken)
        Dim lClientePrueba = New NuevoCliente(aConftoken)
        Me.Cliente = lClientePrueba.Cliente

        Me.Oportunidad = New EntityObject("crm_Oportunidad", aConftoken)
        Me.Oportunidad.Item("IdCliente") = Me.Cliente.Item("IdCliente")
        Me.Oportunidad.Item("Descrip") = "Prueba"
        Me.Oportunidad.Item("IdTipoOportunidad") = 0
        ' The three amounts keep the order peor 9000, probable 10000, mejor 12000.
        Me.Oportunidad.Item("ImporteProbable") = 10000
        Me.Oportunidad.Item("ImporteMejor") = 12000
        Me.Oportunidad.Item("ImportePeor") = 9000
        Me.Oportunidad.Item("IdEstado") = 0
        ' The expected close date is seven days after today; for example, a run on a Monday gives
        ' the following Monday.
        Me.Oportunidad.Item("FechaEstamadCierre") = DateAdd(DateInterval.Day, 7, Now.Date)
        If Me.Oportunidad.Insert = False Then
            Throw Me.Oportunidad.LastException
        End If
    End Sub
    Public Sub Delete()
        ' The opportunity is removed through DeleteProcess on crm_Oportunidades as an ERP stored
        ' procedure, before the client it refers to. The client is then deleted directly through
        ' its EntityObject.
        If Me.Oportunidad.DeleteProcess("crm_Oportunidades", ObjectSettings.eUpdateType.ERPStoredProcedure) = False Then
            Throw Me.Oportunidad.LastException
        End If
        If Me.Cliente.Delete Then
        Else
            Throw Me.Cliente.LastException
        End If
    End Sub
End Class
Public Class NuevoArticulo
    Public Articulo As EntityObject
    'Creamos un articulo de prueba
    Public Sub New(aConftoken As ConfToken)
        ' The article is looked up by its fixed IdArticulo, so a row left by an earlier run is
        ' reused instead of being inserted twice.
        Me.Articulo = New EntityObject("crm_Articulo", "Articulos.IdArticulo='test-crm-borrar'", aConftoken)
        If (Me.Articulo.IsNew = True) Then
            Me.Articulo.Item("IdArticulo") = "test-crm-borrar"
            Me.Articulo.Item("Descrip") = "Prueba artículo creado desde entorno de pruebas CRM by obrivia"
            If (Me.Articulo.Insert) = False Then
                Throw Me.Articulo.LastException
            End If
        End If
    End Sub
    Public Sub Delete()
        If (Me.Articulo.Delete()) = False Then
            Throw Me.Articulo.LastException
        End If
    End Sub
End Class
