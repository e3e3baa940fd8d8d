Imports System.Management

Public Class MacAdress

    ''' <summary>
    ''' Returns the ApplicationData folder path plus "\" plus the MAC address, not the bare address:
    ''' the adapter that matches PreviousAddress wherever it is listed, else the first IP-enabled
    ''' one. If neither is found, only the folder path is returned.
    ''' </summary>
    Function GetMacAddress(Optional ByVal PreviousAddress As String = "") As String
        Try
            Dim applicationDataFolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\"

            Dim mc As ManagementClass = New ManagementClass("Win32_NetworkAdapterConfiguration")
            Dim moc As ManagementObjectCollection = mc.GetInstances()
            Dim macAddress As String = ""
            For Each mo As ManagementObject In moc
                If (PreviousAddress.Length > 0 And mo("MacAddress") = PreviousAddress) Then

                    macAddress = mo("MacAddress").ToString()
                    Exit For
                Else
                    If mo("IPEnabled") = True And macAddress.Length = 0 Then

                        macAddress = mo("MacAddress").ToString()

                        If PreviousAddress.Length = 0 Then Exit For

                    End If

                End If
            Next

            Return applicationDataFolder & macAddress
        Catch ex As Exception
            Throw New Exception("Can´t return MAC address", ex)
        End Try
    End Function
End Class
