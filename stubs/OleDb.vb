' Stand-in for System.Data.OleDb, whose package restores here but throws
' PlatformNotSupportedException off Windows. Only what this library's files call: the parameters
' that EvlavelData.KHData binds by position.
Namespace System.Data.OleDb

    Public Enum OleDbType
        VarChar
        [Integer]
    End Enum

    Public Class OleDbParameter
        Public Property Value As Object
        Public Property Direction As ParameterDirection = ParameterDirection.Input

        Public Sub New(ByVal sName As String, ByVal eType As OleDbType)
        End Sub

        Public Sub New(ByVal sName As String, ByVal eType As OleDbType, ByVal nSize As Integer)
        End Sub
    End Class

End Namespace
