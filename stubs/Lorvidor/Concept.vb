' Stands in for the maker's library Lorvidor.Concept, which can't be had: the ERP's configuration
' (SYS_CFG) and the SQL handler and builders, run on the ERP database with values as parameters,
' with only the members AutoStoreReader calls.
Imports System.Text.RegularExpressions
Imports Lorvidor.Concept.Database

Namespace Concept

    Public Class ConceptHelper

        Private ReadOnly _handler As SqlHandler

        Public Sub New(handler As SqlHandler)
            _handler = handler
        End Sub

        ''' <summary>Writes the value of the key for the firm into SYS_CFG, updating the row or adding it.</summary>
        Public Sub SaveConfig(key As String, firm As String, value As String, Optional user As String = "")
            Dim parameters As New Dictionary(Of String, Object) From {{"@KEYCF", key}, {"@CDAZI", firm}, {"@CFVAL", value}, {"@USMDF", user}}
            If _handler.Run("UPDATE SYS_CFG SET CFVAL = @CFVAL, USMDF = @USMDF WHERE KEYCF = @KEYCF AND CDAZI = @CDAZI", parameters, Function(command) command.ExecuteNonQuery()) = 0 Then
                _handler.Run("INSERT INTO SYS_CFG (KEYCF, CDAZI, CFVAL, USMDF) VALUES (@KEYCF, @CDAZI, @CFVAL, @USMDF)", parameters, Function(command) command.ExecuteNonQuery())
            End If
        End Sub

    End Class

End Namespace

Namespace Concept.Database

    Public NotInheritable Class Helper

        ''' <summary>
        ''' The SQL names the firm's tables and functions for firm 01 (A01_...): puts the firm in
        ''' place of 01. An empty firm leaves the SQL as it is.
        ''' </summary>
        Public Shared Function ReplaceFirm(sql As String, firm As String) As String
            If String.IsNullOrEmpty(firm) Then Return sql
            Return Regex.Replace(sql, "\bA01_", $"A{firm}_")
        End Function

    End Class

    Public Class SqlHandler

        Private ReadOnly _connectionString As String

        Public Sub New(connectionString As String)
            _connectionString = connectionString
        End Sub

        ''' <summary>Runs the command on its own connection, which the caller has opened.</summary>
        Public Function ExecuteReader(command As SqlCommand) As SqlDataReader
            Return command.ExecuteReader()
        End Function

        Public Function FillDataTable(command As SqlCommand) As DataTable
            Dim table As New DataTable
            Using adapter As New SqlDataAdapter(command)
                adapter.Fill(table)
            End Using
            Return table
        End Function

        ''' <summary>Runs the SQL on a new connection to the ERP database, with the values as parameters.</summary>
        Friend Function Run(Of T)(sql As String, parameters As Dictionary(Of String, Object), action As Func(Of SqlCommand, T)) As T
            Using connection As New SqlConnection(_connectionString)
                connection.Open()
                Using command As New SqlCommand(sql, connection)
                    For Each parameter In parameters
                        command.Parameters.AddWithValue(parameter.Key, If(parameter.Value, DBNull.Value))
                    Next
                    Return action(command)
                End Using
            End Using
        End Function

    End Class

End Namespace

Namespace Concept.Database.SqlBuilder

    Public Class Query

        Private ReadOnly _handler As SqlHandler

        Public ReadOnly Property Sql As New Text.StringBuilder

        Public ReadOnly Property Parameters As New Dictionary(Of String, Object)

        Public Sub New(handler As SqlHandler)
            _handler = handler
        End Sub

        Public Function Execute(firm As String) As DataTable
            Return _handler.Run(Helper.ReplaceFirm(Sql.ToString(), firm), Parameters, Function(command) _handler.FillDataTable(command))
        End Function

        Public Function ExecuteScalar(firm As String) As Object
            Return _handler.Run(Helper.ReplaceFirm(Sql.ToString(), firm), Parameters, Function(command) command.ExecuteScalar())
        End Function

    End Class

    ''' <summary>A command on one table of the firm, with the columns' values as parameters.</summary>
    Public MustInherit Class TableCommand

        Protected ReadOnly Table As String
        Private ReadOnly _handler As SqlHandler
        Private ReadOnly _firm As String

        Public ReadOnly Property Columns As New Dictionary(Of String, Object)

        Protected Sub New(table As String, handler As SqlHandler, firm As String)
            Me.Table = table
            _handler = handler
            _firm = firm
        End Sub

        ''' <summary>Runs the SQL on the ERP database and returns the rows affected.</summary>
        Protected Function Run(sql As String) As Integer
            Return _handler.Run(Helper.ReplaceFirm(sql, _firm), Columns.ToDictionary(Function(c) "@" & c.Key, Function(c) c.Value), Function(command) command.ExecuteNonQuery())
        End Function

    End Class

    Public Class Insert
        Inherits TableCommand

        Public Sub New(table As String, handler As SqlHandler, firm As String)
            MyBase.New(table, handler, firm)
        End Sub

        ''' <summary>Returns the rows affected.</summary>
        Public Function Execute() As Integer
            Return Run($"INSERT INTO {Table} ({String.Join(", ", Columns.Keys)}) VALUES (@{String.Join(", @", Columns.Keys)})")
        End Function

    End Class

    Public Class Update
        Inherits TableCommand

        Public Sub New(table As String, handler As SqlHandler, firm As String)
            MyBase.New(table, handler, firm)
        End Sub

        ''' <summary>Sets the columns on the rows that the where clause selects, after putting the values into it.</summary>
        Public Function Execute(where As String, ParamArray values As Object()) As Integer
            Return Run($"UPDATE {Table} SET {String.Join(", ", Columns.Keys.Select(Function(c) $"{c} = @{c}"))} {String.Format(where, values)}")
        End Function

    End Class

End Namespace
