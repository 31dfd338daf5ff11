Imports System.Net.NetworkInformation

Module Funcoes
    ''' <summary>
    ''' The MAC address of this machine's first network interface, as text; it keys the machine's
    ''' licence record.
    ''' </summary>
    Public Function getMacAddress() As String
        Return NetworkInterface.GetAllNetworkInterfaces().First().GetPhysicalAddress().ToString()
    End Function
End Module
