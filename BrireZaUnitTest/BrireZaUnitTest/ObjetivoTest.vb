Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports Microsoft.VisualStudio.TestTools.UnitTesting

Namespace BrireZaUnitTest
    ''' <summary>
    ''' An employee's objective for one opportunity type (the row -1 of tests/test_data.sql) copied to the other types.
    ''' </summary>
    <TestClass()> Public Class Objetivo
        Inherits Global.BrireZaUnitTest.Testing.UnitTest

        Dim _datos As New DataManager("DataConnectionString")

        <TestCleanup()> Public Sub LimpiarObjetivos()
            _datos.ExecuteSql("delete from crm_Objetivos_Meses_OpTipos where IdDoc <> -1")
            _datos.Close()
        End Sub

        ''' <summary>Each other type gets the row's figures once; a second run adds nothing.</summary>
        <TestMethod()> Public Sub DesgloseCopiadoAlRestoDeTipos()
            For lVez = 1 To 2
                Dim lRet = New ProcessManager("crm_Objetivo_CopiarRestoTipos", Me._conftoken).run(New EntityObject("crm_Objetivo_Mes", "IdDoc=-1", Me._conftoken))
                Assert.IsTrue(lRet.Success, lRet.WarningMessage)
            Next
            Assert.AreEqual("-3:4:1000,-2:4:1000", CStr(_datos.GetValue("select string_agg(IdTipoOportunidad || ':' || CantOpNuevas || ':' || ImpOpNuevas, ',' order by IdTipoOportunidad) from crm_Objetivos_Meses_OpTipos where IdEmpleado = 1 and Year = 2030 and Month = 3 and IdDoc <> -1")))
        End Sub
    End Class
End Namespace
