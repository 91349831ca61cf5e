' Stand-in for the CMS host's API (DotNetNuke.Data): runs the module's stored procedures, and
' the stand-in's own queries, in MariaDB through MySqlConnector, with the connection string
' "SiteSqlServer" from the configuration.
Imports System.Configuration
Imports MySqlConnector
Imports DotNetNuke.Common.Utilities

Namespace DotNetNuke.Data

    Public Class DataProvider

        Private Shared ReadOnly _instance As New DataProvider

        Public Shared Function Instance() As DataProvider
            Return _instance
        End Function

        Public Function ExecuteScalar(ByVal ProcedureName As String, ByVal ParamArray commandParameters() As Object) As Object
            ' DNN's provider puts the configured database owner and object qualifier before the
            ' procedure name; this stub calls the name as given, with the arguments bound in order
            ' as @p0, @p1 and so on.
            Using cmd As MySqlCommand = Db.Command(Db.CallText(ProcedureName, commandParameters), commandParameters)
                Try
                    Return cmd.ExecuteScalar()
                Finally
                    cmd.Connection.Dispose()
                End Try
            End Using
        End Function

        Public Sub ExecuteNonQuery(ByVal ProcedureName As String, ByVal ParamArray commandParameters() As Object)
            Db.Execute(Db.CallText(ProcedureName, commandParameters), commandParameters)
        End Sub

        ''' <summary>The reader closes its connection when it is closed.</summary>
        Public Function ExecuteReader(ByVal ProcedureName As String, ByVal ParamArray commandParameters() As Object) As IDataReader
            Dim cmd As MySqlCommand = Db.Command(Db.CallText(ProcedureName, commandParameters), commandParameters)
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End Function

        ''' <summary>Nothing and the Null sentinels become DBNull; other values pass.</summary>
        Public Function GetNull(ByVal Field As Object) As Object
            ' Only the Integer and String sentinels become DBNull here; DNN's GetNull also maps
            ' its date, number and Guid sentinels, which this stub passes through unchanged.
            If Field Is Nothing Then Return DBNull.Value
            If TypeOf Field Is Integer AndAlso CInt(Field) = Null.NullInteger Then Return DBNull.Value
            If TypeOf Field Is String AndAlso CStr(Field) = Null.NullString Then Return DBNull.Value
            Return Field
        End Function

    End Class

    ''' <summary>The stand-in's own parameterised SQL.</summary>
    Friend Module Db

        ''' <summary>Read once: in a test process, touching HttpRuntime swaps the configuration for the web's.</summary>
        Private ReadOnly ConnectionString As String = ConfigurationManager.ConnectionStrings("SiteSqlServer").ConnectionString

        Function CallText(ByVal ProcedureName As String, ByVal values() As Object) As String
            Dim names As New List(Of String)
            For i As Integer = 0 To values.Length - 1
                names.Add("@p" & i)
            Next
            Return "CALL " & ProcedureName & "(" & String.Join(", ", names) & ")"
        End Function

        Function Command(ByVal sql As String, ByVal values() As Object) As MySqlCommand
            Dim conn As New MySqlConnection(ConnectionString)
            conn.Open()
            Dim cmd As New MySqlCommand(sql, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Return cmd
        End Function

        Function Rows(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim table As New DataTable
            Using cmd As MySqlCommand = Command(sql, values), reader As IDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                table.Load(reader)
            End Using
            Return table
        End Function

        Sub Execute(ByVal sql As String, ByVal ParamArray values() As Object)
            Using cmd As MySqlCommand = Command(sql, values)
                Try
                    cmd.ExecuteNonQuery()
                Finally
                    cmd.Connection.Dispose()
                End Try
            End Using
        End Sub

    End Module

End Namespace
