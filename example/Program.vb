''' <summary>
''' Finds the devices of one subnet by an SNMPv1 broadcast and prints each one.
''' Usage: Example ADDRESS MASK COMMUNITY
''' </summary>
Module Program
    Private WithEvents m_Search As CSnmpSearch
    ''' <summary>
    ''' Only the OnEndSearch handler sets this. Main blocks on it after Execute, so the process
    ''' stays up until the search reports its end.
    ''' </summary>
    Private m_Ended As New Threading.ManualResetEvent(False)

    Function Main(ByVal args As String()) As Integer
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: Example ADDRESS MASK COMMUNITY")
            ' A wrong argument count exits with 2. A search that ends, whether or not it found
            ' devices, exits with 0.
            Return 2
        End If
        Dim setting As New Setting.CSnmpSetting()
        setting.IPAddress = args(0)
        setting.SubnetAddress = args(1)
        setting.CommunityName = args(2)
        ' With v3 off, devices are read with the community name alone.
        setting.EnableV3 = False
        setting.Port = 161

        m_Search = New CSnmpSearch()
        m_Search.SearchTimeOut = 3
        m_Search.SnmpSettingList.Add(setting)
        m_Search.Execute()
        m_Ended.WaitOne()
        Return 0
    End Function

    Private Sub m_Search_OnFoundEvent(ByVal device As Setting.CSNMPDevice) Handles m_Search.OnFoundEvent
        Console.WriteLine("{0} SysName={1} SysOID={2} DnsHostName={3} HostAddress={4}", device.ToString2(), device.SysName, device.SysOID, device.DnsHostName, device.HostAddress)
    End Sub

    Private Sub m_Search_OnEndSearch() Handles m_Search.OnEndSearch
        m_Ended.Set()
    End Sub
End Module
