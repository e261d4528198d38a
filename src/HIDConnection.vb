''' <summary>
''' Joins the main form to the HID library: each notification of the library goes to the matching
''' handler of the form.
''' </summary>
Module HIDConnection

    Public Sub ConnectToHID(ByVal targetForm As GARVEVEL_APP)
        hidConnect(targetForm, AddressOf targetForm.OnPlugged, AddressOf targetForm.OnUnplugged,
                   AddressOf targetForm.OnChanged, AddressOf targetForm.OnRead)
    End Sub

    Public Sub DisconnectFromHID()
        hidDisconnect()
    End Sub

End Module
