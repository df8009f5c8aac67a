' Fills Windows Forms combo boxes with local network adapters and their IPv4 addresses. The
' adapter box is filled first, and its first entry is selected. The address box is then filled
' from whichever adapter is chosen in that first box. Each unicast address is kept only if it
' passes a dotted-quad check, which rejects any text containing letters before testing for exactly
' four byte-sized parts.
Imports System.Net.NetworkInformation
Public Class NetworkInterfaces
    Public Shared Sub get_networkadapter(ByVal combo_box As System.Windows.Forms.ComboBox)
        Dim nics() As System.Net.NetworkInformation.NetworkInterface
        combo_box.Items.Clear()
        nics = NetworkInterface.GetAllNetworkInterfaces()
        Dim n As NetworkInterface
        For Each n In nics
            Dim properties As IPInterfaceProperties = n.GetIPProperties()
            ' Only wired Ethernet and Wi-Fi adapters are listed; loopback, tunnel and other
            ' adapter types are skipped.
            If n.NetworkInterfaceType = NetworkInterfaceType.Ethernet Or n.NetworkInterfaceType = NetworkInterfaceType.Wireless80211 Then
                combo_box.Items.Add(n.Name)

            End If
        Next n
        If combo_box.Items.Count > 0 Then
            ' Selecting the first entry gives update_networkadapter_ipv4 a SelectedItem to read;
            ' with no adapters the box stays empty and unselected.
            combo_box.SelectedIndex = 0
        End If
    End Sub
    Public Shared Sub update_networkadapter_ipv4(ByVal combo_box As System.Windows.Forms.ComboBox, ByVal comp_nic As System.Windows.Forms.ComboBox)
        Dim nics() As System.Net.NetworkInformation.NetworkInterface
        combo_box.Items.Clear()
        nics = NetworkInterface.GetAllNetworkInterfaces()
        Dim n As NetworkInterface
        Dim properties As IPInterfaceProperties = Nothing
        Dim ipinfo As UnicastIPAddressInformationCollection = Nothing
        For Each n In nics
            ' comp_nic must have a selected item, or ToString on Nothing throws; adapters are
            ' matched by name, so every adapter with that name adds its addresses.
            If n.Name = comp_nic.SelectedItem.ToString Then
                properties = n.GetIPProperties()
                ipinfo = properties.UnicastAddresses()
                For Each ipi As UnicastIPAddressInformation In ipinfo
                    ' IPv6 addresses fail here: hex letters trip CheckForAlphaCharacters, and a
                    ' form such as ::1 splits into one part that CByte cannot convert.
                    If IsValidIPAddress(ipi.Address.ToString) = True Then

                        combo_box.Items.Add(ipi.Address.ToString)

                    End If
                Next ipi
            End If
        Next n
    End Sub
    Public Shared Function IsValidIPAddress(ByVal strIPAddress As String) As Boolean
        Dim objVariant As Object
        Dim lngIter As Long
        Dim lngCount As Long
        ' Any letter returns at once, and the unset function result is False.
        If CheckForAlphaCharacters(strIPAddress) Then
            Exit Function
        End If
        On Error GoTo error_handler
        objVariant = Split(strIPAddress, ".", -1, CompareMethod.Text)
        If IsArray(objVariant) Then
            For lngIter = LBound(objVariant) To UBound(objVariant)
                lngCount = lngCount + 1
                objVariant(lngIter) = CByte(objVariant(lngIter))
            Next
            ' Reached only when every part converted, so validity depends on the count alone:
            ' 10.0.1 yields three parts and returns False.
            IsValidIPAddress = (lngCount = 4)
        End If
error_handler_exit:
        Exit Function
error_handler:
        Resume error_handler_exit
    End Function
    Public Shared Function CheckForAlphaCharacters(ByVal StringToCheck As String)
        For iPosition As Integer = 0 To StringToCheck.Length - 1
            If Char.IsLetter(StringToCheck.Chars(iPosition)) Then
                Return True
            End If
        Next
        Return False
    End Function
End Class
