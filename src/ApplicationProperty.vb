''' <summary>
''' Holds two product flags in one shared Application object: InitApplicationPrep always replaces
''' objAP with a fresh instance, so both flags start False and turn True only when the product's
''' registry key exists and holds the value 1. objAP is Nothing until that call.
''' </summary>
Class Application
    Public IsMarketingPartner As Boolean
    Public IsDealerShipProgram As Boolean
End Class

Module ApplicationProperty
    Public objAP As Application
    '****************************************************************************************
    'Reads the product's flags as its installer leaves them under HKCU\Software\Evvevo\<product>
    '****************************************************************************************
    Public Sub InitApplicationPrep(ByVal prdname As String)
        objAP = New Application
        Dim rs As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Evvevo\" & prdname)
        If Not rs Is Nothing Then
            objAP.IsMarketingPartner = rs.GetValue("IsMarketingPartner", 0) = 1
            objAP.IsDealerShipProgram = rs.GetValue("IsDealerShipProgram", 0) = 1
            rs.Close()
        End If
    End Sub
End Module
