''' <summary>
''' Subnet arithmetic.
''' </summary>
Public Class UtilityTests
    <Fact>
    Public Sub GetBroadCastAddress_SetsTheHostBits_OrGivesEmptyWithoutFourParts()
        ' With mask 240 the low four bits are host bits, so 20 (00010100) keeps network 16 and
        ' sets those bits to give 31.
        Assert.Equal("192.168.1.31", Utility.IPUtility.GetBroadCastAddress("192.168.1.20", "255.255.255.240"))
        ' The setting's BroadCastAddress is expected to match the direct call for the same address
        ' and mask.
        Assert.Equal("192.168.1.31", New CSnmpSetting With {.IPAddress = "192.168.1.20", .SubnetAddress = "255.255.255.240"}.BroadCastAddress)
        Assert.Equal("", Utility.IPUtility.GetBroadCastAddress("192.168.1", "255.255.255.0"))
        Assert.Equal("", Utility.IPUtility.GetBroadCastAddress("192.168.1.20", "255.255.0"))
        ' The name has four dot-separated parts, but they are not numbers, so the result is still
        ' empty.
        Assert.Equal("", Utility.IPUtility.GetBroadCastAddress("printer.office.example.com", "255.255.255.0"))
    End Sub

    <Fact>
    Public Sub IsTargetRange_HoldsAnAddressOnlyInsideTheMask()
        ' 17 AND 240 and 20 AND 240 both give 16, the same network.
        Assert.True(Utility.IPUtility.IsTargetRange("192.168.1.17", "192.168.1.20", "255.255.255.240"))
        ' 33 AND 240 gives 32, so 33 falls past broadcast 31.
        Assert.False(Utility.IPUtility.IsTargetRange("192.168.1.33", "192.168.1.20", "255.255.255.240"))
    End Sub
End Class
