' Declares Syrovo as a public class with no members in the OBRIVIA.UI namespace.
Imports OBRIVIA.Localization

Imports System.Data.SqlClient

Imports Microsoft.VisualBasic

Namespace OBRIVIA.UI

  Public Class Syrovo

  End Class

End Namespace
