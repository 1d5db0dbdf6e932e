Imports Xunit

''' <summary>
''' Globals.KHD and MaritalStatus against the local database (stubs/start-db.sh). One class, so
''' that the tests, which share Globals' connection, run one after another.
''' </summary>
Public Class DataTests

    <Fact>
    Public Sub GetMaritalStatusesReturnsEveryStatusKeyedByCode()
        Dim oStatuses As Dictionary(Of String, MaritalStatus) = MaritalStatus.GetMaritalStatuses(String.Empty)

        ' Expects each key to equal its status's Code and the pairs to come out in code order (C,
        ' D, M, P, S, W), joined by spaces as Key=Code:Name.
        Assert.Equal("C=C:Civil Partnership D=D:Divorced M=M:Married P=P:Separated S=S:Single W=W:Widowed",
                     String.Join(" ", oStatuses.Select(Function(o) o.Key & "=" & o.Value.Code & ":" & o.Value.MaritalStatus)))
    End Sub

    <Fact>
    Public Sub KHDKeepsAnOpenConnectionAndReplacesAClosedOne()
        Dim oFirst As EvlavelData.KHData = Globals.KHD
        Assert.NotNull(oFirst)
        Assert.Same(oFirst, Globals.KHD)

        ' Closing the connection makes the cached instance stale, so the next read of KHD must
        ' build a new KHData whose connection is open.
        oFirst.CloseConnection()
        Dim oSecond As EvlavelData.KHData = Globals.KHD

        Assert.NotSame(oFirst, oSecond)
        Assert.True(oSecond.ConnectionIsOpen)
    End Sub

    <Fact>
    Public Sub KHDIsNothingAndStatusesEmptyWhenTheServerCannotBeReached()
        ' Closing any cached connection forces KHD to construct anew, and the constructor reads
        ' KH_CONNECTION_STRING, so the unreachable port takes effect.
        Globals.KHD?.CloseConnection()
        Dim sSetting As String = Environment.GetEnvironmentVariable("KH_CONNECTION_STRING")
        Environment.SetEnvironmentVariable("KH_CONNECTION_STRING", EvlavelData.KHData.DefaultConnectionString.Replace("Port=3306", "Port=1"))
        Try
            Assert.Null(Globals.KHD)
            Assert.Empty(MaritalStatus.GetMaritalStatuses(String.Empty))
        Finally
            ' Restored even when an assertion fails; setting Nothing deletes the variable, so
            ' KHData falls back to DefaultConnectionString.
            Environment.SetEnvironmentVariable("KH_CONNECTION_STRING", sSetting)
        End Try
    End Sub

End Class
