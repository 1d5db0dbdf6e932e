' Stand-in for EvlavelData.KHData, the data library of the programs this dialog belongs to, which
' is not to be had here. It runs the practice database's stored procedures on the MariaDB server
' that the KH_CONNECTION_STRING environment variable names; by default the one on this machine
' that stubs/start-db.sh starts.
Imports System.Data
Imports System.Data.OleDb
Imports MySqlConnector

Namespace EvlavelData

    Public Class KHData
        Implements IDisposable

        Public Const DefaultConnectionString As String = "Server=localhost;Port=3306;Database=khpractice;User ID=khuser;Password=khpass"

        Public ReadOnly Property EvlavelConnection As MySqlConnection

        ''' <summary>
        ''' Opens the connection; throws when the server cannot be reached.
        ''' </summary>
        Public Sub New()
            Dim sConnection As String = Environment.GetEnvironmentVariable("KH_CONNECTION_STRING")
            If String.IsNullOrEmpty(sConnection) Then sConnection = DefaultConnectionString
            ' Output parameters come back through user variables.
            Dim oBuilder As New MySqlConnectionStringBuilder(sConnection) With {.AllowUserVariables = True}
            _EvlavelConnection = New MySqlConnection(oBuilder.ConnectionString)
            Try
                _EvlavelConnection.Open()
            Catch
                _EvlavelConnection.Dispose()
                Throw
            End Try
        End Sub

        Public ReadOnly Property ConnectionIsOpen As Boolean
            Get
                Return EvlavelConnection.State = ConnectionState.Open
            End Get
        End Property

        Public Sub CloseConnection()
            EvlavelConnection.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            EvlavelConnection.Dispose()
        End Sub

        ''' <summary>
        ''' Runs the stored procedure in a transaction that it commits; a table for each result set.
        ''' The callers always pass bStoredProcedure True: only procedures are run.
        ''' </summary>
        Public Function FillDataSet(ByVal sProcedure As String, ByVal oParameters As OleDbParameter(), ByVal bStoredProcedure As Boolean) As DataSet
            Dim oDataSet As New DataSet()
            RunProcedure(sProcedure, oParameters, True, oDataSet)
            Return oDataSet
        End Function

        Public Function FillDataSetWithoutTransaction(ByVal sProcedure As String, ByVal oParameters As OleDbParameter(), ByVal bStoredProcedure As Boolean) As DataSet
            Dim oDataSet As New DataSet()
            RunProcedure(sProcedure, oParameters, False, oDataSet)
            Return oDataSet
        End Function

        Public Function ExecuteNonQuery(ByVal sProcedure As String, ByVal oParameters As OleDbParameter(), ByVal bStoredProcedure As Boolean) As Integer
            Return RunProcedure(sProcedure, oParameters, True, Nothing)
        End Function

        ''' <summary>
        ''' Calls the procedure named by the last part of sProcedure ("[dbo].[ky_X]" calls ky_X),
        ''' binding the parameters by position as OLE DB does. Fills oDataSet, or executes when it is
        ''' Nothing, and gives each output parameter its value back.
        ''' </summary>
        Private Function RunProcedure(ByVal sProcedure As String, ByVal oParameters As OleDbParameter(), ByVal bTransaction As Boolean, ByVal oDataSet As DataSet) As Integer
            Dim sName As String = sProcedure.Substring(sProcedure.LastIndexOf("."c) + 1).Trim("["c, "]"c)
            Dim nResult As Integer
            Using oTransaction As MySqlTransaction = If(bTransaction, EvlavelConnection.BeginTransaction(), Nothing)
                Using oCommand As New MySqlCommand(String.Empty, EvlavelConnection, oTransaction)
                    Dim oArguments As New List(Of String)
                    For i As Integer = 0 To oParameters.Length - 1
                        If oParameters(i).Direction = ParameterDirection.Input Then
                            oArguments.Add("@p" & i)
                            oCommand.Parameters.AddWithValue("@p" & i, oParameters(i).Value)
                        Else
                            oArguments.Add("@out" & i)
                        End If
                    Next
                    oCommand.CommandText = "CALL `" & sName & "`(" & String.Join(", ", oArguments) & ")"
                    If oDataSet Is Nothing Then
                        nResult = oCommand.ExecuteNonQuery()
                    Else
                        Using oAdapter As New MySqlDataAdapter(oCommand)
                            nResult = oAdapter.Fill(oDataSet)
                        End Using
                    End If
                End Using
                For i As Integer = 0 To oParameters.Length - 1
                    If oParameters(i).Direction <> ParameterDirection.Input Then
                        Using oRead As New MySqlCommand("SELECT @out" & i, EvlavelConnection, oTransaction)
                            oParameters(i).Value = oRead.ExecuteScalar()
                        End Using
                    End If
                Next
                If oTransaction IsNot Nothing Then oTransaction.Commit()
            End Using
            Return nResult
        End Function

    End Class

End Namespace
