' Loads marital-status codes and their descriptions from a stored procedure, using the shared
' Globals.KHD object, into a dictionary keyed by trimmed code. Any failure of the call, including
' KHD being Nothing, is swallowed and yields an empty dictionary.
Imports System

Friend Class MaritalStatus
    Public Property Code As String = String.Empty
    Public Property MaritalStatus As String = String.Empty
    Public Shared Function GetMaritalStatuses(sSelectedStatus As String) As Dictionary(Of String, MaritalStatus)
        Dim oStatuses As New Dictionary(Of String, MaritalStatus)
        Dim oSqlParms(0) As OleDb.OleDbParameter
        Dim ods As DataSet = Nothing
        'Set up params
        Dim oParmAssociateCode As New OleDb.OleDbParameter("AssociateCode",
          OleDb.OleDbType.VarChar, 10)
        ' sSelectedStatus is passed as the procedure's only parameter, a VarChar of size 10.
        oParmAssociateCode.Value = sSelectedStatus
        oSqlParms(0) = oParmAssociateCode
        Try
            ' If Globals.KHD returns Nothing, this call throws. The empty Catch then leaves ods as
            ' Nothing, so an empty dictionary is returned.
            ods = Globals.KHD.FillDataSetWithoutTransaction("[dbo].[ky_NETCONFetchMaritalStatus]", oSqlParms, True)
        Catch ex As Exception
        End Try
        'perform the query
        If (ods IsNot Nothing) Then
            If (ods.Tables IsNot Nothing) Then
                If (ods.Tables.Count > 0) AndAlso (ods.Tables(0).Rows IsNot Nothing) AndAlso
               (ods.Tables(0).Rows.Count > 0) Then
                    For Each dr As DataRow In ods.Tables(0).Rows
                        'fill dictionary with values
                        Dim oMarital As New MaritalStatus()
                        oMarital.Code = dr("Code").ToString.Trim()
                        oMarital.MaritalStatus = dr("MaritialStatus").ToString.Trim()
                        ' Add throws on a code that repeats after trimming, for example "M" and "M
                        ' " both becoming "M". That exception is not caught here.
                        oStatuses.Add(oMarital.Code, oMarital)
                    Next
                End If
            End If
            Try
                'kill the dataset
                ods.Dispose()
            Catch
            End Try
            ods = Nothing
        End If
        ' The result is never Nothing; it is empty when there are no rows.
        Return oStatuses
    End Function
End Class
