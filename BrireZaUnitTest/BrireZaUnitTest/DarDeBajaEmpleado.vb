' Checks that running the crm_EmpleadoBaja process on a freshly inserted employee changes its
' state and records a reason. The test method runs the given, when and then steps in order inside
' a Try and turns any exception into a failed assertion. Its Finally removes the employee through
' the shared NuevoEmpleado field.
Imports OBRIVIA.Configuration
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General
Imports Microsoft.VisualStudio.TestTools.UnitTesting

Namespace BrireZaUnitTest
    <TestClass()> Public Class DarDeBajaEmpleado
        Inherits Global.BrireZaUnitTest.Testing.UnitTest

        Dim NuevoEmpleado As NuevoEmpleado

        <TestCategory("Empleado")>
        <TestMethod()> Public Sub DardeBajaUnEmpleado()
            Try
                DadoUnEmpleadoSinBloquear()
                CuandoEjecuteElProcesoDeDarDeBajaYSeleccioneLaFechaYElMotivo()
                EntoncesElEmpleadoQuedaraDadoDeBajoYFiguraraLaFechaYElMotivoDeBaja()
            Catch ex As Exception
                Assert.Fail(Me.FormatException(ex))
            Finally
                LimpiarEscenario()
            End Try
        End Sub

        Private Sub DadoUnEmpleadoSinBloquear()
            Me.NuevoEmpleado = New NuevoEmpleado(Me._Conftoken)
        End Sub
        Private Sub CuandoEjecuteElProcesoDeDarDeBajaYSeleccioneLaFechaYElMotivo()
            Dim lProcess As New ProcessManager("crm_EmpleadoBaja", Me._Conftoken)
            ' IdMotivo and Fecha are passed as string values, and the process runs on the employee
            ' entity itself.
            Dim lParameters() As KeyValuePairs = {New KeyValuePairs With {.Key = "IdMotivo", .Value = "0"},
                New KeyValuePairs With {.Key = "Fecha", .Value = "01/01/2018"}
            }
            Dim lRet = lProcess.run(Me.NuevoEmpleado.Empleado, lParameters, False)
            If lRet.Success = False Then
                Throw lRet.LastException
            End If
        End Sub

        Private Sub EntoncesElEmpleadoQuedaraDadoDeBajoYFiguraraLaFechaYElMotivoDeBaja()
            Dim lEmpleado As New EntityObject("crm_Empleado", Me.NuevoEmpleado.Empleado.KeyWhereString, Me._Conftoken)
            ' NuevoEmpleado inserts with IdEstado 0, so a reloaded value still at 0 means the
            ' process left the state untouched.
            If lEmpleado("IdEstado") = 0 Then
                Throw New Exception("El Empleado no ha sido dado de baja")
            End If
            If Util.IsBlank(lEmpleado("MotivoBaja")) Then
                Throw New Exception("El Empleado no ha sido dado de baja. No registro el motivo")
            End If
        End Sub
        Private Sub LimpiarEscenario()
            ' The field stays Nothing when the NuevoEmpleado constructor threw, so there is then
            ' nothing to delete.
            If Me.NuevoEmpleado IsNot Nothing Then
                Me.NuevoEmpleado.Delete()
            End If
        End Sub
    End Class
End Namespace
