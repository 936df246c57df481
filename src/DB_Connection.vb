Imports System.Data.SqlClient

''' <summary>
''' Declares a public class with no members, so instances hold no state.
''' </summary>
Public Class DB_Connection

End Class
